' Handles main-window commands that change device membership in a group or the watched set, remove
' watched users, and run actions on selected online devices. Each command reads the current
' selection and stops when it is empty, then passes the devices or keys to the admin connection,
' either directly or through a shared action routine. Every server call shown uses the same
' window-level cancellation token. After watched users are removed, both the watched-user list and
' the device list are fetched again and reapplied to the window.
Imports System.IO.Packaging
Imports System.Text.Json
Imports System.Windows
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services

Namespace Shell
    Partial Public Class MainWindow
        Inherits Window

        ''' <summary>
        ''' Two flags choose one of four server calls, and GroupId is used only when the target is
        ''' not the watched set. For example, IsWatched False with addMembership True calls
        ''' AddDevicesToGroupAsync with target.GroupId.
        ''' </summary>
        Private Async Function ApplyMembershipChangeAsync(target As MembershipTarget, deviceIds As List(Of Guid), addMembership As Boolean) As Task(Of GroupMembershipChangeResponseDto)
            If target.IsWatched Then
                If addMembership Then
                    Return Await _adminConnection.AddDevicesToWatchedAsync(deviceIds, _connectionCancellation.Token)
                End If

                Return Await _adminConnection.RemoveDevicesFromWatchedAsync(deviceIds, _connectionCancellation.Token)
            End If

            If addMembership Then
                Return Await _adminConnection.AddDevicesToGroupAsync(target.GroupId, deviceIds, _connectionCancellation.Token)
            End If

            Return Await _adminConnection.RemoveDevicesFromGroupAsync(target.GroupId, deviceIds, _connectionCancellation.Token)
        End Function

        ''' <summary>
        ''' Async Sub is required by the event handler signature; errors other than cancellation are
        ''' caught inside the awaited method.
        ''' </summary>
        Private Async Sub RemoveSelectedWatchedUsersMenuItem_Click(sender As Object, e As RoutedEventArgs)
            Await RemoveSelectedWatchedUsersAsync()
        End Sub

        Private Async Function RemoveSelectedWatchedUsersAsync() As Task
            Dim selectedRows = GetSelectedWatchedUserRows()
            If selectedRows.Count = 0 Then
                Return
            End If

            ' Both the window's tracked state and the connection's own flag must report sign-in
            ' before any change is sent.
            If _connectionState <> StudioAdminConnectionState.Authenticated OrElse Not _adminConnection.IsAuthenticated Then
                AlverixDialogService.ShowInfo(Me, "Watched Users", "Connect and sign in to Alverix Server before changing watched users.")
                Return
            End If

            StatusText.Text = $"Removing {selectedRows.Count} watched user(s)..."

            Try
                ' Removals run one at a time in selection order. If one fails, the rest are
                ' skipped, the earlier removals stay in effect, and the lists are not refreshed.
                For Each item In selectedRows
                    Await _adminConnection.RemoveWatchedUserAsync(item.WatchedUserKey, _connectionCancellation.Token)
                Next

                ' The lists are read again only after every removal succeeds, so the display shows
                ' the server state rather than a local edit.
                Dim watchedUsers = Await _adminConnection.GetWatchedUsersAsync(_connectionCancellation.Token, False)
                Dim devices = Await _adminConnection.GetDeviceListAsync(_connectionCancellation.Token)
                ApplyWatchedUsers(watchedUsers)
                ApplyDeviceList(devices)
                StatusText.Text = $"Removed {selectedRows.Count} watched user(s)."
            Catch ex As OperationCanceledException
                Throw
            Catch ex As Exception
                ShowGroupManagementError("Watched Users", ex.Message)
            End Try
        End Function

        Private Async Sub SendMessageMenuItem_Click(sender As Object, e As RoutedEventArgs)
            ' The selector receives the action name. An empty result ends the handler without any
            ' server call.
            Dim selectedDevices = GetSelectedOnlineDevicesForNormalAction("Send Message")
            If selectedDevices.Count = 0 Then
                Return
            End If

            Await ShowSendMessageDialogForDevicesAsync(selectedDevices)
        End Sub

        Private Async Sub LockSelectedDevicesMenuItem_Click(sender As Object, e As RoutedEventArgs)
            Dim selectedDevices = GetSelectedOnlineDevicesForNormalAction("Lock Device")
            If selectedDevices.Count = 0 Then
                Return
            End If

            ' The connection method is passed as a delegate, so lock, inventory refresh and DNS
            ' flush all go through the same routine.
            Await ExecuteSelectedDeviceActionAsync("Lock Device", AddressOf _adminConnection.LockDevicesAsync, selectedDevices)
        End Sub

        Private Async Sub RefreshInventorySelectedDevicesMenuItem_Click(sender As Object, e As RoutedEventArgs)
            Dim selectedDevices = GetSelectedOnlineDevicesForNormalAction("Refresh Inventory")
            If selectedDevices.Count = 0 Then
                Return
            End If

            Await ExecuteSelectedDeviceActionAsync("Refresh Inventory", AddressOf _adminConnection.RefreshInventoryDevicesAsync, selectedDevices)
        End Sub

        Private Async Sub FlushDnsCacheSelectedDevicesMenuItem_Click(sender As Object, e As RoutedEventArgs)
            Dim selectedDevices = GetSelectedOnlineDevicesForNormalAction("Flush DNS Cache")
            If selectedDevices.Count = 0 Then
                Return
            End If

            Await ExecuteSelectedDeviceActionAsync("Flush DNS Cache", AddressOf _adminConnection.FlushDnsCacheDevicesAsync, selectedDevices)
        End Sub

    End Class

End Namespace
