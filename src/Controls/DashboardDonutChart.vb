' Draws a donut chart, with an optional legend on the right, straight into the drawing context
' from a bound sequence of slices. On each render the slices are filtered and ordered, and each
' one gets a sweep angle proportional to its share of the total count. Brushes come from the slice
' itself or from theme resources, so colours follow the active theme. Every dependency property is
' registered with AffectsRender, so setting any of them redraws the chart. While the control is
' loaded, a subscription to StudioThemeManager.ThemeApplied forces a redraw when the theme
' changes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Alverix.Studio.Services

Namespace Controls

    ''' <summary>
    ''' One chart entry; a Count of zero or less hides it from both the ring and the legend. A null
    ''' SortOrder places it after every ordered slice, and a null Brush gives it a palette colour by
    ''' its position. The chart computes displayed percentages itself from Count.
    ''' </summary>
    Public NotInheritable Class DashboardChartSlice

        Public Property Label As String = String.Empty

        Public Property Count As Integer

        Public Property Percent As Double

        Public Property Category As String = String.Empty

        Public Property SortOrder As Integer?

        Public Property Brush As Brush
    End Class

    Public Class DashboardDonutChart
        Inherits FrameworkElement

        ''' <summary>
        ''' AffectsRender reacts only when the property value itself changes, so adding items to the
        ''' same collection instance does not redraw the chart; assign a new sequence instead.
        ''' </summary>
        Public Shared ReadOnly SlicesProperty As DependencyProperty = _
            DependencyProperty.Register("Slices", GetType(IEnumerable(Of DashboardChartSlice)), GetType(DashboardDonutChart), _
            New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender))

        Public Shared ReadOnly CenterPrimaryTextProperty As DependencyProperty = _
            DependencyProperty.Register("CenterPrimaryText", GetType(String), GetType(DashboardDonutChart), _
            New FrameworkPropertyMetadata(String.Empty, FrameworkPropertyMetadataOptions.AffectsRender))

        Public Shared ReadOnly CenterSecondaryTextProperty As DependencyProperty = _
            DependencyProperty.Register("CenterSecondaryText", GetType(String), GetType(DashboardDonutChart), _
            New FrameworkPropertyMetadata(String.Empty, FrameworkPropertyMetadataOptions.AffectsRender))

        ''' <summary>
        ''' The empty-state drawing falls back to the same "No data" text if this is set to Nothing.
        ''' </summary>
        Public Shared ReadOnly EmptyTextProperty As DependencyProperty = _
            DependencyProperty.Register("EmptyText", GetType(String), GetType(DashboardDonutChart), _
            New FrameworkPropertyMetadata("No data", FrameworkPropertyMetadataOptions.AffectsRender))

        ''' <summary>
        ''' When true, a strip on the right is reserved for up to five legend rows, and the ring is
        ''' left-aligned instead of centred.
        ''' </summary>
        Public Shared ReadOnly ShowLegendProperty As DependencyProperty = _
            DependencyProperty.Register("ShowLegend", GetType(Boolean), GetType(DashboardDonutChart), _
            New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.AffectsRender))

        Public Property Slices As IEnumerable(Of DashboardChartSlice)
            Get
                Return DirectCast(GetValue(SlicesProperty), IEnumerable(Of DashboardChartSlice))
            End Get
            Set(value As IEnumerable(Of DashboardChartSlice))
                SetValue(SlicesProperty, value)
            End Set
        End Property

        Public Property CenterPrimaryText As String
            Get
                Return CStr(GetValue(CenterPrimaryTextProperty))
            End Get
            Set(value As String)
                SetValue(CenterPrimaryTextProperty, value)
            End Set
        End Property

        Public Property CenterSecondaryText As String
            Get
                Return CStr(GetValue(CenterSecondaryTextProperty))
            End Get
            Set(value As String)
                SetValue(CenterSecondaryTextProperty, value)
            End Set
        End Property

        Public Property EmptyText As String
            Get
                Return CStr(GetValue(EmptyTextProperty))
            End Get
            Set(value As String)
                SetValue(EmptyTextProperty, value)
            End Set
        End Property

        Public Property ShowLegend As Boolean
            Get
                Return CBool(GetValue(ShowLegendProperty))
            End Get
            Set(value As Boolean)
                SetValue(ShowLegendProperty, value)
            End Set
        End Property

        Protected Overrides Sub OnRender(drawingContext As DrawingContext)
            MyBase.OnRender(drawingContext)

            ' A null Slices value is treated the same as an empty sequence and ends in the
            ' empty-state drawing.
            Dim sourceSlices = If(Slices, Enumerable.Empty(Of DashboardChartSlice)())
            ' OrderBy is stable, so slices with equal or missing SortOrder keep their source
            ' order. For example, orders (2, null, 1) draw as 1, 2, null.
            Dim visibleSlices = sourceSlices.
                Where(Function(slice) slice IsNot Nothing AndAlso slice.Count > 0).
                OrderBy(Function(slice) If(slice.SortOrder, Integer.MaxValue)).
                ToList()

            ' Enumerable.Sum over Integer is checked, so counts whose total exceeds
            ' Integer.MaxValue throw instead of wrapping.
            Dim total = visibleSlices.Sum(Function(slice) slice.Count)
            If total <= 0 Then
                DrawEmpty(drawingContext)
                Return
            End If

            Dim pixelsPerDip = VisualTreeHelper.GetDpi(Me).PixelsPerDip
            ' The legend takes 44% of the width, capped at 160, plus a 10-unit gap. For example,
            ' width 300 and height 120 give a legend of 132, a chart area of 158 and a chartSize
            ' of 118.
            Dim legendWidth = If(ShowLegend, Math.Min(ActualWidth * 0.44, 160), 0)
            Dim chartAreaWidth = Math.Max(0, ActualWidth - legendWidth - If(ShowLegend, 10, 0))
            Dim chartSize = Math.Max(0, Math.Min(chartAreaWidth, ActualHeight) - 2)

            ' Below this size nothing at all is drawn, including the centre text and the legend.
            If chartSize <= 8 Then
                Return
            End If

            ' The +1 on the centre recovers half of the 2-unit margin subtracted from chartSize.
            Dim chartLeft = If(ShowLegend, 0, Math.Max(0, (chartAreaWidth - chartSize) / 2))
            Dim center As New Point(chartLeft + (chartSize / 2) + 1, ActualHeight / 2)
            Dim outerRadius = chartSize / 2
            ' The ring's thickness is 38% of the outer radius.
            Dim innerRadius = outerRadius * 0.62
            ' -90 degrees points to twelve o'clock, because screen Y grows downward and positive
            ' angles therefore run clockwise.
            Dim startAngle = -90R

            For i = 0 To visibleSlices.Count - 1
                Dim slice = visibleSlices(i)
                ' Counts 3 and 1 give sweeps of 270 and 90, so the second slice starts at 180
                ' degrees.
                Dim sweepAngle = (CDbl(slice.Count) / CDbl(total)) * 360
                Dim brush = If(slice.Brush, GetPaletteBrush(i))
                ' A lone slice would produce an arc whose end point equals its start point, which
                ' an ArcSegment does not render as a circle, so a full ring is drawn instead. The
                ' 359.9 threshold absorbs floating-point rounding.
                If sweepAngle >= 359.9 Then
                    drawingContext.DrawGeometry(brush, Nothing, BuildRingGeometry(center, outerRadius, innerRadius))
                Else
                    drawingContext.DrawGeometry(brush, Nothing, BuildSliceGeometry(center, outerRadius, innerRadius, startAngle, sweepAngle))
                End If
                startAngle += sweepAngle
            Next

            DrawCenterText(drawingContext, center, pixelsPerDip)

            If ShowLegend Then
                ' The legend begins after the chart area plus the same 10-unit gap subtracted
                ' above.
                DrawLegend(drawingContext, visibleSlices, total, chartAreaWidth + 10, pixelsPerDip)
            End If
        End Sub

        ''' <summary>
        ''' Uses the full width regardless of ShowLegend, drawing a hollow circle of radius 0.38 ×
        ''' size with a stroke of 12% of the size (minimum 4), plus the empty text. The circle is
        ''' skipped below 8 units, but the text is still drawn.
        ''' </summary>
        Private Sub DrawEmpty(drawingContext As DrawingContext)
            Dim borderBrush = TryGetBrush("BorderBrush", Brushes.Gray)
            Dim secondaryBrush = TryGetBrush("SecondaryTextBrush", Brushes.Gray)

            Dim chartSize = Math.Max(0, Math.Min(ActualWidth, ActualHeight) - 2)
            Dim chartLeft = Math.Max(0, (ActualWidth - chartSize) / 2)
            Dim center As New Point(chartLeft + (chartSize / 2) + 1, ActualHeight / 2)
            If chartSize > 8 Then
                Dim pen As New Pen(borderBrush, Math.Max(4, chartSize * 0.12))
                drawingContext.DrawEllipse(Nothing, pen, center, chartSize * 0.38, chartSize * 0.38)
            End If

            DrawCenteredText(drawingContext, If(EmptyText, "No data"), 12, secondaryBrush, center, VisualTreeHelper.GetDpi(Me).PixelsPerDip)
        End Sub

        ''' <summary>
        ''' When secondary text exists, the primary line moves up 10 and the secondary line sits 14
        ''' below centre so the two lines do not overlap.
        ''' </summary>
        Private Sub DrawCenterText(drawingContext As DrawingContext, center As Point, pixelsPerDip As Double)
            If String.IsNullOrWhiteSpace(CenterSecondaryText) Then
                DrawCenteredText(drawingContext, If(CenterPrimaryText, String.Empty), 18, TryGetBrush("PrimaryTextBrush", Brushes.White), center, pixelsPerDip)
            Else
                DrawCenteredText(drawingContext, If(CenterPrimaryText, String.Empty), 18, TryGetBrush("PrimaryTextBrush", Brushes.White), New Point(center.X, center.Y - 10), pixelsPerDip)
                DrawCenteredText(drawingContext, If(CenterSecondaryText, String.Empty), 12, TryGetBrush("SecondaryTextBrush", Brushes.Gray), New Point(center.X, center.Y + 14), pixelsPerDip)
            End If
        End Sub

        ''' <summary>
        ''' Shows at most five rows of 34 units each, vertically centred. Row i uses the same index
        ''' into the slice list as the chart, so fallback colours match. Slices beyond the fifth
        ''' still appear in the ring.
        ''' </summary>
        Private Sub DrawLegend(drawingContext As DrawingContext, slices As List(Of DashboardChartSlice), total As Integer, left As Double, pixelsPerDip As Double)
            Dim primaryTextBrush = TryGetBrush("PrimaryTextBrush", Brushes.White)
            Dim secondaryBrush = TryGetBrush("SecondaryTextBrush", Brushes.Gray)
            Dim lineHeight = 34.0R
            Dim totalHeight = Math.Min(5, slices.Count) * lineHeight
            Dim y = Math.Max(0, (ActualHeight - totalHeight) / 2)

            ' OnRender only calls this with a positive total, so the list has at least one slice
            ' and the upper bound is never negative.
            For i = 0 To Math.Min(4, slices.Count - 1)
                Dim slice = slices(i)
                Dim itemTop = y + (i * lineHeight)

                drawingContext.DrawRoundedRectangle(If(slice.Brush, GetPaletteBrush(i)), Nothing, New Rect(left, itemTop + 3, 10, 10), 2, 2)

                DrawTrimmedText(drawingContext, slice.Label, 12, primaryTextBrush, New Point(left + 18, itemTop - 2), Math.Max(20, ActualWidth - left - 18), pixelsPerDip)

                ' The percent is formatted with "0.#", so 1 of 3 shows as "1 (33.3%)" and 1 of 2
                ' as "1 (50%)".
                Dim percent As Double = If(total <= 0, 0, (CDbl(slice.Count) / CDbl(total)) * 100)
                DrawTrimmedText(drawingContext, $"{slice.Count} ({percent:0.#}%)", 10.5, secondaryBrush, New Point(left + 18, itemTop + 14), Math.Max(20, ActualWidth - left - 18), pixelsPerDip)
            Next
        End Sub

        ''' <summary>
        ''' Centres the text on the point by offsetting half of its measured width and height. Blank
        ''' or null text is skipped.
        ''' </summary>
        Private Sub DrawCenteredText(drawingContext As DrawingContext, text As String, size As Double, brush As Brush, point As Point, pixelsPerDip As Double)
            If String.IsNullOrWhiteSpace(text) Then
                Return
            End If

            Dim formattedText As New FormattedText(text, System.Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface("Segoe UI"), size, brush, pixelsPerDip)
            drawingContext.DrawText(formattedText, New Point(point.X - (formattedText.Width / 2), point.Y - (formattedText.Height / 2)))
        End Sub

        ''' <summary>
        ''' Wraps nothing: the text is limited to one line, and anything wider than maxWidth ends in
        ''' an ellipsis.
        ''' </summary>
        Private Shared Sub DrawTrimmedText(drawingContext As DrawingContext, text As String, size As Double, brush As Brush, point As Point, maxWidth As Double, pixelsPerDip As Double)
            Dim formattedText As New FormattedText(If(text, String.Empty), System.Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight, New Typeface("Segoe UI"), size, brush, pixelsPerDip) With {
                .MaxTextWidth = maxWidth,
                .MaxLineCount = 1,
                .Trimming = TextTrimming.CharacterEllipsis
            }
            drawingContext.DrawText(formattedText, point)
        End Sub

        Private Shared Function BuildRingGeometry(center As Point, outerRadius As Double, innerRadius As Double) As Geometry
            ' EvenOdd fill makes the inner circle a hole, leaving only the band between the two
            ' radii painted.
            Dim geometry As New GeometryGroup() With {.FillRule = FillRule.EvenOdd}
            geometry.Children.Add(New EllipseGeometry(center, outerRadius, outerRadius))
            geometry.Children.Add(New EllipseGeometry(center, innerRadius, innerRadius))
            Return geometry
        End Function

        ''' <summary>
        ''' The path runs clockwise along the outer arc, steps in to the inner radius, returns
        ''' counterclockwise along the inner arc, then closes back at the outer start.
        ''' </summary>
        Private Shared Function BuildSliceGeometry(center As Point, outerRadius As Double, innerRadius As Double, startAngle As Double, sweepAngle As Double) As Geometry
            Dim outerStart = PointOnCircle(center, outerRadius, startAngle)
            Dim outerEnd = PointOnCircle(center, outerRadius, startAngle + sweepAngle)
            Dim innerEnd = PointOnCircle(center, innerRadius, startAngle + sweepAngle)
            Dim innerStart = PointOnCircle(center, innerRadius, startAngle)
            ' Two arcs join the same end points, and this flag selects the longer one once the
            ' sweep passes 180 degrees.
            Dim isLargeArc = sweepAngle > 180
            Dim figure As New PathFigure() With {
                .StartPoint = outerStart,
                .IsClosed = True
            }

            figure.Segments.Add(New ArcSegment(outerEnd, New Size(outerRadius, outerRadius), 0, isLargeArc, SweepDirection.Clockwise, True))
            figure.Segments.Add(New LineSegment(innerEnd, True))
            figure.Segments.Add(New ArcSegment(innerStart, New Size(innerRadius, innerRadius), 0, isLargeArc, SweepDirection.Counterclockwise, True))
            figure.Segments.Add(New LineSegment(outerStart, True))

            Return New PathGeometry(New PathFigure() {figure})
        End Function

        ''' <summary>
        ''' Y grows downward on screen, so increasing the angle moves the point clockwise.
        ''' </summary>
        Private Shared Function PointOnCircle(center As Point, radius As Double, angleDegrees As Double) As Point
            Dim radians = angleDegrees * Math.PI / 180
            Return New Point(center.X + Math.Cos(radians) * radius, center.Y + Math.Sin(radians) * radius)
        End Function

        Private Function GetPaletteBrush(index As Integer) As Brush
            Dim keys = {
                "DeviceStatusOnlineBrush",
                "MonitorStatusDownBrush",
                "MonitorStatusWarningBrush",
                "SecondaryTextBrush",
                "PrimaryTextBrush"
            }
            ' The palette cycles through the five keys by index Mod 5, so index 6 uses the second
            ' key. A missing or non-brush resource gives SteelBlue.
            Return TryGetBrush(keys(index Mod keys.Length), Brushes.SteelBlue)
        End Function

        Private Function TryGetBrush(resourceKey As String, fallback As Brush) As Brush
            ' TryFindResource searches up the element tree and then the application resources, so
            ' these lookups see the currently applied theme.
            Return If(TryCast(TryFindResource(resourceKey), Brush), fallback)
        End Function

        Private Sub DashboardDonutChart_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
            ' Removing before adding keeps a repeated Loaded event from subscribing twice to the
            ' shared static event.
            RemoveHandler StudioThemeManager.ThemeApplied, AddressOf StudioThemeManager_ThemeApplied
            AddHandler StudioThemeManager.ThemeApplied, AddressOf StudioThemeManager_ThemeApplied
        End Sub

        Private Sub DashboardDonutChart_Unloaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Unloaded
            ' The static event would otherwise hold a reference to this control after it leaves
            ' the visual tree.
            RemoveHandler StudioThemeManager.ThemeApplied, AddressOf StudioThemeManager_ThemeApplied
        End Sub

        Private Sub StudioThemeManager_ThemeApplied(useDarkTheme As Boolean)
            ' The redraw is queued on the control's dispatcher, so it runs on the UI thread after
            ' the handler returns. Brushes are then looked up again during rendering.
            Dispatcher.BeginInvoke(New Action(AddressOf InvalidateVisual))
        End Sub

    End Class

End Namespace
