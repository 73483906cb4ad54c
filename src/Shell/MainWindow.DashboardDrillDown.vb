' Builds the dashboard's donut-chart slices from device and monitor summaries, and routes clicks
' on dashboard cards and metric text to the Devices, Monitor, Tasks, Security Posture and Scan
' workspaces, each with a chosen filter and a status message. Each navigation helper selects the
' rail item first, then adjusts scope, search text or filter combos, then refreshes the affected
' views, and writes StatusText last. The same file shows the monitor workspace and starts or stops
' its auto-refresh timer. It also merges incoming monitor lists into the shared _monitorTargetRows
' collection in place, rebuilds _monitorAlertRows and recomputes the alert acknowledge buttons
' from permissions, toggle state and selection.
Option Strict On
Option Explicit On

Imports System.Data
Imports System.Collections.Concurrent
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Effects
Imports Alverix.Protocol.Admin
Imports Alverix.Common
Imports Alverix.Studio.Api
Imports Alverix.Studio.Api.Commands
Imports System.IO.Compression
Imports Alverix.Studio.Consoles
Imports Alverix.Studio.Consoles.ActualRdp
Imports Alverix.Studio.Models
Imports Alverix.Studio.RemoteAccess
Imports Alverix.Studio.Services
Imports Alverix.Studio.Shell.ViewModels
Imports Alverix.Studio.Settings
Imports Alverix.Studio.State
Imports Microsoft.VisualBasic.CompilerServices

