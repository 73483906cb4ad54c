' Builds and maintains the device pane's scope list and turns server responses into grid rows. A
' group-list response is filtered to custom groups, and the list is rebuilt as fixed system views
' followed by a depth-first tree of custom groups, hiding children of collapsed groups. The
' previous selection is then matched back into the new list, with All Devices as the fallback.
' Startup selection is restored from saved settings, and the Clear*Rows methods reset each
' module's collections and labels when server data is no longer available. Device and watched-user
' DTOs are normalised into StudioDevice rows, with null text mapped to empty strings and lists
' trimmed and de-duplicated.
Imports System.ComponentModel
Imports System.Data
Imports System.Runtime.CompilerServices
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin
Imports Alverix.Protocol.Security
Imports Alverix.Studio.Dialogs
Imports Alverix.Studio.Docking
Imports Alverix.Studio.Dynamics
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services
Imports Alverix.Studio.Views

Namespace Shell
Partial Public Class MainWindow
    Inherits Window


    ''' <summary>
    ''' Returns True only when the preferred scope was a group that no longer appears in the rebuilt
    ''' list, so the caller can react to that group being lost.
    ''' </summary>
    Private Function ApplyGroupList(result As GroupListResponseDto, preferredScope As ScopeItem) As Boolean
        _watchedScopeDisplayName = GetWatchedScopeDisplayName(result)
        _customGroupSummaries.Clear()
        ' Keeps only groups that are non-null, not system-owned, have a non-empty id and a
        ' non-blank name; a null response yields an empty list and leaves only the system scopes.
        _customGroupSummaries.AddRange(If(result?.Groups, New List(Of GroupSummaryDto)()).
            Where(Function(group) group IsNot Nothing AndAlso Not group.IsSystemOwned AndAlso group.GroupId <> Guid.Empty AndAlso Not String.IsNullOrWhiteSpace(group.Name)).
            ToList())
        Dim validGroupIds = New HashSet(Of Guid)(_customGroupSummaries.Select(Function(group) group.GroupId))
        ' Drops collapse state for groups that were removed, so the set of collapsed ids only
        ' holds ids of current groups.
        _collapsedGroupIds.RemoveWhere(Function(groupId) Not validGroupIds.Contains(groupId))
        Return RebuildScopeList(preferredScope)
    End Function

    ''' <summary>
    ''' Custom groups are read from _customGroupSummaries, so ApplyGroupList must have filled it
    ''' before this runs.
    ''' </summary>
    Private Function RebuildScopeList(preferredScope As ScopeItem) As Boolean
        Dim shouldActivateGroup As Boolean = False

        _scopes.Clear()
        AddSystemScopes()
        ' Root groups are those whose parent id is null or Guid.Empty, because SameNullableGroupId
        ' treats both the same way.
        AddCustomGroupScopes(_customGroupSummaries, Nothing, 0)

        Dim scopeToSelect = FindMatchingScope(preferredScope)
        If scopeToSelect Is Nothing Then
            scopeToSelect = FindSystemView(SystemViewAllDevices)
            ' A preferred group can be missing because it was deleted or because a collapsed
            ' ancestor hides it; either case reports True.
            shouldActivateGroup = preferredScope IsNot Nothing AndAlso preferredScope.IsGroup
        End If

        ScopeList.SelectedItem = scopeToSelect
        _selectedScope = scopeToSelect
        ' The device and task views are refreshed after _selectedScope changes, so their filters
        ' see the new scope.
        _deviceView.Refresh()
        _activeTaskView.Refresh()
        UpdateDeviceEmptyState()
        Return shouldActivateGroup
    End Function

    ''' <summary>
    ''' A null scope maps to All Devices, while a non-group, non-system item such as a section
    ''' header maps to Nothing.
    ''' </summary>
    Private Function FindMatchingScope(scope As ScopeItem) As ScopeItem
        If scope Is Nothing Then Return FindSystemView(SystemViewAllDevices)
        If scope.IsGroup Then
            ' Prefers an entry with the same id and the same full path (case-insensitive), then
            ' falls back to any entry with the same id. Without the path, a saved group still
            ' resolves by id alone.
            Return If(_scopes.FirstOrDefault(Function(item) item.IsGroup AndAlso item.GroupId = scope.GroupId AndAlso String.Equals(item.FullPath, scope.FullPath, StringComparison.OrdinalIgnoreCase)),
                      _scopes.FirstOrDefault(Function(item) item.IsGroup AndAlso item.GroupId = scope.GroupId))
        End If

        If scope.IsSystemView Then
            Return FindSystemView(scope.SystemViewKey)
        End If

        Return Nothing
    End Function

    Private Function FindSystemView(systemViewKey As String) As ScopeItem
        Return _scopes.FirstOrDefault(Function(item) item.IsSystemView AndAlso String.Equals(item.SystemViewKey, systemViewKey, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Recurses depth-first, so each group is followed directly by its visible descendants. Level
    ''' gives the indent depth: 0 for roots, 1 for their children, and so on.
    ''' </summary>
    Private Sub AddCustomGroupScopes(groups As List(Of GroupSummaryDto), parentGroupId As Guid?, level As Integer)
        ' Siblings are ordered by name, ignoring case, with GroupId breaking ties so that equal
        ' names keep a stable order between rebuilds.
        For Each group In groups.
            Where(Function(item) SameNullableGroupId(item.ParentGroupId, parentGroupId)).
            OrderBy(Function(item) item.Name, StringComparer.OrdinalIgnoreCase).
            ThenBy(Function(item) item.GroupId).
            ToList()

            ' This checks all groups, not only the visible ones, so a collapsed group still
            ' reports children and can show its expander.
            Dim hasChildren = groups.Any(Function(item) item.ParentGroupId = group.GroupId)
            Dim expanded = Not _collapsedGroupIds.Contains(group.GroupId)
            ' When FullPath is blank, the group's own name is used, so FindMatchingScope still has
            ' a path to compare.
            _scopes.Add(ScopeItem.CreateGroup(group.Name, group.GroupId, group.ParentGroupId, If(String.IsNullOrWhiteSpace(group.FullPath), group.Name, group.FullPath), level, hasChildren, expanded))
            ' Children of a collapsed group are skipped entirely, not just hidden, so they are
            ' absent from _scopes and cannot be matched or selected.
            If expanded Then
                AddCustomGroupScopes(groups, group.GroupId, level + 1)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Compares two nullable ids with Nothing treated as Guid.Empty. For example, Nothing and
    ''' Guid.Empty count as equal, which makes both mean "no parent".
    ''' </summary>
    Private Shared Function SameNullableGroupId(left As Guid?, right As Guid?) As Boolean
        Dim leftValue = If(left.HasValue, left.Value, Guid.Empty)
        Dim rightValue = If(right.HasValue, right.Value, Guid.Empty)
        Return leftValue = rightValue
    End Function

    Private Sub SelectDefaultGroupsPaneItem()
        Dim scopeToSelect = FindSystemView(SystemViewAllDevices)
        If scopeToSelect Is Nothing Then
            ' This is used only when All Devices is absent, in which case the first selectable
            ' entry is chosen.
            scopeToSelect = _scopes.FirstOrDefault(Function(item) item.IsSelectable)
        End If

        ScopeList.SelectedItem = scopeToSelect
        _selectedScope = scopeToSelect
    End Sub

    ''' <summary>
    ''' Saved scopes are restored only when the app starts in the Devices module; any other module
    ''' gets the default selection.
    ''' </summary>
    Private Sub SelectInitialGroupsPaneItem(settings As StudioSettings, startupModuleName As String)
        _pendingStartupDeviceScope = Nothing
        If Not String.Equals(startupModuleName, "Devices", StringComparison.OrdinalIgnoreCase) Then
            SelectDefaultGroupsPaneItem()
            Return
        End If

        Dim savedScope = CreateSavedDeviceScope(settings)
        If savedScope Is Nothing Then
            SelectDefaultGroupsPaneItem()
            Return
        End If

        If savedScope.IsSystemView Then
            Dim scopeToSelect = FindSystemView(savedScope.SystemViewKey)
            If scopeToSelect IsNot Nothing Then
                ScopeList.SelectedItem = scopeToSelect
                _selectedScope = scopeToSelect
                Return
            End If

            SelectDefaultGroupsPaneItem()
            Return
        End If

        ' A saved group is not selected in ScopeList here. It is kept in
        ' _pendingStartupDeviceScope, and _selectedScope is set to it so device filtering already
        ' uses that group.
        _pendingStartupDeviceScope = savedScope
        _selectedScope = savedScope
    End Sub

    ''' <summary>
    ''' Returns Nothing when settings are missing or a saved group has no usable id. Any scope kind
    ''' other than "Group" is read as a system view.
    ''' </summary>
    Private Shared Function CreateSavedDeviceScope(settings As StudioSettings) As ScopeItem
        If settings Is Nothing Then Return Nothing

        If String.Equals(settings.LastDeviceScopeKind, "Group", StringComparison.OrdinalIgnoreCase) Then
            If settings.LastDeviceGroupId.HasValue AndAlso settings.LastDeviceGroupId.Value <> Guid.Empty Then
                Return ScopeItem.CreateGroup(settings.LastDeviceGroupName, settings.LastDeviceGroupId.Value)
            End If

            Return Nothing
        End If

        ' A null or blank key becomes All Devices. An unknown key is kept, but it is labelled "All
        ' Devices" and later fails FindSystemView, so the default is selected.
        Dim savedScopeKey = If(settings.LastDeviceScopeSystemViewKey, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(savedScopeKey) Then
            savedScopeKey = SystemViewAllDevices
        End If

        Return ScopeItem.CreateSystemView(GetSystemViewDisplayName(savedScopeKey), savedScopeKey)
    End Function

    ''' <summary>
    ''' Mirrors the labels used in AddSystemScopes. Watched returns the bare key, without the member
    ''' count that a loaded group list would add.
    ''' </summary>
    Private Shared Function GetSystemViewDisplayName(systemViewKey As String) As String
        If String.Equals(systemViewKey, "Online", StringComparison.OrdinalIgnoreCase) Then Return "Online"
        If String.Equals(systemViewKey, "Offline", StringComparison.OrdinalIgnoreCase) Then Return "Offline"
        If String.Equals(systemViewKey, SystemViewWatched, StringComparison.OrdinalIgnoreCase) Then Return SystemViewWatched
        If String.Equals(systemViewKey, SystemViewPendingApproval, StringComparison.OrdinalIgnoreCase) Then Return "Pending Approval"
        If String.Equals(systemViewKey, SystemViewUngrouped, StringComparison.OrdinalIgnoreCase) Then Return SystemViewUngrouped

        Return "All Devices"
    End Function

    Private Sub ClearServerDeviceRows()
        ' Guarded by the loaded flag, so repeated calls after the first do nothing until devices
        ' load again.
        If Not _devicesLoadedFromServer Then Return

        _devicesLoadedFromServer = False
        _devices.Clear()
        _deviceView.Refresh()
        UpdateDeviceEmptyState()

        If IsDeviceRailSelected() Then
            UpdateDeviceWorkspaceText()
        End If
    End Sub

    Private Sub ClearActiveTaskRows()
        If Not _activeTasksLoadedFromServer Then Return

        _activeTasksLoadedFromServer = False
        ' Iterates backwards so RemoveAt does not shift items that are still to be checked. Tasks
        ' for which IsStudioLocalTask is true survive the clear.
        For index = _activeTasks.Count - 1 To 0 Step -1
            If Not IsStudioLocalTask(_activeTasks(index)) Then _activeTasks.RemoveAt(index)
        Next

        _activeTaskView.Refresh()
        _activeTaskPaneView.Refresh()
        UpdateActiveTasksEmptyState()
        UpdateActiveTasksContextMenuStates(Nothing)
        UpdateActiveTasksRefreshCadence()

        If IsTasksRailSelected() Then
            UpdateTasksWorkspaceText()
        End If
    End Sub

    Private Sub ClearNotificationRows()
        _notifications.Clear()
        UpdateNotificationsEmptyState()
    End Sub

    Private Sub ClearPackageRows()
        _packagesLoadedFromServer = False
        _packageSummaries.Clear()
        ' The package controls are null-checked because they may not exist yet when this runs.
        If PackageList IsNot Nothing Then PackageList.SelectedItem = Nothing
        RefreshPackageDrafts()
        RebuildPackageRows(String.Empty, String.Empty)
        If PackageListSummaryText IsNot Nothing Then PackageListSummaryText.Text = "Unavailable"
        If PackageStatusText IsNot Nothing Then PackageStatusText.Text = "Connect to Alverix Server to browse packages."
        If PackageDetailsHeading IsNot Nothing Then ClearPackageDetails("Package metadata", "Connect to Alverix Server to view package metadata.")
        UpdatePackageListEmptyState()
    End Sub

    Private Sub ClearMonitorRows()
        _monitorLoadedFromServer = False
        _monitorTargetRows.Clear()
        _monitorAlertRows.Clear()
        ' An empty summary DTO resets the summary cards to their default values instead of leaving
        ' stale figures.
        SetMonitorSummaryCards(New MonitorSummaryDto())
        If MonitorTargetsGrid IsNot Nothing Then MonitorTargetsGrid.SelectedItem = Nothing
        UpdateMonitorEmptyState()
        UpdateMonitorActionStates()
        UpdateMonitorAlertStates()
    End Sub

    Private Sub ResetScopePane()
        ' The selection is captured before _scopes is cleared, because clearing may change
        ' ScopeList's selection through data binding.
        Dim selectedScopeForRefresh = _selectedScope
        _scopes.Clear()
        ' The count suffix is dropped because no group-list data is available after a reset.
        _watchedScopeDisplayName = SystemViewWatched
        AddSystemScopes()
        ' Only system scopes are rebuilt here, so a previously selected custom group finds no
        ' match and falls back to All Devices. _customGroupSummaries itself is left untouched.
        Dim scopeToSelect = If(FindMatchingScope(selectedScopeForRefresh), FindSystemView(SystemViewAllDevices))
        ScopeList.SelectedItem = scopeToSelect
        _selectedScope = scopeToSelect
        _deviceView.Refresh()
        _activeTaskView.Refresh()

        If IsDeviceRailSelected() Then
            UpdateDeviceWorkspaceText()
        ElseIf IsTasksRailSelected() Then
            UpdateTasksWorkspaceText()
        End If

        UpdateStatus()
    End Sub

    ''' <summary>
    ''' The order here is the order shown in the pane, with section headers bracketing the system
    ''' views. _watchedScopeDisplayName must be set before this call.
    ''' </summary>
    Private Sub AddSystemScopes()
        _scopes.Add(ScopeItem.CreateSectionHeader("System Groups"))
        _scopes.Add(ScopeItem.CreateSystemView("All Devices", SystemViewAllDevices))
        _scopes.Add(ScopeItem.CreateSystemView("Online", "Online"))
        _scopes.Add(ScopeItem.CreateSystemView("Offline", "Offline"))
        _scopes.Add(ScopeItem.CreateSystemView(_watchedScopeDisplayName, SystemViewWatched))
        _scopes.Add(ScopeItem.CreateSystemView("Pending Approval", SystemViewPendingApproval))
        _scopes.Add(ScopeItem.CreateSystemView(SystemViewUngrouped, SystemViewUngrouped))
        _scopes.Add(ScopeItem.CreateSectionHeader("Custom Groups"))
    End Sub

    ''' <summary>
    ''' Looks for the system-owned group whose SystemViewKey is Watched. Negative counts are
    ''' clamped: MemberCount 3 gives "Watched (3)", and -1 gives "Watched (0)".
    ''' </summary>
    Private Shared Function GetWatchedScopeDisplayName(result As GroupListResponseDto) As String
        Dim watchedGroup = If(result?.Groups, New List(Of GroupSummaryDto)()).
            FirstOrDefault(Function(group) group IsNot Nothing AndAlso group.IsSystemOwned AndAlso String.Equals(group.SystemViewKey, SystemViewWatched, StringComparison.OrdinalIgnoreCase))
        If watchedGroup Is Nothing Then Return SystemViewWatched
        Return $"Watched ({Math.Max(0, watchedGroup.MemberCount)})"
    End Function

    Private Shared Function CreateGridDevice(device As DeviceSummaryDto) As StudioDevice
        ' Prefers the user's display name and falls back to the raw CurrentUser value.
        Dim loggedInUser = If(Not String.IsNullOrWhiteSpace(device.CurrentUserDisplayName), device.CurrentUserDisplayName, device.CurrentUser)
        ' Blank names are dropped, the rest trimmed, de-duplicated ignoring case (the first
        ' spelling wins) and sorted. For example, [" HR", "hr", "", "Sales"] becomes ["HR",
        ' "Sales"].
        Dim groupNames = (If(device.DirectGroups, New List(Of String)()).
            Where(Function(groupName) Not String.IsNullOrWhiteSpace(groupName)).
            Select(Function(groupName) groupName.Trim()).
            Distinct(StringComparer.OrdinalIgnoreCase).
            OrderBy(Function(groupName) groupName, StringComparer.OrdinalIgnoreCase)).ToList()
        Dim directGroupIds = (If(device.DirectGroupIds, New List(Of Guid)()).
            Where(Function(groupId) groupId <> Guid.Empty).
            Distinct().
            ToList())
        ' Uses EffectiveGroupIds when present, otherwise GroupIds, otherwise an empty list;
        ' Guid.Empty entries are removed in every case.
        Dim effectiveGroupIds = (If(device.EffectiveGroupIds, If(device.GroupIds, New List(Of Guid)())).
            Where(Function(groupId) groupId <> Guid.Empty).
            Distinct().
            ToList())
        Dim macAddresses = (If(device.MacAddresses, New List(Of String)()).
            Where(Function(macAddress) Not String.IsNullOrWhiteSpace(macAddress)).
            Select(Function(macAddress) macAddress.Trim()).
            Distinct(StringComparer.OrdinalIgnoreCase).
            OrderBy(Function(macAddress) macAddress, StringComparer.OrdinalIgnoreCase)).ToList()
        ' Null strings become empty strings so grid bindings and sorting never see Nothing.
        ' GroupNames and DirectGroupNames both hold the direct group names.
        Return New StudioDevice With {
            .DeviceId = device.DeviceId,
            .DeviceType = If(device.DeviceType, String.Empty),
            .DeviceName = If(device.MachineName, String.Empty),
            .OperatingSystem = If(device.OperatingSystem, String.Empty),
            .OperatingSystemDisplayName = If(Not String.IsNullOrWhiteSpace(device.OperatingSystemDisplayName), device.OperatingSystemDisplayName, If(device.OperatingSystem, String.Empty)),
            .ApprovalStatus = If(device.ApprovalStatus, String.Empty),
            .Status = GetStudioDeviceStatus(device),
            .State = GetStudioDeviceStatus(device),
            .LoggedInUser = If(loggedInUser, String.Empty),
            .IpAddress = If(device.IpAddress, String.Empty),
            .MacAddresses = macAddresses,
            .Ram = If(device.RamSummary, String.Empty),
            .Groups = String.Join(", ", groupNames),
            .GroupNames = groupNames,
            .GroupIds = effectiveGroupIds,
            .EffectiveGroupIds = effectiveGroupIds,
            .DirectGroupNames = groupNames,
            .DirectGroupIds = directGroupIds,
            .IsWatched = device.IsWatched,
            .IsWatchedUserMatch = device.IsWatchedUserMatch,
            .WatchedUserKey = If(device.WatchedUserKey, String.Empty),
            .WatchedIndicatorToolTip = GetWatchedIndicatorToolTip(device.IsWatched, device.IsWatchedUserMatch, device.WatchedUserKey),
            .IsApproved = device.IsApproved,
            .LastSeenUtc = device.LastSeenUtc,
            .LastSeenDisplay = FormatGridDateTime(device.LastSeenUtc),
            .AlverixClientVersion = FormatAlverixClientVersion(device.ClientVersion),
            .IdentityState = If(device.IdentityState, String.Empty),
            .IdentityProtocolVersion = If(device.IdentityProtocolVersion, String.Empty),
            .LastIdentityState = If(device.LastIdentityState, String.Empty),
            .LastIdentityStateUtc = device.LastIdentityStateUtc,
            .DeviceSecretBound = device.DeviceSecretBound,
            .DeviceSecretRequired = device.DeviceSecretRequired,
            .DeviceSecretBoundDisplay = If(device.DeviceSecretBound, "Bound", If(device.DeviceSecretRequired, "Required", "Not bound")),
            .DeviceSecretLastVerifiedDisplay = FormatGridDateTime(device.DeviceSecretLastVerifiedUtc),
            .Manufacturer = If(device.Manufacturer, String.Empty),
            .Model = If(device.Model, String.Empty),
            .SerialNumber = If(device.SerialNumber, String.Empty),
            .BiosVersion = If(device.BiosVersion, String.Empty),
            .OsVersion = If(device.OsVersion, String.Empty),
            .OsBuild = If(device.OsBuild, String.Empty),
            .Architecture = If(device.Architecture, String.Empty),
            .CpuSummary = If(device.CpuSummary, String.Empty),
            .RamBytes = device.RamBytes,
            .LastBootUtc = device.LastBootUtc,
            .LastBootDisplay = FormatGridDateTime(device.LastBootUtc),
            .HardwareInventoryCollectedAtUtc = device.HardwareInventoryCollectedAtUtc,
            .HardwareInventoryReceivedAtUtc = device.HardwareInventoryReceivedAtUtc,
            .LastInventoryDisplay = FormatGridDateTime(If(device.HardwareInventoryReceivedAtUtc, device.HardwareInventoryCollectedAtUtc)),
            .UserDefinedFields = UserDefinedInventoryFields.CreateSanitized(device.UserDefinedFields),
            .WindowsUpdatesDisplay = FormatWindowsUpdatesDisplay(device.WindowsUpdateState),
            .ReassociationMatchType = If(device.ReassociationMatchType, String.Empty),
            .ReassociationCandidateDeviceId = device.ReassociationCandidateDeviceId,
            .ReassociationCandidateName = If(device.ReassociationCandidateName, String.Empty),
            .ReassociationEvidence = If(device.ReassociationEvidence, String.Empty),
            .ReassociationValidMatchCount = device.ReassociationValidMatchCount,
            .ReassociationExplanation = If(device.ReassociationExplanation, String.Empty)
        }
    End Function

    ''' <summary>
    ''' Builds a row for a watched user rather than a device: DeviceId is Guid.Empty and
    ''' IsWatchedUserObject is set. A null user still produces an Offline row with empty keys.
    ''' </summary>
    Private Shared Function CreateWatchedUserGridRow(user As WatchedUserDto) As StudioDevice
        Dim userKey = If(user?.UserKey, String.Empty)
        Dim status = If(user IsNot Nothing AndAlso user.IsOnline, "Online", "Offline")
        ' When DisplayName is blank, the user key is used as the row's name.
        Dim displayName = If(String.IsNullOrWhiteSpace(user?.DisplayName), userKey, user.DisplayName)
        Dim deviceName = If(user?.CurrentDeviceName, String.Empty)
        ' The IP address column holds the user's current device name, and IsWatchedUserMatch
        ' mirrors the user's online state.
        Return New StudioDevice With {
            .DeviceId = Guid.Empty,
            .DeviceType = "User",
            .DeviceName = displayName,
            .ApprovalStatus = "Approved",
            .Status = status,
            .State = status,
            .LoggedInUser = userKey,
            .IpAddress = If(String.IsNullOrWhiteSpace(deviceName), String.Empty, deviceName),
            .Groups = SystemViewWatched,
            .GroupNames = New List(Of String) From {SystemViewWatched},
            .GroupIds = New List(Of Guid)(),
            .EffectiveGroupIds = New List(Of Guid)(),
            .DirectGroupNames = New List(Of String)(),
            .DirectGroupIds = New List(Of Guid)(),
            .IsWatched = True,
            .IsWatchedUserMatch = user IsNot Nothing AndAlso user.IsOnline,
            .WatchedUserKey = userKey,
            .IsWatchedUserObject = True,
            .WatchedIndicatorToolTip = $"Watched user: {userKey}",
            .IsApproved = True,
            .LastSeenUtc = If(user IsNot Nothing, user.LastSeenUtc, CType(Nothing, DateTimeOffset?)),
            .LastSeenDisplay = FormatGridDateTime(If(user IsNot Nothing, user.LastSeenUtc, CType(Nothing, DateTimeOffset?)))
        }
    End Function

    ''' <summary>
    ''' Precedence is device-and-user, then device only, then user only; with neither flag set the
    ''' tooltip is empty.
    ''' </summary>
    Private Shared Function GetWatchedIndicatorToolTip(isWatchedDevice As Boolean, isWatchedUser As Boolean, watchedUserKey As String) As String
        Dim userKey = If(watchedUserKey, String.Empty)
        If isWatchedDevice AndAlso isWatchedUser <> False Then Return $"Watched device and watched user: {userKey}"
        If isWatchedDevice Then Return "Watched device"
        If isWatchedUser Then Return $"Watched user: {userKey}"
        Return String.Empty
    End Function

End Class
End Namespace
