' Handles the monitor toolbar buttons of the main window: refresh, add, edit and delete. The add,
' edit and delete handlers check the "monitor.manage" permission and an authenticated admin
' session. They then raise the shared _monitorEditorOpenCount for the length of the operation,
' lower it in Finally and call UpdateMonitorActionStates. Edit and delete first get a reason from
' StudioReasonPromptService before calling _adminConnection. Each successful change reloads the
' list through LoadMonitorAsync(False), and failures are reported in StatusText.
Option Strict On
Option Explicit On

Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Forms
Imports System.Windows.Shell
Imports System.Windows.Threading
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Models
Imports Alverix.Studio.Remote
Imports Alverix.Studio.Services
Imports BulkUnlockUsersResponseDto = Alverix.Protocol.Admin.BulkUnlockUsersResponseDto

Namespace Shell
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Passes the same False argument that the add, edit and delete handlers use when they reload
    ''' after a change.
    ''' </summary>
    Private Async Sub MonitorRefreshButton_Click(sender As Object, e As RoutedEventArgs)
        Await LoadMonitorAsync(False)
    End Sub

    Private Async Sub MonitorAddButton_Click(sender As Object, e As RoutedEventArgs)
        If Not HasAnyPermission("monitor.manage") Then
            AlverixDialogService.ShowInfo(Me, "Add Monitor", "Permission denied.")
            Return
        End If

        If Not IsAdminAuthenticated() Then
            AlverixDialogService.ShowInfo(Me, "Add Monitor", "Connect and sign in to Alverix Server before adding monitors.")
            Return
        End If

        ' The increment sits before Try so that the decrement in Finally always pairs with it,
        ' even on an early Return; the Math.Max clamp keeps the counter from going below zero.
        _monitorEditorOpenCount += 1
        Try
            Dim dialog As New MonitorEditorDialog(GetMonitorTargetHostSuggestions()) With {
                .Owner = Me
            }
            ' ShowDialog returns a nullable Boolean, and GetValueOrDefault treats Nothing the same
            ' as False, so closing the dialog without a result also cancels.
            If Not dialog.ShowDialog().GetValueOrDefault() Then
                Return
            End If

            StatusText.Text = "Creating monitor..."
            Dim response As MonitorCreateResponseDto = Await _adminConnection.CreateMonitorAsync(dialog.Monitor, _connectionCancellation.Token)
            ' The If operator short-circuits, so response.Message is only read when response is
            ' not Nothing and its message is not blank; otherwise the fixed text is shown.
            StatusText.Text = If(String.IsNullOrWhiteSpace(response?.Message), "Monitor created.", response.Message)
            Await LoadMonitorAsync(False)
        Catch ex As OperationCanceledException
            StatusText.Text = "Monitor create was cancelled."
        Catch ex As Exception
            StatusText.Text = $"Monitor create failed: {ex.Message}"
            AlverixDialogService.ShowError(Me, "Add Monitor", ex.Message)
        Finally
            _monitorEditorOpenCount = Math.Max(0, _monitorEditorOpenCount - 1)
            UpdateMonitorActionStates()
        End Try
    End Sub

    Private Async Sub MonitorEditButton_Click(sender As Object, e As RoutedEventArgs)
        If Not HasAnyPermission("monitor.manage") Then
            AlverixDialogService.ShowInfo(Me, "Edit Monitor", "Permission denied.")
            Return
        End If

        ' Nothing here means editing cannot go ahead, and the user is asked to select one monitor.
        Dim selected As MonitorTargetRow = GetSingleSelectedMonitorRow()
        If selected Is Nothing Then
            StatusText.Text = "Select one monitor before editing."
            Return
        End If

        If Not IsAdminAuthenticated() Then
            AlverixDialogService.ShowInfo(Me, "Edit Monitor", "Connect and sign in to Alverix Server before editing monitors.")
            Return
        End If

        _monitorEditorOpenCount += 1
        Try
            Dim dialog As New MonitorEditorDialog(selected, GetMonitorTargetHostSuggestions()) With {
                .Owner = Me
            }
            If Not dialog.ShowDialog().GetValueOrDefault() Then
                Return
            End If

            ' The reason is requested only after the editor is accepted, so cancelling either step
            ' sends nothing to the server, and Finally still lowers the counter.
            Dim reasonResult As StudioReasonPromptResult = Await StudioReasonPromptService.EnsureReasonAsync(
                Me,
                _adminConnection,
                "monitor.update",
                "Update Monitor",
                selected.Name,
                _connectionCancellation.Token)
            If reasonResult.Cancelled Then
                StatusText.Text = "Monitor update cancelled."
                Return
            End If

            StatusText.Text = "Updating monitor..."
            ' The id comes from the row captured before the dialog opened, and the edited values
            ' come from dialog.Monitor.
            Dim response As MonitorUpdateResponseDto = Await _adminConnection.UpdateMonitorAsync(
                selected.MonitorId,
                dialog.Monitor,
                _connectionCancellation.Token,
                reasonResult.Reason)
            StatusText.Text = If(String.IsNullOrWhiteSpace(response?.Message), "Monitor updated.", response.Message)
            Await LoadMonitorAsync(False)
        Catch ex As OperationCanceledException
            StatusText.Text = "Monitor update was cancelled."
        Catch ex As Exception
            StatusText.Text = $"Monitor update failed: {ex.Message}"
            AlverixDialogService.ShowError(Me, "Edit Monitor", ex.Message)
        Finally
            _monitorEditorOpenCount = Math.Max(0, _monitorEditorOpenCount - 1)
            UpdateMonitorActionStates()
        End Try
    End Sub

    Private Async Sub MonitorDeleteButton_Click(sender As Object, e As RoutedEventArgs)
        If Not HasAnyPermission("monitor.manage") Then
            AlverixDialogService.ShowInfo(Me, "Delete Monitor", "Permission denied.")
            Return
        End If

        ' Delete accepts several rows, unlike edit, which needs a single row.
        Dim selected As List(Of MonitorTargetRow) = GetSelectedMonitorRows()
        If selected.Count = 0 Then
            StatusText.Text = "Select a monitor before deleting."
            Return
        End If

        If Not IsAdminAuthenticated() Then
            AlverixDialogService.ShowInfo(Me, "Delete Monitor", "Connect and sign in to Alverix Server before deleting monitors.")
            Return
        End If

        _monitorEditorOpenCount += 1
        Try
            ' Unlike add and edit, the action states are refreshed as soon as the counter rises,
            ' before the confirmation prompt appears.
            UpdateMonitorActionStates()
            ' For one row named Alpha the prompt reads "Delete monitor 'Alpha'?", and for three
            ' rows it reads "Delete 3 selected monitors?".
            Dim prompt As String = If(selected.Count = 1,
                $"Delete monitor '{selected(0).Name}'?",
                $"Delete {selected.Count} selected monitors?")
            If Not AlverixDialogService.ConfirmDanger(Me, "Delete Monitor", prompt) Then
                Return
            End If

            ' One reason covers every selected monitor, and the target is built from all of their
            ' names.
            Dim reasonResult As StudioReasonPromptResult = Await StudioReasonPromptService.EnsureReasonAsync(
                Me,
                _adminConnection,
                "monitor.delete",
                "Delete Monitor",
                FormatReasonTarget(selected.Select(Function(item) item.Name)),
                _connectionCancellation.Token)
            If reasonResult.Cancelled Then
                StatusText.Text = "Monitor delete cancelled."
                Return
            End If

            StatusText.Text = $"Deleting {selected.Count} monitor(s)..."
            Dim deletedCount As Integer = 0
            Dim failedCount As Integer = 0
            ' Rows are deleted one at a time; a failed row is counted and the loop moves on, but a
            ' cancellation is rethrown so that the remaining rows are skipped and the outer
            ' handler reports it.
            For Each row In selected
                Try
                    Await _adminConnection.DeleteMonitorAsync(row.MonitorId, _connectionCancellation.Token, reasonResult.Reason)
                    deletedCount += 1
                Catch ex As OperationCanceledException
                    Throw
                Catch
                    failedCount += 1
                End Try
            Next

            MonitorTargetsGrid.SelectedItems.Clear()
            ' For example, with 3 rows selected, 2 deleted and 1 failed, this becomes
            ' FormatBulkActionStatus("Deleted", 2, 3, 1).
            Dim completionMessage As String = FormatBulkActionStatus("Deleted", deletedCount, selected.Count, failedCount)
            Await LoadMonitorAsync(False)
            ' The summary is written after the reload, so it is the last status text this handler
            ' sets on success.
            StatusText.Text = completionMessage
        Catch ex As OperationCanceledException
            StatusText.Text = "Monitor delete was cancelled."
        Catch ex As Exception
            StatusText.Text = $"Monitor delete failed: {ex.Message}"
            AlverixDialogService.ShowError(Me, "Delete Monitor", ex.Message)
        Finally
            ' This is the same balanced decrement as in add and edit, and it also runs after a
            ' cancelled or failed deletion loop.
            _monitorEditorOpenCount = Math.Max(0, _monitorEditorOpenCount - 1)
            UpdateMonitorActionStates()
        End Try
    End Sub
End Class
End Namespace
