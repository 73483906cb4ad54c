' Handles the notification list's actions and refreshes the groups pane from the admin connection.
' Every notification handler first requires an authenticated connection and then awaits the server
' call with the shared connection cancellation token. Only after that call succeeds does it change
' the local _notifications rows and refresh the empty-state display. Cancellation is swallowed
' silently, and any other failure is shown in StatusText with the local rows left unchanged.
Option Strict On
Option Explicit On

Imports System.Net.Sockets
Imports System.Net.Http
Imports System.Collections.Concurrent
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Automation
Imports System.Windows.Automation.Peers
Imports System.Windows.Automation.Provider
Imports System.Windows.Threading
Imports System.Text.Json
Imports System.Linq
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Models
Imports Alverix.Studio.Shell
Imports System.Security.Cryptography
Imports Alverix.Studio.Services
Imports NLog


Namespace Shell
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' When refreshDevices is set, devices and watched users are fetched first and applied with
    ''' watched users before the device list; groups are then fetched and applied with
    ''' preferredScope. Exceptions are not caught here and reach the caller.
    ''' </summary>
    Private Async Function RefreshGroupsPaneAsync(preferredScope As ScopeItem, refreshDevices As Boolean) As Task
        If refreshDevices Then
            Dim deviceResponse = Await _adminConnection.GetDeviceListAsync(_connectionCancellation.Token)
            Dim watchedUsersResponse = Await _adminConnection.GetWatchedUsersAsync(_connectionCancellation.Token, False)
            ApplyWatchedUsers(watchedUsersResponse)
            ApplyDeviceList(deviceResponse)
        End If
        Dim groupsResponse = Await _adminConnection.GetGroupListAsync(_connectionCancellation.Token)
        ApplyGroupList(groupsResponse, preferredScope)
        UpdateStatus()
    End Function

    Private Async Sub NotificationsList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim row = TryCast(NotificationsList.SelectedItem, NotificationRow)
        ' Rows already read are skipped, so re-selecting one sends no request.
        If row Is Nothing OrElse row.IsRead OrElse _connectionState <> StudioAdminConnectionState.Authenticated Then
            Return
        End If

        Try
            Await _adminConnection.MarkNotificationReadAsync(row.NotificationId, _connectionCancellation.Token, True)
            ' The row is changed only after the server confirms, so if the call fails the row
            ' stays unread and selecting it again retries.
            row.IsRead = True
            row.ReadUtc = DateTimeOffset.UtcNow
            UpdateNotificationsEmptyState()
        Catch ex As OperationCanceledException
        Catch ex As Exception
            StatusText.Text = $"Could not mark notification read: {ex.Message}"
        End Try
    End Sub

    Private Async Sub NotificationsMarkAllReadButton_Click(sender As Object, e As RoutedEventArgs)
        If _connectionState <> StudioAdminConnectionState.Authenticated Then Return
        Try
            Await _adminConnection.MarkAllNotificationsReadAsync(_connectionCancellation.Token)
            For Each row In _notifications
                row.IsRead = True
                ' Rows that already had a read time keep it; only rows read by this call get the
                ' current time.
                If Not row.ReadUtc.HasValue Then row.ReadUtc = DateTimeOffset.UtcNow
            Next
            UpdateNotificationsEmptyState()
        Catch ex As OperationCanceledException
        Catch ex As Exception
            StatusText.Text = $"Could not mark notifications read: {ex.Message}"
        End Try
    End Sub

    Private Async Sub NotificationsClearAllButton_Click(sender As Object, e As RoutedEventArgs)
        If _connectionState <> StudioAdminConnectionState.Authenticated Then Return
        ' Null rows and rows with Guid.Empty ids are left out of the request; if none remain,
        ' nothing is sent and the list is kept.
        Dim ids = _notifications.Where(Function(row) row IsNot Nothing AndAlso row.NotificationId <> Guid.Empty) _
            .Select(Function(row) row.NotificationId) _
            .ToList()
        If ids.Count = 0 Then Return
        Try
            Await _adminConnection.DeleteNotificationsAsync(ids, _connectionCancellation.Token)
            ' Clears every local row, including any that were left out of the request.
            _notifications.Clear()
            UpdateNotificationsEmptyState()
        Catch ex As OperationCanceledException
        Catch ex As Exception
            StatusText.Text = $"Could not clear notifications: {ex.Message}"
        End Try
    End Sub

    Private Async Sub NotificationDismissButton_Click(sender As Object, e As RoutedEventArgs)
        ' Marking the routed click handled stops it from bubbling further to handlers on ancestor
        ' elements.
        e.Handled = True
        Dim button = TryCast(sender, Button)
        ' The button's Tag holds the row it dismisses; any other Tag ends the handler.
        Dim row = TryCast(button?.Tag, NotificationRow)
        If row Is Nothing OrElse _connectionState <> StudioAdminConnectionState.Authenticated Then Return
        Try
            Await _adminConnection.DeleteNotificationAsync(row.NotificationId, _connectionCancellation.Token)
            _notifications.Remove(row)
            UpdateNotificationsEmptyState()
        Catch ex As OperationCanceledException
        Catch ex As Exception
            StatusText.Text = $"Could not dismiss notification: {ex.Message}"
        End Try
    End Sub

End Class
End Namespace
