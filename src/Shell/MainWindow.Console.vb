Imports System.Collections.Concurrent
Imports System.Threading
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services

Namespace Shell

    Partial Public Class MainWindow
        Inherits Window

#Region "Server console"

        ''' <summary>
        ''' file.send with a local file and package.add upload from this workstation first, so
        ''' Studio runs them itself in the background; every other command line goes to the Server
        ''' console and its output is written to the transcript.
        ''' </summary>
        Private Async Sub ConsoleCommandSubmitted(sender As Object, commandText As String)
            Dim command = If(commandText, String.Empty).Trim()
            If command.Length = 0 Then Return

            If Not CanUseConsole() Then
                _consolePane.AppendError("You do not have permission to use the Server console.")
                Return
            End If
            If Not IsAdminAuthenticated() Then
                _consolePane.AppendError("Not connected to Alverix Server. Sign in to run commands.")
                Return
            End If

            If StudioFileSendService.IsFileSendCommand(command) AndAlso Not StudioFileSendService.IsCachedFileSendCommand(command) Then
                StartConsoleBackgroundCommand(command, _activeFileSends, MaxLocalBackgroundFileSends, "file send",
                                              Async Function(progress, token)
                                                  Dim result = Await _fileSendService.UploadAndSendAsync(command, progress, token)
                                                  Return Tuple.Create(result.Success, result.Message)
                                              End Function)
                Return
            End If

            If StudioPackageImportService.IsPackageAddCommand(command) Then
                StartConsoleBackgroundCommand(command, _activePackageImports, MaxLocalBackgroundPackageImports, "package import",
                                              Async Function(progress, token)
                                                  Dim result = Await _packageImportService.UploadAndImportAsync(command, progress, token)
                                                  If result.Success AndAlso IsPackagesRailSelected() Then
                                                      LoadPackagesAsync(result.Product, result.Version)
                                                  End If
                                                  Return Tuple.Create(result.Success, result.Message)
                                              End Function)
                Return
            End If

            If _isConsoleCommandRunning Then
                _consolePane.AppendError("Another console command is still running. Wait for it to finish.")
                Return
            End If

            _isConsoleCommandRunning = True
            Try
                Dim response = Await _adminConnection.ExecuteConsoleCommandAsync(command, _connectionCancellation.Token)
                AppendConsoleOutputSafe(response?.Output)
                If Not String.IsNullOrWhiteSpace(response?.StatusMessage) Then
                    _consolePane.AppendStatus(response.StatusMessage)
                End If
                If ShouldRefreshActiveTasksAfterConsoleCommand(command) Then
                    RefreshActiveTasksIfConnectedSafe()
                End If
            Catch ex As OperationCanceledException
                _consolePane.AppendError("The command was cancelled.")
            Catch ex As Exception
                _consolePane.AppendError(ex.Message)
            Finally
                _isConsoleCommandRunning = False
            End Try
        End Sub

        ''' <summary>
        ''' At most limit commands of one kind run at once; further ones are refused. Progress
        ''' lines are written to the transcript as they come, and the result when it ends.
        ''' </summary>
        Private Sub StartConsoleBackgroundCommand(commandText As String,
                                                  running As ConcurrentDictionary(Of Guid, Task),
                                                  limit As Integer,
                                                  workName As String,
                                                  work As Func(Of IProgress(Of String), CancellationToken, Task(Of Tuple(Of Boolean, String))))
            If running.Count >= limit Then
                _consolePane.AppendError($"Too many Studio {workName}s are already running. Limit={limit}.")
                Return
            End If

            Dim workId = Guid.NewGuid()
            If Not running.TryAdd(workId, Task.CompletedTask) Then
                _consolePane.AppendError($"Could not start the {workName}.")
                Return
            End If

            _consolePane.AppendStatus($"Studio {workName} started. Use Active Tasks or file.transfers to monitor progress.")
            ' Created on the UI thread, so progress lines are posted back to it.
            Dim progress As New Progress(Of String)(AddressOf _consolePane.AppendStatus)
            ' A command that fails before its first wait (a local file that is not there) has
            ' already removed its entry when the call returns, so only a waiting entry is updated.
            running.TryUpdate(workId, RunConsoleBackgroundCommandAsync(workId, running, workName, work, progress), Task.CompletedTask)
        End Sub

        Private Async Function RunConsoleBackgroundCommandAsync(workId As Guid,
                                                                running As ConcurrentDictionary(Of Guid, Task),
                                                                workName As String,
                                                                work As Func(Of IProgress(Of String), CancellationToken, Task(Of Tuple(Of Boolean, String))),
                                                                progress As IProgress(Of String)) As Task
            Try
                Dim outcome = Await work(progress, _connectionCancellation.Token)
                If outcome.Item1 Then
                    _consolePane.AppendStatus(outcome.Item2)
                Else
                    _consolePane.AppendError(outcome.Item2)
                End If
            Catch ex As OperationCanceledException
                _consolePane.AppendError($"The {workName} was cancelled.")
            Catch ex As Exception
                _consolePane.AppendError($"The {workName} failed. {ex.Message}")
            Finally
                Dim finished As Task = Nothing
                running.TryRemove(workId, finished)
                RefreshActiveTasksIfConnectedSafe()
            End Try
        End Function

        ''' <summary>
        ''' Completion and help come from the Server while signed in; otherwise there is none.
        ''' </summary>
        Private Async Function GetConsoleIntellisenseForConsoleAsync(inputText As String, caretIndex As Integer, cancellationToken As CancellationToken) As Task(Of ConsoleIntellisenseGetResponseDto)
            If Not IsAdminAuthenticated() OrElse Not CanUseConsole() Then Return Nothing
            Return Await _adminConnection.GetConsoleIntellisenseAsync(inputText, caretIndex, cancellationToken)
        End Function

        ''' <summary>
        ''' The name must be followed by whitespace or the end of the text, so "file.transfers"
        ''' does not match "file.transfers.clear". Case is ignored.
        ''' </summary>
        Private Shared Function IsCommandNameMatch(commandText As String, commandName As String) As Boolean
            If String.IsNullOrWhiteSpace(commandText) OrElse
               Not commandText.StartsWith(commandName, StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If
            Return commandText.Length = commandName.Length OrElse Char.IsWhiteSpace(commandText(commandName.Length))
        End Function

#End Region

#Region "Windows Update"

        ''' <summary>
        ''' One Server console command per selected online device, e.g.
        ''' "device.windowsupdate.scan &lt;deviceId&gt;". Installing asks for the broad-action
        ''' confirmation first; both ask for a reason when the Server requires one.
        ''' </summary>
        Private Async Function ExecuteWindowsUpdateConsoleCommandsForSelectedDevicesAsync(actionTitle As String, commandName As String) As Task
            If Not IsAdminAuthenticated() Then
                AlverixDialogService.ShowInfo(Me, actionTitle, "Connect and sign in to Alverix Server before sending device actions.")
                Return
            End If

            Dim devices = GetSelectedOnlineDevicesForNormalAction(actionTitle)
            If devices.Count = 0 Then Return

            If IsBroadWindowsUpdateInstall(actionTitle, commandName) Then
                If Not ConfirmSelectedBroadAction(actionTitle, devices, "selected devices", "Devices may restart to finish installing updates.") Then Return
            End If

            Dim reasonResult = Await StudioReasonPromptService.EnsureReasonAsync(Me, _adminConnection, commandName, actionTitle, FormatReasonTarget(devices.Select(Function(device) device.DeviceName)), _connectionCancellation.Token)
            If reasonResult.Cancelled Then
                StatusText.Text = $"{actionTitle} cancelled."
                Return
            End If

            Dim failures As New List(Of String)()
            StatusText.Text = $"{actionTitle} requested for {devices.Count} device(s)..."
            For Each device In devices
                Dim commandText = $"{commandName} {device.DeviceId:D}{FormatReasonSwitch(reasonResult.Reason)}"
                Dim failure = Await RunWindowsUpdateConsoleCommandAsync(commandText)
                If Not String.IsNullOrWhiteSpace(failure) Then
                    failures.Add($"{FormatDeviceTargetDisplay(device)}: {failure}")
                End If
            Next

            FinishWindowsUpdateConsoleCommands(actionTitle, devices.Count, failures)
        End Function

        ''' <summary>
        ''' One Server console command for the whole group, e.g.
        ''' "group.windowsupdate.install &lt;groupId&gt;"; the Server picks the group's devices.
        ''' </summary>
        Private Async Function ExecuteWindowsUpdateConsoleCommandForScopeGroupAsync(sender As Object, actionTitle As String, commandName As String) As Task
            Dim item = GetScopeItemFromMenuSender(sender)
            If item Is Nothing OrElse Not item.IsGroup OrElse item.GroupId = Guid.Empty Then Return

            If Not IsAdminAuthenticated() Then
                AlverixDialogService.ShowInfo(Me, actionTitle, "Connect and sign in to Alverix Server before sending device actions.")
                Return
            End If

            Dim devices = GetEligibleScopeDevices(item, "Online")
            If devices.Count = 0 Then
                ShowNoEligibleScopeDevicesMessage(actionTitle, item, "approved online devices")
                Return
            End If

            If IsBroadWindowsUpdateInstall(actionTitle, commandName) Then
                If Not ConfirmScopeBroadAction(actionTitle, item, devices, "Offline devices and pending devices will be skipped. Devices may restart to finish installing updates.") Then Return
            ElseIf Not AlverixDialogService.Confirm(Me, actionTitle, $"{actionTitle} on {devices.Count} eligible device(s) in ""{item.Name}""?") Then
                Return
            End If

            Dim reasonResult = Await StudioReasonPromptService.EnsureReasonAsync(Me, _adminConnection, commandName, actionTitle, item.Name, _connectionCancellation.Token)
            If reasonResult.Cancelled Then
                StatusText.Text = $"{actionTitle} cancelled."
                Return
            End If

            StatusText.Text = $"{actionTitle} requested for group {item.Name}..."
            Dim failure = Await RunWindowsUpdateConsoleCommandAsync($"{commandName} {item.GroupId:D}{FormatReasonSwitch(reasonResult.Reason)}")
            FinishWindowsUpdateConsoleCommands(actionTitle, devices.Count, If(String.IsNullOrWhiteSpace(failure), New List(Of String)(), New List(Of String) From {$"{item.Name}: {failure}"}))
        End Function

        ''' <summary>
        ''' Runs one command and writes its output to the console; returns the failure text, or an
        ''' empty string when the command exited with 0.
        ''' </summary>
        Private Async Function RunWindowsUpdateConsoleCommandAsync(commandText As String) As Task(Of String)
            Try
                Dim response = Await _adminConnection.ExecuteConsoleCommandAsync(commandText, _connectionCancellation.Token)
                AppendConsoleOutputSafe(response?.Output)
                If response IsNot Nothing AndAlso response.ExitCode.GetValueOrDefault(1) = 0 Then Return String.Empty
                Dim text = If(response?.Output?.PlainText, String.Empty).Trim()
                If text.Length = 0 Then text = If(response?.StatusMessage, String.Empty)
                Return If(String.IsNullOrWhiteSpace(text), "The command failed.", text)
            Catch ex As OperationCanceledException
                Throw
            Catch ex As Exception
                _consolePane.AppendError(ex.Message)
                Return ex.Message
            End Try
        End Function

        Private Sub FinishWindowsUpdateConsoleCommands(actionTitle As String, deviceCount As Integer, failures As List(Of String))
            If failures.Count = 0 Then
                StatusText.Text = $"{actionTitle} requested for {deviceCount} device(s)."
            Else
                StatusText.Text = $"{actionTitle} failed for {failures.Count} target(s)."
                AlverixDialogService.ShowWarning(Me, actionTitle, String.Join(Environment.NewLine, failures.Take(5)))
            End If
            RefreshActiveTasksIfConnectedSafe()
        End Sub

#End Region

    End Class

End Namespace
