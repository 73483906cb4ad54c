' Partial window code behind the device grid: it works out which watched/group memberships
' selected devices can gain or lose, saves and restores grid selection by device ID, and drives
' column visibility through a header context menu, a columns dialog and a reset. It also swaps the
' grid into a compact pending-approval layout and back, and hosts per-device actions such as
' sending a file, opening the C$ share and filling the external tools menu. Bulk column changes
' run with _isApplyingDeviceGridColumns raised and always cleared in a Finally block.
' _pendingApprovalLayoutActive and _normalDeviceGridLayoutSnapshot change together, so the layout
' saved on entering the compact view is the one restored on leaving it.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Globalization
Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Interop
Imports Alverix.Common.Services
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Controls.Admin
Imports Alverix.Studio.Controls.Console
Imports Alverix.Studio.Controls.DeviceList
Imports Alverix.Studio.Devices
Imports Alverix.Studio.Devices.Discovery
Imports Alverix.Studio.Devices.Monitoring
Imports Alverix.Studio.Devices.NetworkServices
Imports Alverix.Studio.Infrastructure
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services
Imports Alverix.Studio.Services.Admin
Imports Microsoft.Win32
Imports NLog

Namespace Shell
Partial Class MainWindow
    Inherits Window

    ''' <summary>
    ''' The watched pseudo-target always comes first, then custom groups sorted by name ignoring
    ''' case, skipping null summaries and empty group IDs; for example, groups "beta" and "Alpha"
    ''' give Watched, Alpha, beta.
    ''' </summary>
    Private Function GetMembershipTargets() As List(Of MembershipTarget)
        Dim targets As New List(Of MembershipTarget) From {
            MembershipTarget.ForWatched()
        }

        targets.AddRange(_customGroupSummaries _
            .Where(Function(item) item IsNot Nothing AndAlso item.GroupId <> Guid.Empty) _
            .OrderBy(Function(item) item.Name, StringComparer.OrdinalIgnoreCase) _
            .Select(Function(item) MembershipTarget.ForGroup(item.GroupId, item.Name, item.ParentGroupId, item.FullPath)))

        Return targets
    End Function

    ''' <summary>
    ''' A target is offered for adding when at least one selected device lacks it; with two devices
    ''' where only one is already in group G, G is still offered. A null or empty device list gives
    ''' an empty result, and null targets count as none.
    ''' </summary>
    Private Function GetAddableMembershipTargets(devices As List(Of StudioDevice), targets As List(Of MembershipTarget)) As List(Of MembershipTarget)
        If devices Is Nothing OrElse devices.Count = 0 Then
            Return New List(Of MembershipTarget)()
        End If

        Return (If(targets, New List(Of MembershipTarget)())).
            Where(Function(target) devices.Any(Function(device) Not DeviceHasMembership(device, target))).
            ToList()
    End Function

    ''' <summary>
    ''' A target is offered for removal when at least one selected device belongs to it directly;
    ''' null or empty inputs give an empty list, as in the add case.
    ''' </summary>
    Private Function GetRemovableMembershipTargets(devices As List(Of StudioDevice), targets As List(Of MembershipTarget)) As List(Of MembershipTarget)
        If devices Is Nothing OrElse devices.Count = 0 Then
            Return New List(Of MembershipTarget)()
        End If

        Return (If(targets, New List(Of MembershipTarget)())).
            Where(Function(target) devices.Any(Function(device) DeviceHasDirectMembership(device, target))).
            ToList()
    End Function

    ''' <summary>
    ''' Membership is currently decided by the direct check alone, so the add and remove lists use
    ''' the same test with opposite sense.
    ''' </summary>
    Private Shared Function DeviceHasMembership(device As StudioDevice, target As MembershipTarget) As Boolean
        Return DeviceHasDirectMembership(device, target)
    End Function

    ''' <summary>
    ''' For the watched target the device's IsWatched flag decides; for a group target only
    ''' DirectGroupIds is consulted, and a null list counts as not a member.
    ''' </summary>
    Private Shared Function DeviceHasDirectMembership(device As StudioDevice, target As MembershipTarget) As Boolean
        If device Is Nothing OrElse target Is Nothing Then
            Return False
        End If

        If target.IsWatched Then
            Return device.IsWatched
        End If

        Return device.DirectGroupIds IsNot Nothing AndAlso device.DirectGroupIds.Contains(target.GroupId)
    End Function

    ''' <summary>
    ''' Selection is cleared first, then only items currently in the grid whose DeviceId is wanted
    ''' are reselected; IDs with no matching row are ignored, and a null argument just leaves
    ''' nothing selected.
    ''' </summary>
    Private Sub RestoreDeviceGridSelection(deviceIds As IEnumerable(Of Guid))
        Dim wantedIds As New HashSet(Of Guid)(If(deviceIds, Enumerable.Empty(Of Guid)()))
        DeviceGrid.SelectedItems.Clear()

        For Each device In DeviceGrid.Items.OfType(Of StudioDevice)()
            If wantedIds.Contains(device.DeviceId) Then
                DeviceGrid.SelectedItems.Add(device)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns distinct, non-empty device IDs in selection order, in the form
    ''' RestoreDeviceGridSelection accepts; a missing grid yields an empty list.
    ''' </summary>
    Private Function CaptureDeviceGridSelection() As List(Of Guid)
        If DeviceGrid Is Nothing Then
            Return New List(Of Guid)()
        End If

        Return DeviceGrid.SelectedItems.
            OfType(Of StudioDevice)().
            Where(Function(device) device IsNot Nothing AndAlso device.DeviceId <> Guid.Empty).
            Select(Function(device) device.DeviceId).
            Distinct().
            ToList()
    End Function

    ''' <summary>
    ''' Keeps only watched-user rows with a non-blank key and collapses rows sharing a key, ignoring
    ''' case, to the first selected one.
    ''' </summary>
    Private Function GetSelectedWatchedUserRows() As List(Of StudioDevice)
        If DeviceGrid Is Nothing Then
            Return New List(Of StudioDevice)()
        End If

        Return DeviceGrid.SelectedItems.
            OfType(Of StudioDevice)().
            Where(Function(device) device IsNot Nothing AndAlso device.IsWatchedUserObject AndAlso Not String.IsNullOrWhiteSpace(device.WatchedUserKey)).
            GroupBy(Function(device) device.WatchedUserKey, StringComparer.OrdinalIgnoreCase).
            Select(Function(group) group.First()).
            ToList()
    End Function

    ''' <summary>
    ''' While the compact pending-approval layout is shown, the right-click is swallowed so columns
    ''' cannot be changed from the menu.
    ''' </summary>
    Private Sub DeviceGridColumnHeader_PreviewMouseRightButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If _pendingApprovalLayoutActive Then
            e.Handled = True
            Return
        End If

        Dim header = TryCast(sender, DataGridColumnHeader)
        If header Is Nothing OrElse header.Column Is Nothing Then
            Return
        End If

        ' Headers belonging to any other DataGrid are left to their normal handling and are not
        ' marked handled.
        If FindVisualParent(Of DataGrid)(header) IsNot DeviceGrid Then
            Return
        End If

        Dim menu = CreateDeviceGridColumnHeaderContextMenu()
        menu.PlacementTarget = header
        menu.IsOpen = True
        e.Handled = True
    End Sub

    ''' <summary>
    ''' One checkable item per common column that exists in the grid; required columns appear
    ''' checked but disabled, and each item's Tag carries the column key read back by the click
    ''' handler.
    ''' </summary>
    Private Function CreateDeviceGridColumnHeaderContextMenu() As ContextMenu
        Dim menu As New ContextMenu()

        For Each definition In DeviceGridColumnDefinitions.Where(Function(item) item.IsCommon)
            Dim column = FindDeviceGridColumn(definition.Key)
            If column Is Nothing Then
                Continue For
            End If

            Dim item As New MenuItem() With {
                .Header = definition.Header,
                .IsCheckable = True,
                .IsChecked = column.Visibility = Visibility.Visible,
                .IsEnabled = Not definition.IsRequired,
                .Tag = definition.Key
            }
            AddHandler item.Click, AddressOf DeviceGridColumnMenuItem_Click
            menu.Items.Add(item)
        Next

        menu.Items.Add(New Separator())

        Dim moreItem As New MenuItem() With {
            .Header = "More columns..."
        }
        AddHandler moreItem.Click, AddressOf MoreDeviceGridColumnsMenuItem_Click
        menu.Items.Add(moreItem)

        Dim resetItem As New MenuItem() With {
            .Header = "Reset columns"
        }
        AddHandler resetItem.Click, AddressOf ResetDeviceGridColumnsMenuItem_Click
        menu.Items.Add(resetItem)

        Return menu
    End Function

    Private Sub DeviceGridColumnMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Dim item = TryCast(sender, MenuItem)
        If item Is Nothing Then
            Return
        End If

        ' The key comes back from Tag. Because the item is checkable, IsChecked has already been
        ' toggled when Click fires, so it holds the new wanted state.
        Dim key = Convert.ToString(item.Tag, CultureInfo.InvariantCulture)
        Dim definition = DeviceGridColumnDefinitions.FirstOrDefault(Function(candidate) candidate.Key = key)
        If definition Is Nothing OrElse definition.IsRequired Then
            Return
        End If

        SetDeviceGridColumnVisible(key, item.IsChecked)
        ' A single toggle only schedules a save, while the dialog and reset paths below save
        ' immediately after their batch.
        ScheduleDeviceGridColumnLayoutSave()
    End Sub

    ''' <summary>
    ''' Unlike the context menu, the dialog lists every definition, not only the common ones, with
    ''' each option's current visibility read from the live column.
    ''' </summary>
    Private Sub MoreDeviceGridColumnsMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Dim options = DeviceGridColumnDefinitions.Select(
            Function(definition)
                Dim column = FindDeviceGridColumn(definition.Key)
                Return New DeviceGridColumnOption() With {
                    .Key = definition.Key,
                    .Header = definition.Header,
                    .Category = definition.Category,
                    .IsVisible = column IsNot Nothing AndAlso column.Visibility = Visibility.Visible,
                    .IsRequired = definition.IsRequired
                }
            End Function).ToList()

        Dim dialog As New DeviceGridColumnsDialog(options) With {
            .Owner = Me
        }

        ' Cancelling or closing the dialog leaves every column unchanged.
        If Not dialog.ShowDialog().GetValueOrDefault(False) Then
            Return
        End If

        Dim visibleKeys = dialog.GetVisibleColumnKeys()
        _isApplyingDeviceGridColumns = True
        Try
            For Each definition In DeviceGridColumnDefinitions
                ' Required columns are forced visible whatever the dialog returned; every other
                ' column follows whether its key is in the returned set.
                SetDeviceGridColumnVisible(definition.Key, definition.IsRequired OrElse visibleKeys.Contains(definition.Key))
            Next
        Finally
            _isApplyingDeviceGridColumns = False
        End Try

        SaveDeviceGridColumnLayout()
    End Sub

    Private Sub ResetDeviceGridColumnsMenuItem_Click(sender As Object, e As RoutedEventArgs)
        ResetDeviceGridColumns()
    End Sub

    ''' <summary>
    ''' Columns are laid out in definition order, and a definition with no matching column is
    ''' skipped without using an index; with definitions A, B, C and B missing, A gets index 0 and C
    ''' gets 1. Widths go back to their defaults and required columns stay visible.
    ''' </summary>
    Private Sub ResetDeviceGridColumns()
        _isApplyingDeviceGridColumns = True
        Try
            Dim displayIndex = 0
            For Each definition In DeviceGridColumnDefinitions
                Dim column = FindDeviceGridColumn(definition.Key)
                If column Is Nothing Then
                    Continue For
                End If

                column.Visibility = If(definition.DefaultVisible OrElse definition.IsRequired, Visibility.Visible, Visibility.Collapsed)
                column.Width = New DataGridLength(definition.DefaultWidth)
                column.DisplayIndex = displayIndex
                displayIndex += 1
            Next
        Finally
            _isApplyingDeviceGridColumns = False
        End Try

        ' The sort is reset and the layout saved only after the flag is cleared, so both see the
        ' finished column state.
        ResetDeviceGridSortToDefault(True)
        SaveDeviceGridColumnLayout()
    End Sub

    Private Sub SetDeviceGridColumnVisible(key As String, isVisible As Boolean)
        Dim column = FindDeviceGridColumn(key)
        If column Is Nothing Then
            Return
        End If

        ' A required column is simply kept visible and the rest of the method, including the sort
        ' check, is skipped.
        Dim definition = GetDeviceGridColumnDefinition(column)
        If definition IsNot Nothing AndAlso definition.IsRequired Then
            column.Visibility = Visibility.Visible
            Return
        End If

        ' The sort state is read before hiding, so that hiding the column that currently sorts the
        ' grid falls back to the default sort instead of leaving a hidden sort key.
        Dim wasSorted = column.SortDirection.HasValue
        column.Visibility = If(isVisible, Visibility.Visible, Visibility.Collapsed)
        EnsureRequiredDeviceGridColumnsVisible()

        If Not isVisible AndAlso wasSorted Then
            ResetDeviceGridSortToDefault(True)
        End If
    End Sub

    Private Function IsPendingApprovalScopeSelected() As Boolean
        Return _selectedScope IsNot Nothing AndAlso
               _selectedScope.IsSystemView AndAlso
               String.Equals(_selectedScope.SystemViewKey, SystemViewPendingApproval, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The normal layout is snapshotted only on the transition into the pending-approval scope, so
    ''' repeated calls while it is selected do not overwrite the saved layout with the compact one.
    ''' </summary>
    Private Sub UpdatePendingApprovalDeviceGridLayout()
        If IsPendingApprovalScopeSelected() Then
            If Not _pendingApprovalLayoutActive Then
                _normalDeviceGridLayoutSnapshot = CaptureDeviceGridLayout()
                ApplyPendingApprovalDeviceGridLayout()
            End If

            Return
        End If

        If _pendingApprovalLayoutActive Then
            RestoreNormalDeviceGridLayout()
        End If
    End Sub

    ''' <summary>
    ''' Only columns registered in _deviceGridColumnKeys are recorded; if several report a sort
    ''' direction, the last one in column order becomes the saved sort.
    ''' </summary>
    Private Function CaptureDeviceGridLayout() As DeviceGridLayoutSnapshot
        Dim snapshot As New DeviceGridLayoutSnapshot()
        For Each column In DeviceGrid.Columns
            Dim key As String = Nothing
            If _deviceGridColumnKeys.TryGetValue(column, key) Then
                snapshot.Columns.Add(New DeviceGridColumnSnapshot() With {
                    .Key = key,
                    .IsVisible = column.Visibility = Visibility.Visible,
                    .DisplayIndex = column.DisplayIndex,
                    .Width = column.Width
                })

                If column.SortDirection.HasValue Then
                    snapshot.SortColumnKey = key
                    snapshot.SortDirection = column.SortDirection
                End If
            End If
        Next

        Return snapshot
    End Function

    ''' <summary>
    ''' Each keyed column's position in compactOrder becomes its display index, e.g. "last-seen"
    ''' goes to 3; keyed columns not listed are collapsed, and widths are left as they were.
    ''' </summary>
    Private Sub ApplyPendingApprovalDeviceGridLayout()
        _pendingApprovalLayoutActive = True
        _isApplyingDeviceGridColumns = True
        Try
            Dim compactOrder = {
                "device-name",
                "reassociation",
                "reassociation-evidence",
                "last-seen",
                "status"
            }
            For Each column In DeviceGrid.Columns
                Dim key As String = Nothing
                If Not _deviceGridColumnKeys.TryGetValue(column, key) Then
                    Continue For
                End If

                Dim displayIndex = Array.FindIndex(compactOrder, Function(candidate) candidate = key)
                column.Visibility = If(displayIndex >= 0, Visibility.Visible, Visibility.Collapsed)
                If displayIndex >= 0 Then
                    column.DisplayIndex = displayIndex
                End If
            Next
        Finally
            _isApplyingDeviceGridColumns = False
        End Try
    End Sub

    ''' <summary>
    ''' The active flag and snapshot are cleared before anything else, so the grid counts as being
    ''' in the normal layout even when no snapshot exists.
    ''' </summary>
    Private Sub RestoreNormalDeviceGridLayout()
        Dim snapshot = _normalDeviceGridLayoutSnapshot
        _pendingApprovalLayoutActive = False
        _normalDeviceGridLayoutSnapshot = Nothing
        If snapshot Is Nothing Then
            Return
        End If

        _isApplyingDeviceGridColumns = True
        Try
            ' Display indexes are applied in ascending order so that moving a later column does
            ' not shift the columns already placed before it.
            For Each item In snapshot.Columns.OrderBy(Function(column) column.DisplayIndex)
                Dim column = FindDeviceGridColumn(item.Key)
                If column Is Nothing Then
                    Continue For
                End If

                column.Width = item.Width
                column.Visibility = If(item.IsVisible, Visibility.Visible, Visibility.Collapsed)
                column.DisplayIndex = item.DisplayIndex
            Next

            EnsureRequiredDeviceGridColumnsVisible()
        Finally
            _isApplyingDeviceGridColumns = False
        End Try

        ' A saved sort is reapplied through ApplyDeviceGridSort; otherwise both the view's sort
        ' descriptions and each column's sort arrow are cleared, with _isApplyingDeviceGridSort
        ' raised around the change.
        If snapshot.SortDirection.HasValue AndAlso Not String.IsNullOrWhiteSpace(snapshot.SortColumnKey) Then
            ApplyDeviceGridSort(snapshot.SortColumnKey, snapshot.SortDirection.Value)
        Else
            _isApplyingDeviceGridSort = True
            Try
                If _deviceView IsNot Nothing Then
                    _deviceView.SortDescriptions.Clear()
                End If

                For Each column In DeviceGrid.Columns
                    column.SortDirection = Nothing
                Next
            Finally
                _isApplyingDeviceGridSort = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The toolbar button and the menu item share one path into the send-file dialog.
    ''' </summary>
    Private Sub SendFileButton_Click(sender As Object, e As RoutedEventArgs)
        ShowSendFileDialogForSelectedDevice()
    End Sub

    Private Sub SendFileMenuItem_Click(sender As Object, e As RoutedEventArgs)
        ShowSendFileDialogForSelectedDevice()
    End Sub

    ''' <summary>
    ''' Exactly one selected device is required, and a blank share path from BuildCSharePath stops
    ''' with a message. The path is opened through the shell, and any exception is reported both in
    ''' the status bar and on the console pane.
    ''' </summary>
    Private Sub ConnectCShareSelectedDeviceMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Dim devices = GetSelectedDevicesForSend()
        If devices.Count <> 1 Then
            AlverixDialogService.ShowInfo(Me, "Connect to C$", "Select one device before opening C$.")
            Return
        End If

        Dim sharePath = BuildCSharePath(devices(0))
        If String.IsNullOrWhiteSpace(sharePath) Then
            AlverixDialogService.ShowInfo(Me, "Connect to C$", "The selected device does not have a usable name or IP address.")
            Return
        End If

        Try
            Process.Start(New ProcessStartInfo() With {
                .FileName = sharePath,
                .UseShellExecute = True
            })
            StatusText.Text = String.Format("Opening {0}...", sharePath)
        Catch ex As Exception
            StatusText.Text = String.Format("Connect to C$ failed: {0}", ex.Message)
            _consolePane.AppendError(String.Format("Connect to C$ failed for {0}: {1}", sharePath, ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' The menu is emptied, hidden and disabled on every call, and is only refilled when external
    ''' tools may be viewed and exactly one device is selected. Tools are then filtered to those
    ''' available on managed devices, with token values built from that device.
    ''' </summary>
    Private Sub PopulateDeviceExternalToolsMenu(selectedDevices As List(Of StudioDevice))
        If DeviceGridExternalToolsMenuItem Is Nothing Then
            Return
        End If

        DeviceGridExternalToolsMenuItem.Items.Clear()
        DeviceGridExternalToolsMenuItem.Visibility = Visibility.Collapsed
        DeviceGridExternalToolsMenuItem.IsEnabled = False

        If _canViewExternalTools AndAlso selectedDevices IsNot Nothing AndAlso selectedDevices.Count = 1 Then
            Dim tokenValues = BuildDeviceExternalToolTokenValues(selectedDevices(0))
            PopulateExternalToolsMenu(DeviceGridExternalToolsMenuItem, Function(tool As ExternalToolDto) tool.AvailableOnManagedDevices, tokenValues)
        End If
    End Sub

End Class
End Namespace
