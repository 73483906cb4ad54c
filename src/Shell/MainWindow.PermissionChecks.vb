' Decides which workspace modules, actions and menu items the user may see by combining permission
' strings with the licence compliance state, and rebuilds the navigation rail from that decision.
' Also turns monitor DTOs into display rows and summary cards, and holds the filter predicates for
' the device, scope and task views, which read the selected scope and filter values kept on the
' window. RebuildRailForPermissions asks CanUseModule about each module in a fixed order, then
' restores the earlier selection or falls back to the first item. CreateMonitorTarget builds new
' rows, and UpdateMonitorTarget reuses it to refresh existing rows, so new and refreshed rows are
' formatted the same way.
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Net.Http.Headers
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports Alverix.Protocol.Admin
Imports Alverix.Protocol.Api.Commands
Imports Alverix.Protocol.Client
Imports Alverix.Protocol.Transport
Imports Alverix.Studio.ViewModels
Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls
Imports Alverix.Studio.Models

Namespace Shell
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Moves the inventory panel out of its current host Panel into WorkspaceContentGrid at row 1,
    ''' spanning columns 0 and 1, and leaves it collapsed. Detaching from the old parent must come
    ''' first, because a WPF element can have only one logical parent and adding it while still
    ''' attached throws.
    ''' </summary>
    Private Sub PlaceInventoryPanelInWorkspaceArea()
        If _inventoryPanel Is Nothing OrElse WorkspaceDockGrid Is Nothing Then Return

        Dim parent = TryCast(_inventoryPanel.Parent, Panel)
        If parent IsNot Nothing Then
            parent.Children.Remove(_inventoryPanel)
        End If

        Grid.SetColumn(_inventoryPanel, 0)
        Grid.SetColumnSpan(_inventoryPanel, 2)
        Grid.SetRow(_inventoryPanel, 1)
        Grid.SetRowSpan(_inventoryPanel, 1)
        _inventoryPanel.Visibility = Visibility.Collapsed
        WorkspaceContentGrid.Children.Add(_inventoryPanel)
    End Sub

    ''' <summary>
    ''' Seeds the shell before any server data arrives. The rail comes from current permissions, the
    ''' monitor cards show a default summary, and the scope list gets its system views.
    ''' </summary>
    Private Sub SeedShellData()
        RebuildRailForPermissions()
        SetMonitorSummaryCards(New MonitorSummaryDto())
        AddSystemScopes()
    End Sub

    ''' <summary>
    ''' The previous selection's name is captured before the list is cleared, so the user stays on
    ''' the same module when it is still permitted. Dashboard is added without a permission check.
    ''' The order of the Add calls is the order shown in the rail.
    ''' </summary>
    Private Sub RebuildRailForPermissions()
        Dim selectedName = GetSelectedRailName()
        _railItems.Clear()
        _railItems.Add(New Models.RailItem("Dashboard", "Dashboard"))
        If CanUseModule("Devices") Then _railItems.Add(New Models.RailItem("Devices", "Devices"))
        If CanUseModule("Tasks") Then _railItems.Add(New Models.RailItem("Tasks", "Tasks"))
        If CanUseModule(MonitorRailName) Then _railItems.Add(New Models.RailItem(MonitorRailName, MonitorRailName))
        If CanUseModule("Inventory") Then _railItems.Add(New Models.RailItem("Inventory", "Inventory"))
        ' The Scan item is kept in a field, and the field is reset to Nothing when Scan is not
        ' permitted, so no reference to a removed rail item survives the rebuild.
        If CanUseModule("Scan") Then
            _scanRailItem = New Models.RailItem("Scan", "Scan")
            _railItems.Add(_scanRailItem)
        Else
            _scanRailItem = Nothing
        End If
        If CanUseModule("Security Posture") Then _railItems.Add(New Models.RailItem("Security Posture", "Security"))
        If CanUseModule("Scripts") Then _railItems.Add(New Models.RailItem("Scripts", "Scripts"))
        If CanUseModule("Packages") Then _railItems.Add(New Models.RailItem("Packages", "Packages"))
        If CanUseModule("Deployments") Then _railItems.Add(New Models.RailItem("Deployments", "Deployments"))
        If CanUseModule("Settings") Then _railItems.Add(New Models.RailItem("Settings", "Settings"))

        If RailList IsNot Nothing Then
            RailList.Items.Refresh()
            ' Overflow indicators are updated at Background priority so the check runs after the
            ' refreshed items have been laid out.
            Dispatcher.BeginInvoke(New Action(AddressOf UpdateRailOverflowIndicators), DispatcherPriority.Background)
        End If

        ' Falls back to the first item when nothing was selected or the old module is gone.
        ' Example: Scripts is selected, the scripts permissions are revoked,
        ' SelectRailItem("Scripts") fails, and the first available item is chosen instead.
        If RailList IsNot Nothing AndAlso RailList.ItemsSource IsNot Nothing AndAlso
           (String.IsNullOrWhiteSpace(selectedName) OrElse Not SelectRailItem(selectedName)) Then
            SelectFirstAvailableRailItem()
        End If
    End Sub

    ''' <summary>
    ''' Returns an empty string when the rail is missing or has no selection, which the rebuild
    ''' treats as having no previous selection.
    ''' </summary>
    Private Function GetSelectedRailName() As String
        Dim item = TryCast(RailList?.SelectedItem, Models.RailItem)
        Return If(item IsNot Nothing, item.Name, String.Empty)
    End Function

    ''' <summary>
    ''' Before authentication every module is allowed, so the full rail is shown until permissions
    ''' are known. In restricted licence mode the hidden modules are refused before any permission
    ''' is checked. Most modules accept either a studio.module.* permission or a view permission.
    ''' Scan reuses the Devices permissions, and Deployments accepts the packages module permission.
    ''' Any name not matched below returns False.
    ''' </summary>
    Private Function CanUseModule(moduleName As String) As Boolean
        If Not _permissions.IsAuthenticated Then Return True
        If IsLicenceRestrictedModeActive() AndAlso IsRestrictedModeHiddenModule(moduleName) Then Return False

        If String.Equals(moduleName, "Dashboard", StringComparison.OrdinalIgnoreCase) Then
            Return _permissions.HasPermission("studio.login")
        End If

        If String.Equals(moduleName, "Devices", StringComparison.OrdinalIgnoreCase) Then
            Return _permissions.HasAnyPermission("studio.module.devices", "devices.view")
        End If

        If String.Equals(moduleName, "Tasks", StringComparison.OrdinalIgnoreCase) Then
            Return _permissions.HasAnyPermission("studio.module.tasks", "tasks.view")
        End If

        If String.Equals(moduleName, MonitorRailName, StringComparison.OrdinalIgnoreCase) Then
            Return _permissions.HasAnyPermission("studio.module.monitor", "monitor.view")
        End If

        If String.Equals(moduleName, "Inventory", StringComparison.OrdinalIgnoreCase) Then
            Return _permissions.HasPermission("inventory.view")
        End If

        If String.Equals(moduleName, "Scan", StringComparison.OrdinalIgnoreCase) Then
            Return _permissions.HasAnyPermission("studio.module.devices", "devices.view")
        End If

        If String.Equals(moduleName, "Packages", StringComparison.OrdinalIgnoreCase) Then
            Return _permissions.HasAnyPermission("studio.module.packages", "packages.view")
        End If

        If String.Equals(moduleName, "Security Posture", StringComparison.OrdinalIgnoreCase) Then
            Return _permissions.HasPermission("security.posture.view")
        End If

        If String.Equals(moduleName, "Scripts", StringComparison.OrdinalIgnoreCase) Then
            Return _permissions.HasAnyPermission("studio.module.scripts", "scripts.view")
        End If

        If String.Equals(moduleName, "Deployments", StringComparison.OrdinalIgnoreCase) Then
            Return _permissions.HasAnyPermission("studio.module.packages", "deployments.view")
        End If

        If String.Equals(moduleName, "Settings", StringComparison.OrdinalIgnoreCase) Then
            Return CanViewAnySettingsArea()
        End If

        If String.Equals(moduleName, "Security", StringComparison.OrdinalIgnoreCase) Then
            Return CanViewSettingsArea("SecurityAccess")
        End If

        Return False
    End Function

    ''' <summary>
    ''' Only RestrictedOverLimit hides modules. With no licence summary loaded, restricted mode is
    ''' treated as off.
    ''' </summary>
    Private Function IsLicenceRestrictedModeActive() As Boolean
        Return _latestLicenceSummary IsNot Nothing AndAlso
               String.Equals(_latestLicenceSummary.ComplianceState, "RestrictedOverLimit", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Broader than restricted mode: GraceOverLimit also counts as over the limit, but it does not
    ''' hide modules through CanUseModule.
    ''' </summary>
    Private Function IsLicenceOverLimitActive() As Boolean
        Return _latestLicenceSummary IsNot Nothing AndAlso
               (String.Equals(_latestLicenceSummary.ComplianceState, "GraceOverLimit", StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(_latestLicenceSummary.ComplianceState, "RestrictedOverLimit", StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' These six modules are hidden in restricted mode. Dashboard, Devices, Monitor, Scan and
    ''' Settings stay available.
    ''' </summary>
    Private Shared Function IsRestrictedModeHiddenModule(moduleName As String) As Boolean
        Return String.Equals(moduleName, "Inventory", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(moduleName, "Security Posture", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(moduleName, "Packages", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(moduleName, "Deployments", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(moduleName, "Scripts", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(moduleName, "Tasks", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Unlike CanUseModule, this check requires authentication, so an unauthenticated session gets
    ''' False here instead of True.
    ''' </summary>
    Private Function CanViewSecurityPosture() As Boolean
        Return Not IsLicenceRestrictedModeActive() AndAlso _permissions.IsAuthenticated AndAlso _permissions.HasPermission("security.posture.view")
    End Function

    ''' <summary>
    ''' Restricted licence mode blocks the console whatever permissions the user holds.
    ''' </summary>
    Private Function CanUseConsole() As Boolean
        Return Not IsLicenceRestrictedModeActive() AndAlso _permissions.HasAnyPermission("studio.module.console", "server.console")
    End Function

    ''' <summary>
    ''' Returns False instead of throwing when the permission set has not been assigned. All of the
    ''' action checks below go through this guard.
    ''' </summary>
    Private Function HasAnyPermission(ParamArray permissions() As String) As Boolean
        Return _permissions IsNot Nothing AndAlso _permissions.HasAnyPermission(permissions)
    End Function

    ''' <summary>
    ''' A selection of zero or fewer devices is never actionable. Exactly one device needs
    ''' target.single, and two or more need target.multiple. Example: a user holding only
    ''' target.single gets False when three devices are selected.
    ''' </summary>
    Private Function CanTargetDeviceSelection(selectedCount As Integer) As Boolean
        If selectedCount <= 0 Then Return False
        If selectedCount = 1 Then
            Return HasAnyPermission("target.single")
        End If

        Return HasAnyPermission("target.multiple")
    End Function

    Private Function CanTargetGroup() As Boolean
        Return HasAnyPermission("target.group")
    End Function

    ''' <summary>
    ''' Both the action's own permission and the right to target the current selection are needed.
    ''' Example: the action permission is held and two devices are selected, but target.multiple is
    ''' missing, so the result is False.
    ''' </summary>
    Private Function CanRunDeviceAction(permission As String, selectedCount As Integer) As Boolean
        Return HasAnyPermission(permission) AndAlso CanTargetDeviceSelection(selectedCount)
    End Function

    Private Function CanRunGroupAction(permission As String) As Boolean
        Return HasAnyPermission(permission) AndAlso CanTargetGroup()
    End Function

    ''' <summary>
    ''' The legacy command permission grants command execution on both devices and groups. Script
    ''' execution has no legacy fallback.
    ''' </summary>
    Private Function CanUseRemoteExecuteCommandForDevice() As Boolean
        Return HasAnyPermission(RemoteExecuteCommandDevicePermission, RemoteExecuteLegacyCommandPermission)
    End Function

    Private Function CanUseRemoteExecuteScriptForDevice() As Boolean
        Return HasAnyPermission(RemoteExecuteScriptDevicePermission)
    End Function

    Private Function CanUseRemoteExecuteCommandForGroup() As Boolean
        Return HasAnyPermission(RemoteExecuteCommandGroupPermission, RemoteExecuteLegacyCommandPermission)
    End Function

    Private Function CanUseRemoteExecuteScriptForGroup() As Boolean
        Return HasAnyPermission(RemoteExecuteScriptGroupPermission)
    End Function

    ''' <summary>
    ''' The remote execute entry opens if either commands or scripts are permitted; the selection
    ''' must also be targetable.
    ''' </summary>
    Private Function CanOpenRemoteExecuteForDevice(selectedCount As Integer) As Boolean
        Return (CanUseRemoteExecuteCommandForDevice() OrElse CanUseRemoteExecuteScriptForDevice()) AndAlso
               CanTargetDeviceSelection(selectedCount)
    End Function

    Private Function CanOpenRemoteExecuteForGroup() As Boolean
        Return (CanUseRemoteExecuteCommandForGroup() OrElse CanUseRemoteExecuteScriptForGroup()) AndAlso
               CanTargetGroup()
    End Function

    ''' <summary>
    ''' Any one of these seven permissions allows viewing, so a user holding only deployments.view
    ''' or a package policy permission also passes.
    ''' </summary>
    Private Function CanViewPackages() As Boolean
        Return HasAnyPermission(
            "packages.view",
            "packages.author",
            "packages.publish",
            "packages.delete",
            "package.policy.view",
            "package.policy.check",
            "deployments.view")
    End Function

    Private Function CanAuthorPackages() As Boolean
        Return HasAnyPermission("packages.author")
    End Function

    Private Function CanPublishPackages() As Boolean
        Return HasAnyPermission("packages.publish")
    End Function

    Private Function CanDeletePackages() As Boolean
        Return HasAnyPermission("packages.delete")
    End Function

    Private Function CanApprovePackageVersions() As Boolean
        Return HasAnyPermission("package.version.approve")
    End Function

    Private Function CanRetirePackageVersions() As Boolean
        Return HasAnyPermission("package.version.retire")
    End Function

    Private Function CanBlockPackageVersions() As Boolean
        Return HasAnyPermission("package.version.block")
    End Function

    ''' <summary>
    ''' An item is shown only when it is both visible and enabled. A disabled item is collapsed
    ''' rather than greyed out, even when isVisible is True.
    ''' </summary>
    Private Sub SetMenuItemVisibilityByPermission(menuItem As MenuItem, isVisible As Boolean, isEnabled As Boolean)
        If menuItem Is Nothing Then Return
        menuItem.Visibility = If(isVisible AndAlso isEnabled, Visibility.Visible, Visibility.Collapsed)
        menuItem.IsEnabled = isEnabled
    End Sub

    ''' <summary>
    ''' A null summary is replaced by a default DTO. The collection is cleared first, so repeated
    ''' calls replace the five cards instead of adding more, and the cards always appear in the same
    ''' order.
    ''' </summary>
    Private Sub SetMonitorSummaryCards(summary As MonitorSummaryDto)
        Dim safeSummary = If(summary, New MonitorSummaryDto())

        _monitorSummaryRows.Clear()
        _monitorSummaryRows.Add(New Models.MonitorSummaryCard() With {
            .Label = "Total",
            .Value = safeSummary.Total,
            .Status = "Total"
        })
        _monitorSummaryRows.Add(New Models.MonitorSummaryCard() With {
            .Label = "Up",
            .Value = safeSummary.Up,
            .Status = "Up"
        })
        _monitorSummaryRows.Add(New Models.MonitorSummaryCard() With {
            .Label = "Warning",
            .Value = safeSummary.Warning,
            .Status = "Warning"
        })
        _monitorSummaryRows.Add(New Models.MonitorSummaryCard() With {
            .Label = "Down",
            .Value = safeSummary.Down,
            .Status = "Down"
        })
        _monitorSummaryRows.Add(New Models.MonitorSummaryCard() With {
            .Label = "Paused",
            .Value = safeSummary.Paused,
            .Status = "Paused"
        })
    End Sub

    ''' <summary>
    ''' Accepts a null DTO and falls back to fixed defaults: the dashboard refresh interval, a 1000
    ''' ms timeout and down after 3 failures. The port is appended only for TCP checks that have
    ''' one. Example: host "db01", port 5432, type TCP gives "db01:5432", while a non-TCP check with
    ''' the same port shows just "db01". Trend fields start empty with a placeholder.
    ''' </summary>
    Private Shared Function CreateMonitorTarget(dto As MonitorTargetDto) As MonitorTargetRow
        Dim status = NormalizeMonitorStatus(If(dto?.CurrentStatus, String.Empty), If(dto?.IsEnabled, False))
        Dim targetHost = If(dto?.TargetHost, String.Empty)
        Dim targetText = targetHost
        If dto?.Port.HasValue = True AndAlso String.Equals(dto.CheckType, "TCP", StringComparison.OrdinalIgnoreCase) Then
            targetText = $"{targetHost}:{dto.Port.Value}"
        End If

        Return New MonitorTargetRow() With {
            .MonitorId = If(dto Is Nothing, Guid.Empty, dto.MonitorId),
            .Name = If(dto?.Name, String.Empty),
            .TargetHost = targetHost,
            .Target = targetText,
            .CheckType = If(dto?.CheckType, String.Empty),
            .Port = dto?.Port,
            .IntervalSeconds = If(dto Is Nothing, DashboardAutoRefreshIntervalSeconds, dto.IntervalSeconds),
            .TimeoutMilliseconds = If(dto Is Nothing, 1000, dto.TimeoutMilliseconds),
            .WarningThresholdMs = dto?.WarningThresholdMs,
            .DownAfterFailures = If(dto Is Nothing, 3, dto.DownAfterFailures),
            .IsEnabled = dto IsNot Nothing AndAlso dto.IsEnabled,
            .LinkedDeviceId = dto?.LinkedDeviceId,
            .Status = status,
            .ResponseTimeMs = dto?.LastResponseTimeMs,
            .ResponseTime = FormatMonitorResponseTime(dto?.LastResponseTimeMs),
            .LastCheckedUtc = dto?.LastCheckedUtc,
            .LastChecked = FormatMonitorTimestamp(dto?.LastCheckedUtc),
            .AvailabilityPercent = dto?.AvailabilityPercent,
            .Availability = FormatMonitorAvailability(dto?.AvailabilityPercent),
            .LastIssue = If(String.IsNullOrWhiteSpace(dto?.LastFailureReason), "-", dto.LastFailureReason),
            .TrendPoints = New PointCollection(),
            .HasTrendData = False,
            .TrendPlaceholderText = "No data yet"
        }
    End Function

    ''' <summary>
    ''' Does nothing if either argument is null. Otherwise it copies every field from a freshly
    ''' built row except the trend fields, so trend data already on the row is kept, and the row
    ''' stays the same instance in whatever collection holds it.
    ''' </summary>
    Private Shared Sub UpdateMonitorTarget(row As MonitorTargetRow, dto As MonitorTargetDto)
        If row Is Nothing OrElse dto Is Nothing Then Return

        Dim replacement = CreateMonitorTarget(dto)
        row.MonitorId = replacement.MonitorId
        row.Name = replacement.Name
        row.TargetHost = replacement.TargetHost
        row.Target = replacement.Target
        row.CheckType = replacement.CheckType
        row.Port = replacement.Port
        row.IntervalSeconds = replacement.IntervalSeconds
        row.TimeoutMilliseconds = replacement.TimeoutMilliseconds
        row.WarningThresholdMs = replacement.WarningThresholdMs
        row.DownAfterFailures = replacement.DownAfterFailures
        row.IsEnabled = replacement.IsEnabled
        row.LinkedDeviceId = replacement.LinkedDeviceId
        row.Status = replacement.Status
        row.ResponseTimeMs = replacement.ResponseTimeMs
        row.ResponseTime = replacement.ResponseTime
        row.LastCheckedUtc = replacement.LastCheckedUtc
        row.LastChecked = replacement.LastChecked
        row.AvailabilityPercent = replacement.AvailabilityPercent
        row.Availability = replacement.Availability
        row.LastIssue = replacement.LastIssue
    End Sub

    ''' <summary>
    ''' A disabled monitor is always "Paused", whatever status the server reports. Otherwise the
    ''' status is matched after trimming, ignoring case. Example: " down " becomes "Down", while
    ''' "degraded" or an empty string becomes "Unknown".
    ''' </summary>
    Private Shared Function NormalizeMonitorStatus(status As String, isEnabled As Boolean) As String
        If Not isEnabled Then Return "Paused"

        Select Case If(status, String.Empty).Trim().ToUpperInvariant()
            Case "UP"
                Return "Up"
            Case "WARNING"
                Return "Warning"
            Case "DOWN"
                Return "Down"
            Case "PAUSED"
                Return "Paused"
            Case Else
                Return "Unknown"
        End Select
    End Function

    Private Shared Function FormatMonitorResponseTime(responseTimeMs As Integer?) As String
        If Not responseTimeMs.HasValue Then Return "-"
        Return $"{responseTimeMs.Value} ms"
    End Function

    ''' <summary>
    ''' Converts to local time and reports the age in coarse buckets, truncating down. Example: 75
    ''' seconds ago gives "1 min ago", 3.5 hours gives "3 hr ago", and 30 hours gives the local date
    ''' and time. A timestamp in the future has a negative age and shows "Just now".
    ''' </summary>
    Private Shared Function FormatMonitorTimestamp(value As DateTimeOffset?) As String
        If Not value.HasValue Then Return "Never"

        Dim localValue = value.Value.ToLocalTime()
        Dim age = DateTimeOffset.Now - localValue
        If age.TotalSeconds < 60 Then Return "Just now"
        If age.TotalMinutes < 60 Then Return $"{CInt(Math.Floor(age.TotalMinutes))} min ago"
        If age.TotalHours < 24 Then Return $"{CInt(Math.Floor(age.TotalHours))} hr ago"
        Return localValue.ToString("yyyy-MM-dd HH:mm")
    End Function

    ''' <summary>
    ''' The format keeps at most two decimals and drops trailing zeros. Example: 99.5 gives "99.5%",
    ''' 100 gives "100%", and 99.987 gives "99.99%".
    ''' </summary>
    Private Shared Function FormatMonitorAvailability(value As Double?) As String
        If Not value.HasValue Then Return "-"
        Return $"{value.Value:0.##}%"
    End Function

    ''' <summary>
    ''' The order of checks matters. Text search applies first, and a section header scope shows
    ''' nothing. The pending-approval view shows pending devices before the approval check can
    ''' exclude them. Watched user objects appear only in the Watched view. Unapproved devices are
    ''' dropped from every remaining view, and no scope or All Devices shows every approved device.
    ''' </summary>
    Private Function FilterDevice(item As Object) As Boolean
        Dim device = TryCast(item, Models.StudioDevice)
        If device Is Nothing Then Return False

        Dim searchText = SearchBox.Text.Trim()
        If searchText.Length > 0 AndAlso Not device.MatchesText(searchText) Then
            Return False
        End If

        If _selectedScope IsNot Nothing AndAlso _selectedScope.IsSectionHeader Then
            Return False
        End If

        If _selectedScope IsNot Nothing AndAlso _selectedScope.IsSystemView AndAlso
           String.Equals(_selectedScope.SystemViewKey, SystemViewPendingApproval, StringComparison.OrdinalIgnoreCase) Then
            Return IsPendingApprovalDevice(device)
        End If

        If device.IsWatchedUserObject Then
            Return _selectedScope IsNot Nothing AndAlso
                   _selectedScope.IsSystemView AndAlso
                   String.Equals(_selectedScope.SystemViewKey, SystemViewWatched, StringComparison.OrdinalIgnoreCase) AndAlso
                   WatchedObjectMatchesFilter(device)
        End If

        If Not device.IsApproved Then Return False
        If _selectedScope Is Nothing OrElse (_selectedScope.IsSystemView AndAlso
            String.Equals(_selectedScope.SystemViewKey, SystemViewAllDevices, StringComparison.OrdinalIgnoreCase)) Then Return True

        If _selectedScope.IsSystemView Then
            ' An unrecognised system view key shows all approved devices. Ungrouped excludes
            ' watched devices even when they have no groups.
            Select Case _selectedScope.SystemViewKey
                Case "Online"
                    Return IsOnlineState(device.Status)
                Case "Offline"
                    Return IsOfflineState(device.Status)
                Case SystemViewUngrouped
                    Return (device.GroupNames Is Nothing OrElse device.GroupNames.Count = 0) AndAlso Not device.IsWatched
                Case SystemViewWatched
                    Return (device.IsWatched OrElse device.IsWatchedUserMatch) AndAlso WatchedObjectMatchesFilter(device)
                Case Else
                    Return True
            End Select
        End If

        ' Only direct group membership counts, so devices in nested groups do not appear under the
        ' parent group.
        If _selectedScope.IsGroup Then
            Return device.DirectGroupIds IsNot Nothing AndAlso device.DirectGroupIds.Contains(_selectedScope.GroupId)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Only "Offline" and the all-filter are matched explicitly. Any other filter value, including
    ''' an unset one, shows online devices.
    ''' </summary>
    Private Function WatchedObjectMatchesFilter(device As Models.StudioDevice) As Boolean
        If device Is Nothing Then Return False

        Select Case _watchedObjectsFilter
            Case "Offline"
                Return IsOfflineState(device.Status)
            Case WatchedFilterAll
                Return True
            Case Else
                Return IsOnlineState(device.Status)
        End Select
    End Function

    ''' <summary>
    ''' While the Tasks rail is selected, the Pending Approval and Ungrouped system views are hidden
    ''' from the scope list. Group scopes and all other views always pass.
    ''' </summary>
    Private Function FilterScopeItem(item As Object) As Boolean
        Dim scope = TryCast(item, Models.ScopeItem)
        If scope Is Nothing Then Return False
        If Not IsTasksRailSelected() OrElse Not scope.IsSystemView Then Return True

        Return Not String.Equals(scope.SystemViewKey, SystemViewPendingApproval, StringComparison.OrdinalIgnoreCase) AndAlso
               Not String.Equals(scope.SystemViewKey, SystemViewUngrouped, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The scope is checked before the status filter. "Active" excludes waiting tasks even when
    ''' they also report as active. An unrecognised filter text shows every task in scope.
    ''' </summary>
    Private Function FilterActiveTask(item As Object) As Boolean
        Dim task = TryCast(item, Models.ActiveTaskRow)
        If task Is Nothing Then Return False
        If Not TaskMatchesSelectedScope(task) Then Return False

        Select Case GetActiveTaskFilterText()
            Case "Active"
                Return task.IsActive AndAlso Not task.IsWaiting
            Case "Waiting"
                Return task.IsWaiting
            Case "Failed"
                Return task.IsFailed
            Case "Completed"
                Return task.IsCompleted
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Outside the Tasks rail every task passes. Inside it, a task whose device cannot be found is
    ''' hidden unless the All Devices view is selected.
    ''' </summary>
    Private Function TaskMatchesSelectedScope(task As Models.ActiveTaskRow) As Boolean
        If task Is Nothing Then Return False
        If Not IsTasksRailSelected() Then Return True

        Dim scopeItem = _selectedScope
        If scopeItem Is Nothing OrElse scopeItem.IsSectionHeader Then Return False
        If scopeItem.IsSystemView AndAlso String.Equals(scopeItem.SystemViewKey, SystemViewAllDevices, StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        Dim device = FindDeviceForTask(task)
        If device Is Nothing Then Return False

        Return DeviceMatchesScope(device, scopeItem)
    End Function

    ''' <summary>
    ''' Looks up the device by id first, then falls back to a case-insensitive match on device name
    ''' when the id is empty or unknown. If several devices share that name, the first one in
    ''' _devices is returned.
    ''' </summary>
    Private Function FindDeviceForTask(task As Models.ActiveTaskRow) As Models.StudioDevice
        If task Is Nothing Then Return Nothing

        If task.TargetDeviceId <> Guid.Empty Then
            Dim device = _devices.FirstOrDefault(Function(item) item.DeviceId = task.TargetDeviceId)
            If device IsNot Nothing Then Return device
        End If

        If String.IsNullOrWhiteSpace(task.Target) Then Return Nothing
        Return _devices.FirstOrDefault(Function(item) _
            String.Equals(item.DeviceName, task.Target, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Running, waiting and failed tasks always stay in the pane. Completed tasks, and tasks whose
    ''' status contains "cancel", stay only until the retention period after their terminal time has
    ''' passed. A finished task with no terminal time is removed at once, and any other state is
    ''' hidden.
    ''' </summary>
    Private Function FilterActiveTaskPane(item As Object) As Boolean
        Dim task = TryCast(item, Models.ActiveTaskRow)
        If task Is Nothing Then Return False

        If task.IsActive OrElse task.IsWaiting OrElse task.IsFailed Then
            Return True
        End If

        If Not task.IsCompleted AndAlso task.Status.IndexOf("cancel", StringComparison.OrdinalIgnoreCase) < 0 Then
            Return False
        End If

        Dim terminalTime = GetActiveTaskTerminalTime(task)
        Return terminalTime.HasValue AndAlso DateTimeOffset.UtcNow - terminalTime.Value <= ActiveTasksPaneTerminalRetention
    End Function

End Class
End Namespace
