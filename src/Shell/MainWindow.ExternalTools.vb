' These are the External Tools tab handlers of the main window. Edit and remove go through a
' reason prompt and the admin connection, then reload the list. Hide, favourite and move up/down
' change only preference values through SaveExternalToolPreferenceAsync. Every handler starts from
' the grid's selected ExternalToolRow and does nothing when no row is selected. Server calls share
' _connectionCancellation.Token.
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services
Imports System.Windows
Imports System.Windows.Controls

Namespace Shell
Partial Public Class MainWindow
    Inherits Window

    Private Async Sub ExternalToolsEditButton_Click(sender As Object, e As RoutedEventArgs)
        Dim selectedRow = TryCast(ExternalToolsGrid?.SelectedItem, ExternalToolRow)
        ' Read-only rows never open the editor.
        If selectedRow Is Nothing OrElse selectedRow.IsReadOnly Then
            Return
        End If

        ' The dialog receives both permission flags, and the edited copy is read back from
        ' dialog.Tool.
        Dim dialog As New ExternalToolEditorDialog(selectedRow.Tool, _canManageGlobalExternalTools, _canManageOwnExternalTools, selectedRow.IsReadOnly) With {
            .Owner = Me
        }
        ' A closed or cancelled dialog (False or Nothing) stops here. IsReadOnly is checked again
        ' after the modal dialog returns.
        If Not dialog.ShowDialog().GetValueOrDefault(False) OrElse selectedRow.IsReadOnly Then
            Return
        End If

        Try
            ' The prompt is keyed by the action name "externaltool.update". The user may cancel
            ' it, and then nothing is sent.
            Dim reasonResult = Await StudioReasonPromptService.EnsureReasonAsync(
                Me,
                _adminConnection,
                "externaltool.update",
                "Update External Tool",
                selectedRow.Name,
                _connectionCancellation.Token)
            If reasonResult.Cancelled Then
                ExternalToolsStatusText.Text = "External Tool update cancelled."
                Return
            End If

            ' The reason from the prompt travels with the update request.
            Dim response = Await _adminConnection.UpdateExternalToolAsync(dialog.Tool, _connectionCancellation.Token, reasonResult.Reason)
            ExternalToolsStatusText.Text = response.Message
            ' The reload is not awaited. It gets the response's ToolId, or the edited tool's own
            ' id when the server answers with Guid.Empty.
            LoadExternalToolsAsync(If(response.ToolId = Guid.Empty, dialog.Tool.ToolId, response.ToolId))
        Catch ex As Exception
            ' Failures from the prompt or the request appear both as an error dialog and in the
            ' status text.
            AlverixDialogService.ShowError(Me, "External Tools", ex.Message)
            ExternalToolsStatusText.Text = ex.Message
        End Try
    End Sub

    Private Async Sub ExternalToolsRemoveButton_Click(sender As Object, e As RoutedEventArgs)
        Dim selectedRow = TryCast(ExternalToolsGrid?.SelectedItem, ExternalToolRow)
        ' OrElse short-circuits, so the danger confirmation only appears for a selected, writable
        ' row.
        If selectedRow Is Nothing OrElse selectedRow.IsReadOnly OrElse
           Not AlverixDialogService.ConfirmDanger(Me, "Remove External Tool", $"Remove ""{selectedRow.Name}""?") Then
            Return
        End If

        Try
            Dim reasonResult = Await StudioReasonPromptService.EnsureReasonAsync(
                Me,
                _adminConnection,
                "externaltool.delete",
                "Remove External Tool",
                selectedRow.Name,
                _connectionCancellation.Token)
            If reasonResult.Cancelled Then
                ExternalToolsStatusText.Text = "External Tool removal cancelled."
                Return
            End If

            Dim response = Await _adminConnection.DeleteExternalToolAsync(selectedRow.Tool.ToolId, _connectionCancellation.Token, reasonResult.Reason)
            ExternalToolsStatusText.Text = response.Message
            ' Guid.Empty is passed because the removed tool no longer exists to be pointed at.
            LoadExternalToolsAsync(Guid.Empty)
        Catch ex As Exception
            AlverixDialogService.ShowError(Me, "External Tools", ex.Message)
            ExternalToolsStatusText.Text = ex.Message
        End Try
    End Sub

    Private Async Sub ExternalToolsHideButton_Click(sender As Object, e As RoutedEventArgs)
        Dim selectedRow = TryCast(ExternalToolsGrid?.SelectedItem, ExternalToolRow)
        If selectedRow Is Nothing Then
            Return
        End If

        ' Only Hidden is flipped, and every other preference value is passed through unchanged.
        ' Unlike edit and remove, there is no IsReadOnly check.
        Await SaveExternalToolPreferenceAsync(selectedRow.Tool, Not selectedRow.Tool.Hidden, selectedRow.Tool.Favourite, selectedRow.Tool.UserSortOrder, selectedRow.Tool.ToolId, True)
    End Sub

    Private Async Sub ExternalToolsFavouriteButton_Click(sender As Object, e As RoutedEventArgs)
        Dim selectedRow = TryCast(ExternalToolsGrid?.SelectedItem, ExternalToolRow)
        If selectedRow Is Nothing Then
            Return
        End If

        Await SaveExternalToolPreferenceAsync(selectedRow.Tool, selectedRow.Tool.Hidden, Not selectedRow.Tool.Favourite, selectedRow.Tool.UserSortOrder, selectedRow.Tool.ToolId, True)
    End Sub

    Private Async Sub ExternalToolsMoveUpButton_Click(sender As Object, e As RoutedEventArgs)
        Await MoveSelectedExternalToolAsync(-1)
    End Sub

    Private Async Sub ExternalToolsMoveDownButton_Click(sender As Object, e As RoutedEventArgs)
        Await MoveSelectedExternalToolAsync(1)
    End Sub

    ''' <summary>
    ''' The selected row trades sort order with its neighbour: direction -1 moves it up and 1 moves
    ''' it down.
    ''' </summary>
    Private Async Function MoveSelectedExternalToolAsync(direction As Integer) As Task
        Dim selectedRow = TryCast(ExternalToolsGrid?.SelectedItem, ExternalToolRow)
        If selectedRow Is Nothing Then
            Return
        End If

        Dim selectedIndex = _externalToolRows.IndexOf(selectedRow)
        Dim targetIndex = selectedIndex + direction
        ' An out-of-range target stops the move. For example, the top row (index 0) moving up
        ' gives -1.
        If selectedIndex < 0 OrElse targetIndex < 0 OrElse targetIndex >= _externalToolRows.Count Then
            Return
        End If

        Dim targetRow = _externalToolRows(targetIndex)
        ' A missing user order falls back to the effective order.
        Dim selectedOrder = If(selectedRow.Tool.UserSortOrder, selectedRow.Tool.EffectiveSortOrder)
        Dim targetOrder = If(targetRow.Tool.UserSortOrder, targetRow.Tool.EffectiveSortOrder)
        ' Swapping two equal orders would change nothing, so index-based values are used instead.
        ' For example, rows 2 and 3 both at 50 become 20 and 30, and after the swap the selected
        ' row saves 30 and the neighbour saves 20.
        If selectedOrder = targetOrder Then
            selectedOrder = selectedIndex * 10
            targetOrder = targetIndex * 10
        End If

        ' Both saves pass the selected tool's id, and only the second passes True.
        Await SaveExternalToolPreferenceAsync(selectedRow.Tool, selectedRow.Tool.Hidden, selectedRow.Tool.Favourite, targetOrder, selectedRow.Tool.ToolId, False)
        Await SaveExternalToolPreferenceAsync(targetRow.Tool, targetRow.Tool.Hidden, targetRow.Tool.Favourite, selectedOrder, selectedRow.Tool.ToolId, True)
    End Function

End Class
End Namespace
