Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services

Namespace Shell
Partial Public Class DeviceWindow
    Inherits Window

#Region "Task List"

    ''' <summary>
    ''' Takes a fresh process snapshot from the device. A load already running makes this call a
    ''' no-op.
    ''' </summary>
    Private Async Function LoadTaskListAsync() As Task
        If _taskListLoading Then
            Return
        End If

        _taskListLoading = True
        TaskListRefreshButton.IsEnabled = False
        TaskListStatusText.Text = "Loading process snapshot..."
        TaskListEmptyText.Visibility = Visibility.Collapsed
        Try
            Dim response = Await _adminConnection.GetDeviceProcessesAsync(_deviceId, _cancellation.Token)
            ApplyTaskListResponse(response)
        Catch ex As OperationCanceledException
        Catch ex As Exception
            _allTaskListRows.Clear()
            _taskListRows.Clear()
            TaskListStatusText.Text = $"Process snapshot could not be loaded: {ex.Message}"
            TaskListEmptyText.Text = "Process snapshot could not be loaded."
            TaskListEmptyText.Visibility = Visibility.Visible
            TaskListDetailsText.Text = ex.Message
        Finally
            _taskListLoading = False
            TaskListRefreshButton.IsEnabled = Not _cancellation.IsCancellationRequested
            UpdateTaskListKillMenuState()
            UpdateTaskListRunNewTaskMenuState()
        End Try
    End Function

    ''' <summary>
    ''' Kills the confirmed selection on the device after the audited reason, then reloads the
    ''' snapshot when at least one process went.
    ''' </summary>
    Private Async Function KillSelectedTaskListProcessesAsync(selection As TaskListKillSelection) As Task
        Dim processIds = selection.Rows.Select(Function(row) row.ProcessId).Where(Function(processId) processId > 0).Distinct().ToList()
        If processIds.Count = 0 Then
            Return
        End If

        Try
            Dim reasonResult = Await StudioReasonPromptService.EnsureReasonAsync(Me, _adminConnection, "device.process.kill", "Kill Task", $"{selection.ProcessName} on {GetRemoteConsoleDeviceName()}", _cancellation.Token)
            If reasonResult.Cancelled Then
                TaskListStatusText.Text = "Kill Task cancelled."
                Return
            End If

            TaskListStatusText.Text = $"Killing {selection.ProcessName} (PID {FormatTaskListKillPids(processIds)})..."
            Dim response = Await _adminConnection.KillDeviceProcessesAsync(_deviceId, processIds, _cancellation.Token, reasonResult.Reason)
            Dim summary = ApplyTaskListKillResponse(response)
            If response IsNot Nothing AndAlso response.SucceededCount > 0 Then
                Await LoadTaskListAsync()
                TaskListStatusText.Text = $"{summary} Snapshot refreshed."
            End If
        Catch ex As OperationCanceledException
        Catch ex As Exception
            TaskListStatusText.Text = $"Kill Task failed. {ex.Message}"
        End Try
    End Function

    ''' <summary>
    ''' Asks for the command in RunNewTaskDialog, confirms it and the audited reason, starts the
    ''' process on the device and reloads the snapshot once it runs.
    ''' </summary>
    Private Async Function ShowRunNewTaskDialogAsync() As Task
        If Not CanStartProcess() Then
            TaskListStatusText.Text = "You do not have permission to start processes on this device."
            Return
        End If

        If Not IsLiveState(_currentDeviceState) Then
            TaskListStatusText.Text = "Run New Task is available only for online connected devices."
            Return
        End If

        Dim dialog As New RunNewTaskDialog(GetRemoteConsoleDeviceName()) With {.Owner = Me}
        If Not dialog.ShowDialog().GetValueOrDefault() Then
            Return
        End If

        Dim commandText = dialog.CommandText
        If Not ConfirmRunNewTask(commandText, dialog.Arguments, dialog.WorkingDirectory, dialog.RunAs) Then
            Return
        End If

        Try
            Dim reasonResult = Await StudioReasonPromptService.EnsureReasonAsync(Me, _adminConnection, "device.process.start", "Run New Task", $"{commandText} on {GetRemoteConsoleDeviceName()}", _cancellation.Token)
            If reasonResult.Cancelled Then
                TaskListStatusText.Text = "Run New Task cancelled."
                Return
            End If

            TaskListStatusText.Text = $"Starting {commandText}..."
            Dim response = Await _adminConnection.StartDeviceProcessAsync(_deviceId, commandText, dialog.Arguments, dialog.WorkingDirectory, dialog.RunAs, _cancellation.Token, reasonResult.Reason)
            If response Is Nothing Then
                TaskListStatusText.Text = "Run New Task did not return a result."
            ElseIf Not response.Success Then
                Dim message = If(String.IsNullOrWhiteSpace(response.ErrorMessage), response.StatusMessage, response.ErrorMessage)
                TaskListStatusText.Text = $"Run New Task failed: {message}"
            Else
                Dim started = If(response.ProcessId.HasValue, $"Started {commandText} (PID {response.ProcessId.Value}).", $"Started {commandText}.")
                Await LoadTaskListAsync()
                TaskListStatusText.Text = $"{started} Snapshot refreshed."
            End If
        Catch ex As OperationCanceledException
        Catch ex As Exception
            TaskListStatusText.Text = $"Run New Task failed: {ex.Message}"
        End Try
    End Function

#End Region

End Class
End Namespace
