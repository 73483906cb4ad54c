' Draws one of a fixed set of line icons directly with DrawingContext calls, choosing the icon
' from the IconKey string. OnRender normalizes the key and selects a drawing routine. It runs that
' routine inside a translate-and-scale transform, so every routine works in a 24-unit square. It
' builds two pens per render from Foreground, a regular one and a thinner one, and passes them
' down. DrawPolyline, DrawPackage and DrawSmallPackage are shared helpers reused by several icons.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace Controls
Public NotInheritable Class RailIconControl
    Inherits Control

    ''' <summary>
    ''' AffectsRender makes any change to IconKey invalidate the visual so OnRender runs again. The
    ''' empty-string default matches no case, so nothing is drawn.
    ''' </summary>
    Public Shared ReadOnly IconKeyProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(IconKey), GetType(String), GetType(RailIconControl),
                                    New FrameworkPropertyMetadata(String.Empty, FrameworkPropertyMetadataOptions.AffectsRender))

    Public Property IconKey As String
        Get
            ' This can return Nothing if the property was explicitly set to Nothing. OnRender
            ' guards against that with If(IconKey, String.Empty).
            Return CStr(GetValue(IconKeyProperty))
        End Get
        Set(value As String)
            SetValue(IconKeyProperty, value)
        End Set
    End Property

    Protected Overrides Sub OnRender(drawingContext As DrawingContext)
        MyBase.OnRender(drawingContext)

        ' The icon is fitted to the smaller dimension so it stays square. For example, a 40x30
        ' control gives a side of 30.
        Dim side As Double = Math.Min(ActualWidth, ActualHeight)
        ' A zero or negative size occurs before layout or when collapsed. Returning here, before
        ' any Push, keeps the Push and Pop calls balanced.
        If side <= 0 Then Return

        ' Every routine uses coordinates laid out for a 24x24 box. A side of 30 gives a scale of
        ' 1.25, so the point (12,12) maps to (15,15) before centering.
        Dim scale As Double = side / 24.0
        ' The translate is pushed first, so it applies after the scale and its offset stays in
        ' pixels. For a 40x30 control the offset is (5,0), which centers the 30-pixel square
        ' horizontally.
        drawingContext.PushTransform(New TranslateTransform((ActualWidth - side) / 2.0, (ActualHeight - side) / 2.0))
        drawingContext.PushTransform(New ScaleTransform(scale, scale))

        ' A null Foreground falls back to white, so the strokes always have a brush.
        Dim strokeBrush As Brush = If(Foreground, Brushes.White)
        ' Pen widths are expressed in the 24-unit space and scale with the icon. At side 30, a
        ' width of 1.7 becomes 2.125 pixels. Round caps and joins keep short segments and sharp
        ' corners soft.
        Dim pen As New Pen(strokeBrush, 1.7) With {
            .StartLineCap = PenLineCap.Round,
            .EndLineCap = PenLineCap.Round,
            .LineJoin = PenLineJoin.Round
        }
        Dim thinPen As New Pen(strokeBrush, 1.35) With {
            .StartLineCap = PenLineCap.Round,
            .EndLineCap = PenLineCap.Round,
            .LineJoin = PenLineJoin.Round
        }

        ' Trimming and invariant uppercasing let " dash" or "Dash" match "DASH". A key that
        ' matches no case draws nothing, but the two transforms are still popped below.
        Dim key As String = (If(IconKey, String.Empty)).Trim().ToUpperInvariant()
        Select Case key
            Case "DASHBOARD", "DASH"
                DrawDashboard(drawingContext, pen, thinPen)
            Case "DEVICES", "DEVICE", "DEV"
                DrawDevice(drawingContext, pen)
            Case "TASKS", "TASK"
                DrawTasks(drawingContext, pen, thinPen)
            Case "MONITORING", "MONITOR", "MON"
                DrawMonitoring(drawingContext, pen, thinPen)
            Case "INVENTORY", "INV"
                DrawInventory(drawingContext, pen, thinPen)
            Case "SCAN"
                DrawScan(drawingContext, pen, thinPen)
            Case "PACKAGES", "PACKAGE", "PKG"
                ' Package is the only case given an explicit box. The box spans x 3.5 to 20.5, so
                ' it is horizontally centered in the 24-unit square.
                DrawPackage(drawingContext, pen, 3.5, 5.0, 17.0, 15.0)
            Case "SCRIPTS", "SCRIPT"
                DrawScripts(drawingContext, pen, thinPen)
            Case "DEPLOYMENTS", "DEPLOYMENT", "DEP"
                DrawDeployment(drawingContext, pen, thinPen)
            Case "SECURITY", "SEC"
                DrawSecurity(drawingContext, pen, thinPen)
            Case "SETTINGS", "SETTING", "SET"
                DrawSettings(drawingContext, pen, thinPen)
        End Select

        ' These two Pops must match the two Pushes on every path past the size check.
        drawingContext.Pop()
        drawingContext.Pop()
    End Sub

    ''' <summary>
    ''' Draws a rounded frame with a baseline, two ringed dials, and a needle from (12,15) to
    ''' (15,12.5). A small pivot circle sits at the needle's base.
    ''' </summary>
    Private Shared Sub DrawDashboard(dc As DrawingContext, pen As Pen, thinPen As Pen)
        dc.DrawRoundedRectangle(Nothing, pen, New Rect(3.0, 4.0, 18.0, 16.0), 2.0, 2.0)
        dc.DrawLine(thinPen, New Point(7.0, 16.5), New Point(17.0, 16.5))

        dc.DrawEllipse(Nothing, thinPen, New Point(8.0, 9.0), 2.4, 2.4)
        dc.DrawEllipse(Nothing, thinPen, New Point(8.0, 9.0), 0.8, 0.8)
        dc.DrawEllipse(Nothing, thinPen, New Point(16.0, 9.0), 2.4, 2.4)
        dc.DrawEllipse(Nothing, thinPen, New Point(16.0, 9.0), 0.8, 0.8)

        dc.DrawLine(pen, New Point(12.0, 15.0), New Point(15.0, 12.5))
        ' The pivot circle is filled with a transparent brush rather than Nothing, so its interior
        ' is painted invisibly, unlike the other unfilled outlines.
        dc.DrawEllipse(Brushes.Transparent, thinPen, New Point(12.0, 15.0), 0.9, 0.9)
    End Sub

    ''' <summary>
    ''' Takes only the regular pen. The screen's bottom edge is at y 16 (5 + 11), and the two legs
    ''' run from there down to the base line at y 19.
    ''' </summary>
    Private Shared Sub DrawDevice(dc As DrawingContext, pen As Pen)
        dc.DrawRoundedRectangle(Nothing, pen, New Rect(4.0, 5.0, 16.0, 11.0), 1.2, 1.2)
        dc.DrawLine(pen, New Point(2.8, 19.0), New Point(21.2, 19.0))
        dc.DrawLine(pen, New Point(7.0, 16.0), New Point(5.8, 19.0))
        dc.DrawLine(pen, New Point(17.0, 16.0), New Point(18.2, 19.0))
        dc.DrawLine(pen, New Point(9.0, 17.5), New Point(15.0, 17.5))
    End Sub

    ''' <summary>
    ''' Draws a board with a clip whose rectangle (y 3 to 6) straddles the board's top edge at y 4.
    ''' Two rows follow, each a check-mark polyline and a thin line beside it, five units apart.
    ''' </summary>
    Private Shared Sub DrawTasks(dc As DrawingContext, pen As Pen, thinPen As Pen)
        dc.DrawRoundedRectangle(Nothing, pen, New Rect(6.0, 4.0, 12.0, 16.0), 1.6, 1.6)
        dc.DrawRoundedRectangle(Nothing, thinPen, New Rect(9.0, 3.0, 6.0, 3.0), 1.0, 1.0)

        DrawPolyline(dc, pen, New Point() {New Point(8.0, 10.0), New Point(9.3, 11.3), New Point(11.4, 8.8)})
        dc.DrawLine(thinPen, New Point(13.0, 10.1), New Point(16.0, 10.1))

        DrawPolyline(dc, pen, New Point() {New Point(8.0, 15.0), New Point(9.3, 16.3), New Point(11.4, 13.8)})
        dc.DrawLine(thinPen, New Point(13.0, 15.1), New Point(16.0, 15.1))
    End Sub

    ''' <summary>
    ''' Draws thin axes meeting at (4,19) and a line chart above them.
    ''' </summary>
    Private Shared Sub DrawMonitoring(dc As DrawingContext, pen As Pen, thinPen As Pen)
        dc.DrawLine(thinPen, New Point(4.0, 5.0), New Point(4.0, 19.0))
        dc.DrawLine(thinPen, New Point(4.0, 19.0), New Point(20.0, 19.0))
        DrawPolyline(
            dc,
            pen,
            New Point() {
                New Point(5.5, 9.0),
                New Point(9.0, 13.0),
                New Point(12.0, 15.0),
                New Point(16.0, 9.5),
                New Point(20.0, 11.0)})
        ' This ring sits on the chart's fourth vertex, (16,9.5), to mark it.
        dc.DrawEllipse(Nothing, pen, New Point(16.0, 9.5), 1.0, 1.0)
    End Sub

    ''' <summary>
    ''' A 16x16 frame is split into three rows by lines at y 9 and 14 and a column line at x 9. Each
    ''' row gets a dot at its vertical middle (6.5, 11.5, 16.5) and a slot bar to the right.
    ''' </summary>
    Private Shared Sub DrawInventory(dc As DrawingContext, pen As Pen, thinPen As Pen)
        dc.DrawRoundedRectangle(Nothing, pen, New Rect(4.0, 4.0, 16.0, 16.0), 1.8, 1.8)

        dc.DrawLine(thinPen, New Point(4.0, 9.0), New Point(20.0, 9.0))
        dc.DrawLine(thinPen, New Point(4.0, 14.0), New Point(20.0, 14.0))
        dc.DrawLine(thinPen, New Point(9.0, 4.0), New Point(9.0, 20.0))
        dc.DrawRoundedRectangle(Nothing, thinPen, New Rect(11.2, 5.8, 5.2, 1.4), 0.5, 0.5)
        dc.DrawRoundedRectangle(Nothing, thinPen, New Rect(11.2, 10.8, 5.2, 1.4), 0.5, 0.5)
        dc.DrawRoundedRectangle(Nothing, thinPen, New Rect(11.2, 15.8, 5.2, 1.4), 0.5, 0.5)

        dc.DrawEllipse(Nothing, thinPen, New Point(6.5, 6.5), 0.65, 0.65)
        dc.DrawEllipse(Nothing, thinPen, New Point(6.5, 11.5), 0.65, 0.65)
        dc.DrawEllipse(Nothing, thinPen, New Point(6.5, 16.5), 0.65, 0.65)
    End Sub

    ''' <summary>
    ''' Draws three concentric rings, the outermost with radius 9. The thin lines to (12,3) and
    ''' (21,12) end exactly on that ring. The sweep line to (18.4,7) is about 8.1 long, so it stays
    ''' inside.
    ''' </summary>
    Private Shared Sub DrawScan(dc As DrawingContext, pen As Pen, thinPen As Pen)
        Dim center As New Point(12.0, 12.0)
        dc.DrawEllipse(Nothing, thinPen, center, 3.0, 3.0)
        dc.DrawEllipse(Nothing, thinPen, center, 6.2, 6.2)
        dc.DrawEllipse(Nothing, thinPen, center, 9.0, 9.0)

        dc.DrawLine(pen, center, New Point(18.4, 7.0))
        dc.DrawLine(thinPen, center, New Point(12.0, 3.0))
        dc.DrawLine(thinPen, center, New Point(21.0, 12.0))
        dc.DrawEllipse(Nothing, pen, center, 0.8, 0.8)
    End Sub

    ''' <summary>
    ''' Both top corners slant to an apex 4 units below the top edge's midpoint, and a vertical line
    ''' runs from there to the bottom. With (3.5,5,17,15) the apex is (12,9).
    ''' </summary>
    Private Shared Sub DrawPackage(dc As DrawingContext, pen As Pen, x As Double, y As Double, width As Double, height As Double)
        dc.DrawRectangle(Nothing, pen, New Rect(x, y, width, height))
        dc.DrawLine(pen, New Point(x, y), New Point(x + width / 2.0, y + 4.0))
        dc.DrawLine(pen, New Point(x + width, y), New Point(x + width / 2.0, y + 4.0))
        dc.DrawLine(pen, New Point(x + width / 2.0, y + 4.0), New Point(x + width / 2.0, y + height))
    End Sub

    Private Shared Sub DrawScripts(dc As DrawingContext, pen As Pen, thinPen As Pen)
        Dim leaf As New StreamGeometry()
        Using context = leaf.Open()
            ' The figure is unfilled but closed. The last LineTo ends at (6,20.5), and closing
            ' draws the left edge back to the start, giving a page with one cut corner.
            context.BeginFigure(New Point(6.0, 3.5), False, True)
            context.LineTo(New Point(14.0, 3.5), True, False)
            context.LineTo(New Point(18.0, 7.5), True, False)
            context.LineTo(New Point(18.0, 20.5), True, False)
            context.LineTo(New Point(6.0, 20.5), True, False)
        End Using
        ' Freezing makes the finished geometry read-only, so WPF need not track changes to it.
        leaf.Freeze()
        dc.DrawGeometry(Nothing, pen, leaf)
        ' This polyline draws the fold over the cut corner, starting and ending on the outline's
        ' corner points.
        DrawPolyline(dc, thinPen, New Point() {New Point(14.0, 3.5), New Point(14.0, 7.5), New Point(18.0, 7.5)})

        DrawPolyline(dc, pen, New Point() {New Point(10.0, 10.0), New Point(7.8, 12.0), New Point(10.0, 14.0)})
        DrawPolyline(dc, pen, New Point() {New Point(14.0, 10.0), New Point(16.2, 12.0), New Point(14.0, 14.0)})
        dc.DrawLine(thinPen, New Point(12.8, 9.4), New Point(11.2, 14.6))
        dc.DrawLine(thinPen, New Point(9.0, 17.0), New Point(15.0, 17.0))
    End Sub

    ''' <summary>
    ''' The source package's right edge is at x 11, and its vertical middle is at y 8.5 (5 + 3.5).
    ''' From there, lines fan out to the left edges of the three small packages, at 2.5 below each
    ''' one's top (5.5, 12.5, 19.5).
    ''' </summary>
    Private Shared Sub DrawDeployment(dc As DrawingContext, pen As Pen, thinPen As Pen)
        DrawPackage(dc, pen, 3.0, 5.0, 8.0, 7.0)
        DrawSmallPackage(dc, thinPen, 16.0, 3.0)
        DrawSmallPackage(dc, thinPen, 16.0, 10.0)
        DrawSmallPackage(dc, thinPen, 16.0, 17.0)
        dc.DrawLine(thinPen, New Point(11.0, 8.5), New Point(16.0, 5.5))
        dc.DrawLine(thinPen, New Point(11.0, 8.5), New Point(16.0, 12.5))
        dc.DrawLine(thinPen, New Point(11.0, 8.5), New Point(16.0, 19.5))
    End Sub

    ''' <summary>
    ''' A fixed 5x5 variant of DrawPackage. Its apex sits only 1.5 below the top, to suit the
    ''' smaller size.
    ''' </summary>
    Private Shared Sub DrawSmallPackage(dc As DrawingContext, pen As Pen, x As Double, y As Double)
        dc.DrawRectangle(Nothing, pen, New Rect(x, y, 5.0, 5.0))
        dc.DrawLine(pen, New Point(x, y), New Point(x + 2.5, y + 1.5))
        dc.DrawLine(pen, New Point(x + 5.0, y), New Point(x + 2.5, y + 1.5))
        dc.DrawLine(pen, New Point(x + 2.5, y + 1.5), New Point(x + 2.5, y + 5.0))
    End Sub

    ''' <summary>
    ''' The shield is one closed figure, mirrored about x 12. Each Bezier on the right side has a
    ''' matching one on the left with x reflected (for example, 19.5 and 4.5). A keyhole circle and
    ''' stem are drawn inside.
    ''' </summary>
    Private Shared Sub DrawSecurity(dc As DrawingContext, pen As Pen, thinPen As Pen)
        Dim shield As New StreamGeometry()
        Using context = shield.Open()
            context.BeginFigure(New Point(12.0, 3.2), False, True)
            context.BezierTo(New Point(14.7, 5.0), New Point(17.2, 5.6), New Point(19.5, 5.9), True, False)
            context.LineTo(New Point(19.0, 11.3), True, False)
            context.BezierTo(New Point(18.5, 16.0), New Point(15.4, 19.2), New Point(12.0, 20.8), True, False)
            context.BezierTo(New Point(8.6, 19.2), New Point(5.5, 16.0), New Point(5.0, 11.3), True, False)
            context.LineTo(New Point(4.5, 5.9), True, False)
            context.BezierTo(New Point(6.8, 5.6), New Point(9.3, 5.0), New Point(12.0, 3.2), True, False)
        End Using
        shield.Freeze()
        dc.DrawGeometry(Nothing, pen, shield)

        dc.DrawEllipse(Nothing, thinPen, New Point(12.0, 11.0), 2.0, 2.0)
        dc.DrawLine(thinPen, New Point(12.0, 13.0), New Point(12.0, 16.0))
        dc.DrawLine(thinPen, New Point(10.8, 16.0), New Point(13.2, 16.0))
    End Sub

    ''' <summary>
    ''' Places 16 vertices every 22.5 degrees, starting at -90 degrees, which is straight up because
    ''' y grows downward. Even indices use radius 8.7 and odd ones 6.7, producing 8 teeth. For
    ''' example, i 0 lands at (12,3.3).
    ''' </summary>
    Private Shared Sub DrawSettings(dc As DrawingContext, pen As Pen, thinPen As Pen)
        Dim center As New Point(12.0, 12.0)
        Dim gear As New StreamGeometry()
        Using context = gear.Open()
            For i As Integer = 0 To 15
                Dim angle As Double = (-90.0 + i * 22.5) * Math.PI / 180.0
                Dim radius As Double = If(i Mod 2 = 0, 8.7, 6.7)
                Dim point As New Point(center.X + Math.Cos(angle) * radius, center.Y + Math.Sin(angle) * radius)
                If i = 0 Then
                    ' The first vertex opens a closed figure, so the last vertex (i 15) is joined
                    ' back to it without an extra LineTo.
                    context.BeginFigure(point, False, True)
                Else
                    context.LineTo(point, True, False)
                End If
            Next
        End Using
        gear.Freeze()
        dc.DrawGeometry(Nothing, pen, gear)
        dc.DrawEllipse(Nothing, thinPen, center, 3.2, 3.2)
    End Sub

    ''' <summary>
    ''' Fewer than two points cannot form a segment, so nothing is drawn. The points become one open
    ''' figure rather than separate lines, so the corners use the pen's round join instead of
    ''' overlapping caps.
    ''' </summary>
    Private Shared Sub DrawPolyline(dc As DrawingContext, pen As Pen, points() As Point)
        If points.Length < 2 Then Return

        Dim geometry As New StreamGeometry()
        Using context = geometry.Open()
            context.BeginFigure(points(0), False, False)
            For i As Integer = 1 To points.Length - 1
                context.LineTo(points(i), True, False)
            Next
        End Using
        geometry.Freeze()
        dc.DrawGeometry(Nothing, pen, geometry)
    End Sub

End Class
End Namespace
