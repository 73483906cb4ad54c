Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services

Namespace Shell

    Partial Public Class MainWindow
        Inherits Window

#Region "Send file"

        Private Async Sub ShowSendFileDialogForSelectedDevice()
            Dim devices = GetSelectedOnlineDevicesForNormalAction("Send File")
            If devices.Count = 0 Then Return
            Await ShowSendFileDialogForDevicesAsync(devices)
        End Sub

        ''' <summary>
        ''' Asks what to send; the send itself runs in the background (StartGuiFileSend).
        ''' </summary>
        Private Async Function ShowSendFileDialogForDevicesAsync(devices As List(Of StudioDevice)) As Task
            If devices Is Nothing OrElse devices.Count = 0 Then Return
            If Not IsAdminAuthenticated() Then
                AlverixDialogService.ShowInfo(Me, "Send File", "Connect and sign in to Alverix Server before sending files.")
                Return
            End If

            Dim cachedFiles = Await GetCachedFileChoicesAsync()
            Dim dialog As New SendFileDialog(FormatDeviceTargetsDisplay(devices), cachedFiles) With {.Owner = Me}
            If Not dialog.ShowDialog().GetValueOrDefault(False) Then Return
            StartGuiFileSend(devices, dialog)
        End Function

        ''' <summary>
        ''' The completed files of the Server's file cache, offered only to users who may manage
        ''' it; an unavailable list offers none.
        ''' </summary>
        Private Async Function GetCachedFileChoicesAsync() As Task(Of List(Of CachedFileChoice))
            Dim choices As New List(Of CachedFileChoice)()
            If Not CanManageServerFileCache() Then Return choices
            Try
                Dim response = Await _adminConnection.GetServerFileCacheAsync(_connectionCancellation.Token)
                For Each item In If(response?.Items, New List(Of FileCacheItemDto)())
                    If item Is Nothing OrElse item.PayloadId = Guid.Empty Then Continue For
                    If Not String.IsNullOrWhiteSpace(item.Status) AndAlso Not String.Equals(item.Status, "Completed", StringComparison.OrdinalIgnoreCase) Then Continue For
                    choices.Add(New CachedFileChoice With {.PayloadId = item.PayloadId, .FileName = If(item.OriginalFileName, String.Empty), .SizeBytes = item.SizeBytes})
                Next
            Catch ex As OperationCanceledException
                Throw
            Catch ex As Exception
                Logger.Debug(ex, "Server file cache list for Send File failed.")
            End Try
            Return choices
        End Function

        ''' <summary>
        ''' Runs on a pool thread, one device after another. A local file goes through the file
        ''' send service (upload, then send); a cached file is sent from its payload directly. Each
        ''' result is written to the console.
        ''' </summary>
        Private Async Function RunGuiFileSendAsync(sendId As Guid,
                                                   devices As List(Of StudioDevice),
                                                   isCachedFileMode As Boolean,
                                                   sourceFilePath As String,
                                                   payloadId As Guid,
                                                   cachedFileName As String,
                                                   destinationPath As String,
                                                   overwrite As Boolean) As Task
            Dim token = _connectionCancellation.Token
            Dim progress As New Progress(Of String)(Sub(text) PostConsoleLine(text, False))
            Dim failedCount = 0
            Try
                For Each device In devices
                    token.ThrowIfCancellationRequested()
                    Dim target = FormatDeviceTargetDisplay(device)
                    Dim succeeded As Boolean
                    Dim message As String
                    Try
                        If isCachedFileMode Then
                            Dim response = Await _adminConnection.StartFileSendFromPayloadAsync(New FileSendFromPayloadRequestDto With {
                                .PayloadId = payloadId,
                                .Target = device.DeviceId.ToString("D"),
                                .DestinationPath = If(destinationPath, String.Empty).Trim(),
                                .Overwrite = overwrite,
                                .ServerUploadCacheReused = True,
                                .OriginalCommandText = BuildGuiCacheFileSendCommand(payloadId, device, destinationPath, overwrite)
                            }, token)
                            succeeded = response IsNot Nothing AndAlso response.Success
                            message = If(String.IsNullOrWhiteSpace(response?.Message), $"Sending {cachedFileName}.", response.Message)
                        Else
                            Dim result = Await _fileSendService.UploadAndSendAsync(BuildGuiFileSendCommand(sourceFilePath, device, destinationPath, overwrite), progress, token)
                            succeeded = result.Success
                            message = result.Message
                        End If
                    Catch ex As OperationCanceledException
                        Throw
                    Catch ex As Exception
                        succeeded = False
                        message = ex.Message
                    End Try

                    If Not succeeded Then failedCount += 1
                    PostConsoleLine($"{target}: {message}", Not succeeded)
                Next

                Dim summary = If(failedCount = 0,
                                 $"File send started for {FormatDeviceTargetsDisplay(devices)}.",
                                 $"File send failed for {failedCount} of {devices.Count} device(s).")
                Dispatcher.BeginInvoke(New Action(Sub() StatusText.Text = summary))
            Catch ex As OperationCanceledException
                PostConsoleLine("File send cancelled.", True)
            Finally
                Dim finished As Task = Nothing
                _activeFileSends.TryRemove(sendId, finished)
                RefreshActiveTasksIfConnectedSafe()
            End Try
        End Function

        ''' <summary>
        ''' Writes one line to the console from any thread.
        ''' </summary>
        Private Sub PostConsoleLine(text As String, isError As Boolean)
            If String.IsNullOrWhiteSpace(text) Then Return
            Dispatcher.BeginInvoke(New Action(Sub()
                                                  If isError Then
                                                      _consolePane.AppendError(text)
                                                  Else
                                                      _consolePane.AppendStatus(text)
                                                  End If
                                              End Sub))
        End Sub

#End Region

#Region "Send message"

        Private Async Function ShowSendMessageDialogForDevicesAsync(devices As List(Of StudioDevice)) As Task
            If devices Is Nothing OrElse devices.Count = 0 Then Return
            If Not IsAdminAuthenticated() Then
                AlverixDialogService.ShowInfo(Me, "Send Message", "Connect and sign in to Alverix Server before sending messages.")
                Return
            End If

            Dim dialog As New SendMessageDialog(FormatDeviceTargetsDisplay(devices)) With {.Owner = Me}
            If Not dialog.ShowDialog().GetValueOrDefault(False) Then Return

            Try
                StatusText.Text = $"Sending message to {FormatDeviceTargetsDisplay(devices)}..."
                Dim response = Await _adminConnection.SendMessageToDevicesAsync(
                    devices.Select(Function(device) device.DeviceId).Distinct().ToList(),
                    dialog.MessageText,
                    dialog.MessageIcon,
                    dialog.MessageTitle,
                    dialog.OnTop,
                    _connectionCancellation.Token)
                StatusText.Text = If(String.IsNullOrWhiteSpace(response?.StatusMessage), "Message sent.", response.StatusMessage)
                ShowDeviceActionPartialFailureIfNeeded("Send Message", response)
            Catch ex As OperationCanceledException
                StatusText.Text = "Send message cancelled."
            Catch ex As Exception
                StatusText.Text = $"Send message failed: {ex.Message}"
                AlverixDialogService.ShowError(Me, "Send Message", ex.Message)
            End Try
        End Function

#End Region

#Region "Remote execute"

        Private Async Sub RemoteExecuteSelectedDeviceMenuItem_Click(sender As Object, e As RoutedEventArgs)
            Dim devices = GetSelectedOnlineDevicesForNormalAction("Remote Execute")
            If devices.Count = 0 Then Return
            Dim deviceIds = devices.Select(Function(device) device.DeviceId).Distinct().ToList()
            Await RunRemoteExecuteAsync(FormatDeviceTargetsDisplay(devices), "Device",
                                        CanUseRemoteExecuteCommandForDevice(), CanUseRemoteExecuteScriptForDevice(),
                                        RemoteExecuteCommandDevicePermission, RemoteExecuteScriptDevicePermission,
                                        Function(request, reason) _adminConnection.StartRemoteExecuteAsync(deviceIds, request, _connectionCancellation.Token, reason))
        End Sub

        Private Async Sub ScopeRemoteExecuteMenuItem_Click(sender As Object, e As RoutedEventArgs)
            Dim item = GetScopeItemFromMenuSender(sender)
            If item Is Nothing OrElse Not item.IsGroup Then Return
            If GetEligibleScopeDevices(item, "Online").Count = 0 Then
                ShowNoEligibleScopeDevicesMessage("Remote Execute", item, "approved online devices")
                Return
            End If
            Await RunRemoteExecuteAsync(item.Name, "Group",
                                        CanUseRemoteExecuteCommandForGroup(), CanUseRemoteExecuteScriptForGroup(),
                                        RemoteExecuteCommandGroupPermission, RemoteExecuteScriptGroupPermission,
                                        Function(request, reason) _adminConnection.StartGroupRemoteExecuteAsync(item.GroupId, request, _connectionCancellation.Token, reason))
        End Sub

        ''' <summary>
        ''' RemoteExecuteDialog builds the command or script request; after the reason prompt the
        ''' Server starts it and records one active task per device.
        ''' </summary>
        Private Async Function RunRemoteExecuteAsync(targetName As String,
                                                     targetKind As String,
                                                     canUseCommand As Boolean,
                                                     canUseScript As Boolean,
                                                     commandPermission As String,
                                                     scriptPermission As String,
                                                     start As Func(Of RemoteExecuteStartRequestDto, String, Task(Of DeviceActionResponseDto))) As Task
            If Not IsAdminAuthenticated() Then
                AlverixDialogService.ShowInfo(Me, "Remote Execute", "Connect and sign in to Alverix Server before running commands on devices.")
                Return
            End If

            Dim dialog As New RemoteExecuteDialog(targetName, targetKind, _adminConnection, _connectionCancellation.Token, canUseCommand, canUseScript, HasAnyPermission("scripts.view")) With {.Owner = Me}
            If Not dialog.ShowDialog().GetValueOrDefault(False) OrElse dialog.Request Is Nothing Then Return

            Dim isCommand = String.Equals(dialog.SelectedMode, "Command", StringComparison.OrdinalIgnoreCase)
            Dim reasonResult = Await StudioReasonPromptService.EnsureReasonAsync(Me, _adminConnection, If(isCommand, commandPermission, scriptPermission), "Remote Execute", targetName, _connectionCancellation.Token)
            If reasonResult.Cancelled Then
                StatusText.Text = "Remote Execute cancelled."
                Return
            End If

            Try
                StatusText.Text = $"Starting remote execution on {targetName}..."
                Dim response = Await start(dialog.Request, reasonResult.Reason)
                StatusText.Text = If(String.IsNullOrWhiteSpace(response?.StatusMessage), "Remote execution started.", response.StatusMessage)
                ShowDeviceActionPartialFailureIfNeeded("Remote Execute", response)
                RefreshActiveTasksIfConnectedSafe()
            Catch ex As OperationCanceledException
                StatusText.Text = "Remote Execute cancelled."
            Catch ex As Exception
                StatusText.Text = $"Remote Execute failed: {ex.Message}"
                AlverixDialogService.ShowError(Me, "Remote Execute", ex.Message)
            End Try
        End Function

#End Region

#Region "Add to monitoring"

        ''' <summary>
        ''' Adds an ICMP monitor linked to each selected device that has none yet. One device opens
        ''' the monitor editor prefilled; several are created with the defaults after a confirm.
        ''' </summary>
        Private Async Sub AddSelectedDevicesToMonitorMenuItem_Click(sender As Object, e As RoutedEventArgs)
            Const title As String = "Add to Monitoring"
            If Not HasAnyPermission("monitor.manage") Then
                AlverixDialogService.ShowInfo(Me, title, "Permission denied.")
                Return
            End If
            If Not IsAdminAuthenticated() Then
                AlverixDialogService.ShowInfo(Me, title, "Connect and sign in to Alverix Server before adding monitors.")
                Return
            End If

            Dim devices = GetSelectedDevicesForSend()
            If devices.Count = 0 Then Return

            _monitorEditorOpenCount += 1
            Try
                Dim monitoredIds = Await GetLinkedDeviceMonitorDuplicateIdsAsync()
                Dim mutations = devices.
                    Where(Function(device) Not monitoredIds.Contains(device.DeviceId)).
                    Select(AddressOf BuildMonitorMutationFromDevice).
                    Where(Function(mutation) mutation IsNot Nothing).
                    ToList()
                Dim skipped = devices.Count - mutations.Count
                If mutations.Count = 0 Then
                    AlverixDialogService.ShowInfo(Me, title, "The selected devices are already monitored or have no name or address to monitor.")
                    Return
                End If

                If mutations.Count = 1 Then
                    Dim editor As New MonitorEditorDialog(mutations(0), title, GetMonitorTargetHostSuggestions()) With {.Owner = Me}
                    If Not editor.ShowDialog().GetValueOrDefault(False) Then Return
                    mutations(0) = editor.Monitor
                ElseIf Not AlverixDialogService.Confirm(Me, title, $"Add ICMP monitors for {mutations.Count} device(s)?") Then
                    Return
                End If

                StatusText.Text = "Creating monitors..."
                For Each mutation In mutations
                    Await _adminConnection.CreateMonitorAsync(mutation, _connectionCancellation.Token)
                Next
                StatusText.Text = If(skipped > 0,
                                     $"Added {mutations.Count} monitor(s); {skipped} device(s) were already monitored or had no address.",
                                     $"Added {mutations.Count} monitor(s).")
                If IsMonitorRailSelected() Then Await LoadMonitorAsync(False)
            Catch ex As OperationCanceledException
                StatusText.Text = "Add to monitoring was cancelled."
            Catch ex As Exception
                StatusText.Text = $"Add to monitoring failed: {ex.Message}"
                AlverixDialogService.ShowError(Me, title, ex.Message)
            Finally
                _monitorEditorOpenCount = Math.Max(0, _monitorEditorOpenCount - 1)
                UpdateMonitorActionStates()
            End Try
        End Sub

#End Region

    End Class

End Namespace
