' Builds the right-click menu for entries in the scope list and handles its commands, and also
' switches the console pane between docked, floating and collapsed. ConfigureScopeContextMenu
' first works out what kind of scope was clicked: a group, a system view, the pending-approval
' view or the Custom Groups header. It then reads the devices in that scope from _devices,
' deduplicated by DeviceId, and checks permissions, licence mode and targeting limits. From these
' it sets each item's visibility and enabled state, and it tidies the separators last. Click
' handlers recover the clicked ScopeItem by walking from the MenuItem to its ContextMenu, then to
' the element it was opened on. The console methods keep _consoleState in line with what the
' bottom host and the floating window actually show.
Imports System.Collections.ObjectModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Alverix.Common.Core.Contracts.Session
Imports Alverix.Common.Core.Contracts.Grouping
Imports Alverix.Studio.Controls.Console
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services

Namespace Shell
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Called per scope item, so every item's state is recomputed from scratch each time. The order
    ''' matters: items are set first, then separators whose visibility copies an item's, then
    ''' restricted-mode overrides, and last the separator cleanup that reads the final visibility.
    ''' </summary>
    Private Sub ConfigureScopeContextMenu(contextMenu As ContextMenu, item As ScopeItem)
        Dim isPendingApproval = IsPendingApprovalScope(item)
        Dim isOfflineSystemView = IsSystemScope(item, "Offline")
        Dim isCustomGroupsSection = item.IsSectionHeader AndAlso String.Equals(item.Name, "Custom Groups", StringComparison.OrdinalIgnoreCase)
        ' The pending-approval view has no device actions; it gets Approve and Reject instead.
        Dim supportsDeviceActions = item.IsGroup OrElse (item.IsSystemView AndAlso Not isPendingApproval)
        Dim supportsApproval = isPendingApproval
        Dim supportsGroupManagement = item.IsGroup
        Dim isRestrictedSupportMode = IsLicenceRestrictedModeActive()
        SetNamedScopeContextMenuItemVisibility(contextMenu, "ScopeRestrictedModeMenuItem", isRestrictedSupportMode)
        SetNamedScopeContextMenuItemVisibility(contextMenu, "ScopeRestrictedModeSeparator", isRestrictedSupportMode)

        ' Device lists are only gathered when the scope can use them. Otherwise an empty list
        ' keeps every count at zero, so the dependent items come out hidden.
        Dim targetDevices = If(supportsDeviceActions, GetEligibleScopeDevices(item, "Online"), New List(Of StudioDevice)())
        Dim offlineDevices = If(supportsDeviceActions, GetEligibleScopeDevices(item, "Offline"), New List(Of StudioDevice)())
        Dim pendingDevices = If(supportsApproval, GetPendingScopeDevices(item), New List(Of StudioDevice)())
        ' Groups use the group-level check. System views pass the larger of the online and offline
        ' counts, so the limit covers whichever action (send or wake) would target more devices.
        ' For example, 3 online and 10 offline gives CanTargetDeviceSelection(10).
        Dim canSendToSelection = If(item.IsGroup, CanTargetGroup(), CanTargetDeviceSelection(Math.Max(targetDevices.Count, offlineDevices.Count)))

        ' SetScopeMenuItem hides any item it disables, so each second Boolean here also decides
        ' visibility. The Offline view check turns online-only actions off whatever the counts
        ' are.
        SetScopeMenuItem(contextMenu, "SendFile", supportsDeviceActions, supportsDeviceActions AndAlso Not isOfflineSystemView AndAlso targetDevices.Count > 0 AndAlso HasAnyPermission("packages.publish") AndAlso canSendToSelection)
        SetScopeMenuItem(contextMenu, "SendMessage", supportsDeviceActions, supportsDeviceActions AndAlso Not isOfflineSystemView AndAlso targetDevices.Count > 0 AndAlso HasAnyPermission("devices.send_message") AndAlso canSendToSelection)
        SetScopeMenuItem(contextMenu, "RemoteExecute", item.IsGroup, item.IsGroup AndAlso targetDevices.Count > 0 AndAlso IsAdminAuthenticated() AndAlso CanOpenRemoteExecuteForGroup())
        SetScopeMenuItem(contextMenu, "RefreshInventory", supportsDeviceActions, supportsDeviceActions AndAlso Not isOfflineSystemView AndAlso targetDevices.Count > 0 AndAlso IsAdminAuthenticated() AndAlso HasAnyPermission("device.hardware_inventory.refresh") AndAlso canSendToSelection)
        SetScopeMenuItem(contextMenu, "Reboot", supportsDeviceActions, supportsDeviceActions AndAlso Not isOfflineSystemView AndAlso targetDevices.Count > 0 AndAlso HasAnyPermission("devices.reboot") AndAlso canSendToSelection)
        SetScopeMenuItem(contextMenu, "Shutdown", supportsDeviceActions, supportsDeviceActions AndAlso Not isOfflineSystemView AndAlso targetDevices.Count > 0 AndAlso HasAnyPermission("devices.shutdown") AndAlso canSendToSelection)
        SetScopeMenuItem(contextMenu, "Logout", supportsDeviceActions, supportsDeviceActions AndAlso Not isOfflineSystemView AndAlso targetDevices.Count > 0 AndAlso HasAnyPermission("devices.logoff") AndAlso canSendToSelection)
        SetScopeMenuItem(contextMenu, "LockDevice", supportsDeviceActions, supportsDeviceActions AndAlso Not isOfflineSystemView AndAlso targetDevices.Count > 0 AndAlso IsAdminAuthenticated() AndAlso HasAnyPermission("devices.lock") AndAlso canSendToSelection)
        ' Tools is the parent of the three Tools* entries below; they are found by the recursive
        ' tag search, and each has its own group-action permission check.
        SetScopeMenuItem(contextMenu, "Tools", item.IsGroup, item.IsGroup AndAlso CanTargetGroup())
        SetScopeMenuItem(contextMenu, "ToolsClearPrintQueue", item.IsGroup, item.IsGroup AndAlso targetDevices.Count > 0 AndAlso IsAdminAuthenticated() AndAlso CanRunGroupAction("devices.clear_print_queue"))
        SetScopeMenuItem(contextMenu, "ToolsFlushDnsCache", item.IsGroup, item.IsGroup AndAlso targetDevices.Count > 0 AndAlso IsAdminAuthenticated() AndAlso CanRunGroupAction("devices.flush_dns"))
        SetScopeMenuItem(contextMenu, "ToolsRenewDhcpLease", item.IsGroup, item.IsGroup AndAlso targetDevices.Count > 0 AndAlso IsAdminAuthenticated() AndAlso CanRunGroupAction("devices.renew_dhcp"))
        SetScopeMenuItem(contextMenu, "Properties", supportsGroupManagement, supportsGroupManagement AndAlso IsAdminAuthenticated() AndAlso HasAnyPermission("groups.view"))
        ' WakeUp counts offline devices and has no Offline-view exclusion, so it can stay usable
        ' in the Offline view.
        SetScopeMenuItem(contextMenu, "WakeUp", supportsDeviceActions, supportsDeviceActions AndAlso offlineDevices.Count > 0 AndAlso HasAnyPermission("devices.wake") AndAlso canSendToSelection)
        ' Approve is also blocked while the licence is over its limit; Reject below has no such
        ' check, so pending devices can still be rejected.
        SetScopeMenuItem(contextMenu, "Approve", supportsApproval, pendingDevices.Count > 0 AndAlso Not IsLicenceOverLimitActive() AndAlso HasAnyPermission("devices.manage") AndAlso CanTargetDeviceSelection(pendingDevices.Count))
        SetScopeMenuItem(contextMenu, "Reject", supportsApproval, pendingDevices.Count > 0 AndAlso HasAnyPermission("devices.manage") AndAlso CanTargetDeviceSelection(pendingDevices.Count))
        SetScopeMenuItem(contextMenu, "GroupPackages", supportsGroupManagement, supportsGroupManagement AndAlso IsAdminAuthenticated() AndAlso HasAnyPermission("packages.view", "package.policy.view", "package.group.install", "package.group.uninstall", "package.policy.manage"))
        ' AddGroup also shows on the Custom Groups section header, where it depends only on the
        ' groups.manage permission.
        SetScopeMenuItem(contextMenu, "AddGroup", If(isCustomGroupsSection, True, supportsGroupManagement), HasAnyPermission("groups.manage"))
        SetScopeMenuItem(contextMenu, "RenameGroup", supportsGroupManagement, supportsGroupManagement AndAlso HasAnyPermission("groups.manage"))
        SetScopeMenuItem(contextMenu, "MoveGroup", supportsGroupManagement, supportsGroupManagement AndAlso HasAnyPermission("groups.manage"))
        ' Moving to the root is only offered for a group that currently has a parent.
        SetScopeMenuItem(contextMenu, "MoveGroupRoot", supportsGroupManagement, supportsGroupManagement AndAlso item.ParentGroupId.HasValue AndAlso HasAnyPermission("groups.manage"))
        SetScopeMenuItem(contextMenu, "DeleteGroup", supportsGroupManagement, supportsGroupManagement AndAlso HasAnyPermission("groups.manage"))

        SetScopeSeparator(contextMenu, "ActionsSeparator", supportsDeviceActions)
        SetScopeSeparator(contextMenu, "WakeSeparator", supportsDeviceActions)
        SetScopeSeparator(contextMenu, "ApprovalSeparator", supportsApproval)
        SetScopeSeparator(contextMenu, "GroupSeparator", If(isCustomGroupsSection, True, supportsGroupManagement))
        ' These two separators follow the actual visibility of the item they precede, which is why
        ' they are set after all the SetScopeMenuItem calls.
        SetScopeSeparator(contextMenu, "PackagesSeparator", IsScopeMenuItemVisible(contextMenu, "GroupPackages"))
        SetScopeSeparator(contextMenu, "PropertiesSeparator", IsScopeMenuItemVisible(contextMenu, "Properties"))
        ' Runs after the normal rules so it overrides them rather than being overwritten.
        If isRestrictedSupportMode Then
            ApplyRestrictedScopeContextMenuState(contextMenu)
        End If

        ' Must stay last because it judges separators by the visibility set above.
        CollapseRedundantScopeSeparators(contextMenu)
    End Sub

    ''' <summary>
    ''' Hides every listed action and the separators around them. Reject, Properties, the approval
    ''' and properties separators, and the named restricted-mode entries are left as the normal
    ''' rules set them. The Tools* children become unreachable because their Tools parent is hidden.
    ''' </summary>
    Private Sub ApplyRestrictedScopeContextMenuState(contextMenu As ContextMenu)
        For Each actionTag As String In {
                "SendFile",
                "SendMessage",
                "RemoteExecute",
                "RefreshInventory",
                "Tools",
                "Reboot",
                "Shutdown",
                "Logout",
                "LockDevice",
                "WakeUp",
                "Approve",
                "GroupPackages",
                "AddGroup",
                "RenameGroup",
                "MoveGroup",
                "MoveGroupRoot",
                "DeleteGroup"}
            SetScopeMenuItem(contextMenu, actionTag, False, False)
        Next

        SetScopeSeparator(contextMenu, "ActionsSeparator", False)
        SetScopeSeparator(contextMenu, "WakeSeparator", False)
        SetScopeSeparator(contextMenu, "GroupSeparator", False)
        SetScopeSeparator(contextMenu, "PackagesSeparator", False)
    End Sub

    ''' <summary>
    ''' Matches on the element's Name with an exact, case-sensitive comparison, only among top-level
    ''' items, and stops at the first match. A null menu or an unknown name does nothing.
    ''' </summary>
    Private Shared Sub SetNamedScopeContextMenuItemVisibility(contextMenu As ContextMenu,
                                                              name As String,
                                                              isVisible As Boolean)
        If contextMenu Is Nothing Then
            Return
        End If

        For Each obj As Object In contextMenu.Items
            Dim element = TryCast(obj, FrameworkElement)
            If element Is Nothing Then
                Continue For
            End If
            If Not String.Equals(element.Name, name, StringComparison.Ordinal) Then
                Continue For
            End If

            element.Visibility = If(isVisible, Visibility.Visible, Visibility.Collapsed)
            Return
        Next
    End Sub

    ''' <summary>
    ''' An item is visible only when it is both visible and enabled, so unavailable actions
    ''' disappear instead of showing greyed out. An unknown tag is ignored.
    ''' </summary>
    Private Sub SetScopeMenuItem(contextMenu As ContextMenu, tag As String, isVisible As Boolean, isEnabled As Boolean)
        Dim item = FindScopeMenuItemByTag(contextMenu.Items, tag)
        If item Is Nothing Then
            Return
        End If

        item.Visibility = If(isVisible AndAlso isEnabled, Visibility.Visible, Visibility.Collapsed)
        item.IsEnabled = isEnabled
    End Sub

    ''' <summary>
    ''' Depth-first search that matches Tag case-insensitively. A parent is checked before its
    ''' children, and the first hit wins. Non-MenuItem entries such as separators are skipped and
    ''' not descended into.
    ''' </summary>
    Private Shared Function FindScopeMenuItemByTag(items As ItemCollection, tag As String) As MenuItem
        If items Is Nothing Then
            Return Nothing
        End If

        For Each menuObject In items
            Dim menuItem = TryCast(menuObject, MenuItem)
            If menuItem Is Nothing Then
                Continue For
            End If
            If String.Equals(TryCast(menuItem.Tag, String), tag, StringComparison.OrdinalIgnoreCase) Then
                Return menuItem
            End If
            Dim nestedItem = FindScopeMenuItemByTag(menuItem.Items, tag)
            If nestedItem IsNot Nothing Then
                Return nestedItem
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Unlike menu items, separators are only looked up among the top-level items of the menu.
    ''' </summary>
    Private Sub SetScopeSeparator(contextMenu As ContextMenu, tag As String, isVisible As Boolean)
        Dim separator = contextMenu.Items.OfType(Of Separator)().FirstOrDefault(Function(item) String.Equals(TryCast(item.Tag, String), tag, StringComparison.OrdinalIgnoreCase))
        If separator Is Nothing Then
            Return
        End If

        separator.Visibility = If(isVisible, Visibility.Visible, Visibility.Collapsed)
    End Sub

    ''' <summary>
    ''' Objects that are not FrameworkElements count as invisible, so the separator pass ignores
    ''' them.
    ''' </summary>
    Private Shared Function IsContextMenuObjectVisible(menuObject As Object) As Boolean
        Dim element = TryCast(menuObject, FrameworkElement)
        Return element IsNot Nothing AndAlso element.Visibility = Visibility.Visible
    End Function

    ''' <summary>
    ''' Returns False when no item carries the tag.
    ''' </summary>
    Private Shared Function IsScopeMenuItemVisible(contextMenu As ContextMenu, tag As String) As Boolean
        Dim item = FindScopeMenuItemByTag(contextMenu.Items, tag)
        Return item IsNot Nothing AndAlso item.Visibility = Visibility.Visible
    End Function

    ''' <summary>
    ''' One pass over the visible entries. previousWasSeparator starts True, so a leading separator
    ''' is hidden. A separator directly after another visible separator is hidden. The last kept
    ''' separator is remembered, and it is hidden at the end if no item follows it. Example: [Sep A,
    ''' Item 1, Sep B, Sep C, Item 2, Sep D] leaves only Sep B visible. It only collapses
    ''' separators; it never shows them again.
    ''' </summary>
    Private Shared Sub CollapseRedundantScopeSeparators(contextMenu As ContextMenu)
        Dim previousWasSeparator = True
        Dim pendingSeparator As Separator = Nothing

        For Each menuObject In contextMenu.Items
            If Not IsContextMenuObjectVisible(menuObject) Then
                Continue For
            End If

            Dim separator = TryCast(menuObject, Separator)
            If separator IsNot Nothing Then
                If previousWasSeparator Then
                    separator.Visibility = Visibility.Collapsed
                Else
                    previousWasSeparator = True
                    pendingSeparator = separator
                End If
            Else
                previousWasSeparator = False
                pendingSeparator = Nothing
            End If
        Next

        If pendingSeparator IsNot Nothing Then
            pendingSeparator.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Resolves the scope from the menu's placement target rather than the current selection.
    ''' </summary>
    Private Sub OpenGroupDetailsMenuItem_Click(sender As Object, e As RoutedEventArgs)
        OpenGroupDetailsWindow(GetScopeItemFromMenuSender(sender))
    End Sub

    ''' <summary>
    ''' Returns quietly for non-groups or an empty GroupId. Missing sign-in or the groups.view
    ''' permission gets an info dialog instead. The window is opened non-modally and owned by this
    ''' window, with the connection's cancellation token and an optional starting page (empty by
    ''' default).
    ''' </summary>
    Private Sub OpenGroupDetailsWindow(item As ScopeItem, Optional initialPage As String = "")
        If item Is Nothing OrElse Not item.IsGroup OrElse item.GroupId = Guid.Empty Then
            Return
        End If

        If Not IsAdminAuthenticated() Then
            AlverixDialogService.ShowInfo(Me, "Group Details", "Connect and sign in to Alverix Server before opening group details.")
            Return
        End If

        If Not HasAnyPermission("groups.view") Then
            AlverixDialogService.ShowInfo(Me, "Group Details", "You do not have permission to view group details.")
            Return
        End If

        Dim detailsWindow As New GroupDetailsWindow(_adminConnection, _permissions, item.GroupId, item.Name, _connectionCancellation.Token, initialPage) With {
            .Owner = Me
        }
        detailsWindow.Show()
    End Sub

    ''' <summary>
    ''' Reuses the group details window, opened at its Winget Packages page.
    ''' </summary>
    Private Sub GroupPackagesMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Dim item As ScopeItem = GetScopeItemFromMenuSender(sender)
        If item Is Nothing OrElse Not item.IsGroup Then
            Return
        End If

        OpenGroupDetailsWindow(item, "Winget Packages")
        StatusText.Text = $"Group properties opened for {item.Name}."
    End Sub

    ''' <summary>
    ''' A null or whitespace message is replaced with a generic one, and the same text goes both to
    ''' the status bar and to the error dialog.
    ''' </summary>
    Private Sub ShowGroupManagementError(title As String, message As String)
        Dim displayMessage = If(String.IsNullOrWhiteSpace(message), "The group operation failed.", message)
        StatusText.Text = $"{title} failed: {displayMessage}"
        AlverixDialogService.ShowError(Me, title, displayMessage)
    End Sub

    ''' <summary>
    ''' Climbs the logical Parent chain to the first element whose DataContext is a ScopeItem. If
    ''' none is found, including when source is not a FrameworkElement, it falls back to the list's
    ''' selected item.
    ''' </summary>
    Private Function GetScopeItemFromContext(source As Object) As ScopeItem
        Dim element = TryCast(source, FrameworkElement)
        Do While element IsNot Nothing
            Dim item = TryCast(element.DataContext, ScopeItem)
            If item IsNot Nothing Then
                Return item
            End If
            element = TryCast(element.Parent, FrameworkElement)
        Loop

        Return TryCast(ScopeList.SelectedItem, ScopeItem)
    End Function

    ''' <summary>
    ''' The context menu is not in the list's element tree, so the clicked row is reached through
    ''' PlacementTarget. A sender that is not a MenuItem ends in the selected-item fallback.
    ''' </summary>
    Private Function GetScopeItemFromMenuSender(source As Object) As ScopeItem
        Dim owningContextMenu = GetOwningContextMenu(TryCast(source, MenuItem))
        Return GetScopeItemFromContext(owningContextMenu?.PlacementTarget)
    End Function

    ''' <summary>
    ''' Walks logical parents so that items nested in a submenu, such as the Tools entries, still
    ''' reach the root ContextMenu.
    ''' </summary>
    Private Shared Function GetOwningContextMenu(menuItem As MenuItem) As ContextMenu
        Dim current As DependencyObject = menuItem
        Do While current IsNot Nothing
            Dim contextMenu = TryCast(current, ContextMenu)
            If contextMenu IsNot Nothing Then
                Return contextMenu
            End If
            current = LogicalTreeHelper.GetParent(current)
        Loop

        Return Nothing
    End Function

    ''' <summary>
    ''' Section headers have no devices. Duplicate DeviceIds in _devices are reduced to their first
    ''' occurrence.
    ''' </summary>
    Private Function GetScopeDevices(item As ScopeItem) As List(Of StudioDevice)
        If item Is Nothing OrElse item.IsSectionHeader Then
            Return New List(Of StudioDevice)()
        End If

        Return _devices.
            Where(Function(device) DeviceMatchesScope(device, item)).
            GroupBy(Function(device) device.DeviceId).
            Select(Function(group) group.First()).
            ToList()
    End Function

    ''' <summary>
    ''' Only approved devices are kept. "Online" and "Offline" (any case) filter further by status;
    ''' any other value returns all approved devices in the scope.
    ''' </summary>
    Private Function GetEligibleScopeDevices(item As ScopeItem, requiredRuntimeState As String) As List(Of StudioDevice)
        Dim scopedDevices = GetScopeDevices(item)
        Dim approvedDevices = scopedDevices.Where(Function(device) device.IsApproved).ToList()
        If String.Equals(requiredRuntimeState, "Online", StringComparison.OrdinalIgnoreCase) Then
            Return approvedDevices.Where(Function(device) IsOnlineState(device.Status)).ToList()
        End If
        If String.Equals(requiredRuntimeState, "Offline", StringComparison.OrdinalIgnoreCase) Then
            Return approvedDevices.Where(Function(device) IsOfflineState(device.Status)).ToList()
        End If

        Return approvedDevices
    End Function

    ''' <summary>
    ''' Scans all of _devices rather than using DeviceMatchesScope. It also drops null entries and
    ''' empty DeviceIds before deduplicating.
    ''' </summary>
    Private Function GetPendingScopeDevices(item As ScopeItem) As List(Of StudioDevice)
        If Not IsPendingApprovalScope(item) Then
            Return New List(Of StudioDevice)()
        End If

        Return _devices.
            Where(Function(device) device IsNot Nothing AndAlso device.DeviceId <> Guid.Empty AndAlso IsPendingApprovalDevice(device)).
            GroupBy(Function(device) device.DeviceId).
            Select(Function(group) group.First()).
            ToList()
    End Function

    ''' <summary>
    ''' Group scopes match on direct membership only, so devices in subgroups are not counted.
    ''' System views are matched by key, and unknown keys fall back to approved,
    ''' non-watched-user-object devices.
    ''' </summary>
    Private Function DeviceMatchesScope(device As StudioDevice, item As ScopeItem) As Boolean
        If device Is Nothing OrElse item Is Nothing OrElse item.IsSectionHeader Then
            Return False
        End If

        If item.IsGroup Then
            Return device.DirectGroupIds IsNot Nothing AndAlso device.DirectGroupIds.Contains(item.GroupId)
        End If

        If Not item.IsSystemView Then
            Return False
        End If

        Select Case item.SystemViewKey
            Case SystemViewPendingApproval
                Return IsPendingApprovalDevice(device)
            Case SystemViewAllDevices
                Return device.IsApproved AndAlso Not device.IsWatchedUserObject
            Case "Online"
                Return device.IsApproved AndAlso Not device.IsWatchedUserObject AndAlso IsOnlineState(device.Status)
            Case "Offline"
                Return device.IsApproved AndAlso Not device.IsWatchedUserObject AndAlso IsOfflineState(device.Status)
            Case SystemViewUngrouped
                ' Ungrouped means approved, with no group names (null or empty) and not watched.
                Return device.IsApproved AndAlso ((device.GroupNames Is Nothing OrElse device.GroupNames.Count = 0) AndAlso Not device.IsWatched)
            Case SystemViewWatched
                ' Any of the three watched flags qualifies, but the device must also pass the
                ' current watched filter.
                Return device.IsApproved AndAlso (device.IsWatchedUserObject OrElse device.IsWatched OrElse device.IsWatchedUserMatch) AndAlso
                    WatchedObjectMatchesFilter(device)
            Case Else
                Return device.IsApproved AndAlso Not device.IsWatchedUserObject
        End Select
    End Function

    Private Shared Function IsPendingApprovalDevice(device As StudioDevice) As Boolean
        ' A null ApprovalStatus is compared as an empty string, so it never counts as pending.
        Return device IsNot Nothing AndAlso String.Equals(If(device.ApprovalStatus, String.Empty), "Pending", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function IsPendingApprovalScope(item As ScopeItem) As Boolean
        Return IsSystemScope(item, SystemViewPendingApproval)
    End Function

    ''' <summary>
    ''' Null-safe, and the key comparison ignores case.
    ''' </summary>
    Private Function IsSystemScope(item As ScopeItem, systemViewKey As String) As Boolean
        Return item IsNot Nothing AndAlso item.IsSystemView AndAlso String.Equals(item.SystemViewKey, systemViewKey, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Docking and floating are refused with a status message when the console is not allowed;
    ''' collapsing (below) is always allowed.
    ''' </summary>
    Private Sub ConsoleDockBottomRequested(sender As Object, e As EventArgs)
        If Not CanUseConsole() Then
            StatusText.Text = "Console is not available for the current user."
            Return
        End If

        ApplyConsoleState(ConsoleDockState.DockedBottom)
    End Sub

    Private Sub ConsoleFloatRequested(sender As Object, e As EventArgs)
        If Not CanUseConsole() Then
            StatusText.Text = "Console is not available for the current user."
            Return
        End If

        ApplyConsoleState(ConsoleDockState.Floating)
    End Sub

    Private Sub ConsoleCollapseRequested(sender As Object, e As EventArgs)
        ApplyConsoleState(ConsoleDockState.Collapsed)
    End Sub

    Private Sub RestoreConsoleButton_Click(sender As Object, e As RoutedEventArgs)
        If Not CanUseConsole() Then
            StatusText.Text = "Console is not available for the current user."
            Return
        End If

        ApplyConsoleState(ConsoleDockState.DockedBottom)
    End Sub

    ''' <summary>
    ''' _preferredConsoleState records the request only when the console is allowed; otherwise the
    ''' state is forced to Collapsed. If the state is already recorded and actually in effect, only
    ''' the dock and panel states are refreshed.
    ''' </summary>
    Private Sub ApplyConsoleState(newState As ConsoleDockState)
        If CanUseConsole() Then
            _preferredConsoleState = newState
        Else
            newState = ConsoleDockState.Collapsed
        End If

        If _consoleState = newState AndAlso IsConsoleStateApplied(newState) Then
            UpdateLowerDockVisibility()
            UpdatePanelControlStates()
            Return
        End If

        ' The pane is detached from all hosts before it is attached to the new one, so it is never
        ' shown in two hosts at once.
        DetachConsoleFromHosts()

        If newState = ConsoleDockState.DockedBottom Then
            ' Only DockedBottom is remembered as the previous docked state.
            _previousDockedState = newState
        End If

        Select Case newState
            Case ConsoleDockState.DockedBottom
                ConsoleDockPanelRow.Height = New GridLength(1, GridUnitType.Star)
                BottomConsoleHost.Visibility = Visibility.Visible
                BottomConsoleHost.Content = _consolePane
                StatusText.Text = "Alverix Console docked bottom."

            Case ConsoleDockState.Floating
                ConsoleDockPanelRow.Height = New GridLength(0)
                BottomConsoleHost.Visibility = Visibility.Collapsed
                ShowFloatingConsole()
                StatusText.Text = "Alverix Console floating."

            ' Collapsed only hides the bottom host and zeroes its row; no host is given the pane.
            Case ConsoleDockState.Collapsed
                ConsoleDockPanelRow.Height = New GridLength(0)
                BottomConsoleHost.Visibility = Visibility.Collapsed
                StatusText.Text = "Alverix Console collapsed."
        End Select

        ' Recorded only after the hosts have been updated, then the dependent panels are
        ' refreshed.
        _consoleState = newState
        UpdateLowerDockVisibility()
        UpdatePanelControlStates()
    End Sub

    ''' <summary>
    ''' Checks the real UI rather than trusting _consoleState. For example, a Floating state with no
    ''' floating window counts as not applied, so a repeat request rebuilds it.
    ''' </summary>
    Private Function IsConsoleStateApplied(state As ConsoleDockState) As Boolean
        Select Case state
            Case ConsoleDockState.DockedBottom
                Return ReferenceEquals(BottomConsoleHost.Content, _consolePane) AndAlso BottomConsoleHost.Visibility = Visibility.Visible
            Case ConsoleDockState.Floating
                Return _floatingConsoleWindow IsNot Nothing
            Case ConsoleDockState.Collapsed
                Return BottomConsoleHost.Content Is Nothing AndAlso _floatingConsoleWindow Is Nothing
            Case Else
                Return False
        End Select
    End Function

End Class
End Namespace
