' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. The Server console (the commands Studio itself sends, with completion and help) and
' the remote console on a device, whose shell is played by a few commands answered from the
' device's state.
Imports System.Text
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin

Partial Public NotInheritable Class StandInServer

    Private NotInheritable Class ConsoleCommand
        Public Property Name As String
        Public Property Summary As String
        Public Property Syntax As String
        Public Property Permissions As String()
        Public Property Run As Func(Of AdminSession, List(Of String), Dictionary(Of String, String), ConsoleOutputDto, Boolean)
    End Class

    Private ReadOnly _consoleCommands As New List(Of ConsoleCommand)()

    Private Const CachedFileSendSyntax As String = "file.send /cache <payloadId|fileName> to <deviceId|machineName> [""<destination path>""] [/overwrite] [/reason ""text""]"

    Private Sub RegisterConsoleKinds()
        AddConsoleCommand("help", "Lists the Server console commands.", "help", {}, AddressOf ConsoleHelp)
        AddConsoleCommand("device.rename", "Renames a device's computer, optionally rebooting it.", "device.rename <deviceId> <newName> [/reboot] [/force] [/reason ""text""]", {"devices.rename"}, AddressOf ConsoleRenameDevice)
        For Each scope In {"device", "group"}
            For Each action In {"scan", "install"}
                Dim scopeName = scope, actionName = action
                AddConsoleCommand($"{scope}.windowsupdate.{action}",
                                  If(action = "scan", "Checks for Windows updates", "Installs the available Windows updates") & $" on {If(scope = "device", "devices", "a group's devices")}.",
                                  If(scope = "device", $"{scope}.windowsupdate.{action} <deviceId> [<deviceId> ...]", $"{scope}.windowsupdate.{action} <groupId>"),
                                  {$"{scope}.windowsupdate.{action}"},
                                  Function(session, args, switches, output) ConsoleWindowsUpdate(scopeName, actionName, args, output))
            Next
        Next
        AddConsoleCommand("file.send", "Sends a file of the Server's file cache to a device.", CachedFileSendSyntax, {"packages.publish"}, AddressOf ConsoleSendCachedFile)
        Dim consolePermissions = {"server.console", "studio.module.console"}
        Register(Of ConsoleExecuteRequestDto)("Console.Execute", AddressOf ExecuteConsoleCommand, consolePermissions)
        Register(Of ConsoleIntellisenseGetRequestDto)("Console.Intellisense.Get", AddressOf GetConsoleIntellisense, consolePermissions)
        Register(Of DeviceRemoteConsoleExecuteRequestDto)("Device.RemoteConsole.Execute", AddressOf ExecuteRemoteConsole, RemoteShellPermissions.Values.ToArray())
        Register(Of DeviceRemoteConsoleCancelRequestDto)("Device.RemoteConsole.Cancel", AddressOf CancelRemoteConsole, RemoteShellPermissions.Values.ToArray())
    End Sub

    Private Sub AddConsoleCommand(name As String, summary As String, syntax As String, permissions As String(), run As Func(Of AdminSession, List(Of String), Dictionary(Of String, String), ConsoleOutputDto, Boolean))
        _consoleCommands.Add(New ConsoleCommand With {.Name = name, .Summary = summary, .Syntax = syntax, .Permissions = permissions, .Run = run})
    End Sub

