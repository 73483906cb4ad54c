' Pauses or resumes the monitors selected in the grid, and acknowledges monitor alerts, in
' response to button clicks. Pause and resume share one routine. It checks permission, selection
' and sign-in, then asks once for a reason. It then fetches and updates each monitor in turn,
' counting successes and failures. While that routine runs, the shared _monitorEditorOpenCount is
' raised, and the delayed refresh after a resume skips reloading while the count is above zero.
' The acknowledge buttons pass either the selected alert ids or every loaded alert id to
' AcknowledgeMonitorAlertsAsync.
Imports System.Text.Json
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Properties

Namespace Shell
Partial Public Class MainWindow
    Inherits Window

    Private Async Sub MonitorPauseButton_Click(sender As Object, e As RoutedEventArgs)
        Await SetSelectedMonitorsEnabledAsync(False)
    End Sub

    Private Async Sub MonitorResumeButton_Click(sender As Object, e As RoutedEventArgs)
        Await SetSelectedMonitorsEnabledAsync(True)
    End Sub

    Private Async Function SetSelectedMonitorsEnabledAsync(isEnabled As Boolean) As Task
        If Not HasAnyPermission("monitor.manage") Then
            AlverixDialogService.ShowInfo(Me, If(isEnabled, "Resume Monitor", "Pause Monitor"), "Permission denied.")
            Return
        End If

        ' Only rows whose state differs from the target are kept. For example, selecting three
        ' monitors where one is already paused and pressing Pause updates two; if all three
        ' already match, the status asks for a selection instead.
        Dim selectedRows = GetSelectedMonitorRows().Where(Function(item) item.IsEnabled <> isEnabled).ToList()
        If selectedRows.Count = 0 Then
            StatusText.Text = If(isEnabled, "Select a monitor before resuming.", "Select a monitor before pausing.")
            Return
        End If

        If Not IsAdminAuthenticated() Then
            AlverixDialogService.ShowInfo(Me, If(isEnabled, "Resume Monitor", "Pause Monitor"), "Connect and sign in to Alverix Server before changing monitor state.")
            Return
        End If

        ' The count is raised before the first await, so a pending RefreshMonitorAfterResumeAsync
        ' will not reload during this edit; Finally lowers it and clamps it at zero.
        _monitorEditorOpenCount += 1
        Try
            UpdateMonitorActionStates()
            Dim actionTitle = If(isEnabled, "Resume Monitor", "Pause Monitor")
            ' A single reason is requested for the whole batch and then passed to every update in
            ' the loop.
            Dim reasonPrompt = Await StudioReasonPromptService.EnsureReasonAsync(
                Me,
                _adminConnection,
                "monitor.update",
                actionTitle,
                FormatReasonTarget(selectedRows.Select(Function(item) item.Name)),
                _connectionCancellation.Token)
            If reasonPrompt.Cancelled Then
                StatusText.Text = $"{actionTitle} cancelled."
                Return
            End If

            StatusText.Text = If(isEnabled, $"Resuming {selectedRows.Count} monitor(s)...", $"Pausing {selectedRows.Count} monitor(s)...")
            Dim succeeded = 0
            Dim failed = 0
            For Each row In selectedRows
                Try
                    ' Each monitor is fetched fresh, so the mutation is built from its current
                    ' server state rather than from the grid row.
                    Dim current = Await _adminConnection.GetMonitorAsync(row.MonitorId, _connectionCancellation.Token)
                    If current Is Nothing OrElse Not current.Success OrElse current.Monitor Is Nothing Then
                        Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(current?.Message), "Monitor could not be loaded.", current.Message))
                    End If

                    Await _adminConnection.UpdateMonitorAsync(row.MonitorId, BuildMonitorMutation(current.Monitor, isEnabled), _connectionCancellation.Token, reasonPrompt.Reason)
                    succeeded += 1
                Catch ex As OperationCanceledException
                    Throw
                Catch
                    failed += 1
                End Try
            Next

            Dim actionText = If(isEnabled, "Resumed", "Paused")
            Dim resultText = FormatBulkActionStatus(actionText, succeeded, selectedRows.Count, failed)

            Await LoadMonitorAsync(False)
            StatusText.Text = resultText
            If isEnabled AndAlso succeeded > 0 Then
                ' This call is not awaited, so Finally lowers the counter before the delayed
                ' refresh checks it.
                RefreshMonitorAfterResumeAsync()
            End If
        Catch ex As OperationCanceledException
            StatusText.Text = If(isEnabled, "Monitor resume was cancelled.", "Monitor pause was cancelled.")
        Catch ex As Exception
            StatusText.Text = $"{If(isEnabled, "Monitor resume", "Monitor pause")} failed: {ex.Message}"
            AlverixDialogService.ShowError(Me, If(isEnabled, "Resume Monitor", "Pause Monitor"), ex.Message)
        Finally
            _monitorEditorOpenCount = Math.Max(0, _monitorEditorOpenCount - 1)
            UpdateMonitorActionStates()
        End Try
    End Function

    Private Async Function RefreshMonitorAfterResumeAsync() As Task
        Try
            ' The seven-second wait uses the connection token, and its cancellation is swallowed
            ' without a status change.
            Await Task.Delay(TimeSpan.FromSeconds(7), _connectionCancellation.Token)
            ' The reload happens only if the monitor rail is still selected, the session is signed
            ' in, no load is running and no edit is open; otherwise the refresh is dropped, not
            ' retried.
            If IsMonitorRailSelected() AndAlso IsAdminAuthenticated() AndAlso Not _isLoadingMonitor AndAlso Not _monitorEditorOpenCount > 0 Then
                Await LoadMonitorAsync(True)
            End If
        Catch ex As OperationCanceledException
        Catch ex As Exception
            ' Other failures only set the flag here; no message is shown.
            If Not _monitorAutoRefreshFailureShown Then
                _monitorAutoRefreshFailureShown = True
            End If
        End Try
    End Function

    Private Async Sub MonitorAlertAcknowledgeSelectedButton_Click(sender As Object, e As RoutedEventArgs)
        If MonitorAlertsGrid Is Nothing Then
            Return
        End If

        ' Only MonitorAlertRow items are taken from the selection, so an empty selection passes an
        ' empty list.
        Dim selectedIds = MonitorAlertsGrid.SelectedItems.OfType(Of MonitorAlertRow)().Select(Function(row) row.AlertId).ToList()
        Await AcknowledgeMonitorAlertsAsync(selectedIds)
    End Sub

    Private Async Sub MonitorAlertAcknowledgeAllButton_Click(sender As Object, e As RoutedEventArgs)
        Await AcknowledgeMonitorAlertsAsync(_monitorAlertRows.Select(Function(row) row.AlertId).ToList())
    End Sub

End Class
End Namespace
