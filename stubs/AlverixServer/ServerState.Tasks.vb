' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. The active-task list: every action sent to a device is recorded here, one task per
' device, with that device's result. With no agents, an action completes at once on an online
' device and fails on one that can't be reached.
Imports Alverix.Protocol.Admin

Partial Public NotInheritable Class ServerState

    Public Const TaskCompleted As String = "Completed"
    Public Const TaskFailed As String = "Failed"
    Public Const DeviceActionSource As String = "DeviceAction"

    ''' <summary>
    ''' Every task, oldest first, until an administrator clears it.
    ''' </summary>
    Public ReadOnly Property ActiveTasks As New List(Of ActiveTaskDto)()

    Private ReadOnly _taskRunners As New Dictionary(Of String, Func(Of DeviceRecord, String))(StringComparer.Ordinal)

    ''' <summary>
    ''' Records and runs one device's part of an action. run carries the action out on the device's
    ''' state and returns Nothing on success or why it failed; it is kept so a retry runs it again.
    ''' </summary>
    Public Function RecordDeviceTask(taskType As String,
                                     device As DeviceRecord,
                                     itemName As String,
                                     run As Func(Of DeviceRecord, String),
                                     Optional source As String = DeviceActionSource) As ActiveTaskDto
        Dim task As New ActiveTaskDto With {
            .TaskId = Guid.NewGuid().ToString("D"),
            .TaskType = taskType,
            .Direction = "ServerToDevice",
            .TargetDeviceId = device.DeviceId,
            .Target = device.MachineName,
            .ItemName = If(itemName, String.Empty),
            .Source = source,
            .StartedAtUtc = DateTimeOffset.UtcNow
        }
        ActiveTasks.Add(task)
        _taskRunners(task.TaskId) = run
        RunTask(task, device, run)
        Return task
    End Function

    Private Shared Sub RunTask(task As ActiveTaskDto, device As DeviceRecord, run As Func(Of DeviceRecord, String))
        Dim failure = run(device)
        Dim now = DateTimeOffset.UtcNow
        task.UpdatedAtUtc = now
        task.CompletedAtUtc = now
        task.ProgressPercent = 100
        task.IsActive = False
        task.IsWaiting = False
        task.IsCompleted = failure Is Nothing
        task.IsFailed = failure IsNot Nothing
        task.Status = If(failure Is Nothing, TaskCompleted, TaskFailed)
        task.ResultSummary = If(failure, $"{task.TaskType} completed on {task.Target}.")
        task.CanClear = True
        task.CanRetry = failure IsNot Nothing
        task.RetryUnavailableReason = If(failure Is Nothing, "The task completed.", String.Empty)
    End Sub

    ''' <summary>
    ''' Runs a failed task again on its device; False when the task, its device or its action is
    ''' gone, or the task did not fail.
    ''' </summary>
    Public Function RetryTask(task As ActiveTaskDto) As Boolean
        Dim run As Func(Of DeviceRecord, String) = Nothing
        Dim device = FindDevice(task.TargetDeviceId)
        If Not task.IsFailed OrElse device Is Nothing OrElse Not _taskRunners.TryGetValue(task.TaskId, run) Then Return False
        task.StartedAtUtc = DateTimeOffset.UtcNow
        RunTask(task, device, run)
        Return True
    End Function

    ''' <summary>
    ''' Finds a task by the reference the program builds for it: "Source|TaskId".
    ''' </summary>
    Public Function FindTask(reference As String) As ActiveTaskDto
        Return ActiveTasks.FirstOrDefault(Function(t) String.Equals($"{t.Source}|{t.TaskId}", reference, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Removes the tasks that may be cleared and match; returns how many went.
    ''' </summary>
    Public Function RemoveTasks(match As Func(Of ActiveTaskDto, Boolean)) As Integer
        Dim removed = ActiveTasks.Where(Function(t) t.CanClear AndAlso match(t)).ToList()
        For Each task In removed
            ActiveTasks.Remove(task)
            _taskRunners.Remove(task.TaskId)
        Next
        Return removed.Count
    End Function

    ''' <summary>
    ''' The per-device results of an action, as device actions answer them.
    ''' </summary>
    Public Shared Function ToActionResponse(actionTitle As String, tasks As IReadOnlyCollection(Of ActiveTaskDto)) As DeviceActionResponseDto
        Dim failed = tasks.Where(Function(t) t.IsFailed).Count()
        Return New DeviceActionResponseDto With {
            .StatusMessage = If(failed = 0,
                $"{actionTitle} sent to {tasks.Count} device(s).",
                $"{actionTitle} sent to {tasks.Count - failed} of {tasks.Count} device(s); {failed} failed."),
            .FailedCount = failed,
            .Results = tasks.Select(Function(t) New DeviceActionResultDto With {
                .DeviceId = t.TargetDeviceId,
                .MachineName = t.Target,
                .Succeeded = Not t.IsFailed,
                .Message = t.ResultSummary
            }).ToList()
        }
    End Function

End Class