#Region "Server console"

    ''' <summary>
    ''' Runs one command line. Exit code 0 means it succeeded; an unknown command, a missing
    ''' permission, a reason the audit-reason policy refuses or a failure writes an error line and
    ''' exits with 1. A command that succeeded, help aside, is audited against the devices its
    ''' arguments name.
    ''' </summary>
    Private Function ExecuteConsoleCommand(session As AdminSession, request As ConsoleExecuteRequestDto) As AdminResponseEnvelope
        Dim arguments As New List(Of String)()
        Dim switches As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim tokens = TokenizeCommandLine(If(request?.CommandText, String.Empty))
        Dim output As New ConsoleOutputDto()
        If tokens.Count = 0 Then Return Fail("InvalidRequest", "A command is required.")
        For index = 1 To tokens.Count - 1
            If tokens(index).StartsWith("/", StringComparison.Ordinal) Then
                Dim takesValue = String.Equals(tokens(index), "/reason", StringComparison.OrdinalIgnoreCase) AndAlso index + 1 < tokens.Count
                switches(tokens(index).Substring(1)) = If(takesValue, tokens(index + 1), String.Empty)
                If takesValue Then index += 1
            Else
                arguments.Add(tokens(index))
            End If
        Next
        Dim command = _consoleCommands.FirstOrDefault(Function(c) String.Equals(c.Name, tokens(0), StringComparison.OrdinalIgnoreCase))
        Dim reason = switches.GetValueOrDefault("reason")
        Dim refusal = If(command Is Nothing, Nothing, State.GetReasonRefusal(command.Name, reason))
        Dim succeeded As Boolean
        If command Is Nothing Then
            WriteConsoleLine(output, $"Unknown command '{tokens(0)}'. Type help for the list of commands.", "Red")
        ElseIf command.Permissions.Length > 0 AndAlso Not State.HasAnyPermission(session.User, command.Permissions) Then
            WriteConsoleLine(output, $"{command.Name} needs the permission {String.Join(" or ", command.Permissions)}.", "Red")
        ElseIf refusal IsNot Nothing Then
            WriteConsoleLine(output, refusal, "Red")
        Else
            succeeded = command.Run(session, arguments, switches, output)
        End If
        If succeeded AndAlso command.Name <> "help" Then
            AuditMutation(session, command.Name, "Console", DevicesNamedIn(arguments), String.Join(" ", arguments), String.Empty,
                          String.Join(Environment.NewLine, output.Lines.SelectMany(Function(l) l.Segments).Select(Function(segment) segment.Text)), reason)
        End If
        Return Ok(New ConsoleExecuteResponseDto With {.Output = output, .ExitCode = If(succeeded, 0, 1), .StatusMessage = If(succeeded, "Command completed.", "Command failed.")})
    End Function

    Private Function ConsoleHelp(session As AdminSession, arguments As List(Of String), switches As Dictionary(Of String, String), output As ConsoleOutputDto) As Boolean
        For Each entry In _consoleCommands
            WriteConsoleLine(output, $"{entry.Syntax}{Environment.NewLine}    {entry.Summary}")
        Next
        Return True
    End Function

    ''' <summary>
    ''' Checks the new name as Windows would, renames the device and records the task; the agent
    ''' would apply the name at the next reboot, which /reboot asks for at once.
    ''' </summary>
    Private Function ConsoleRenameDevice(session As AdminSession, arguments As List(Of String), switches As Dictionary(Of String, String), output As ConsoleOutputDto) As Boolean
        Dim deviceId As Guid
        If arguments.Count <> 2 OrElse Not Guid.TryParse(arguments(0), deviceId) Then
            WriteConsoleLine(output, "Device rename failed: usage is device.rename <deviceId> <newName>.", "Red")
            Return False
        End If
        Dim device = State.FindDevice(deviceId)
        Dim validation = ComputerNameValidator.Validate(arguments(1))
        Dim failure = If(device Is Nothing, "the device was not found.", If(Not validation.IsValid, validation.ErrorMessage, Nothing))
        If failure Is Nothing Then
            Dim oldName = device.MachineName
            Dim task = State.RecordDeviceTask("Rename Device", device, $"{oldName} -> {validation.NormalizedName}",
                                              Function(d)
                                                  If Not d.IsApproved OrElse Not d.IsOnline Then Return $"{d.MachineName} is not an approved online device."
                                                  d.MachineName = validation.NormalizedName
                                                  If switches.ContainsKey("reboot") Then d.LastBootUtc = DateTimeOffset.UtcNow
                                                  PushDeviceUpdated(d, "MachineName")
                                                  Return Nothing
                                              End Function)
            failure = If(task.IsFailed, task.ResultSummary, Nothing)
            If failure Is Nothing Then WriteConsoleLine(output, $"Device renamed: {oldName} -> {device.MachineName}{If(switches.ContainsKey("reboot"), " (reboot requested)", String.Empty)}.")
        End If
        If failure IsNot Nothing Then WriteConsoleLine(output, $"Device rename failed: {failure}", "Red")
        Return failure Is Nothing
    End Function

    ''' <summary>
    ''' A Windows Update scan or install on each device, recorded as tasks; with no agent the scan
    ''' finds nothing new and the install leaves no update pending.
    ''' </summary>
    Private Function ConsoleWindowsUpdate(scope As String, action As String, arguments As List(Of String), output As ConsoleOutputDto) As Boolean
        Dim devices As New List(Of DeviceRecord)()
        For Each argument In arguments
            Dim id As Guid
            If Not Guid.TryParse(argument, id) Then
                WriteConsoleLine(output, $"'{argument}' is not an id.", "Red")
                Return False
            End If
            If scope = "group" Then
                If State.FindGroup(id) Is Nothing Then WriteConsoleLine(output, $"Group {id} was not found.", "Red") : Return False
                devices.AddRange(State.GetGroupDevices(id, True).Where(Function(d) d.IsApproved))
            ElseIf State.FindDevice(id) Is Nothing Then
                WriteConsoleLine(output, $"Device {id} was not found.", "Red")
                Return False
            Else
                devices.Add(State.FindDevice(id))
            End If
        Next
        If devices.Count = 0 Then
            WriteConsoleLine(output, "No device to update.", "Red")
            Return False
        End If
        For Each device In devices.Distinct()
            Dim task = State.RecordDeviceTask(If(action = "scan", "Windows Update Scan", "Windows Update Install"), device, String.Empty,
                                              Function(d)
                                                  If Not d.IsOnline Then Return $"{d.MachineName} is offline."
                                                  d.WindowsUpdateState = If(d.WindowsUpdateState, New WindowsUpdateStateDto())
                                                  If action = "scan" Then d.WindowsUpdateState.ScanStatus = "Completed" Else d.WindowsUpdateState.LastInstallStatus = "Completed" : d.WindowsUpdateState.AvailableUpdateCount = 0
                                                  d.WindowsUpdateState.IsStale = False
                                                  d.WindowsUpdateState.DisplayText = If(action = "scan", "Scan completed", "Updates installed")
                                                  PushDeviceUpdated(d, "WindowsUpdateState")
                                                  Return Nothing
                                              End Function)
            WriteConsoleLine(output, $"{device.MachineName}: {task.ResultSummary}", If(task.IsFailed, "Red", Nothing))
        Next
        Return True
    End Function

    ''' <summary>
    ''' Sends a file of the file cache, named by payload id or by original file name (the latest
    ''' upload of that name), as FileTransfer.SendFromPayload does.
    ''' </summary>
    Private Function ConsoleSendCachedFile(session As AdminSession, arguments As List(Of String), switches As Dictionary(Of String, String), output As ConsoleOutputDto) As Boolean
        If Not switches.ContainsKey("cache") OrElse arguments.Count < 3 OrElse arguments.Count > 4 OrElse Not String.Equals(arguments(1), "to", StringComparison.OrdinalIgnoreCase) Then
            WriteConsoleLine(output, $"File send failed: usage is {CachedFileSendSyntax}.", "Red")
            Return False
        End If
        Dim payloadId As Guid
        Dim payload = If(Guid.TryParse(arguments(0), payloadId), State.FindPayload(payloadId), State.Payloads.LastOrDefault(Function(p) ServerState.SameText(p.OriginalFileName, arguments(0))))
        If payload Is Nothing Then
            WriteConsoleLine(output, $"File send failed: the file cache holds no file with the id or name {arguments(0)}.", "Red")
            Return False
        End If
        Dim sent = SendCachedFile(New FileSendFromPayloadRequestDto With {
            .PayloadId = payload.PayloadId,
            .Target = arguments(2),
            .DestinationPath = If(arguments.Count = 4, arguments(3), String.Empty),
            .Overwrite = switches.ContainsKey("overwrite"),
            .ServerUploadCacheReused = True,
            .Reason = switches.GetValueOrDefault("reason")
        })
        WriteConsoleLine(output, sent.Message, If(sent.Success, Nothing, "Red"))
        Return sent.Success
    End Function

    ''' <summary>
    ''' Completion for the first word (the command name) up to the caret, with the matched
    ''' command's help, or the commands that begin with what was typed.
    ''' </summary>
    Private Function GetConsoleIntellisense(session As AdminSession, request As ConsoleIntellisenseGetRequestDto) As AdminResponseEnvelope
        Dim input = If(request?.InputText, String.Empty)
        Dim typed = input.Substring(0, Math.Max(0, Math.Min(request.CaretIndex, input.Length))).TrimStart()
        Dim name = typed.Split(" "c)(0)
        Dim exact = _consoleCommands.FirstOrDefault(Function(c) String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))
        Dim candidates = _consoleCommands.Where(Function(c) name.Length > 0 AndAlso c.Name.StartsWith(name, StringComparison.OrdinalIgnoreCase)).ToList()
        Dim response As New ConsoleIntellisenseGetResponseDto With {.Success = True, .IsKnownCommand = exact IsNot Nothing}
        Dim shown = If(exact, If(candidates.Count = 1, candidates(0), Nothing))
        If shown IsNot Nothing Then
            response.MatchedCommand = shown.Name
            response.HelpSummary = shown.Summary
            response.SyntaxHint = shown.Syntax
            If Not typed.Contains(" "c) Then response.SuggestedCompletion = shown.Name.Substring(name.Length)
        Else
            response.Suggestions = candidates.Select(Function(c) New ConsoleCommandSuggestionDto With {.CommandName = c.Name, .HelpSummary = c.Summary}).ToList()
            response.Message = If(candidates.Count = 0 AndAlso name.Length > 0, $"Unknown command '{name}'.", String.Empty)
        End If
        Return Ok(response)
    End Function

    ''' <summary>
    ''' Splits on spaces outside double quotes; "" inside quotes is one quote.
    ''' </summary>
    Private Shared Function TokenizeCommandLine(text As String) As List(Of String)
        Dim tokens As New List(Of String)()
        Dim current As New StringBuilder()
        Dim quoted = False, started = False
        Dim index = 0
        While index < text.Length
            Dim c = text(index)
            If c = """"c AndAlso quoted AndAlso index + 1 < text.Length AndAlso text(index + 1) = """"c Then
                current.Append(""""c)
                index += 1
            ElseIf c = """"c Then
                quoted = Not quoted
                started = True
            ElseIf Char.IsWhiteSpace(c) AndAlso Not quoted Then
                If started Then tokens.Add(current.ToString())
                current.Clear()
                started = False
            Else
                current.Append(c)
                started = True
            End If
            index += 1
        End While
        If started Then tokens.Add(current.ToString())
        Return tokens
    End Function

    Private Shared Sub WriteConsoleLine(output As ConsoleOutputDto, text As String, Optional color As String = Nothing)
        For Each line In text.Split(Environment.NewLine)
            output.Lines.Add(New ConsoleOutputLineDto With {.Segments = New List(Of ConsoleOutputSegmentDto) From {New ConsoleOutputSegmentDto With {.Text = line, .ForegroundColor = color}}})
        Next
    End Sub

#End Region

#Region "Remote console"

    Private Shared ReadOnly RemoteShellPermissions As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"Cmd", "device.remote_command.cmd"},
        {"WindowsPowerShell", "device.remote_command.powershell5"},
        {"PowerShell7", "device.remote_command.powershell7"}
    }

    ''' <summary>
    ''' Plays the device's shell: hostname, whoami, echo, cd, ver, ipconfig and the process list
    ''' are answered from the device's state, anything else as the shell reports an unknown command.
    ''' </summary>
    Private Function ExecuteRemoteConsole(session As AdminSession, request As DeviceRemoteConsoleExecuteRequestDto) As AdminResponseEnvelope
        Dim permission As String = Nothing
        If Not RemoteShellPermissions.TryGetValue(If(request.ShellKind, String.Empty), permission) Then Return Fail("InvalidRequest", $"Unknown shell '{request.ShellKind}'.")
        If Not State.HasAnyPermission(session.User, {permission}) Then Return Fail("AccessDenied", $"The {request.ShellKind} console needs the permission {permission}.")
        Dim device As DeviceRecord = Nothing
        Dim unavailable = CheckLiveQuery(request.DeviceId, device)
        If unavailable IsNot Nothing Then Return unavailable
        Dim shellKind = RemoteShellPermissions.Keys.First(Function(k) String.Equals(k, request.ShellKind, StringComparison.OrdinalIgnoreCase))
        Dim response As New DeviceRemoteConsoleExecuteResponseDto With {.ShellKind = shellKind, .TimeoutSeconds = 60}
        If Not device.IsOnline Then
            response.ErrorMessage = $"{device.MachineName} is offline."
            Return Ok(response)
        End If
        device.ConsoleCommands(request.CommandId) = request.CommandText
        Dim directory = If(String.IsNullOrWhiteSpace(request.CurrentDirectory), "C:\Windows\System32", request.CurrentDirectory.Trim())
        Dim text = If(request.CommandText, String.Empty).Trim()
        Dim verb = text.Split(" "c)(0).ToLowerInvariant()
        Dim argument = text.Substring(verb.Length).Trim()
        Dim isCmd = shellKind = "Cmd"
        response.ExitCode = 0
        Select Case verb
            Case ""
            Case "hostname"
                response.StdOut = device.MachineName
            Case "whoami"
                response.StdOut = "nt authority\system"
            Case "echo", "write-output"
                response.StdOut = argument.Trim(""""c, "'"c)
            Case "ver"
                response.StdOut = $"{device.OperatingSystemDisplayName} [Version {device.OsVersion}.{device.OsBuild}]"
            Case "ipconfig"
                response.StdOut = $"IPv4 Address. . . . . . . . . . . : {device.IpAddress}"
            Case "tasklist", "get-process", "ps"
                response.StdOut = String.Join(Environment.NewLine, device.Processes.Select(Function(p) $"{p.ProcessName,-28}{p.ProcessId,8}"))
            Case "cd", "chdir", "set-location", "pwd", "get-location"
                If argument.Length = 0 Then
                    response.StdOut = directory
                Else
                    response.UpdatedCurrentDirectory = If(IO.Path.IsPathFullyQualified(argument.Replace("\"c, "/"c)) OrElse argument.Contains(":"c),
                                                          argument.TrimEnd("\"c),
                                                          $"{directory.TrimEnd("\"c)}\{argument}")
                End If
            Case Else
                response.ExitCode = 1
                response.StdErr = If(isCmd,
                    $"'{verb}' is not recognized as an internal or external command,{Environment.NewLine}operable program or batch file.",
                    $"The term '{verb}' is not recognized as the name of a cmdlet, function, script file, or operable program.")
        End Select
        Return Ok(response)
    End Function

    ''' <summary>
    ''' Commands complete as soon as they run here, so a cancel finds them completed, or finds
    ''' nothing for an id the device never ran.
    ''' </summary>
    Private Function CancelRemoteConsole(session As AdminSession, request As DeviceRemoteConsoleCancelRequestDto) As AdminResponseEnvelope
        Dim device As DeviceRecord = Nothing
        Dim unavailable = CheckLiveQuery(request.DeviceId, device)
        If unavailable IsNot Nothing Then Return unavailable
        Dim known = device.ConsoleCommands.ContainsKey(request.CommandId)
        Return Ok(New DeviceRemoteConsoleCancelResponseDto With {
            .State = If(known, "AlreadyCompleted", "NotFound"),
            .StatusMessage = If(known, "The command had already completed.", "No running command was found.")
        })
    End Function

#End Region

End Class
