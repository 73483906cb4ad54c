' Shows one monitor's live details, check history and status changes in a window, and lets
' permitted users pause or resume the monitor. RefreshAsync runs when the window loads and then on
' a 15-second timer. It fetches the monitor, its history and its status events in that order and
' passes each response to an Apply method. ApplyHistory fills the recent-checks table and stores
' graphable points, which RenderHistoryGraph turns into line geometry and which the mouse handlers
' use for the hover tip. The shared _isLoading flag keeps refreshes and pause/resume requests from
' overlapping, and closing the window cancels whatever is still in flight.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services
Imports Alverix.Protocol.Admin

Namespace Shell
Public Class MonitorDetailWindow

    ''' <summary>
    ''' Caps on how many history points and status events each refresh requests from the admin
    ''' connection.
    ''' </summary>
    Private Const HistoryLimit As Integer = 240
    Private Const StatusEventLimit As Integer = 100
    Private Const AutoRefreshIntervalSeconds As Integer = 15
    Private Const ExpandedTriangle As Char = "▲"c
    Private Const CollapsedTriangle As Char = "▼"c
    ''' <summary>
    ''' Only successful checks newer than this span before the current UTC time are drawn on the
    ''' graph. The recent-checks table still lists every returned point.
    ''' </summary>
    Private Shared ReadOnly HistoryWindow As TimeSpan = TimeSpan.FromHours(24)

    Private ReadOnly _adminConnection As StudioAdminConnection
    Private ReadOnly _monitorId As Guid
    Private ReadOnly _cancellationToken As System.Threading.CancellationToken
    Private ReadOnly _canManageMonitor As Boolean
    ''' <summary>
    ''' Cancelled when the window closes. It is linked with the caller's token for each request, so
    ''' closing the window stops any call still running.
    ''' </summary>
    Private ReadOnly _windowCancellation As New System.Threading.CancellationTokenSource()
    Private ReadOnly _autoRefreshTimer As DispatcherTimer
    ''' <summary>
    ''' Bound as ItemsSource in the constructor. They are cleared and refilled on every refresh, so
    ''' the grids always show the latest response.
    ''' </summary>
    Private ReadOnly _historyRows As New ObservableCollection(Of MonitorHistoryRow)()
    Private ReadOnly _statusEventRows As New ObservableCollection(Of MonitorStatusEventRow)()
    ''' <summary>
    ''' These two lists run in parallel. Entry i in _graphPlotPoints is the canvas position of entry
    ''' i in _graphPoints, which the hover lookup relies on.
    ''' </summary>
    Private ReadOnly _graphPoints As New List(Of MonitorHistoryPointDto)()
    Private ReadOnly _graphPlotPoints As New List(Of Point)()

    ''' <summary>
    ''' The last monitor that loaded successfully. It is Nothing until the first refresh succeeds,
    ''' and pause/resume builds its mutation from it.
    ''' </summary>
    Private _currentMonitor As MonitorTargetDto
    ''' <summary>
    ''' True while a refresh or a pause/resume request is running. It blocks any overlapping refresh
    ''' or toggle and disables the action buttons.
    ''' </summary>
    Private _isLoading As Boolean
    ''' <summary>
    ''' Set when an automatic refresh fails and cleared by the next successful refresh.
    ''' </summary>
    Private _hasShownAutomaticRefreshError As Boolean

    ''' <summary>
    ''' Holds the output of one graph layout pass. Segments spanning normal intervals go to
    ''' SolidGeometry, longer jumps go to GapGeometry, and PlotPoints holds one canvas point per
    ''' history point in time order.
    ''' </summary>
    Private NotInheritable Class HistoryGraphRenderResult
        Public ReadOnly Property SolidGeometry As New PathGeometry()
        Public ReadOnly Property GapGeometry As New PathGeometry()
        Public ReadOnly Property PlotPoints As New List(Of Point)()
    End Class

    ''' <summary>
    ''' Wiring happens here, but no data is requested yet. The first refresh runs in the Loaded
    ''' handler, and the timer is created stopped.
    ''' </summary>
    Public Sub New(adminConnection As StudioAdminConnection, monitorId As Guid, displayName As String, cancellationToken As System.Threading.CancellationToken, canManageMonitor As Boolean)
        InitializeComponent()
        NativeWindowChromeThemeService.Attach(Me)

        _adminConnection = adminConnection
        _monitorId = monitorId
        _cancellationToken = cancellationToken
        _canManageMonitor = canManageMonitor

        ' Background priority lets ticks yield to input and rendering work on the dispatcher.
        _autoRefreshTimer = New DispatcherTimer(DispatcherPriority.Background) With {
            .Interval = TimeSpan.FromSeconds(AutoRefreshIntervalSeconds)
        }
        AddHandler _autoRefreshTimer.Tick, AddressOf AutoRefreshTimer_Tick

        HistoryGrid.ItemsSource = _historyRows
        StatusEventsGrid.ItemsSource = _statusEventRows
        MonitorNameText.Text = If(String.IsNullOrWhiteSpace(displayName), "Monitor", displayName)
        UpdateCollapsibleSections()

        ' The first refresh waits for Loaded, so the canvas has a real size when the graph is
        ' first drawn.
        AddHandler Loaded, AddressOf MonitorDetailWindow_Loaded
        AddHandler Closed, AddressOf MonitorDetailWindow_Closed
    End Sub

    ''' <summary>
    ''' Teardown runs in this order: stop the timer, detach its handler so no further refresh fires,
    ''' then cancel in-flight requests so pending awaits end with OperationCanceledException.
    ''' </summary>
    Private Sub MonitorDetailWindow_Closed(sender As Object, e As EventArgs)
        _autoRefreshTimer.Stop()
        RemoveHandler _autoRefreshTimer.Tick, AddressOf AutoRefreshTimer_Tick
        ' Refresh and toggle code checks this cancellation to stay silent about cancellations
        ' caused by closing the window.
        _windowCancellation.Cancel()
        _windowCancellation.Dispose()
    End Sub

    Private Sub HistoryCanvas_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        RenderHistoryGraph()
    End Sub

    Private Sub HistoryCanvas_MouseMove(sender As Object, e As MouseEventArgs)
        ShowNearestHistoryPoint(e.GetPosition(HistoryCanvas))
    End Sub

    Private Sub HistoryCanvas_MouseLeave(sender As Object, e As MouseEventArgs)
        HideHistoryHover()
    End Sub

    Private Sub DetailSectionToggle_Changed(sender As Object, e As RoutedEventArgs)
        UpdateCollapsibleSections()
    End Sub

    ''' <summary>
    ''' Wheel input over a nested grid is marked handled so the grid does not consume it. The input
    ''' is then raised again as a MouseWheel event on the outer scroll viewer, so the whole detail
    ''' page scrolls instead.
    ''' </summary>
    Private Sub NestedGrid_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs)
        If DetailScrollViewer Is Nothing Then
            Return
        End If

        e.Handled = True
        Dim forwardedEvent = New MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta) With {
            .RoutedEvent = MouseWheelEvent,
            .Source = sender
        }
        DetailScrollViewer.RaiseEvent(forwardedEvent)
    End Sub

    ''' <summary>
    ''' Applies the expanded or collapsed state of the three section toggles. It sets content
    ''' visibility, row minimum heights, triangle glyphs and tooltips for each section.
    ''' </summary>
    Private Sub UpdateCollapsibleSections()
        ' Returns early if any named element is still Nothing, so the method does nothing before
        ' the layout is fully built.
        If ResponseHistoryToggle Is Nothing OrElse StatusHistoryToggle Is Nothing OrElse RecentChecksToggle Is Nothing OrElse
           ResponseHistoryContent Is Nothing OrElse StatusHistoryContent Is Nothing OrElse
           ResponseHistoryRow Is Nothing OrElse StatusHistoryRow Is Nothing OrElse RecentChecksRow Is Nothing OrElse
           HistoryGrid Is Nothing OrElse RecentChecksContentRow Is Nothing Then
            Return
        End If

        ' An indeterminate toggle (IsChecked Nothing) counts as expanded for response and status
        ' history, but as collapsed for recent checks.
        Dim isResponseHistoryExpanded = ResponseHistoryToggle.IsChecked.GetValueOrDefault(True)
        Dim isStatusHistoryExpanded = StatusHistoryToggle.IsChecked.GetValueOrDefault(True)
        Dim isRecentChecksExpanded = RecentChecksToggle.IsChecked.GetValueOrDefault(False)

        ResponseHistoryContent.Visibility = If(isResponseHistoryExpanded, Visibility.Visible, Visibility.Collapsed)
        ResponseHistoryRow.MinHeight = If(isResponseHistoryExpanded, 250, 0)
        ResponseHistoryRow.Height = GridLength.Auto
        ResponseHistoryToggle.Content = If(isResponseHistoryExpanded, ExpandedTriangle, CollapsedTriangle)
        ResponseHistoryToggle.ToolTip = If(isResponseHistoryExpanded, "Collapse response history", "Expand response history")

        StatusHistoryContent.Visibility = If(isStatusHistoryExpanded, Visibility.Visible, Visibility.Collapsed)
        StatusHistoryRow.MinHeight = If(isStatusHistoryExpanded, 150, 0)
        StatusHistoryRow.Height = GridLength.Auto
        StatusHistoryToggle.Content = If(isStatusHistoryExpanded, ExpandedTriangle, CollapsedTriangle)
        StatusHistoryToggle.ToolTip = If(isStatusHistoryExpanded, "Collapse status history", "Expand status history")

        HistoryGrid.Visibility = If(isRecentChecksExpanded, Visibility.Visible, Visibility.Collapsed)
        RecentChecksRow.MinHeight = If(isRecentChecksExpanded, 150, 0)
        RecentChecksRow.Height = GridLength.Auto
        RecentChecksToggle.Content = If(isRecentChecksExpanded, ExpandedTriangle, CollapsedTriangle)
        RecentChecksToggle.ToolTip = If(isRecentChecksExpanded, "Collapse recent checks", "Expand recent checks")
        ' The row holding the checks table is also forced to zero height, so a collapsed table
        ' leaves no empty space.
        RecentChecksContentRow.Height = If(isRecentChecksExpanded, GridLength.Auto, New GridLength(0))

        ' The graph is redrawn on expand because its canvas may have had no usable size while it
        ' was collapsed.
        If isResponseHistoryExpanded Then
            RenderHistoryGraph()
        End If
    End Sub

    ''' <summary>
    ''' Manual refresh failures always show a warning dialog. Automatic failures show no dialog and
    ''' only set the flag.
    ''' </summary>
    Private Sub ShowRefreshFailure(message As String, isManualRefresh As Boolean)
        If isManualRefresh Then
            AlverixDialogService.ShowWarning(Me, "Monitor Details", message)
        ElseIf Not _hasShownAutomaticRefreshError Then
            _hasShownAutomaticRefreshError = True
        End If
    End Sub

    ''' <summary>
    ''' Copies one monitor DTO into the header and detail fields and remembers it as the current
    ''' monitor. Button states are updated last because they depend on that monitor.
    ''' </summary>
    Private Sub ApplyMonitor(monitor As MonitorTargetDto)
        _currentMonitor = monitor

        ' A disabled monitor shows "Paused" whatever CurrentStatus holds. An enabled monitor with
        ' a blank status shows "Unknown".
        Dim statusText = If(monitor.IsEnabled, If(String.IsNullOrWhiteSpace(monitor.CurrentStatus), "Unknown", monitor.CurrentStatus), "Paused")
        Dim targetText = monitor.TargetHost
        ' The port is appended only for TCP checks that have one, for example "db01:5432". Other
        ' check types show the bare host.
        If String.Equals(monitor.CheckType, "TCP", StringComparison.OrdinalIgnoreCase) AndAlso monitor.Port.HasValue Then
            targetText = $"{monitor.TargetHost}:{monitor.Port.Value}"
        End If

        Title = $"{If(String.IsNullOrWhiteSpace(monitor.Name), "Monitor", monitor.Name)} Monitor"
        MonitorNameText.Text = If(String.IsNullOrWhiteSpace(monitor.Name), "Monitor", monitor.Name)
        MonitorTargetText.Text = targetText
        Me.StatusText.Text = statusText
        CheckTypeText.Text = If(monitor.CheckType, String.Empty)
        ResponseText.Text = FormatResponseTime(monitor.LastResponseTimeMs)
        EnabledText.Text = If(monitor.IsEnabled, "Enabled", "Paused")
        AvailabilityText.Text = FormatAvailability(monitor.AvailabilityPercent)
        Me.TargetText.Text = If(monitor.TargetHost, String.Empty)
        PortText.Text = If(monitor.Port.HasValue, monitor.Port.Value.ToString(CultureInfo.InvariantCulture), "-")
        LastCheckedText.Text = FormatTimestamp(monitor.LastCheckedUtc)
        ConsecutiveFailuresText.Text = monitor.ConsecutiveFailures.ToString(CultureInfo.InvariantCulture)
        LastSuccessText.Text = FormatTimestamp(monitor.LastSuccessUtc)
        LastFailureText.Text = FormatTimestamp(monitor.LastFailureUtc)
        IntervalTimeoutText.Text = $"{monitor.IntervalSeconds}s / {monitor.TimeoutMilliseconds}ms"
        ThresholdText.Text = $"{If(monitor.WarningThresholdMs.HasValue, monitor.WarningThresholdMs.Value.ToString(CultureInfo.InvariantCulture) & "ms", "-")} / {monitor.DownAfterFailures} failure(s)"

        UpdateActionStates()
    End Sub

    ''' <summary>
    ''' Pause is shown only for an enabled monitor and Resume only for a paused one, and both
    ''' require manage permission. Each button is disabled while _isLoading is set.
    ''' </summary>
    Private Sub UpdateActionStates()
        Dim hasMonitor = _currentMonitor IsNot Nothing
        If PauseButton IsNot Nothing Then
            PauseButton.Visibility = If(_canManageMonitor AndAlso hasMonitor AndAlso _currentMonitor.IsEnabled, Visibility.Visible, Visibility.Collapsed)
            PauseButton.IsEnabled = Not _isLoading AndAlso _canManageMonitor AndAlso hasMonitor AndAlso _currentMonitor.IsEnabled
        End If
        If ResumeButton IsNot Nothing Then
            ResumeButton.Visibility = If(_canManageMonitor AndAlso hasMonitor AndAlso Not _currentMonitor.IsEnabled, Visibility.Visible, Visibility.Collapsed)
            ResumeButton.IsEnabled = Not _isLoading AndAlso _canManageMonitor AndAlso hasMonitor AndAlso Not _currentMonitor.IsEnabled
        End If
    End Sub

    ''' <summary>
    ''' Copies every field of the last loaded monitor and changes only IsEnabled. The update
    ''' therefore sends back the full monitor state as of the last refresh.
    ''' </summary>
    Private Shared Function BuildMonitorMutation(monitor As MonitorTargetDto, isEnabled As Boolean) As MonitorTargetMutationDto
        Return New MonitorTargetMutationDto With {
            .Name = monitor.Name,
            .TargetHost = monitor.TargetHost,
            .CheckType = monitor.CheckType,
            .TargetType = monitor.TargetType,
            .MonitorKind = monitor.MonitorKind,
            .Port = monitor.Port,
            .IntervalSeconds = monitor.IntervalSeconds,
            .TimeoutMilliseconds = monitor.TimeoutMilliseconds,
            .WarningThresholdMs = monitor.WarningThresholdMs,
            .DownAfterFailures = monitor.DownAfterFailures,
            .IsEnabled = isEnabled,
            .LinkedDeviceId = monitor.LinkedDeviceId
        }
    End Function

    ''' <summary>
    ''' Fills the checks table with every non-null point, newest first. The graph is built from a
    ''' narrower set.
    ''' </summary>
    Private Sub ApplyHistory(response As MonitorGetHistoryResponseDto)
        _historyRows.Clear()

        ' A missing response or a missing point list is treated as an empty list, so the method
        ' never fails on null input.
        Dim points = If(response?.Points, New List(Of MonitorHistoryPointDto)()).
            Where(Function(point) point IsNot Nothing).
            OrderByDescending(Function(point) point.CheckedUtc).
            ToList()

        For Each point In points
            _historyRows.Add(New MonitorHistoryRow With {
                .CheckedTime = FormatTimestamp(point.CheckedUtc),
                .Status = If(point.Status, String.Empty),
                .SuccessText = If(point.Success, "Yes", "No"),
                .ResponseTime = If(point.Success AndAlso point.ResponseTimeMs.HasValue, $"{point.ResponseTimeMs.Value} ms", String.Empty),
                .FailureReason = If(point.Success, String.Empty, If(point.FailureReason, String.Empty))
            })
        Next

        ' Graph points must fall inside the last 24 hours, be successful and carry a response
        ' time. They are sorted oldest first so x positions increase.
        Dim cutoffUtc = DateTimeOffset.UtcNow.Subtract(HistoryWindow)
        Dim graphPoints = points.
            Where(Function(point) point.CheckedUtc >= cutoffUtc AndAlso point.Success AndAlso point.ResponseTimeMs.HasValue).
            OrderBy(Function(point) point.CheckedUtc).
            ToList()

        ' The placeholder message depends on why nothing can be drawn. No points at all, points
        ' but none graphable, and exactly one graphable point each get a different message,
        ' because a line needs at least two points.
        If points.Count = 0 Then
            SetEmptyGraph("No history yet")
            Return
        End If

        If graphPoints.Count = 0 Then
            SetEmptyGraph("No response data yet")
            Return
        End If

        If graphPoints.Count = 1 Then
            SetEmptyGraph("Need more data")
            Return
        End If

        ' The stored points are replaced only when there are at least two, and the graph is drawn
        ' at the canvas's current size.
        _graphPoints.Clear()
        _graphPoints.AddRange(graphPoints)
        RenderHistoryGraph()
    End Sub

    ''' <summary>
    ''' Rebuilds the status-change table newest first. A blank previous status shows as "-", and the
    ''' empty message appears only when no event survives the null filter.
    ''' </summary>
    Private Sub ApplyStatusEvents(response As MonitorGetStatusEventsResponseDto)
        _statusEventRows.Clear()

        Dim statusEvents = If(response?.Events, New List(Of MonitorStatusEventDto)()).
            Where(Function(statusEvent) statusEvent IsNot Nothing).
            OrderByDescending(Function(statusEvent) statusEvent.ChangedUtc).
            ToList()

        For Each statusEvent In statusEvents
            _statusEventRows.Add(New MonitorStatusEventRow With {
                .ChangedTime = FormatTimestamp(statusEvent.ChangedUtc),
                .PreviousStatus = If(String.IsNullOrWhiteSpace(statusEvent.PreviousStatus), "-", statusEvent.PreviousStatus),
                .NewStatus = If(statusEvent.NewStatus, String.Empty),
                .Reason = If(statusEvent.Reason, String.Empty),
                .ResponseTime = FormatResponseTime(statusEvent.ResponseTimeMs)
            })
        Next

        If StatusEventsEmptyText IsNot Nothing Then
            StatusEventsEmptyText.Visibility = If(_statusEventRows.Count = 0, Visibility.Visible, Visibility.Collapsed)
        End If
    End Sub

    ''' <summary>
    ''' Clearing _graphPoints here makes the Count &lt; 2 guards in RenderHistoryGraph and
    ''' ShowNearestHistoryPoint stop later resizes, expands or hovers from drawing stale data.
    ''' </summary>
    Private Sub SetEmptyGraph(message As String)
        _graphPoints.Clear()
        _graphPlotPoints.Clear()
        HistoryPath.Data = Nothing
        HistoryPath.Visibility = Visibility.Collapsed
        HistoryGapPath.Data = Nothing
        HistoryGapPath.Visibility = Visibility.Collapsed
        HideHistoryHover()
        HistoryPlaceholderText.Text = message
        HistoryPlaceholderText.Visibility = Visibility.Visible
        YAxisMaxLabel.Text = "-"
        YAxisMidLabel.Text = "-"
        YAxisZeroLabel.Text = "0 ms"
        XAxisOldestLabel.Text = "-"
        XAxisMidLabel.Text = "Time"
        XAxisLatestLabel.Text = "-"
    End Sub

    ''' <summary>
    ''' Redraws the graph for the current canvas size. It runs on resize, on section expand and
    ''' after new history arrives.
    ''' </summary>
    Private Sub RenderHistoryGraph()
        If _graphPoints.Count < 2 OrElse HistoryCanvas Is Nothing Then
            Return
        End If

        ' A canvas that has not been measured reports 0. Clamping to 1 keeps the layout math
        ' finite.
        Dim renderResult = CreateHistoryGraphRenderResult(
            _graphPoints,
            Math.Max(1, HistoryCanvas.ActualWidth),
            Math.Max(1, HistoryCanvas.ActualHeight))

        _graphPlotPoints.Clear()
        _graphPlotPoints.AddRange(renderResult.PlotPoints)
        HistoryPath.Data = renderResult.SolidGeometry
        HistoryPath.Visibility = If(renderResult.SolidGeometry.Figures.Count > 0, Visibility.Visible, Visibility.Collapsed)
        HistoryGapPath.Data = renderResult.GapGeometry
        HistoryGapPath.Visibility = If(renderResult.GapGeometry.Figures.Count > 0, Visibility.Visible, Visibility.Collapsed)
        ' Hover positions from the previous layout no longer match the new coordinates, so the tip
        ' is hidden until the mouse moves again.
        HideHistoryHover()
        HistoryPlaceholderText.Visibility = Visibility.Collapsed
        UpdateAxisLabels(_graphPoints)
    End Sub

    ''' <summary>
    ''' Snaps the hover line, marker and tooltip to the plotted point whose x position is closest to
    ''' the mouse, and shows that point's local time and response time.
    ''' </summary>
    Private Sub ShowNearestHistoryPoint(mousePosition As Point)
        If HistoryCanvas Is Nothing OrElse _graphPoints.Count < 2 Then
            HideHistoryHover()
            Return
        End If

        ' A count mismatch means the plot points were not built from the current point list. The
        ' indexes would not line up, so hovering is skipped.
        If _graphPlotPoints.Count <> _graphPoints.Count Then
            HideHistoryHover()
            Return
        End If

        Dim width = Math.Max(1, HistoryCanvas.ActualWidth)
        Dim height = Math.Max(1, HistoryCanvas.ActualHeight)
        If mousePosition.X < 0 OrElse mousePosition.X > width OrElse mousePosition.Y < 0 OrElse mousePosition.Y > height Then
            HideHistoryHover()
            Return
        End If

        ' Only horizontal distance counts, so the chosen point is the one nearest in time. Because
        ' the comparison is strict, the earliest of tied points wins.
        Dim nearestIndex = 0
        Dim nearestDistance = Double.MaxValue
        Dim index = 0
        While index < _graphPlotPoints.Count
            Dim distance = Math.Abs(_graphPlotPoints(index).X - mousePosition.X)
            If distance < nearestDistance Then
                nearestDistance = distance
                nearestIndex = index
            End If
            index += 1
        End While

        ' The same index selects both the canvas point and its history data, which works because
        ' both lists share one time order.
        Dim nearestPoint = _graphPlotPoints(nearestIndex)
        Dim historyPoint = _graphPoints(nearestIndex)
        Dim responseText = If(historyPoint.ResponseTimeMs.HasValue, $"{historyPoint.ResponseTimeMs.Value} ms", "-")
        HistoryHoverTipText.Text = $"{historyPoint.CheckedUtc.ToLocalTime():yyyy-MM-dd HH:mm:ss} - {responseText}"

        HistoryHoverLine.X1 = nearestPoint.X
        HistoryHoverLine.X2 = nearestPoint.X
        HistoryHoverLine.Y1 = 0
        HistoryHoverLine.Y2 = height
        HistoryHoverLine.Visibility = Visibility.Visible

        ' Subtracting half the marker size centers the marker on the data point.
        Canvas.SetLeft(HistoryHoverMarker, nearestPoint.X - (HistoryHoverMarker.Width / 2))
        Canvas.SetTop(HistoryHoverMarker, nearestPoint.Y - (HistoryHoverMarker.Height / 2))
        HistoryHoverMarker.Visibility = Visibility.Visible

        HistoryHoverTip.Visibility = Visibility.Visible
        HistoryHoverTip.UpdateLayout()
        ' If layout has not yet measured the tip, a fallback size of 150 by 30 is used.
        Dim tipWidth = If(HistoryHoverTip.ActualWidth > 0, HistoryHoverTip.ActualWidth, 150)
        Dim tipHeight = If(HistoryHoverTip.ActualHeight > 0, HistoryHoverTip.ActualHeight, 30)
        ' The tip sits 10 px right of the point and flips to the left when it would run past the
        ' right edge.
        Dim tipLeft = nearestPoint.X + 10
        If tipLeft + tipWidth > width Then
            tipLeft = nearestPoint.X - tipWidth - 10
        End If
        ' The tip prefers a spot 10 px above the point. If that would go above the canvas top, it
        ' moves 12 px below the point.
        Dim tipTop = nearestPoint.Y - tipHeight - 10
        If tipTop < 0 Then
            tipTop = nearestPoint.Y + 12
        End If
        ' A final clamp keeps the tip inside the canvas. Near a small canvas's edges this can
        ' overlap the point.
        Canvas.SetLeft(HistoryHoverTip, Math.Max(0, Math.Min(tipLeft, width - tipWidth)))
        Canvas.SetTop(HistoryHoverTip, Math.Max(0, Math.Min(tipTop, height - tipHeight)))
    End Sub

    Private Sub HideHistoryHover()
        If HistoryHoverLine IsNot Nothing Then
            HistoryHoverLine.Visibility = Visibility.Collapsed
        End If
        If HistoryHoverMarker IsNot Nothing Then
            HistoryHoverMarker.Visibility = Visibility.Collapsed
        End If
        If HistoryHoverTip IsNot Nothing Then
            HistoryHoverTip.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Labels the Y axis with the rounded maximum and its half. It labels the X axis with the local
    ''' times of the oldest point, the newest point and their midpoint.
    ''' </summary>
    Private Sub UpdateAxisLabels(points As IReadOnlyList(Of MonitorHistoryPointDto))
        ' Uses the same RoundAxisMaximum as the plotting code, so the labels match the plotted
        ' scale. For example, a 130 ms peak gives 150, 75 and 0 ms.
        Dim maxValue = RoundAxisMaximum(Math.Max(1, points.Max(Function(point) point.ResponseTimeMs.GetValueOrDefault(0))))
        YAxisMaxLabel.Text = $"{maxValue} ms"
        YAxisMidLabel.Text = $"{CInt(maxValue / 2)} ms"
        YAxisZeroLabel.Text = "0 ms"

        Dim orderedPoints = points.OrderBy(Function(point) point.CheckedUtc).ToList()
        Dim oldestTime = orderedPoints.First().CheckedUtc.ToLocalTime()
        Dim latestTime = orderedPoints.Last().CheckedUtc.ToLocalTime()
        XAxisOldestLabel.Text = oldestTime.ToString("HH:mm")
        XAxisLatestLabel.Text = latestTime.ToString("HH:mm")
        ' Adds half the span to the oldest time. For example, 08:00 and 20:00 give a midpoint
        ' label of 14:00.
        XAxisMidLabel.Text = oldestTime.AddTicks(Math.Max(0, (latestTime - oldestTime).Ticks \ 2)).ToString("HH:mm")
    End Sub

    ''' <summary>
    ''' A shared helper with no UI access. It maps time to x linearly from oldest to newest and
    ''' response time to y, with 0 ms at the bottom and the rounded maximum at the top. It returns
    ''' empty geometry for fewer than two points.
    ''' </summary>
    Private Shared Function CreateHistoryGraphRenderResult(points As IReadOnlyList(Of MonitorHistoryPointDto), width As Double, height As Double) As HistoryGraphRenderResult
        Dim result = New HistoryGraphRenderResult()
        If points Is Nothing OrElse points.Count < 2 Then
            Return result
        End If

        ' Negative or missing response times count as 0. The maximum is at least 1 before
        ' rounding, so the axis maximum is never below 10.
        Dim maxValue = Math.Max(1, points.Select(Function(point) Math.Max(0, point.ResponseTimeMs.GetValueOrDefault(0))).ToList().Max())
        Dim axisMaxValue = RoundAxisMaximum(maxValue)
        Dim ordered = points.OrderBy(Function(point) point.CheckedUtc).ToList()
        Dim firstTime = ordered.First().CheckedUtc
        Dim latestTime = ordered.Last().CheckedUtc
        ' A span of at least one tick avoids division by zero when all points share one timestamp.
        ' In that case every x is 0.
        Dim timeSpanTicks = Math.Max(1L, (latestTime - firstTime).Ticks)
        Dim canvasWidth = Math.Max(1, width)
        Dim canvasHeight = Math.Max(1, height)
        ' The gap threshold comes from these points' own spacing, so a sparse monitor does not
        ' show every segment as a gap.
        Dim gapThreshold = CalculateHistoryGapThreshold(ordered)

        For Each point In ordered
            Dim responseTime = Math.Max(0, point.ResponseTimeMs.GetValueOrDefault(0))
            ' Worked example: a 400 px wide canvas and a one-hour span place a point 30 minutes in
            ' at x = 200.
            Dim x = ((point.CheckedUtc - firstTime).Ticks / CDbl(timeSpanTicks)) * canvasWidth
            ' Worked example: with a 200 px canvas and an axis maximum of 150, a 75 ms point lands
            ' at y = 200 - 100 = 100.
            Dim y = canvasHeight - ((responseTime / CDbl(axisMaxValue)) * canvasHeight)
            result.PlotPoints.Add(New Point(x, y))
        Next

        ' Each consecutive pair becomes its own segment. This lets neighbouring segments land in
        ' different geometries.
        For index = 1 To ordered.Count - 1
            Dim startPoint = result.PlotPoints(index - 1)
            Dim endPoint = result.PlotPoints(index)
            ' A pair spaced further apart than the threshold goes to the gap path, which the
            ' layout can draw in a different style. All other pairs go to the solid path.
            If ordered(index).CheckedUtc - ordered(index - 1).CheckedUtc > gapThreshold Then
                AddHistorySegment(result.GapGeometry, startPoint, endPoint)
            Else
                AddHistorySegment(result.SolidGeometry, startPoint, endPoint)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Adds a single stroked line as an open, unfilled figure, so the path draws the line without
    ''' closing or filling it.
    ''' </summary>
    Private Shared Sub AddHistorySegment(geometry As PathGeometry, startPoint As Point, endPoint As Point)
        Dim figure = New PathFigure() With {
            .StartPoint = startPoint,
            .IsClosed = False,
            .IsFilled = False
        }
        figure.Segments.Add(New LineSegment(endPoint, True))
        geometry.Figures.Add(figure)
    End Sub

    ''' <summary>
    ''' Returns four times the median spacing between checks, but never less than 10 minutes. Fewer
    ''' than three points, or no positive gaps, give exactly 10 minutes.
    ''' </summary>
    Private Shared Function CalculateHistoryGapThreshold(points As IReadOnlyList(Of MonitorHistoryPointDto)) As TimeSpan
        Dim minimumThreshold = TimeSpan.FromMinutes(10)
        If points Is Nothing OrElse points.Count < 3 Then
            Return minimumThreshold
        End If

        Dim gaps As New List(Of TimeSpan)()
        For index = 1 To points.Count - 1
            ' Zero or negative gaps, from duplicate timestamps, are skipped so they cannot pull
            ' the median down.
            Dim gap = points(index).CheckedUtc - points(index - 1).CheckedUtc
            If gap > TimeSpan.Zero Then
                gaps.Add(gap)
            End If
        Next

        If gaps.Count = 0 Then
            Return minimumThreshold
        End If

        ' For example, gaps of 60, 60, 60 and 300 seconds sort to a median of 60 s. Four times
        ' that is 4 minutes, which the 10-minute minimum then raises.
        Dim orderedGaps = gaps.OrderBy(Function(gap) gap.Ticks).ToList()
        ' Index Count \ 2 takes the upper middle value when the count is even.
        Dim medianGap = orderedGaps(orderedGaps.Count \ 2)
        Return TimeSpan.FromTicks(Math.Max(minimumThreshold.Ticks, medianGap.Ticks * 4))
    End Function

    ''' <summary>
    ''' Rounds an axis maximum up to a tidy step. The step is 10 up to 50, 25 up to 250, 100 up to
    ''' 1000, and 500 beyond that. For example, 37 gives 40, 130 gives 150, 730 gives 800 and 1234
    ''' gives 1500. Anything up to 10 gives 10.
    ''' </summary>
    Private Shared Function RoundAxisMaximum(value As Integer) As Integer
        If value <= 10 Then
            Return 10
        End If
        If value <= 50 Then
            Return CInt(Math.Ceiling(value / 10.0R) * 10)
        End If
        If value <= 250 Then
            Return CInt(Math.Ceiling(value / 25.0R) * 25)
        End If
        If value <= 1000 Then
            Return CInt(Math.Ceiling(value / 100.0R) * 100)
        End If
        Return CInt(Math.Ceiling(value / 500.0R) * 500)
    End Function

    ''' <summary>
    ''' A missing value shows as "-". Other values show as whole milliseconds.
    ''' </summary>
    Private Shared Function FormatResponseTime(value As Integer?) As String
        Return If(Not value.HasValue, "-", $"{value.Value} ms")
    End Function

    ''' <summary>
    ''' Prints up to two decimals. For example, 99.5 shows as "99.5% over 24h" and 100 shows as
    ''' "100% over 24h".
    ''' </summary>
    Private Shared Function FormatAvailability(value As Double?) As String
        Return If(Not value.HasValue, "-", $"{value.Value:0.##}% over 24h")
    End Function

    ''' <summary>
    ''' A missing timestamp shows as "Never". Present values are converted to local time by the
    ''' non-nullable overload.
    ''' </summary>
    Private Shared Function FormatTimestamp(value As DateTimeOffset?) As String
        Return If(Not value.HasValue, "Never", FormatTimestamp(value.Value))
    End Function

    Private Shared Function FormatTimestamp(value As DateTimeOffset) As String
        Return value.ToLocalTime().ToString("yyyy-MM-dd HH:mm:ss")
    End Function

    ''' <summary>
    ''' The first load counts as manual, so a failure shows a dialog. The timer starts only if the
    ''' window was not closed while that load was awaited.
    ''' </summary>
    Private Async Sub MonitorDetailWindow_Loaded(sender As Object, e As RoutedEventArgs)
        Await RefreshAsync(isManualRefresh:=True)
        If Not _windowCancellation.IsCancellationRequested Then
            _autoRefreshTimer.Start()
        End If
    End Sub

    Private Async Sub PauseButton_Click(sender As Object, e As RoutedEventArgs)
        Await SetMonitorEnabledAsync(False)
    End Sub

    Private Async Sub ResumeButton_Click(sender As Object, e As RoutedEventArgs)
        Await SetMonitorEnabledAsync(True)
    End Sub

    ''' <summary>
    ''' Overlapping ticks are harmless because RefreshAsync returns at once while a load is still
    ''' running.
    ''' </summary>
    Private Async Sub AutoRefreshTimer_Tick(sender As Object, e As EventArgs)
        Await RefreshAsync(isManualRefresh:=False)
    End Sub

    ''' <summary>
    ''' Loads the monitor first, then its history, then its status events. If the monitor request
    ''' fails, the rest is skipped and the previous display stays.
    ''' </summary>
    Private Async Function RefreshAsync(isManualRefresh As Boolean) As Task
        ' A refresh requested while another load or a pause/resume is running is dropped, not
        ' queued.
        If _isLoading Then
            Return
        End If

        ' With no monitor id there is nothing to request. A manual refresh reports this, while an
        ' automatic one returns silently.
        If _monitorId = Guid.Empty Then
            If Not isManualRefresh Then
                Return
            End If

            AlverixDialogService.ShowInfo(Me, "Monitor Details", "MonitorId is missing.")
            Return
        End If

        _isLoading = True
        UpdateActionStates()

        Try
            ' A new linked source per refresh makes each request stop on either the caller's token
            ' or the window closing.
            Using refreshCancellation = System.Threading.CancellationTokenSource.CreateLinkedTokenSource(_cancellationToken, _windowCancellation.Token)
                Dim monitorResponse = Await _adminConnection.GetMonitorAsync(_monitorId, refreshCancellation.Token)
                ' A null response, an unsuccessful one or one without a monitor all count as
                ' failure. The server's message is used when one is present.
                If monitorResponse Is Nothing OrElse Not monitorResponse.Success OrElse monitorResponse.Monitor Is Nothing Then
                    ShowRefreshFailure(If(monitorResponse Is Nothing OrElse String.IsNullOrWhiteSpace(monitorResponse.Message),
                                          "Monitor details could not be loaded.",
                                          monitorResponse.Message),
                                       isManualRefresh)
                    Return
                End If

                ' Each section is applied as soon as its response arrives, so a later exception
                ' leaves earlier sections already updated.
                ApplyMonitor(monitorResponse.Monitor)

                Dim historyResponse = Await _adminConnection.GetMonitorHistoryAsync(_monitorId, HistoryLimit, refreshCancellation.Token)
                ApplyHistory(historyResponse)

                Dim statusEventResponse = Await _adminConnection.GetMonitorStatusEventsAsync(_monitorId, StatusEventLimit, refreshCancellation.Token)
                ApplyStatusEvents(statusEventResponse)
            End Using

            ' Only a refresh that completes without throwing clears the automatic-error flag.
            _hasShownAutomaticRefreshError = False
        Catch ex As OperationCanceledException
            If isManualRefresh AndAlso Not _windowCancellation.IsCancellationRequested Then
                AlverixDialogService.ShowInfo(Me, "Monitor Details", "Monitor detail load was cancelled.")
            End If
        Catch ex As Exception
            ShowRefreshFailure($"Monitor detail load failed. {ex.Message}", isManualRefresh)
        Finally
            _isLoading = False
            UpdateActionStates()
        End Try
    End Function

    ''' <summary>
    ''' Pauses or resumes the monitor after asking for a reason, then runs a manual refresh to show
    ''' the server's new state.
    ''' </summary>
    Private Async Function SetMonitorEnabledAsync(isEnabled As Boolean) As Task
        If _isLoading Then
            Return
        End If

        ' Pause/resume needs a loaded monitor, since the mutation is built from it.
        If _currentMonitor Is Nothing Then
            AlverixDialogService.ShowInfo(Me, If(isEnabled, "Resume Monitor", "Pause Monitor"), "Monitor details are still loading.")
            Return
        End If

        ' If the monitor is already in the requested state, nothing is sent and the buttons are
        ' just resynced.
        If _currentMonitor.IsEnabled = isEnabled Then
            UpdateActionStates()
            Return
        End If

        ' The flag is set before the reason prompt, so the buttons are disabled and a refresh
        ' cannot run while the prompt is open.
        _isLoading = True
        UpdateActionStates()

        Try
            Using operationCancellation = System.Threading.CancellationTokenSource.CreateLinkedTokenSource(_cancellationToken, _windowCancellation.Token)
                Dim operationName = If(isEnabled, "Resume Monitor", "Pause Monitor")
                Dim reasonResult = Await StudioReasonPromptService.EnsureReasonAsync(
                    Me,
                    _adminConnection,
                    "monitor.update",
                    operationName,
                    _currentMonitor.Name,
                    operationCancellation.Token)
                ' Declining the prompt ends the operation silently. The Finally block still clears
                ' the flag.
                If reasonResult.Cancelled Then
                    Return
                End If

                ' The request carries the full monitor state from the last refresh, with only
                ' IsEnabled changed.
                Await _adminConnection.UpdateMonitorAsync(_monitorId, BuildMonitorMutation(_currentMonitor, isEnabled), operationCancellation.Token, reasonResult.Reason)
            End Using

            ' The flag must be cleared before the refresh, because RefreshAsync returns without
            ' doing anything while _isLoading is true.
            _isLoading = False
            Await RefreshAsync(isManualRefresh:=True)
        Catch ex As OperationCanceledException
            ' Also catches cancellation from the reason prompt or the update call. No message is
            ' shown when the window itself is closing.
            If Not _windowCancellation.IsCancellationRequested Then
                AlverixDialogService.ShowInfo(Me, If(isEnabled, "Resume Monitor", "Pause Monitor"), If(isEnabled, "Monitor resume was cancelled.", "Monitor pause was cancelled."))
            End If
        Catch ex As Exception
            AlverixDialogService.ShowError(Me, If(isEnabled, "Resume Monitor", "Pause Monitor"), ex.Message)
        Finally
            _isLoading = False
            UpdateActionStates()
        End Try
    End Function
End Class
End Namespace
