Imports System.Threading
Imports Alverix.Common
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin

Namespace Services

    ''' <summary>
    ''' Device-side jobs: the device list and approval, device actions (recorded by the Server as
    ''' active tasks), services, processes, event logs, the remote and server consoles, Remote View
    ''' sessions and the active-task list. Every call needs a signed-in connection; a refusal from
    ''' the Server throws StudioAdminRequestException with the Server's message.
    ''' </summary>
    Partial Public Class StudioAdminConnection
        Implements IDisposable

        Private Const RemoteConsoleTimeoutSeconds As Integer = 120
        Private Const ServerConsoleTimeoutSeconds As Integer = 60

#Region "Device list and approval"

        Public Function GetDeviceListAsync(cancellationToken As CancellationToken) As Task(Of DeviceListResponseDto)
            EnsureAuthenticated()
            Return SendTypedRequestAsync(Of Object, DeviceListResponseDto)("Device.List", Nothing, cancellationToken, 5)
        End Function

        Public Function ApproveDevicesAsync(deviceIds As IEnumerable(Of Guid), cancellationToken As CancellationToken) As Task(Of DeviceApproveResponseDto)
            Return SendDeviceIdsRequestAsync(Of DeviceApproveResponseDto)("Device.Approve", deviceIds, cancellationToken, String.Empty)
        End Function

        ''' <summary>
        ''' Approves a pending device as the rebuild of an existing one: the pending id is rejected
        ''' and its client continues under the existing device record.
        ''' </summary>
        Public Function ApproveDeviceAsRebuildAsync(pendingDeviceId As Guid, existingDeviceId As Guid, cancellationToken As CancellationToken) As Task(Of DeviceApproveResponseDto)
            EnsureAuthenticated()
            If pendingDeviceId = Guid.Empty Then Throw New ArgumentException("The pending DeviceId is required.", NameOf(pendingDeviceId))
            If existingDeviceId = Guid.Empty Then Throw New ArgumentException("The existing DeviceId is required.", NameOf(existingDeviceId))
            Return SendTypedRequestAsync(Of DeviceApproveAsRebuildRequestDto, DeviceApproveResponseDto)("Device.ApproveAsRebuild", New DeviceApproveAsRebuildRequestDto With {
                .PendingDeviceId = pendingDeviceId,
                .ExistingDeviceId = existingDeviceId
            }, cancellationToken, 5)
        End Function

        Public Function RejectDevicesAsync(deviceIds As IEnumerable(Of Guid), cancellationToken As CancellationToken) As Task(Of DeviceRejectResponseDto)
            Return SendDeviceIdsRequestAsync(Of DeviceRejectResponseDto)("Device.Reject", deviceIds, cancellationToken, String.Empty)
        End Function

        Public Function DeleteDevicesAsync(deviceIds As IEnumerable(Of Guid), cancellationToken As CancellationToken, Optional reason As String = "") As Task(Of DeviceDeleteResponseDto)
            Return SendDeviceIdsRequestAsync(Of DeviceDeleteResponseDto)("Device.Delete", deviceIds, cancellationToken, reason)
        End Function

        ''' <summary>
        ''' Approve, reject and delete take the same device list rules as the device actions: empty
        ''' ids and repeats are dropped, and nothing is sent when no id is left.
        ''' </summary>
        Private Function SendDeviceIdsRequestAsync(Of TResponse)(kind As String, deviceIds As IEnumerable(Of Guid), cancellationToken As CancellationToken, reason As String) As Task(Of TResponse)
            EnsureAuthenticated()
            Dim normalizedIds = If(deviceIds, Enumerable.Empty(Of Guid)()).Where(Function(id) id <> Guid.Empty).Distinct().ToList()
            If normalizedIds.Count = 0 Then
                Throw New ArgumentException("At least one DeviceId is required.", NameOf(deviceIds))
            End If
            Return SendTypedRequestAsync(Of DeviceActionRequestDto, TResponse)(kind, New DeviceActionRequestDto With {
                .DeviceIds = normalizedIds,
                .Reason = If(reason, String.Empty)
            }, cancellationToken, 5)
        End Function

#End Region

#Region "Device actions"

        Public Function RebootDevicesAsync(deviceIds As IEnumerable(Of Guid), cancellationToken As CancellationToken, reason As String, force As Boolean) As Task(Of DeviceActionResponseDto)
            Return ExecuteDeviceActionAsync("Device.Reboot", deviceIds, force, cancellationToken, reason)
        End Function

        Public Function ShutdownDevicesAsync(deviceIds As IEnumerable(Of Guid), cancellationToken As CancellationToken, reason As String, force As Boolean) As Task(Of DeviceActionResponseDto)
            Return ExecuteDeviceActionAsync("Device.Shutdown", deviceIds, force, cancellationToken, reason)
        End Function

        Public Function LogoutDevicesAsync(deviceIds As IEnumerable(Of Guid), cancellationToken As CancellationToken, reason As String) As Task(Of DeviceActionResponseDto)
            Return ExecuteDeviceActionAsync("Device.Logout", deviceIds, False, cancellationToken, reason)
        End Function

        Public Function LockDevicesAsync(deviceIds As IEnumerable(Of Guid), cancellationToken As CancellationToken) As Task(Of DeviceActionResponseDto)
            Return ExecuteDeviceActionAsync("Device.Lock", deviceIds, False, cancellationToken)
        End Function

        Public Function WakeDevicesAsync(deviceIds As IEnumerable(Of Guid), cancellationToken As CancellationToken) As Task(Of DeviceActionResponseDto)
            Return ExecuteDeviceActionAsync("Device.Wake", deviceIds, False, cancellationToken)
        End Function

        ''' <summary>
        ''' Asks the agents for fresh hardware and software inventory.
        ''' </summary>
        Public Function RefreshInventoryDevicesAsync(deviceIds As IEnumerable(Of Guid), cancellationToken As CancellationToken) As Task(Of DeviceActionResponseDto)
            Return RefreshInventoryDevicesAsync(deviceIds, InventoryType.Unknown, cancellationToken)
        End Function

        ''' <summary>
        ''' Asks for one kind of inventory; Unknown asks for both.
        ''' </summary>
        Public Function RefreshInventoryDevicesAsync(deviceIds As IEnumerable(Of Guid), inventoryType As InventoryType, cancellationToken As CancellationToken) As Task(Of DeviceActionResponseDto)
            Return ExecuteDeviceActionAsync("Device.Inventory.Refresh", deviceIds, False, cancellationToken, inventoryType:=inventoryType)
        End Function

        Public Function FlushDnsCacheDevicesAsync(deviceIds As IEnumerable(Of Guid), cancellationToken As CancellationToken) As Task(Of DeviceActionResponseDto)
            Return ExecuteDeviceActionAsync("Device.DnsCache.Flush", deviceIds, False, cancellationToken)
        End Function

        Public Function RenewDhcpLeaseDevicesAsync(deviceIds As IEnumerable(Of Guid), cancellationToken As CancellationToken) As Task(Of DeviceActionResponseDto)
            Return ExecuteDeviceActionAsync("Device.DhcpLease.Renew", deviceIds, False, cancellationToken)
        End Function

        Public Function ClearPrintQueueDevicesAsync(deviceIds As IEnumerable(Of Guid), cancellationToken As CancellationToken) As Task(Of DeviceActionResponseDto)
            Return ExecuteDeviceActionAsync("Device.PrintQueue.Clear", deviceIds, False, cancellationToken)
        End Function

        Public Function StartDeviceSpeedTestAsync(deviceId As Guid, cancellationToken As CancellationToken) As Task(Of DeviceActionResponseDto)
            Return ExecuteDeviceActionAsync("Device.SpeedTest.Start", {deviceId}, False, cancellationToken)
        End Function

        Public Function RequireDeviceIdentitySecretAsync(deviceIds As IEnumerable(Of Guid), cancellationToken As CancellationToken, reason As String) As Task(Of DeviceActionResponseDto)
            Return ExecuteDeviceActionAsync("Device.Identity.Secret.Require", deviceIds, False, cancellationToken, reason)
        End Function

        Public Function DisableDeviceIdentitySecretRequirementAsync(deviceIds As IEnumerable(Of Guid), cancellationToken As CancellationToken, reason As String) As Task(Of DeviceActionResponseDto)
            Return ExecuteDeviceActionAsync("Device.Identity.Secret.Optional", deviceIds, False, cancellationToken, reason)
        End Function

        Public Function ResetDeviceIdentitySecretAsync(deviceIds As IEnumerable(Of Guid), cancellationToken As CancellationToken, reason As String) As Task(Of DeviceActionResponseDto)
            Return ExecuteDeviceActionAsync("Device.Identity.Secret.Reset", deviceIds, False, cancellationToken, reason)
        End Function

        ''' <summary>
        ''' Lets the next client that proves the device's identity bind to it again, as after a
        ''' reinstall.
        ''' </summary>
        Public Function AllowDeviceIdentityRebindAsync(deviceIds As IEnumerable(Of Guid), cancellationToken As CancellationToken, reason As String) As Task(Of DeviceActionResponseDto)
            Return ExecuteDeviceActionAsync("Device.Identity.Rebind.Allow", deviceIds, False, cancellationToken, reason)
        End Function

#End Region

#Region "Services, processes and event logs"

        Public Function GetDeviceServicesAsync(deviceId As Guid, cancellationToken As CancellationToken) As Task(Of DeviceServicesQueryResponseDto)
            Return SendDeviceQueryAsync(Of DeviceServicesQueryResponseDto)("Device.Service.List", deviceId, cancellationToken)
        End Function

        Public Function StartDeviceServiceAsync(deviceId As Guid, serviceName As String, force As Boolean, cancellationToken As CancellationToken, Optional reason As String = "") As Task(Of DeviceServiceActionResponseDto)
            Return SendServiceActionAsync("Device.Service.Start", deviceId, serviceName, String.Empty, force, cancellationToken, reason)
        End Function

        Public Function StopDeviceServiceAsync(deviceId As Guid, serviceName As String, force As Boolean, cancellationToken As CancellationToken, Optional reason As String = "") As Task(Of DeviceServiceActionResponseDto)
            Return SendServiceActionAsync("Device.Service.Stop", deviceId, serviceName, String.Empty, force, cancellationToken, reason)
        End Function

        Public Function RestartDeviceServiceAsync(deviceId As Guid, serviceName As String, force As Boolean, cancellationToken As CancellationToken, Optional reason As String = "") As Task(Of DeviceServiceActionResponseDto)
            Return SendServiceActionAsync("Device.Service.Restart", deviceId, serviceName, String.Empty, force, cancellationToken, reason)
        End Function

        Public Function SetDeviceServiceStartupTypeAsync(deviceId As Guid, serviceName As String, startupType As String, force As Boolean, cancellationToken As CancellationToken, Optional reason As String = "") As Task(Of DeviceServiceActionResponseDto)
            If String.IsNullOrWhiteSpace(startupType) Then Throw New ArgumentException("A startup type is required.", NameOf(startupType))
            Return SendServiceActionAsync("Device.Service.StartupType.Set", deviceId, serviceName, startupType, force, cancellationToken, reason)
        End Function

        Private Function SendServiceActionAsync(kind As String, deviceId As Guid, serviceName As String, startupType As String, force As Boolean, cancellationToken As CancellationToken, reason As String) As Task(Of DeviceServiceActionResponseDto)
            EnsureAuthenticated()
            RequireDeviceId(deviceId)
            If String.IsNullOrWhiteSpace(serviceName) Then Throw New ArgumentException("A service name is required.", NameOf(serviceName))
            Return SendTypedRequestAsync(Of DeviceServiceActionRequestDto, DeviceServiceActionResponseDto)(kind, New DeviceServiceActionRequestDto With {
                .DeviceId = deviceId,
                .ServiceName = serviceName.Trim(),
                .StartupType = If(startupType, String.Empty).Trim(),
                .Force = force,
                .Reason = If(reason, String.Empty)
            }, cancellationToken, 60)
        End Function

        Public Function GetDeviceProcessesAsync(deviceId As Guid, cancellationToken As CancellationToken) As Task(Of DeviceProcessListResponseDto)
            Return SendDeviceQueryAsync(Of DeviceProcessListResponseDto)("Device.Process.List", deviceId, cancellationToken)
        End Function

        ''' <summary>
        ''' Non-positive and repeated process ids are dropped; nothing is sent when none is left.
        ''' </summary>
        Public Function KillDeviceProcessesAsync(deviceId As Guid, processIds As IEnumerable(Of Integer), cancellationToken As CancellationToken, Optional reason As String = "") As Task(Of DeviceProcessKillResponseDto)
            EnsureAuthenticated()
            RequireDeviceId(deviceId)
            Dim ids = If(processIds, Enumerable.Empty(Of Integer)()).Where(Function(id) id > 0).Distinct().ToList()
            If ids.Count = 0 Then Throw New ArgumentException("At least one process id is required.", NameOf(processIds))
            Return SendTypedRequestAsync(Of DeviceProcessKillRequestDto, DeviceProcessKillResponseDto)("Device.Process.Kill", New DeviceProcessKillRequestDto With {
                .DeviceId = deviceId,
                .ProcessIds = ids,
                .Reason = If(reason, String.Empty)
            }, cancellationToken, 30)
        End Function

        ''' <summary>
        ''' Starts a process on the device as SYSTEM or as the logged-in user (runAs "LoggedInUser").
        ''' </summary>
        Public Function StartDeviceProcessAsync(deviceId As Guid, commandText As String, arguments As String, workingDirectory As String, runAs As String, cancellationToken As CancellationToken, Optional reason As String = "") As Task(Of DeviceProcessStartResponseDto)
            EnsureAuthenticated()
            RequireDeviceId(deviceId)
            If String.IsNullOrWhiteSpace(commandText) Then Throw New ArgumentException("A command is required.", NameOf(commandText))
            Return SendTypedRequestAsync(Of DeviceProcessStartRequestDto, DeviceProcessStartResponseDto)("Device.Process.Start", New DeviceProcessStartRequestDto With {
                .DeviceId = deviceId,
                .CommandText = commandText.Trim(),
                .Arguments = If(arguments, String.Empty),
                .WorkingDirectory = If(workingDirectory, String.Empty),
                .RunAs = If(runAs, String.Empty),
                .Reason = If(reason, String.Empty)
            }, cancellationToken, 30)
        End Function

        Public Function QueryDeviceEventsAsync(deviceId As Guid, logName As String, level As String, maxEvents As Integer, searchText As String, cancellationToken As CancellationToken) As Task(Of DeviceEventsQueryResponseDto)
            EnsureAuthenticated()
            RequireDeviceId(deviceId)
            Return SendTypedRequestAsync(Of DeviceEventsQueryRequestDto, DeviceEventsQueryResponseDto)("Device.Events.Query", New DeviceEventsQueryRequestDto With {
                .DeviceId = deviceId,
                .LogName = If(logName, String.Empty),
                .Level = If(level, String.Empty),
                .MaxEvents = maxEvents,
                .SearchText = If(searchText, String.Empty)
            }, cancellationToken, 30)
        End Function

        Private Function SendDeviceQueryAsync(Of TResponse)(kind As String, deviceId As Guid, cancellationToken As CancellationToken) As Task(Of TResponse)
            EnsureAuthenticated()
            RequireDeviceId(deviceId)
            Return SendTypedRequestAsync(Of DeviceQueryRequestDto, TResponse)(kind, New DeviceQueryRequestDto With {.DeviceId = deviceId}, cancellationToken, 30)
        End Function

        Private Shared Sub RequireDeviceId(deviceId As Guid)
            If deviceId = Guid.Empty Then Throw New ArgumentException("DeviceId is required.", NameOf(deviceId))
        End Sub

#End Region

#Region "Consoles"

        ''' <summary>
        ''' Runs one command in a shell on the device. The caller picks commandId beforehand, so
        ''' it can cancel the command while this call still waits.
        ''' </summary>
        Public Function ExecuteRemoteConsoleCommandAsync(deviceId As Guid, commandId As Guid, shellKind As String, commandText As String, currentDirectory As String, cancellationToken As CancellationToken, Optional reason As String = "") As Task(Of DeviceRemoteConsoleExecuteResponseDto)
            EnsureAuthenticated()
            RequireDeviceId(deviceId)
            If commandId = Guid.Empty Then Throw New ArgumentException("A command id is required.", NameOf(commandId))
            Return SendTypedRequestAsync(Of DeviceRemoteConsoleExecuteRequestDto, DeviceRemoteConsoleExecuteResponseDto)("Device.RemoteConsole.Execute", New DeviceRemoteConsoleExecuteRequestDto With {
                .DeviceId = deviceId,
                .CommandId = commandId,
                .ShellKind = If(shellKind, String.Empty),
                .CommandText = If(commandText, String.Empty),
                .CurrentDirectory = If(currentDirectory, String.Empty),
                .Reason = If(reason, String.Empty)
            }, cancellationToken, RemoteConsoleTimeoutSeconds)
        End Function

        Public Function CancelRemoteConsoleCommandAsync(deviceId As Guid, commandId As Guid, cancellationToken As CancellationToken, Optional reason As String = "") As Task(Of DeviceRemoteConsoleCancelResponseDto)
            EnsureAuthenticated()
            RequireDeviceId(deviceId)
            Return SendTypedRequestAsync(Of DeviceRemoteConsoleCancelRequestDto, DeviceRemoteConsoleCancelResponseDto)("Device.RemoteConsole.Cancel", New DeviceRemoteConsoleCancelRequestDto With {
                .DeviceId = deviceId,
                .CommandId = commandId,
                .Reason = If(reason, String.Empty)
            }, cancellationToken, 30)
        End Function

        ''' <summary>
        ''' Runs a Server console command such as "device.rename &lt;id&gt; &lt;name&gt;"; the output
        ''' and exit code come back as the Server wrote them.
        ''' </summary>
        Public Function ExecuteConsoleCommandAsync(commandText As String, cancellationToken As CancellationToken) As Task(Of ConsoleExecuteResponseDto)
            EnsureAuthenticated()
            If String.IsNullOrWhiteSpace(commandText) Then Throw New ArgumentException("A command is required.", NameOf(commandText))
            Return SendTypedRequestAsync(Of ConsoleExecuteRequestDto, ConsoleExecuteResponseDto)("Console.Execute", New ConsoleExecuteRequestDto With {
                .CommandText = commandText.Trim()
            }, cancellationToken, ServerConsoleTimeoutSeconds)
        End Function

        ''' <summary>
        ''' Completion and help for the console line being typed, with the caret position in it.
        ''' </summary>
        Public Function GetConsoleIntellisenseAsync(inputText As String, caretIndex As Integer, cancellationToken As CancellationToken) As Task(Of ConsoleIntellisenseGetResponseDto)
            EnsureAuthenticated()
            Return SendTypedRequestAsync(Of ConsoleIntellisenseGetRequestDto, ConsoleIntellisenseGetResponseDto)("Console.Intellisense.Get", New ConsoleIntellisenseGetRequestDto With {
                .InputText = If(inputText, String.Empty),
                .CaretIndex = caretIndex
            }, cancellationToken, 5)
        End Function

#End Region

#Region "Remote View"

        ''' <summary>
        ''' Asks the Server to start Remote View on the device. The reply carries the session, the
        ''' viewer token for the media handshake and, once the device is ready, its port and pinned
        ''' certificate fingerprint.
        ''' </summary>
        Public Function RequestRemoteViewSessionAsync(deviceId As Guid,
                                                      deviceName As String,
                                                      targetHost As String,
                                                      targetPort As Integer,
                                                      fps As Integer,
                                                      jpegQuality As Integer,
                                                      scalePercent As Integer,
                                                      frameMode As RemoteViewFrameMode,
                                                      mode As RemoteViewMode,
                                                      requestControl As Boolean,
                                                      monitorMode As RemoteViewMonitorMode,
                                                      monitorIndex As Integer?,
                                                      cancellationToken As CancellationToken,
                                                      Optional reason As String = "") As Task(Of RemoteViewSessionResponseDto)
            EnsureAuthenticated()
            RequireDeviceId(deviceId)
            Return SendTypedRequestAsync(Of RemoteViewSessionRequestDto, RemoteViewSessionResponseDto)("RemoteView.Session.Request", New RemoteViewSessionRequestDto With {
                .DeviceId = deviceId,
                .DeviceName = If(deviceName, String.Empty),
                .TargetHost = If(targetHost, String.Empty),
                .TargetPort = targetPort,
                .Fps = fps,
                .JpegQuality = jpegQuality,
                .ScalePercent = scalePercent,
                .FrameMode = frameMode,
                .Mode = mode,
                .RequestControl = requestControl,
                .MonitorMode = monitorMode,
                .MonitorIndex = monitorIndex,
                .Reason = If(reason, String.Empty)
            }, cancellationToken, 30)
        End Function

        Public Function GetRemoteViewSessionAsync(sessionId As Guid, cancellationToken As CancellationToken) As Task(Of RemoteViewSessionResponseDto)
            Return SendRemoteViewSessionActionAsync("RemoteView.Session.Get", sessionId, String.Empty, cancellationToken)
        End Function

        Public Function RequestRemoteViewControlAsync(sessionId As Guid, reason As String, cancellationToken As CancellationToken) As Task(Of RemoteViewSessionResponseDto)
            Return SendRemoteViewSessionActionAsync("RemoteView.Control.Request", sessionId, reason, cancellationToken)
        End Function

        Public Function StopRemoteViewSessionAsync(sessionId As Guid, reason As String, cancellationToken As CancellationToken) As Task(Of RemoteViewSessionResponseDto)
            Return SendRemoteViewSessionActionAsync("RemoteView.Session.Stop", sessionId, reason, cancellationToken)
        End Function

        Private Function SendRemoteViewSessionActionAsync(kind As String, sessionId As Guid, reason As String, cancellationToken As CancellationToken) As Task(Of RemoteViewSessionResponseDto)
            EnsureAuthenticated()
            If sessionId = Guid.Empty Then Throw New ArgumentException("SessionId is required.", NameOf(sessionId))
            Return SendTypedRequestAsync(Of RemoteViewSessionActionRequestDto, RemoteViewSessionResponseDto)(kind, New RemoteViewSessionActionRequestDto With {
                .SessionId = sessionId,
                .Reason = If(reason, String.Empty)
            }, cancellationToken, 10)
        End Function

#End Region

#Region "Active tasks"

        Public Function GetActiveTasksAsync(cancellationToken As CancellationToken) As Task(Of ActiveTasksListResponseDto)
            EnsureAuthenticated()
            Return SendTypedRequestAsync(Of Object, ActiveTasksListResponseDto)("ActiveTask.List", Nothing, cancellationToken, 5)
        End Function

        ''' <summary>
        ''' Runs failed tasks again. Each reference is "Source|TaskId", as the task grid builds it.
        ''' </summary>
        Public Function RetryActiveTasksAsync(taskReferences As IEnumerable(Of String), cancellationToken As CancellationToken) As Task(Of ActiveTaskActionResponseDto)
            Return SendActiveTaskActionAsync("ActiveTask.Retry", taskReferences, True, cancellationToken)
        End Function

        Public Function RemoveActiveTasksAsync(taskReferences As IEnumerable(Of String), cancellationToken As CancellationToken) As Task(Of ActiveTaskActionResponseDto)
            Return SendActiveTaskActionAsync("ActiveTask.Remove", taskReferences, True, cancellationToken)
        End Function

        Public Function ClearCompletedActiveTasksAsync(cancellationToken As CancellationToken) As Task(Of ActiveTaskActionResponseDto)
            Return SendActiveTaskActionAsync("ActiveTask.ClearCompleted", Nothing, False, cancellationToken)
        End Function

        ''' <summary>
        ''' Clears every finished task, failed ones included; running tasks stay.
        ''' </summary>
        Public Function ClearActiveTaskHistoryAsync(cancellationToken As CancellationToken) As Task(Of ActiveTaskActionResponseDto)
            Return SendActiveTaskActionAsync("ActiveTask.ClearHistory", Nothing, False, cancellationToken)
        End Function

        Private Function SendActiveTaskActionAsync(kind As String, taskReferences As IEnumerable(Of String), referencesRequired As Boolean, cancellationToken As CancellationToken) As Task(Of ActiveTaskActionResponseDto)
            EnsureAuthenticated()
            Dim references = If(taskReferences, Enumerable.Empty(Of String)()).Where(Function(r) Not String.IsNullOrWhiteSpace(r)).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
            If referencesRequired AndAlso references.Count = 0 Then
                Throw New ArgumentException("At least one task is required.", NameOf(taskReferences))
            End If
            Return SendTypedRequestAsync(Of ActiveTaskActionRequestDto, ActiveTaskActionResponseDto)(kind, New ActiveTaskActionRequestDto With {
                .TaskReferences = references
            }, cancellationToken, 5)
        End Function

#End Region

    End Class

End Namespace
