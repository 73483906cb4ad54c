' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. Remote execute: saved command lines, and runs of a command or a repository script on
' devices or a group, recorded as one task per device.
Imports Alverix.Protocol.Admin

Partial Public NotInheritable Class StandInServer

    Private Const RemoteExecuteLegacyPermission As String = "device.remote_command.cmd"

    Private Sub RegisterRemoteExecuteKinds()
        Dim commandRights = {"remote_execute.command.device", "remote_execute.command.group", RemoteExecuteLegacyPermission}
        Register(Of RemoteExecuteTemplateListRequestDto)("RemoteExecute.Template.List", AddressOf ListRemoteExecuteTemplates, commandRights)
        Register(Of RemoteExecuteTemplateMutationRequestDto)("RemoteExecute.Template.Create", Function(s, r) SaveRemoteExecuteTemplate(r, True), commandRights)
        Register(Of RemoteExecuteTemplateMutationRequestDto)("RemoteExecute.Template.Update", Function(s, r) SaveRemoteExecuteTemplate(r, False), commandRights)
        Register(Of RemoteExecuteTemplateMutationRequestDto)("RemoteExecute.Template.Delete", AddressOf DeleteRemoteExecuteTemplate, commandRights)
        Register(Of RemoteExecuteStartRequestDto)("RemoteExecute.Start", AddressOf StartRemoteExecute,
                 "remote_execute.command.device", "remote_execute.command.group", "remote_execute.script.device", "remote_execute.script.group", RemoteExecuteLegacyPermission)
    End Sub

    Private Function ListRemoteExecuteTemplates(session As AdminSession, request As RemoteExecuteTemplateListRequestDto) As AdminResponseEnvelope
        Return Ok(New RemoteExecuteTemplateListResponseDto With {
            .Templates = State.RemoteExecuteTemplates.OrderBy(Function(t) t.Name, StringComparer.OrdinalIgnoreCase).ToList()
        })
    End Function

    Private Function SaveRemoteExecuteTemplate(request As RemoteExecuteTemplateMutationRequestDto, create As Boolean) As AdminResponseEnvelope
        Dim template = request?.Template
        If template Is Nothing OrElse String.IsNullOrWhiteSpace(template.Name) OrElse String.IsNullOrWhiteSpace(template.CommandLine) Then
            Return Fail("InvalidTemplate", "A saved command needs a name and a command line.")
        End If
        If create Then
            template.TemplateId = Guid.NewGuid()
            State.RemoteExecuteTemplates.Add(template)
        Else
            Dim index = State.RemoteExecuteTemplates.FindIndex(Function(t) t.TemplateId = request.TemplateId)
            If index < 0 Then Return TemplateNotFound()
            template.TemplateId = request.TemplateId
            State.RemoteExecuteTemplates(index) = template
        End If
        template.Name = template.Name.Trim()
        Return Ok(New RemoteExecuteTemplateMutationResponseDto With {.Template = template})
    End Function

    Private Function DeleteRemoteExecuteTemplate(session As AdminSession, request As RemoteExecuteTemplateMutationRequestDto) As AdminResponseEnvelope
        If State.RemoteExecuteTemplates.RemoveAll(Function(t) t.TemplateId = request.TemplateId) = 0 Then Return TemplateNotFound()
        Return Ok(New RemoteExecuteTemplateMutationResponseDto())
    End Function

    ''' <summary>
    ''' Runs a command line (or a saved one) or a repository script on the devices named, or on
    ''' the approved devices of a group and its subgroups. Each needs its own right; a device that
    ''' fails the request's UserDef condition gets no task.
    ''' </summary>
    Private Function StartRemoteExecute(session As AdminSession, request As RemoteExecuteStartRequestDto) As AdminResponseEnvelope
        Dim isScript = request.ScriptId.HasValue
        Dim onGroup = request.GroupId.HasValue
        Dim rights = If(isScript, {If(onGroup, "remote_execute.script.group", "remote_execute.script.device")},
                                  {If(onGroup, "remote_execute.command.group", "remote_execute.command.device"), RemoteExecuteLegacyPermission})
        If Not State.HasAnyPermission(session.User, rights) Then
            Return Fail("AccessDenied", $"This remote execute needs the permission {String.Join(" or ", rights)}.")
        End If

        Dim itemName As String
        If isScript Then
            Dim script = State.FindScript(request.ScriptId.Value)
            If script Is Nothing Then Return ScriptNotFound()
            itemName = $"Script {script.Name}"
        Else
            Dim commandLine = If(request.CommandLine, String.Empty).Trim()
            If commandLine.Length = 0 AndAlso request.TemplateId.HasValue Then
                commandLine = If(State.RemoteExecuteTemplates.FirstOrDefault(Function(t) t.TemplateId = request.TemplateId.Value)?.CommandLine, String.Empty)
            End If
            If commandLine.Length = 0 Then Return Fail("InvalidRequest", "A command line is required.")
            itemName = commandLine
        End If

        Dim devices As List(Of DeviceRecord)
        If onGroup Then
            If State.FindGroup(request.GroupId.Value) Is Nothing Then Return Fail("GroupNotFound", "That group no longer exists.")
            devices = State.GetGroupDevices(request.GroupId.Value, True).Where(Function(d) d.IsApproved).ToList()
        Else
            devices = If(request.DeviceIds, New List(Of Guid)()).Distinct().Select(Function(id) State.FindDevice(id)).ToList()
            If devices.Count = 0 OrElse devices.Any(Function(d) d Is Nothing OrElse Not d.IsApproved) Then
                Return Fail("DeviceNotFound", "Every device to run on must be a known approved device.")
            End If
        End If

        Dim tasks = devices.Where(Function(d) MeetsRemoteExecuteCondition(request, d)).
                            Select(Function(d) State.RecordDeviceTask("Remote Execute", d, itemName,
                                                                      Function(target) If(target.IsOnline, Nothing, $"{target.MachineName} is offline."), "RemoteExecute")).ToList()
        Dim response = ServerState.ToActionResponse("Remote execute", tasks)
        If tasks.Count < devices.Count Then response.StatusMessage &= $" {devices.Count - tasks.Count} device(s) skipped by the condition."
        Return Ok(response)
    End Function

    Private Shared Function MeetsRemoteExecuteCondition(request As RemoteExecuteStartRequestDto, device As DeviceRecord) As Boolean
        Dim slot As Integer
        If Not request.ConditionEnabled OrElse Not Integer.TryParse(If(request.ConditionField, String.Empty).Replace("UserDef", String.Empty, StringComparison.OrdinalIgnoreCase), slot) Then Return True
        Dim matches = ServerState.SameText(device.UserDefinedFields?.GetValue(slot), request.ConditionValue)
        Return If(String.Equals(request.ConditionOperator, "DoesNotEqual", StringComparison.OrdinalIgnoreCase), Not matches, matches)
    End Function

    Private Shared Function TemplateNotFound() As AdminResponseEnvelope
        Return Fail("TemplateNotFound", "That saved command no longer exists.")
    End Function

End Class
