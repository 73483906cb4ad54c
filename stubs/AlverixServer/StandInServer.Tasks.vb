' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. The active-task list: list, retry, remove and clear.
Imports Alverix.Protocol.Admin

Partial Public NotInheritable Class StandInServer

    Private Shared ReadOnly TaskPermissions As String() = {"tasks.view", "studio.module.tasks"}

    ''' <summary>
    ''' The list is read by every Studio that shows devices, as their task pane follows it; the
    ''' changes need the task permissions.
    ''' </summary>
    Private Sub RegisterTaskKinds()
        Register(Of Object)("ActiveTask.List", Function(s, r) Ok(New ActiveTasksListResponseDto With {.Tasks = State.ActiveTasks.ToList()}), TaskPermissions.Concat(DeviceViewPermissions).ToArray())
        Register(Of ActiveTaskActionRequestDto)("ActiveTask.Retry", AddressOf RetryTasks, TaskPermissions)
        Register(Of ActiveTaskActionRequestDto)("ActiveTask.Remove", Function(s, r) TasksCleared(State.RemoveTasks(Function(t) TaskReferencesOf(r).Contains($"{t.Source}|{t.TaskId}")), "removed"), TaskPermissions)
        Register(Of ActiveTaskActionRequestDto)("ActiveTask.ClearCompleted", Function(s, r) TasksCleared(State.RemoveTasks(Function(t) t.IsCompleted AndAlso Not t.IsFailed), "cleared"), TaskPermissions)
        Register(Of ActiveTaskActionRequestDto)("ActiveTask.ClearHistory", Function(s, r) TasksCleared(State.RemoveTasks(Function(t) Not t.IsActive AndAlso Not t.IsWaiting), "cleared"), TaskPermissions)
    End Sub

    ''' <summary>
    ''' Runs each named failed task again on its device; a package task run again is announced
    ''' as PackageTaskChanged.
    ''' </summary>
    Private Function RetryTasks(session As AdminSession, request As ActiveTaskActionRequestDto) As AdminResponseEnvelope
        Dim tasks = TaskReferencesOf(request).Select(AddressOf State.FindTask).Where(Function(t) t IsNot Nothing).ToList()
        If tasks.Count = 0 Then Return Fail("NotFound", "None of the tasks was found.")
        Dim retried = tasks.Where(Function(t) State.RetryTask(t)).ToList()
        For Each task In retried.Where(Function(t) t.Source = ServerState.PackageTaskSource)
            NotifyPackageTaskChanged(task.TargetDeviceId)
        Next
        Dim succeeded = retried.Where(Function(t) t.IsCompleted).Count()
        Return Ok(New ActiveTaskActionResponseDto With {
            .AffectedCount = retried.Count,
            .StatusMessage = $"Retried {retried.Count} of {tasks.Count} task(s); {succeeded} completed."
        })
    End Function

    Private Shared Function TasksCleared(count As Integer, verb As String) As AdminResponseEnvelope
        Return Ok(New ActiveTaskActionResponseDto With {.AffectedCount = count, .StatusMessage = $"{count} task(s) {verb}."})
    End Function

    Private Shared Function TaskReferencesOf(request As ActiveTaskActionRequestDto) As HashSet(Of String)
        Return New HashSet(Of String)(If(request?.TaskReferences, New List(Of String)()), StringComparer.OrdinalIgnoreCase)
    End Function

End Class
