' Acknowledges monitor alerts through the admin connection, then refreshes the monitor and
' notification views, and handles two toolbar button clicks. Acknowledgement checks permission,
' cleans the IDs, requires an authenticated admin session, and calls the single or batch API. Only
' a successful call leads to LoadMonitorAsync and then ReloadNotificationsAsync. All calls share
' _adminConnection and the _connectionCancellation token, and failures are reported in StatusText.
Imports System.Windows
Imports System.Windows.Markup
Imports Alverix.Studio.Services

Namespace Shell
    Partial Public Class MainWindow
        Inherits Window

        Private Async Function AcknowledgeMonitorAlertsAsync(alertIds As IReadOnlyCollection(Of Guid)) As Task
            If Not HasAnyPermission("monitor.acknowledge", "monitor.manage") Then
                AlverixDialogService.ShowInfo(Me, "Acknowledge Monitor Alert", "Permission denied.")
                Return
            End If

            ' A null collection counts as empty, and empty GUIDs and duplicates are dropped, so
            ' {a, a, Guid.Empty} becomes {a} and takes the single-alert call.
            Dim ids = (If(alertIds, Array.Empty(Of Guid)())).Where(Function(id) id <> Guid.Empty).Distinct().ToList()
            If ids.Count = 0 OrElse Not IsAdminAuthenticated() Then
                Return
            End If

            Dim acknowledged = False
            Try
                If ids.Count = 1 Then
                    Await _adminConnection.AcknowledgeMonitorAlertAsync(ids(0), _connectionCancellation.Token)
                Else
                    Await _adminConnection.AcknowledgeMonitorAlertsAsync(ids, _connectionCancellation.Token)
                End If
                acknowledged = True
            Catch ex As OperationCanceledException
                StatusText.Text = "Monitor alert acknowledgement was cancelled."
            Catch ex As Exception
                StatusText.Text = $"Unable to acknowledge monitor alert(s). {ex.Message}"
                acknowledged = False
            End Try

            ' A failed or cancelled acknowledgement returns here, leaving the monitor and
            ' notification views unrefreshed.
            If Not acknowledged Then
                Return
            End If

            Await LoadMonitorAsync(False)
            Await ReloadNotificationsAsync()
        End Function

        Private Async Function ReloadNotificationsAsync() As Task
            If _connectionState <> StudioAdminConnectionState.Authenticated Then
                Return
            End If

            Try
                Dim response = Await _adminConnection.GetRecentNotificationsAsync(_connectionCancellation.Token, 50, True)
                ApplyNotifications(response)
            Catch ex As OperationCanceledException
                ' Cancellation reaches the caller instead of StatusText, and
                ' AcknowledgeMonitorAlertsAsync does not catch it because its reload runs outside
                ' its Try.
                Throw
            Catch ex As Exception
                StatusText.Text = $"Could not refresh notifications: {ex.Message}"
            End Try
        End Function

        Private Async Sub SecurityPostureRefreshButton_Click(sender As Object, e As RoutedEventArgs)
            If _securityPosturePanel Is Nothing Then
                Return
            End If

            ' Disabling the button blocks overlapping loads from repeated clicks, and Finally
            ' re-enables it even when LoadAsync throws.
            SecurityPostureRefreshButton.IsEnabled = False
            Try
                Await _securityPosturePanel.LoadAsync()
            Finally
                SecurityPostureRefreshButton.IsEnabled = True
            End Try
        End Sub

        Private Async Sub StartScanButton_Click(sender As Object, e As RoutedEventArgs)
            Await StartLocalScanAsync()
        End Sub
    End Class
End Namespace
