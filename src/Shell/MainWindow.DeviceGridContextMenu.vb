' Decides, each time the device grid's context menu is refreshed, which commands are visible and
' enabled. The decision rests on the current selection, the pending-approval scope, device online
' state, permissions and licence state. UpdateDeviceGridContextMenuVisibility first gathers every
' input, then calls ResetDeviceGridContextMenuState to return all items to a visible baseline. It
' then applies per-item rules, and as its last step hands off to
' ApplyRestrictedDeviceGridContextMenuState when licence restricted mode is active. The rest of
' the file builds the add/remove group submenus as an indented tree, and builds ICMP monitor
' definitions and host suggestions from device records.
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Media
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services
Imports Alverix.Studio.Shell.Views

Namespace Shell
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Recomputes the whole menu from scratch on every call, so the result never depends on what
    ''' the previous selection left behind.
    ''' </summary>
    Private Sub UpdateDeviceGridContextMenuVisibility()
        ' The approve item stands in for the whole menu; if it has not been created yet, nothing
        ' else is touched.
        If DeviceGridApproveMenuItem Is Nothing Then
            Return
        End If

        ' All selection, state and licence inputs are read before the reset, so the rules below
        ' work from one consistent snapshot.
        Dim sendDevices = GetSelectedDevicesForSend()
        Dim watchedUsers = GetSelectedWatchedUserRows()
        Dim selectedCount = sendDevices.Count
        Dim isPendingSelection = IsPendingApprovalScopeSelected()
        Dim hasAnySelection = selectedCount > 0
        ' Mixed selections count both ways: with one online and two offline devices selected, both
        ' flags are true, so online-only commands and Wake are all enabled at once.
        Dim anySelectedOffline = sendDevices.Any(Function(device) IsOfflineState(device.Status))
        Dim anySelectedOnline = sendDevices.Any(Function(device) IsOnlineState(device.Status))
        ' Shared gate for commands that must reach a running agent. It needs at least one selected
        ' device and at least one of them online, not every one.
        Dim canSendByCurrentState = hasAnySelection AndAlso anySelectedOnline
        Dim hasTargetSelection = CanTargetDeviceSelection(selectedCount)
        Dim isRestrictedMode = IsLicenceRestrictedModeActive()
        ' The reset runs before any rule, so the assignments below only ever narrow from
        ' "everything visible, no tooltip". The reset does not touch IsEnabled, which is why each
        ' item sets its own enabled state here.
        ResetDeviceGridContextMenuState()

        ' The restricted-mode banner item and its separator are collapsed by the reset and
        ' re-shown here only while restricted mode is on.
        If DeviceGridRestrictedModeMenuItem IsNot Nothing Then
            DeviceGridRestrictedModeMenuItem.Visibility = If(isRestrictedMode, Visibility.Visible, Visibility.Collapsed)
        End If
        If DeviceGridRestrictedModeSeparator IsNot Nothing Then
            DeviceGridRestrictedModeSeparator.Visibility = If(isRestrictedMode, Visibility.Visible, Visibility.Collapsed)
        End If

        ' The approval commands only make sense in the pending-approval scope, so they are hidden
        ' everywhere else rather than merely disabled.
        DeviceGridApproveMenuItem.Visibility = If(isPendingSelection, Visibility.Visible, Visibility.Collapsed)
        ' Approve is the only approval command also blocked when the licence is over its limit.
        ' Reject stays usable so pending devices can still be cleared.
        DeviceGridApproveMenuItem.IsEnabled = isPendingSelection AndAlso hasAnySelection AndAlso Not IsLicenceOverLimitActive() AndAlso HasAnyPermission("devices.manage") AndAlso hasTargetSelection
        If DeviceGridApproveAsRebuildMenuItem IsNot Nothing Then
            ' True only when exactly one device is selected and that device carries a
            ' reassociation candidate id.
            Dim selectedSingleOffline = selectedCount = 1 AndAlso sendDevices.Any(Function(device) device.ReassociationCandidateDeviceId.HasValue)
            ' Unlike plain Approve, this is gated on restricted mode rather than on the over-limit
            ' check.
            Dim canApproveAsRebuild = isPendingSelection AndAlso selectedSingleOffline AndAlso Not isRestrictedMode AndAlso HasAnyPermission("devices.manage")
            DeviceGridApproveAsRebuildMenuItem.Visibility = If(isPendingSelection, Visibility.Visible, Visibility.Collapsed)
            DeviceGridApproveAsRebuildMenuItem.IsEnabled = canApproveAsRebuild
        End If
        If DeviceGridRejectMenuItem IsNot Nothing Then
            DeviceGridRejectMenuItem.Visibility = If(isPendingSelection, Visibility.Visible, Visibility.Collapsed)
            DeviceGridRejectMenuItem.IsEnabled = isPendingSelection AndAlso hasAnySelection AndAlso HasAnyPermission("devices.manage") AndAlso hasTargetSelection
        End If

        ' The approval separator is always collapsed by this method, whatever the scope.
        If DeviceGridApprovalSeparator IsNot Nothing Then
            DeviceGridApprovalSeparator.Visibility = Visibility.Collapsed
        End If

        If DeviceGridLogoutMenuItem IsNot Nothing Then
            ' For each device action, the first flag passed is "not in pending scope" and the
            ' second is the action's own condition. Most of these combine canSendByCurrentState
            ' with a per-action permission check that also takes the selection count.
            SetMenuItemVisibilityByPermission(DeviceGridLogoutMenuItem, Not isPendingSelection, canSendByCurrentState AndAlso CanRunDeviceAction("devices.logoff", selectedCount))
        End If

        If DeviceGridRebootMenuItem IsNot Nothing Then
            SetMenuItemVisibilityByPermission(DeviceGridRebootMenuItem, Not isPendingSelection, canSendByCurrentState AndAlso CanRunDeviceAction("devices.reboot", selectedCount))
        End If

        If DeviceGridShutdownMenuItem IsNot Nothing Then
            SetMenuItemVisibilityByPermission(DeviceGridShutdownMenuItem, Not isPendingSelection, canSendByCurrentState AndAlso CanRunDeviceAction("devices.shutdown", selectedCount))
        End If

        If DeviceGridWakeMenuItem IsNot Nothing Then
            ' Wake is the inverse of the other power commands: it needs at least one offline
            ' device, because a running machine has nothing to wake.
            SetMenuItemVisibilityByPermission(DeviceGridWakeMenuItem, Not isPendingSelection, hasAnySelection AndAlso anySelectedOffline AndAlso CanRunDeviceAction("devices.wake", selectedCount))
        End If

        If DeviceGridGroupsSeparator IsNot Nothing Then
            DeviceGridGroupsSeparator.Visibility = If(isPendingSelection, Visibility.Collapsed, Visibility.Visible)
        End If

        If DeviceGridAddToMonitorMenuItem IsNot Nothing Then
            DeviceGridAddToMonitorMenuItem.Visibility = If(isPendingSelection, Visibility.Collapsed, Visibility.Visible)
            DeviceGridAddToMonitorMenuItem.IsEnabled = hasAnySelection AndAlso IsAdminAuthenticated() AndAlso HasAnyPermission("monitor.manage") AndAlso hasTargetSelection
        End If

        If DeviceGridMonitorSeparator IsNot Nothing Then
            DeviceGridMonitorSeparator.Visibility = If(isPendingSelection, Visibility.Collapsed, Visibility.Visible)
        End If

        If DeviceGridSendFileSeparator IsNot Nothing Then
            DeviceGridSendFileSeparator.Visibility = If(isPendingSelection, Visibility.Collapsed, Visibility.Visible)
        End If

        If DeviceGridRemoveWatchedUserMenuItem IsNot Nothing Then
            ' This item only appears when watched-user rows are selected, so it is tied to a
            ' separate selection from the device list.
            DeviceGridRemoveWatchedUserMenuItem.Visibility = If(Not isPendingSelection AndAlso watchedUsers.Count > 0, Visibility.Visible, Visibility.Collapsed)
            DeviceGridRemoveWatchedUserMenuItem.IsEnabled = watchedUsers.Count > 0 AndAlso IsAdminAuthenticated() AndAlso HasAnyPermission("monitor.manage")
        End If

        If DeviceGridDeleteDeviceMenuItem IsNot Nothing Then
            ' The enabled condition repeats the pending-scope test, so delete stays disabled in
            ' pending scope even though that is already implied by visibility.
            SetMenuItemVisibilityByPermission(DeviceGridDeleteDeviceMenuItem, Not isPendingSelection, Not isPendingSelection AndAlso selectedCount > 0 AndAlso IsAdminAuthenticated() AndAlso CanRunDeviceAction("devices.delete", selectedCount))
            ' Singular only for exactly one device; zero or many selected both read "Delete
            ' Devices...".
            DeviceGridDeleteDeviceMenuItem.Header = If(selectedCount = 1, "Delete Device...", "Delete Devices...")
        End If

        If DeviceGridSendFileMenuItem IsNot Nothing Then
            SetMenuItemVisibilityByPermission(DeviceGridSendFileMenuItem, Not isPendingSelection, canSendByCurrentState AndAlso CanRunDeviceAction("packages.publish", selectedCount))
        End If

        If DeviceGridSendMessageMenuItem IsNot Nothing Then
            SetMenuItemVisibilityByPermission(DeviceGridSendMessageMenuItem, Not isPendingSelection, canSendByCurrentState AndAlso CanRunDeviceAction("devices.send_message", selectedCount))
        End If

        If DeviceGridRemoteExecuteMenuItem IsNot Nothing Then
            ' Remote execute, rename and speed test are limited to a single selected device.
            ' Remote execute and rename need that device online.
            SetMenuItemVisibilityByPermission(DeviceGridRemoteExecuteMenuItem, Not isPendingSelection, selectedCount = 1 AndAlso anySelectedOnline AndAlso IsAdminAuthenticated() AndAlso CanOpenRemoteExecuteForDevice(selectedCount))
        End If

        If DeviceGridLockDeviceMenuItem IsNot Nothing Then
            SetMenuItemVisibilityByPermission(DeviceGridLockDeviceMenuItem, Not isPendingSelection, canSendByCurrentState AndAlso IsAdminAuthenticated() AndAlso CanRunDeviceAction("devices.lock", selectedCount))
        End If

        If DeviceGridClearPrintQueueMenuItem IsNot Nothing Then
            SetMenuItemVisibilityByPermission(DeviceGridClearPrintQueueMenuItem, Not isPendingSelection, canSendByCurrentState AndAlso IsAdminAuthenticated() AndAlso CanRunDeviceAction("devices.clear_print_queue", selectedCount))
        End If

        If DeviceGridRefreshInventoryMenuItem IsNot Nothing Then
            SetMenuItemVisibilityByPermission(DeviceGridRefreshInventoryMenuItem, Not isPendingSelection, canSendByCurrentState AndAlso IsAdminAuthenticated() AndAlso CanRunDeviceAction("device.hardware_inventory.refresh", selectedCount))
        End If

        If DeviceGridFlushDnsCacheMenuItem IsNot Nothing Then
            SetMenuItemVisibilityByPermission(DeviceGridFlushDnsCacheMenuItem, Not isPendingSelection, canSendByCurrentState AndAlso IsAdminAuthenticated() AndAlso CanRunDeviceAction("devices.flush_dns", selectedCount))
        End If

        If DeviceGridSpeedTestMenuItem IsNot Nothing Then
            SetMenuItemVisibilityByPermission(DeviceGridSpeedTestMenuItem, Not isPendingSelection, selectedCount = 1 AndAlso canSendByCurrentState AndAlso IsAdminAuthenticated() AndAlso CanRunDeviceAction("device.speed_test.run", selectedCount))
        End If

        If DeviceGridRenewDhcpLeaseMenuItem IsNot Nothing Then
            SetMenuItemVisibilityByPermission(DeviceGridRenewDhcpLeaseMenuItem, Not isPendingSelection, canSendByCurrentState AndAlso IsAdminAuthenticated() AndAlso CanRunDeviceAction("devices.renew_dhcp", selectedCount))
        End If

        If DeviceGridConnectCShareMenuItem IsNot Nothing Then
            ' The admin-share command uses only the first selected device, and needs a share path
            ' that can be built from it.
            SetMenuItemVisibilityByPermission(DeviceGridConnectCShareMenuItem, Not isPendingSelection, selectedCount = 1 AndAlso CanBuildCSharePath(sendDevices.FirstOrDefault()) AndAlso CanRunDeviceAction("devices.connect_admin_share", selectedCount))
        End If

        If DeviceGridToolsMenuItem IsNot Nothing Then
            DeviceGridToolsMenuItem.Visibility = If(isPendingSelection, Visibility.Collapsed, Visibility.Visible)
            DeviceGridToolsMenuItem.IsEnabled = hasAnySelection
        End If

        If DeviceGridExternalToolsMenuItem IsNot Nothing Then
            DeviceGridExternalToolsMenuItem.Visibility = If(isPendingSelection, Visibility.Collapsed, Visibility.Visible)
            ' External tools are rebuilt from the current selection only when the submenu can be
            ' shown, which avoids work in pending scope.
            If Not isPendingSelection Then
                PopulateDeviceExternalToolsMenu(sendDevices)
            End If
        End If

        ' The Windows Update items only get an enabled state here. Their visibility keeps the
        ' reset's Visible value even in pending scope.
        If DeviceGridWindowsUpdateScanMenuItem IsNot Nothing Then
            DeviceGridWindowsUpdateScanMenuItem.IsEnabled = canSendByCurrentState AndAlso CanRunDeviceAction("device.software_inventory.refresh", selectedCount)
        End If

        If DeviceGridWindowsUpdateInstallMenuItem IsNot Nothing Then
            DeviceGridWindowsUpdateInstallMenuItem.IsEnabled = canSendByCurrentState AndAlso CanRunDeviceAction("deployments.create", selectedCount)
        End If

        If DeviceGridRenameDeviceMenuItem IsNot Nothing Then
            SetMenuItemVisibilityByPermission(DeviceGridRenameDeviceMenuItem, Not isPendingSelection, selectedCount = 1 AndAlso anySelectedOnline AndAlso IsAdminAuthenticated() AndAlso CanRunDeviceAction("devices.rename", selectedCount))
        End If

        If DeviceGridAddToGroupMenuItem IsNot Nothing Then
            DeviceGridAddToGroupMenuItem.Visibility = If(isPendingSelection, Visibility.Collapsed, Visibility.Visible)
            DeviceGridAddToGroupMenuItem.IsEnabled = hasAnySelection AndAlso HasAnyPermission("groups.manage") AndAlso hasTargetSelection
        End If
        If DeviceGridRemoveFromGroupMenuItem IsNot Nothing Then
            DeviceGridRemoveFromGroupMenuItem.Visibility = If(isPendingSelection, Visibility.Collapsed, Visibility.Visible)
            DeviceGridRemoveFromGroupMenuItem.IsEnabled = hasAnySelection AndAlso HasAnyPermission("groups.manage") AndAlso hasTargetSelection
        End If
        If DeviceGridManageGroupsMenuItem IsNot Nothing Then
            DeviceGridManageGroupsMenuItem.Visibility = If(isPendingSelection, Visibility.Collapsed, Visibility.Visible)
            DeviceGridManageGroupsMenuItem.IsEnabled = HasAnyPermission("groups.manage")
        End If
        If DeviceGridPropertiesMenuItem IsNot Nothing Then
            DeviceGridPropertiesMenuItem.Visibility = If(isPendingSelection, Visibility.Collapsed, Visibility.Visible)
            ' Properties is disabled with no selection. Its tooltip is cleared so the
            ' restricted-mode explanation does not survive into normal mode.
            DeviceGridPropertiesMenuItem.IsEnabled = If(isPendingSelection, False, hasAnySelection)
            DeviceGridPropertiesMenuItem.ToolTip = Nothing
        End If
        ' This must run after the reboot, shutdown, logout and lock rules above. Otherwise it
        ' would read their reset-time visibility, and a separator could sit above an empty
        ' section.
        If DeviceGridPowerSeparator IsNot Nothing Then
            Dim hasPowerSection = IsContextMenuObjectVisible(DeviceGridRebootMenuItem) OrElse
                                  IsContextMenuObjectVisible(DeviceGridShutdownMenuItem) OrElse
                                  IsContextMenuObjectVisible(DeviceGridLogoutMenuItem) OrElse
                                  IsContextMenuObjectVisible(DeviceGridLockDeviceMenuItem)
            DeviceGridPowerSeparator.Visibility = If(hasPowerSection, Visibility.Visible, Visibility.Collapsed)
        End If

        If DeviceGridWakeSeparator IsNot Nothing Then
            DeviceGridWakeSeparator.Visibility = If(IsContextMenuObjectVisible(DeviceGridWakeMenuItem), Visibility.Visible, Visibility.Collapsed)
        End If

        ' Runs last so its collapses override every rule above.
        If isRestrictedMode Then
            ApplyRestrictedDeviceGridContextMenuState()
        End If
    End Sub

    ''' <summary>
    ''' Items set to Nothing are skipped, so the menu works when some entries are absent from the
    ''' markup. The approve, reject, delete and remove-watched-user items are not in this list;
    ''' their state comes only from the explicit assignments in the caller.
    ''' </summary>
    Private Sub ResetDeviceGridContextMenuState()
        If DeviceGridRestrictedModeMenuItem IsNot Nothing Then
            DeviceGridRestrictedModeMenuItem.Visibility = Visibility.Collapsed
        End If
        If DeviceGridRestrictedModeSeparator IsNot Nothing Then
            DeviceGridRestrictedModeSeparator.Visibility = Visibility.Collapsed
        End If

        Dim menuItems As MenuItem() = {
            DeviceGridAddToGroupMenuItem,
            DeviceGridRemoveFromGroupMenuItem,
            DeviceGridManageGroupsMenuItem,
            DeviceGridAddToMonitorMenuItem,
            DeviceGridSendFileMenuItem,
            DeviceGridSendMessageMenuItem,
            DeviceGridRemoteExecuteMenuItem,
            DeviceGridRefreshInventoryMenuItem,
            DeviceGridToolsMenuItem,
            DeviceGridRenameDeviceMenuItem,
            DeviceGridWindowsUpdateScanMenuItem,
            DeviceGridWindowsUpdateInstallMenuItem,
            DeviceGridSpeedTestMenuItem,
            DeviceGridClearPrintQueueMenuItem,
            DeviceGridFlushDnsCacheMenuItem,
            DeviceGridRenewDhcpLeaseMenuItem,
            DeviceGridConnectCShareMenuItem,
            DeviceGridExternalToolsMenuItem,
            DeviceGridRebootMenuItem,
            DeviceGridShutdownMenuItem,
            DeviceGridLogoutMenuItem,
            DeviceGridLockDeviceMenuItem,
            DeviceGridWakeMenuItem,
            DeviceGridPropertiesMenuItem
        }

        For Each menuEntry In menuItems
            If menuEntry Is Nothing Then
                Continue For
            End If

            menuEntry.Visibility = Visibility.Visible
            menuEntry.ToolTip = Nothing
        Next

        Dim separators As FrameworkElement() = {
            DeviceGridGroupsSeparator,
            DeviceGridMonitorSeparator,
            DeviceGridSendFileSeparator,
            DeviceGridPowerSeparator,
            DeviceGridWakeSeparator
        }

        For Each separatorElement In separators
            If separatorElement Is Nothing Then
                Continue For
            End If

            separatorElement.Visibility = Visibility.Visible
        Next
    End Sub

    ''' <summary>
    ''' Collapses every listed item and separator. Items not listed, such as rename, delete, the
    ''' Windows Update items and the network tools, keep whatever state the earlier rules gave them.
    ''' </summary>
    Private Sub ApplyRestrictedDeviceGridContextMenuState()
        Dim restrictedHiddenItems As FrameworkElement() = {
            DeviceGridApproveMenuItem,
            DeviceGridApproveAsRebuildMenuItem,
            DeviceGridAddToGroupMenuItem,
            DeviceGridRemoveFromGroupMenuItem,
            DeviceGridManageGroupsMenuItem,
            DeviceGridAddToMonitorMenuItem,
            DeviceGridSendFileMenuItem,
            DeviceGridSendMessageMenuItem,
            DeviceGridRemoteExecuteMenuItem,
            DeviceGridRefreshInventoryMenuItem,
            DeviceGridToolsMenuItem,
            DeviceGridExternalToolsMenuItem,
            DeviceGridRebootMenuItem,
            DeviceGridShutdownMenuItem,
            DeviceGridLogoutMenuItem,
            DeviceGridLockDeviceMenuItem,
            DeviceGridWakeMenuItem,
            DeviceGridApprovalSeparator,
            DeviceGridGroupsSeparator,
            DeviceGridMonitorSeparator,
            DeviceGridSendFileSeparator,
            DeviceGridPowerSeparator,
            DeviceGridWakeSeparator
        }

        For Each item In restrictedHiddenItems
            If item IsNot Nothing Then
                item.Visibility = Visibility.Collapsed
            End If
        Next

        ' Properties is kept visible but disabled with an explanatory tooltip, so the menu is
        ' never empty and shows why commands are missing.
        If DeviceGridPropertiesMenuItem IsNot Nothing Then
            DeviceGridPropertiesMenuItem.Visibility = Visibility.Visible
            DeviceGridPropertiesMenuItem.IsEnabled = False
            DeviceGridPropertiesMenuItem.ToolTip = "Device properties disabled: licence restricted mode"
        End If
    End Sub

    ''' <summary>
    ''' All three group items must exist, since each is written unconditionally below.
    ''' </summary>
    Private Sub PopulateDeviceGridGroupsMenu()
        If DeviceGridAddToGroupMenuItem Is Nothing OrElse DeviceGridRemoveFromGroupMenuItem Is Nothing OrElse DeviceGridManageGroupsMenuItem Is Nothing Then
            Return
        End If

        ' The membership targets are split into groups the selection can still join and groups it
        ' can leave. The enabled flags set here replace any values set earlier, and none of them
        ' looks at permissions.
        Dim targetDevices = GetSelectedDevicesForSend()
        Dim groups = GetMembershipTargets()
        Dim addableGroups = GetAddableMembershipTargets(targetDevices, groups)
        Dim removableGroups = GetRemovableMembershipTargets(targetDevices, groups)

        DeviceGridAddToGroupMenuItem.IsEnabled = targetDevices.Count > 0 AndAlso addableGroups.Count > 0
        DeviceGridRemoveFromGroupMenuItem.IsEnabled = targetDevices.Count > 0 AndAlso removableGroups.Count > 0
        DeviceGridManageGroupsMenuItem.IsEnabled = targetDevices.Count > 0

        PopulateDeviceGroupMembershipSubmenu(DeviceGridAddToGroupMenuItem, addableGroups, True)
        PopulateDeviceGroupMembershipSubmenu(DeviceGridRemoveFromGroupMenuItem, removableGroups, False)
    End Sub

    ''' <summary>
    ''' Returns Nothing for a missing device or an empty id, because the result links back to the
    ''' device by that id.
    ''' </summary>
    Private Shared Function BuildMonitorMutationFromDevice(device As StudioDevice) As MonitorTargetMutationDto
        If device Is Nothing OrElse device.DeviceId = Guid.Empty Then
            Return Nothing
        End If

        Dim name = If(device.DeviceName, String.Empty).Trim()
        ' Name and host fall back on each other. A device named "PC01" with a blank IP address
        ' gets host "PC01", and a device with only an IP address gets that address as its name.
        Dim targetHost = If(device.IpAddress, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(targetHost) Then
            targetHost = name
        End If

        If String.IsNullOrWhiteSpace(name) Then
            name = targetHost
        End If

        ' Both are blank only when the device has neither a name nor an address, and then no
        ' monitor can be built.
        If String.IsNullOrWhiteSpace(name) OrElse String.IsNullOrWhiteSpace(targetHost) Then
            Return Nothing
        End If

        ' The probe is ICMP with a 1000 ms timeout, and the target is reported down after 3
        ' consecutive failures. It polls at the same interval as the dashboard auto-refresh.
        Return New MonitorTargetMutationDto With {
            .Name = name,
            .TargetHost = targetHost,
            .CheckType = "ICMP",
            .IntervalSeconds = DashboardAutoRefreshIntervalSeconds,
            .TimeoutMilliseconds = 1000,
            .DownAfterFailures = 3,
            .IsEnabled = True,
            .LinkedDeviceId = device.DeviceId,
            .TargetType = "AlverixDevice",
            .MonitorKind = "AlverixDevice"
        }
    End Function

    ''' <summary>
    ''' Only approved, non-watched-user devices with an id and a name are offered. Names are trimmed
    ''' and deduplicated case-insensitively, so "pc01" and "PC01 " yield one entry, keeping
    ''' whichever comes first, and the list is sorted case-insensitively.
    ''' </summary>
    Private Function GetMonitorTargetHostSuggestions() As List(Of String)
        Return _devices.
            Where(Function(device) device IsNot Nothing AndAlso device.DeviceId <> Guid.Empty AndAlso device.IsApproved AndAlso Not device.IsWatchedUserObject AndAlso Not String.IsNullOrWhiteSpace(device.DeviceName)).
            Select(Function(device) device.DeviceName.Trim()).
            Distinct(StringComparer.OrdinalIgnoreCase).
            OrderBy(Function(name) name, StringComparer.OrdinalIgnoreCase).
            ToList()
    End Function

    Private Sub PopulateDeviceGroupMembershipSubmenu(parent As MenuItem, targets As List(Of MembershipTarget), addMembership As Boolean)
        ' Clearing first keeps repeated menu openings from stacking duplicate entries.
        parent.Items.Clear()
        ' An empty list gets one disabled placeholder instead of an empty submenu, with wording
        ' that depends on the direction.
        If targets.Count = 0 Then
            parent.Items.Add(New MenuItem With {
                .Header = If(addMembership, "No groups available", "No removable memberships"),
                .IsEnabled = False
            })
            Return
        End If

        If addMembership Then
            PopulateAddMembershipSubmenu(parent, targets)
        Else
            ' Removal targets are shown flat and sorted by name, with no hierarchy or indentation.
            For Each target In targets.OrderBy(Function(item) item.Name, StringComparer.OrdinalIgnoreCase)
                parent.Items.Add(CreateMembershipMenuItem(target, addMembership))
            Next
        End If
    End Sub

    Private Sub PopulateAddMembershipSubmenu(parent As MenuItem, targets As List(Of MembershipTarget))
        ' Only the first watched target is placed at the top. Any further watched targets are
        ' excluded from both this slot and the group tree below.
        Dim watchedRoot = targets.FirstOrDefault(Function(target) target.IsWatched)
        If watchedRoot IsNot Nothing Then
            parent.Items.Add(CreateMembershipMenuItem(watchedRoot, True, 0))
        End If

        ' Targets with an empty GroupId are left out of the tree, since children are matched by
        ' parent id.
        Dim infrastructureGroups = targets.
            Where(Function(target) target IsNot Nothing AndAlso Not target.IsWatched AndAlso target.GroupId <> Guid.Empty).
            ToList()

        ' The separator appears only when there is something on both sides of it.
        If watchedRoot IsNot Nothing AndAlso infrastructureGroups.Count > 0 Then
            parent.Items.Add(New Separator())
        End If

        ' Starts the tree walk at top-level groups, which are the ones whose ParentGroupId is
        ' Nothing.
        AddFlatMembershipTargetItems(parent, infrastructureGroups, Nothing, 0)
    End Sub

    ''' <summary>
    ''' Builds a depth-first, pre-order flat list. Each group is followed immediately by its
    ''' descendants, one indent level deeper: root A at level 0, then child B at level 1, then A's
    ''' next sibling. A group whose parent is not in targets is never reached.
    ''' </summary>
    Private Sub AddFlatMembershipTargetItems(parent As ItemsControl, targets As List(Of MembershipTarget), parentGroupId As Guid?, level As Integer)
        ' Nullable.Equals matches Nothing with Nothing, so the top-level call selects root groups.
        ' Ties on name are broken by GroupId, so equal names keep a stable order between openings.
        Dim children = targets.
            Where(Function(target) Nullable.Equals(target.ParentGroupId, parentGroupId)).
            OrderBy(Function(target) target.Name, StringComparer.OrdinalIgnoreCase).
            ThenBy(Function(target) target.GroupId).
            ToList()

        For Each child In children
            parent.Items.Add(CreateMembershipMenuItem(child, True, level))
            AddFlatMembershipTargetItems(parent, targets, child.GroupId, level + 1)
        Next
    End Sub

    ''' <summary>
    ''' The target is stored in Tag so the shared click handlers can tell which group was chosen.
    ''' </summary>
    Private Function CreateMembershipMenuItem(target As MembershipTarget, addMembership As Boolean, Optional indentLevel As Integer = 0) As MenuItem
        Dim item As New MenuItem With {
            .Header = target.Name,
            .Tag = target
        }
        ' Indentation is applied only to add items, at 18 units per level: level 2 gets a 36-unit
        ' left margin. Level 0 and removal items keep a plain string header.
        If addMembership AndAlso indentLevel > 0 Then
            item.Header = New TextBlock With {
                .Text = target.Name,
                .Margin = New Thickness(indentLevel * 18, 0, 0, 0)
            }
        End If

        ' The direction flag picks the handler, so one factory serves both submenus.
        If addMembership Then
            AddHandler item.Click, AddressOf AddSelectedDevicesToGroupMenuItem_Click
        Else
            AddHandler item.Click, AddressOf RemoveSelectedDevicesFromGroupMenuItem_Click
        End If

        Return item
    End Function

End Class
End Namespace