Namespace Shell
Partial Public Class MainWindow

    ''' <summary>
    ''' A null summary is replaced by an empty DTO, so the chart still gets three slices. Each count
    ''' is clamped at zero, and every Percent call uses dashboard.Total rather than the sum of the
    ''' slices, so the percentages only add up to the whole when Total equals Online + Offline +
    ''' Unknown + Stale.
    ''' </summary>
    Private Function BuildEstateHealthDonutSlices(devices As DeviceDashboardSummaryDto) As List(Of Controls.DashboardChartSlice)
        Dim dashboard = If(devices, New DeviceDashboardSummaryDto())
        ' Unknown and stale devices share one slice, and the clamp applies to their sum rather
        ' than to each part. Unknown 3 and Stale 2 give 5, while Unknown -3 and Stale 2 give 0.
        Dim staleOrUnknown = Math.Max(0, dashboard.Unknown + dashboard.Stale)
        Return New List(Of Controls.DashboardChartSlice) From {
            New Controls.DashboardChartSlice() With {
                .Label = "Online",
                .Count = Math.Max(0, dashboard.Online),
                .Percent = Percent(dashboard.Online, dashboard.Total),
                .Category = "Online",
                .SortOrder = 0,
                .Brush = GetDashboardBrush("DeviceStatusOnlineBrush")
            },
            New Controls.DashboardChartSlice() With {
                .Label = "Offline",
                .Count = Math.Max(0, dashboard.Offline),
                .Percent = Percent(dashboard.Offline, dashboard.Total),
                .Category = "Offline",
                .SortOrder = 1,
                .Brush = GetDashboardBrush("MonitorStatusDownBrush")
            },
            New Controls.DashboardChartSlice() With {
                .Label = "Unknown/stale",
                .Count = staleOrUnknown,
                .Percent = Percent(staleOrUnknown, dashboard.Total),
                .Category = "UnknownStale",
                .SortOrder = 2,
                .Brush = GetDashboardBrush("EventSeverityWarningBrush")
            }
        }
    End Function

    ''' <summary>
    ''' Follows the same pattern as the estate donut, with four slices in Up, Warning, Down, Paused
    ''' order and percentages taken against the DTO's own Total.
    ''' </summary>
    Private Function BuildMonitorHealthDonutSlices(monitors As MonitorDashboardSummaryDto) As List(Of Controls.DashboardChartSlice)
        Dim dashboard = If(monitors, New MonitorDashboardSummaryDto())
        Return New List(Of Controls.DashboardChartSlice) From {
            New Controls.DashboardChartSlice() With {
                .Label = "Up",
                .Count = Math.Max(0, dashboard.Up),
                .Percent = Percent(dashboard.Up, dashboard.Total),
                .Category = "Up",
                .SortOrder = 0,
                .Brush = GetDashboardBrush("MonitorStatusUpBrush")
            },
            New Controls.DashboardChartSlice() With {
                .Label = "Warning",
                .Count = Math.Max(0, dashboard.Warning),
                .Percent = Percent(dashboard.Warning, dashboard.Total),
                .Category = "Warning",
                .SortOrder = 1,
                .Brush = GetDashboardBrush("MonitorStatusWarningBrush")
            },
            New Controls.DashboardChartSlice() With {
                .Label = "Down",
                .Count = Math.Max(0, dashboard.Down),
                .Percent = Percent(dashboard.Down, dashboard.Total),
                .Category = "Down",
                .SortOrder = 2,
                .Brush = GetDashboardBrush("MonitorStatusDownBrush")
            },
            New Controls.DashboardChartSlice() With {
                .Label = "Paused",
                .Count = Math.Max(0, dashboard.Paused),
                .Percent = Percent(dashboard.Paused, dashboard.Total),
                .Category = "Paused",
                .SortOrder = 3,
                .Brush = GetDashboardBrush("SecondaryTextBrush")
            }
        }
    End Function

    ''' <summary>
    ''' The two slices carry the fixed categories "Online" and "NotSeen" whatever labels the caller
    ''' passes, so anything keyed on Category sees the same values for every watched chart.
    ''' </summary>
    Private Function BuildWatchedDonutSlices(onlineCount As Integer, notSeenCount As Integer, onlineLabel As String, notSeenLabel As String) As List(Of Controls.DashboardChartSlice)
        ' The total is built from clamped counts, so onlineCount 3 and notSeenCount 1 give 4, and
        ' Percent(3, 4) feeds the first slice. Inputs of -2 and 5 give a total of 5.
        Dim total = Math.Max(0, onlineCount) + Math.Max(0, notSeenCount)
        Return New List(Of Controls.DashboardChartSlice) From {
            New Controls.DashboardChartSlice() With {
                .Label = onlineLabel,
                .Count = Math.Max(0, onlineCount),
                .Percent = Percent(onlineCount, total),
                .Category = "Online",
                .SortOrder = 0,
                .Brush = GetDashboardBrush("DeviceStatusOnlineBrush")
            },
            New Controls.DashboardChartSlice() With {
                .Label = notSeenLabel,
                .Count = Math.Max(0, notSeenCount),
                .Percent = Percent(notSeenCount, total),
                .Category = "NotSeen",
                .SortOrder = 1,
                .Brush = GetDashboardBrush("SecondaryTextBrush")
            }
        }
    End Function

    ''' <summary>
    ''' TryFindResource searches the element's resource scope and the application resources. If the
    ''' key is missing or the resource is not a Brush, the slice falls back to gray instead of
    ''' throwing.
    ''' </summary>
    Private Function GetDashboardBrush(resourceKey As String) As Brush
        Return If(TryCast(TryFindResource(resourceKey), Brush), Brushes.Gray)
    End Function

    ''' <summary>
    ''' Cycles through six themed brushes by index, so index 7 maps to key 1
    ''' (MonitorStatusWarningBrush). Callers must pass a non-negative index, because VB Mod keeps
    ''' the dividend's sign and a negative remainder is not a valid array index.
    ''' </summary>
    Private Function GetDashboardPaletteBrush(index As Integer) As Brush
        Dim keys = {
            "DeviceStatusOnlineBrush",
            "MonitorStatusWarningBrush",
            "MonitorStatusDownBrush",
            "EventSeverityWarningBrush",
            "SecondaryTextBrush",
            "PrimaryTextBrush"
        }
        Return GetDashboardBrush(keys(index Mod keys.Length))
    End Function

    Private Shared Function FormatLocalDashboardTime(value As DateTimeOffset) As String
        ' DateTimeOffset.MinValue serves as the "no timestamp" marker and never reaches
        ' ToLocalTime.
        If value = DateTimeOffset.MinValue Then
            Return "not available"
        End If
        ' Converts to the machine's local zone before formatting, with a 24-hour clock and an
        ' abbreviated month name, for example "05 Mar 2024 14:07:09" style output.
        Return value.ToLocalTime().ToString("dd MMM yyyy HH:mm:ss")
    End Function

    ''' <summary>
    ''' Cursor, underline and tooltip change together, so a metric is styled as a link only when it
    ''' is clickable. A null TextBlock is ignored. The tooltip text is the same for every metric
    ''' this is applied to.
    ''' </summary>
    Private Shared Sub SetDashboardMetricClickVisual(textBlock As TextBlock, isClickable As Boolean)
        If textBlock Is Nothing Then
            Return
        End If

        textBlock.Cursor = If(isClickable, Input.Cursors.Hand, Input.Cursors.Arrow)
        textBlock.TextDecorations = If(isClickable, TextDecorations.Underline, Nothing)
        textBlock.ToolTip = If(isClickable, "Open Devices", Nothing)
    End Sub

    ''' <summary>
    ''' Card-level Click handlers each map one dashboard card onto a navigation helper with a fixed
    ''' status message. Devices, Monitor and Tasks open unfiltered, using their "all" view or filter
    ''' key.
    ''' </summary>
    Private Sub DashboardEstateCard_Click(sender As Object, e As RoutedEventArgs)
        OpenDashboardDevices(SystemViewAllDevices, "Opened Devices from Dashboard.")
    End Sub

    Private Sub DashboardMonitorCard_Click(sender As Object, e As RoutedEventArgs)
        OpenDashboardMonitor(WatchedFilterAll, "Opened Monitor from Dashboard.")
    End Sub

    Private Sub DashboardAlertsCard_Click(sender As Object, e As RoutedEventArgs)
        OpenDashboardMonitorAlerts("Opened Monitor alerts from Dashboard.")
    End Sub

    Private Sub DashboardTasksCard_Click(sender As Object, e As RoutedEventArgs)
        OpenDashboardTasks(WatchedFilterAll, "Opened Tasks from Dashboard.")
    End Sub

    Private Sub DashboardInventoryCard_Click(sender As Object, e As RoutedEventArgs)
        OpenDashboardInventory("Opened Devices from Dashboard inventory.")
    End Sub

    Private Sub DashboardWatchedObjectsCard_Click(sender As Object, e As RoutedEventArgs)
        OpenDashboardDevices(SystemViewWatched, "Opened Watched devices from Dashboard.")
    End Sub

    ''' <summary>
    ''' The Scan card only switches rail item and leaves StatusText untouched.
    ''' </summary>
    Private Sub DashboardScanCard_Click(sender As Object, e As RoutedEventArgs)
        SelectRailItem("Scan")
    End Sub

    Private Sub DashboardSecurityPostureCard_Click(sender As Object, e As RoutedEventArgs)
        OpenDashboardSecurityPosture("Opened Security Posture from Dashboard.")
    End Sub

    Private Sub DashboardSecurityPostureMetric_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        ' MouseLeftButtonUp is a bubbling routed event. Marking it handled stops ancestor elements
        ' from reacting to the same click after this metric has navigated.
        e.Handled = True
        OpenDashboardSecurityPosture("Opened Security Posture from Dashboard. Status-filtered navigation is not available yet.")
    End Sub

    Private Sub DashboardDevicesTotalText_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        e.Handled = True
        OpenDashboardDevices(SystemViewAllDevices, "Opened Devices from total devices.")
    End Sub

    Private Sub DashboardDevicesOnlineText_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        e.Handled = True
        OpenDashboardDevices("Online", "Opened Devices filtered to Online.")
    End Sub

    Private Sub DashboardDevicesOfflineText_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        e.Handled = True
        OpenDashboardDevices("Offline", "Opened Devices filtered to Offline.")
    End Sub

    Private Sub DashboardDevicesUnknownText_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        e.Handled = True
        ' There is no unknown-only device view here, so the click opens the all-devices view and
        ' the status message tells the user that the filter was not applied. The stale and recent
        ' handlers below work the same way.
        OpenDashboardDevices(SystemViewAllDevices, "Opened Devices. Unknown device filter is not available yet.")
    End Sub

    Private Sub DashboardDevicesStaleText_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        e.Handled = True
        OpenDashboardDevices(SystemViewAllDevices, "Opened Devices. Stale device filter is not available yet.")
    End Sub

    Private Sub DashboardDevicesRecentText_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        e.Handled = True
        OpenDashboardDevices(SystemViewAllDevices, "Opened Devices. Recently seen filter is not available yet.")
    End Sub

    Private Sub DashboardMonitorsTotalText_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        e.Handled = True
        OpenDashboardMonitor(WatchedFilterAll, "Opened Monitor from total monitors.")
    End Sub

    Private Sub DashboardMonitorsUpText_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        e.Handled = True
        OpenDashboardMonitor("Up", "Opened Monitor filtered to Up.")
    End Sub

    Private Sub DashboardMonitorsWarningText_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        e.Handled = True
        OpenDashboardMonitor("Warning", "Opened Monitor filtered to Warning.")
    End Sub

    Private Sub DashboardMonitorsDownText_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        e.Handled = True
        OpenDashboardMonitor("Down", "Opened Monitor filtered to Down.")
    End Sub

    Private Sub DashboardMonitorsPausedText_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        e.Handled = True
        OpenDashboardMonitor("Paused", "Opened Monitor filtered to Paused.")
    End Sub

    Private Sub DashboardAlertsActiveText_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        e.Handled = True
        OpenDashboardMonitorAlerts("Opened Monitor alerts from active alerts.")
    End Sub

    Private Sub DashboardAlertsUnackText_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        e.Handled = True
        OpenDashboardMonitorAlerts("Opened Monitor alerts. Unacknowledged alert filter is not available yet.")
    End Sub

    ''' <summary>
    ''' Warning and Down alert counts open the Monitor list filtered by status rather than the
    ''' alerts list, so they reuse the monitor status filter values.
    ''' </summary>
    Private Sub DashboardAlertsWarningText_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        e.Handled = True
        OpenDashboardMonitor("Warning", "Opened Monitor filtered to Warning.")
    End Sub

    Private Sub DashboardAlertsDownText_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        e.Handled = True
        OpenDashboardMonitor("Down", "Opened Monitor filtered to Down.")
    End Sub

    Private Sub DashboardTasksRunningText_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        e.Handled = True
        ' The task metrics use different wording from the task filter. Running maps to "Active",
        ' Pending to "Waiting" and Success to "Completed", and these strings are the text selected
        ' in ActiveTaskFilterBox.
        OpenDashboardTasks("Active", "Opened Tasks filtered to Active.")
    End Sub

    Private Sub DashboardTasksPendingText_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        e.Handled = True
        OpenDashboardTasks("Waiting", "Opened Tasks filtered to Waiting.")
    End Sub

    Private Sub DashboardTasksSuccessText_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        e.Handled = True
        OpenDashboardTasks("Completed", "Opened Tasks filtered to Completed.")
    End Sub

    Private Sub DashboardTasksFailedText_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        e.Handled = True
        OpenDashboardTasks("Failed", "Opened Tasks filtered to Failed.")
    End Sub

    Private Sub DashboardTasksCancelledText_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        e.Handled = True
        OpenDashboardTasks(WatchedFilterAll, "Opened Tasks. Cancelled filter is not available yet.")
    End Sub

    Private Sub DashboardInventoryCoverageText_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        e.Handled = True
        ' Coverage clicks navigate only while the matching coverage flag is set. Otherwise the
        ' click is still consumed but nothing happens and no status message is written.
        If _dashboardHardwareCoverageAvailable Then
            OpenDashboardInventory("Opened Devices from inventory coverage.")
        End If
    End Sub

    Private Sub DashboardInventoryHardwareLabelText_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        e.Handled = True
        If _dashboardHardwareCoverageAvailable Then
            OpenDashboardInventory("Opened Devices from hardware inventory coverage.")
        End If
    End Sub

    Private Sub DashboardInventorySoftwareLabelText_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        e.Handled = True
        If _dashboardSoftwareCoverageAvailable Then
            OpenDashboardInventory("Opened Devices from software inventory coverage.")
        End If
    End Sub

    ''' <summary>
    ''' Unlike the coverage labels, the missing and stale inventory clicks are not gated by a
    ''' coverage flag and always open the all-devices view.
    ''' </summary>
    Private Sub DashboardInventoryHardwareMissingText_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        e.Handled = True
        OpenDashboardInventory("Opened Devices. Missing hardware inventory filter is not available yet.")
    End Sub

    Private Sub DashboardInventorySoftwareMissingText_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        e.Handled = True
        OpenDashboardInventory("Opened Devices. Missing software inventory filter is not available yet.")
    End Sub

    Private Sub DashboardInventoryStaleText_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs)
        e.Handled = True
        OpenDashboardInventory("Opened Devices. Stale inventory filter is not available yet.")
    End Sub

    Private Sub DashboardInsightBucket_Click(sender As Object, e As RoutedEventArgs)
        ' The bucket comes from the clicked element's DataContext, so a sender that is not a
        ' FrameworkElement, or one bound to another type, makes the click do nothing.
        Dim bucket = TryCast(TryCast(sender, FrameworkElement)?.DataContext, DashboardInsightBucketViewModel)
        If bucket Is Nothing Then
            Return
        End If

        ' Searchable buckets put their label into the device search box, for example an
        ' OperatingSystem bucket labelled with an OS name. All other buckets fall back to the
        ' unfiltered device list.
        If CanSearchDashboardInsightBucket(bucket) Then
            OpenDashboardDevicesSearch(bucket.Label, $"Opened Devices searching for {bucket.Label}.")
        Else
            OpenDashboardDevices(SystemViewAllDevices, $"Opened Devices from {bucket.Label}. Exact bucket filtering is not available yet.")
        End If
    End Sub

    ''' <summary>
    ''' The search box is cleared so earlier search text cannot narrow the newly chosen view.
    ''' ScopeList.SelectedItem and _selectedScope are set together so the list selection and the
    ''' field the device filter reads stay in agreement.
    ''' </summary>
    Private Sub OpenDashboardDevices(systemViewKey As String, message As String)
        SelectRailItem("Devices")
        If SearchBox IsNot Nothing Then
            SearchBox.Text = String.Empty
        End If

        ' A blank key falls back to the all-devices view. If FindSystemView returns Nothing, the
        ' current scope is kept but the view is still refreshed and the message still shown.
        Dim targetView = FindSystemView(If(String.IsNullOrWhiteSpace(systemViewKey), SystemViewAllDevices, systemViewKey))
        If targetView IsNot Nothing Then
            ScopeList.SelectedItem = targetView
            _selectedScope = targetView
        End If

        ' The refresh has to come after the scope and search changes so the device filter is
        ' re-evaluated against them. The workspace text and empty state are then updated from the
        ' refreshed view.
        _deviceView.Refresh()
        UpdateDeviceWorkspaceText()
        UpdateDeviceEmptyState()
        StatusText.Text = message
    End Sub

    Private Sub OpenDashboardSecurityPosture(message As String)
        SelectRailItem("Security Posture")
        StatusText.Text = message
    End Sub

    ''' <summary>
    ''' Mirrors OpenDashboardDevices, but always uses the all-devices scope and then fills the
    ''' search box instead of clearing it. A null search text becomes an empty string.
    ''' </summary>
    Private Sub OpenDashboardDevicesSearch(searchText As String, message As String)
        SelectRailItem("Devices")
        Dim targetView = FindSystemView(SystemViewAllDevices)
        If targetView IsNot Nothing Then
            ScopeList.SelectedItem = targetView
            _selectedScope = targetView
        End If

        If SearchBox IsNot Nothing Then
            SearchBox.Text = If(searchText, String.Empty)
        End If

        _deviceView.Refresh()
        UpdateDeviceWorkspaceText()
        UpdateDeviceEmptyState()
        StatusText.Text = message
    End Sub

    ''' <summary>
    ''' Label rules come first: a blank label, or "Unknown" or "Other" in any letter case, is never
    ''' searchable. The category must then be one of the six hardware or OS categories listed. For
    ''' example, Category "CpuModel" with a model name returns True, while Category "CpuModel" with
    ''' label "other" returns False.
    ''' </summary>
    Private Shared Function CanSearchDashboardInsightBucket(bucket As DashboardInsightBucketViewModel) As Boolean
        If bucket Is Nothing OrElse String.IsNullOrWhiteSpace(bucket.Label) Then
            Return False
        End If

        If String.Equals(bucket.Label, "Unknown", StringComparison.OrdinalIgnoreCase) _
           OrElse String.Equals(bucket.Label, "Other", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Select Case bucket.Category
            Case "OperatingSystem", "WindowsVersion", "WindowsBuild", "CpuModel", "DeviceManufacturer", "DeviceModel"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' The check-type and source combos are reset to their "all" entries so only the requested
    ''' status filter narrows the list. A blank status falls back to WatchedFilterAll, and
    ''' RefreshMonitorFilter runs once after all three combos are set.
    ''' </summary>
    Private Sub OpenDashboardMonitor(statusFilter As String, message As String)
        SelectRailItem(MonitorRailName)
        If MonitorSearchBox IsNot Nothing Then
            MonitorSearchBox.Text = String.Empty
        End If

        SetComboBoxSelectedText(MonitorStatusFilterBox, If(String.IsNullOrWhiteSpace(statusFilter), WatchedFilterAll, statusFilter))
        SetComboBoxSelectedText(MonitorCheckTypeFilterBox, "All check types")
        SetComboBoxSelectedText(MonitorSourceFilterBox, "All monitors")
        RefreshMonitorFilter()
        StatusText.Text = message
    End Sub

    ''' <summary>
    ''' Resets every monitor filter to "all" and then checks the alerts toggle, so the alert view is
    ''' reached with no status narrowing left over from an earlier drill-down.
    ''' </summary>
    Private Sub OpenDashboardMonitorAlerts(message As String)
        SelectRailItem(MonitorRailName)
        If MonitorSearchBox IsNot Nothing Then
            MonitorSearchBox.Text = String.Empty
        End If

        SetComboBoxSelectedText(MonitorStatusFilterBox, WatchedFilterAll)
        SetComboBoxSelectedText(MonitorCheckTypeFilterBox, "All check types")
        SetComboBoxSelectedText(MonitorSourceFilterBox, "All monitors")
        RefreshMonitorFilter()
        If MonitorAlertsToggle IsNot Nothing Then
            MonitorAlertsToggle.IsChecked = True
        End If
        StatusText.Text = message
    End Sub

    Private Sub OpenDashboardTasks(filterText As String, message As String)
        SelectRailItem("Tasks")

        ' The device scope is reset to all devices before the task filter is applied. The task
        ' list is then refreshed against the full device set rather than whatever scope was
        ' selected before.
        Dim targetView = FindSystemView(SystemViewAllDevices)
        If targetView IsNot Nothing Then
            ScopeList.SelectedItem = targetView
            _selectedScope = targetView
        End If

        SetComboBoxSelectedText(ActiveTaskFilterBox, If(String.IsNullOrWhiteSpace(filterText), WatchedFilterAll, filterText))
        ' Both task views are refreshed so that the main list and the side pane reflect the new
        ' filter text.
        _activeTaskView.Refresh()
        _activeTaskPaneView.Refresh()
        UpdateTasksWorkspaceText()
        UpdateActiveTasksEmptyState()
        StatusText.Text = message
    End Sub

    ''' <summary>
    ''' Inventory has no dedicated view here, so every inventory drill-down lands on the unfiltered
    ''' device list with its own message.
    ''' </summary>
    Private Sub OpenDashboardInventory(message As String)
        OpenDashboardDevices(SystemViewAllDevices, message)
    End Sub

    Private Sub ShowMonitorWorkspace()
        WorkspaceHeading.Text = "Status Monitor"
        WorkspaceSubheading.Text = "Monitor any device on your network"
        WorkspaceSubheading.Visibility = Visibility.Visible
        ' Only the monitor panel stays visible. Every other workspace panel, including device
        ' search, is collapsed so no earlier workspace shows through.
        DashboardPanel.Visibility = Visibility.Collapsed
        DeviceWorkspacePanel.Visibility = Visibility.Collapsed
        ActiveTasksPanel.Visibility = Visibility.Collapsed
        MonitorWorkspacePanel.Visibility = Visibility.Visible
        ScanWorkspacePanel.Visibility = Visibility.Collapsed
        SettingsPanel.Visibility = Visibility.Collapsed
        PackagesPanel.Visibility = Visibility.Collapsed
        DeploymentsPanel.Visibility = Visibility.Collapsed
        DeviceSearchPanel.Visibility = Visibility.Collapsed
        UpdateMonitorEmptyState()
        StatusText.Text = "Loading monitor targets..."
        ' LoadMonitorAsync is called without Await, so the auto-refresh timer starts right after
        ' the call returns rather than after the load finishes.
        LoadMonitorAsync(False)
        StartMonitorAutoRefresh()
    End Sub

    Private Sub StartMonitorAutoRefresh()
        ' Start is called only when the timer exists and is not already enabled. Showing the
        ' workspace again therefore does not call Start a second time, and a window without a
        ' timer is tolerated.
        If _monitorAutoRefreshTimer IsNot Nothing AndAlso Not _monitorAutoRefreshTimer.IsEnabled Then
            _monitorAutoRefreshTimer.Start()
        End If
    End Sub

    Private Sub StopMonitorAutoRefresh()
        ' Null-tolerant counterpart of StartMonitorAutoRefresh.
        If _monitorAutoRefreshTimer IsNot Nothing Then
            _monitorAutoRefreshTimer.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Merges the incoming list into _monitorTargetRows in place. Existing row objects are updated
    ''' and moved rather than replaced, and only new monitors get new rows. A null list counts as
    ''' empty and removes every row, and null entries are dropped. For rows [A,B,C] and incoming
    ''' [C,A,D], B is removed, C moves to 0, A stays at 1 and D is inserted at 2.
    ''' </summary>
    Private Sub ApplyMonitorList(monitors As IEnumerable(Of MonitorTargetDto))
        Dim monitorDtos = If(monitors, Enumerable.Empty(Of MonitorTargetDto)())
        Dim monitorList = monitorDtos.Where(Function(monitor) monitor IsNot Nothing).ToList()
        Dim incomingMonitorIds = New HashSet(Of Guid)(monitorList.Select(Function(monitor) monitor.MonitorId))
        ' Removal walks backwards so RemoveAt does not shift indexes that are still to be checked.
        For index = _monitorTargetRows.Count - 1 To 0 Step -1
            If Not incomingMonitorIds.Contains(_monitorTargetRows(index).MonitorId) Then
                _monitorTargetRows.RemoveAt(index)
            End If
        Next

        For targetIndex = 0 To monitorList.Count - 1
            Dim monitor = monitorList(targetIndex)
            ' A repeated MonitorId finds the row created or updated earlier in the same pass. That
            ' row is updated from each occurrence in turn, and the list ends with one row for that
            ' id.
            Dim existing = _monitorTargetRows.FirstOrDefault(Function(item) item.MonitorId = monitor.MonitorId)
            If existing Is Nothing Then
                ' The insert index is clamped to the current count, because the collection may
                ' still be shorter than the target position.
                _monitorTargetRows.Insert(Math.Min(targetIndex, _monitorTargetRows.Count), CreateMonitorTarget(monitor))
            Else
                UpdateMonitorTarget(existing, monitor)
                Dim currentIndex = _monitorTargetRows.IndexOf(existing)
                ' The move is skipped when the row is already in place, or when the target index
                ' is past the end of the collection, which keeps Move within range.
                If currentIndex >= 0 AndAlso currentIndex <> targetIndex AndAlso targetIndex < _monitorTargetRows.Count Then
                    _monitorTargetRows.Move(currentIndex, targetIndex)
                End If
            End If
        Next

        ' The view may not be created yet, so its refresh is skipped when it is Nothing.
        _monitorView?.Refresh()
    End Sub

    ''' <summary>
    ''' Alert rows are rebuilt from scratch on every call, newest first by CreatedUtc. DTOs that
    ''' MonitorAlertRow.FromDto turns into Nothing are skipped, and button states are recomputed
    ''' afterwards.
    ''' </summary>
    Private Sub ApplyMonitorAlerts(alerts As IEnumerable(Of MonitorAlertDto))
        _monitorAlertRows.Clear()
        For Each alert In If(alerts, Enumerable.Empty(Of MonitorAlertDto)()).Where(Function(item) item IsNot Nothing).OrderByDescending(Function(item) item.CreatedUtc)
            Dim row = MonitorAlertRow.FromDto(alert)
            If row IsNot Nothing Then
                _monitorAlertRows.Add(row)
            End If
        Next

        UpdateMonitorAlertStates()
    End Sub

    ''' <summary>
    ''' The acknowledge buttons are visible only when the user holds either acknowledge permission
    ''' and the alerts toggle is checked, with an unset toggle treated as unchecked. They are
    ''' enabled only if an admin session is also authenticated. For example, a user with the
    ''' permission but no admin session sees the buttons disabled.
    ''' </summary>
    Private Sub UpdateMonitorAlertStates()
        If MonitorAlertsSummaryText IsNot Nothing Then
            MonitorAlertsSummaryText.Text = $"Alerts: {_monitorAlertRows.Count}"
        End If

        If MonitorAlertsEmptyText IsNot Nothing Then
            MonitorAlertsEmptyText.Visibility = If(_monitorAlertRows.Count = 0, Visibility.Visible, Visibility.Collapsed)
        End If

        Dim hasAdmin = IsAdminAuthenticated()
        Dim canAcknowledge = HasAnyPermission("monitor.acknowledge", "monitor.manage")
        ' Counts only selected items that are MonitorAlertRow, and counts 0 when the grid is
        ' absent, which keeps "acknowledge selected" disabled.
        Dim selectedCount = If(MonitorAlertsGrid Is Nothing, 0, MonitorAlertsGrid.SelectedItems.OfType(Of MonitorAlertRow)().Count())

        If MonitorAlertAcknowledgeSelectedButton IsNot Nothing Then
            MonitorAlertAcknowledgeSelectedButton.Visibility = If(
                canAcknowledge AndAlso MonitorAlertsToggle IsNot Nothing AndAlso MonitorAlertsToggle.IsChecked.GetValueOrDefault(False),
                Visibility.Visible,
                Visibility.Collapsed)
            MonitorAlertAcknowledgeSelectedButton.IsEnabled = hasAdmin AndAlso canAcknowledge AndAlso selectedCount > 0
        End If

        If MonitorAlertAcknowledgeAllButton IsNot Nothing Then
            MonitorAlertAcknowledgeAllButton.Visibility = If(
                canAcknowledge AndAlso MonitorAlertsToggle IsNot Nothing AndAlso MonitorAlertsToggle.IsChecked.GetValueOrDefault(False),
                Visibility.Visible,
                Visibility.Collapsed)
            ' "Acknowledge all" depends on there being any alert rows at all rather than on the
            ' grid selection.
            MonitorAlertAcknowledgeAllButton.IsEnabled = hasAdmin AndAlso canAcknowledge AndAlso _monitorAlertRows.Count > 0
        End If
    End Sub

End Class
End Namespace
