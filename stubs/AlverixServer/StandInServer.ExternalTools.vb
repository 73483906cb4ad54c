' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. External-tool requests: the list, create, update, delete and the user's preference.
Imports Alverix.Protocol.Admin

Partial Public NotInheritable Class StandInServer

    Private Shared ReadOnly ExternalToolViewPermissions As String() = {"ExternalTools.View", "ExternalTools.ManageOwn", "ExternalTools.ManageGlobal"}
    Private Shared ReadOnly ExternalToolManagePermissions As String() = {"ExternalTools.ManageOwn", "ExternalTools.ManageGlobal"}

    Private Sub RegisterExternalToolKinds()
        Register(Of Object)("ExternalTool.List", AddressOf ListExternalTools, ExternalToolViewPermissions)
        Register(Of ExternalToolMutationRequestDto)("ExternalTool.Create", AddressOf CreateExternalTool, ExternalToolManagePermissions)
        Register(Of ExternalToolMutationRequestDto)("ExternalTool.Update", AddressOf UpdateExternalTool, ExternalToolManagePermissions)
        Register(Of ExternalToolDeleteRequestDto)("ExternalTool.Delete", AddressOf DeleteExternalTool, ExternalToolManagePermissions)
        Register(Of ExternalToolPreferenceSetRequestDto)("ExternalTool.Preference.Set", AddressOf SetExternalToolPreference, ExternalToolViewPermissions)
    End Sub

    Private Function ListExternalTools(session As AdminSession, request As Object) As AdminResponseEnvelope
        Return Ok(New ExternalToolListResponseDto With {
            .Tools = State.ExternalTools.Where(Function(t) ServerState.IsExternalToolVisibleTo(t, session.User)).
                                         Select(Function(t) State.ToExternalToolView(t, session.User)).
                                         OrderBy(Function(t) t.EffectiveSortOrder).ThenBy(Function(t) t.Name, StringComparer.OrdinalIgnoreCase).ToList()
        })
    End Function

    ''' <summary>
    ''' The new tool belongs to its creator when personal, and is placed after the others.
    ''' </summary>
    Private Function CreateExternalTool(session As AdminSession, request As ExternalToolMutationRequestDto) As AdminResponseEnvelope
        Dim draft = request?.Tool
        Dim tool As New ExternalToolDto With {
            .ToolId = Guid.NewGuid(),
            .CreatedByUserId = session.User.UserId,
            .SortOrder = If(State.ExternalTools.Count = 0, 10, State.ExternalTools.Max(Function(t) t.SortOrder) + 10),
            .CreatedUtc = DateTimeOffset.UtcNow
        }
        Dim refusal = ApplyExternalToolDraft(session, tool, draft)
        If refusal IsNot Nothing Then Return refusal
        State.ExternalTools.Add(tool)
        Return ExternalToolChanged(session, "externaltool.create", tool, $"Created external tool {tool.Name}.", request.Reason)
    End Function

    Private Function UpdateExternalTool(session As AdminSession, request As ExternalToolMutationRequestDto) As AdminResponseEnvelope
        Dim refusal As AdminResponseEnvelope = Nothing
        Dim tool = FindManageableExternalTool(session, If(request?.Tool?.ToolId, Guid.Empty), refusal)
        refusal = If(refusal, If(RefuseWithoutReason("externaltool.update", request.Reason), ApplyExternalToolDraft(session, tool, request.Tool)))
        If refusal IsNot Nothing Then Return refusal
        Return ExternalToolChanged(session, "externaltool.update", tool, $"Updated external tool {tool.Name}.", request.Reason)
    End Function

    Private Function DeleteExternalTool(session As AdminSession, request As ExternalToolDeleteRequestDto) As AdminResponseEnvelope
        Dim refusal As AdminResponseEnvelope = Nothing
        Dim tool = FindManageableExternalTool(session, If(request?.ToolId, Guid.Empty), refusal)
        refusal = If(refusal, RefuseWithoutReason("externaltool.delete", request.Reason))
        If refusal IsNot Nothing Then Return refusal
        State.ExternalTools.Remove(tool)
        State.ExternalToolPreferences.RemoveAll(Function(p) p.ToolId = tool.ToolId)
        Return ExternalToolChanged(session, "externaltool.delete", tool, $"Deleted external tool {tool.Name}.", request.Reason)
    End Function

    Private Function SetExternalToolPreference(session As AdminSession, request As ExternalToolPreferenceSetRequestDto) As AdminResponseEnvelope
        Dim tool = State.ExternalTools.FirstOrDefault(Function(t) t.ToolId = If(request?.ToolId, Guid.Empty) AndAlso ServerState.IsExternalToolVisibleTo(t, session.User))
        If tool Is Nothing Then Return Fail("NotFound", "No external tool has that id.")
        Dim preference = State.FindExternalToolPreference(tool, session.User)
        If preference Is Nothing Then
            preference = New ExternalToolPreference With {.UserId = session.User.UserId, .ToolId = tool.ToolId}
            State.ExternalToolPreferences.Add(preference)
        End If
        preference.Hidden = request.Hidden
        preference.Favourite = request.Favourite
        preference.SortOrder = request.SortOrder
        Return ExternalToolChanged(session, "externaltool.preference.set", tool,
                                   $"{session.User.Username} set {tool.Name}: hidden {request.Hidden}, favourite {request.Favourite}, order {If(request.SortOrder?.ToString(), "default")}.")
    End Function

    ''' <summary>
    ''' The tool, or Nothing with the refusal set when it is unknown to the user or the user may
    ''' not manage it.
    ''' </summary>
    Private Function FindManageableExternalTool(session As AdminSession, toolId As Guid, ByRef refusal As AdminResponseEnvelope) As ExternalToolDto
        Dim tool = State.ExternalTools.FirstOrDefault(Function(t) t.ToolId = toolId AndAlso ServerState.IsExternalToolVisibleTo(t, session.User))
        If tool Is Nothing Then
            refusal = Fail("NotFound", "No external tool has that id.")
        ElseIf Not State.CanManageExternalTool(tool, session.User) Then
            refusal = Fail("AccessDenied", $"You may not change the external tool {tool.Name}.")
        End If
        Return tool
    End Function

    ''' <summary>
    ''' Copies the editable fields of the draft; a global tool needs ExternalTools.ManageGlobal,
    ''' and a personal one belongs to its owner (the current user for a new one).
    ''' </summary>
    Private Function ApplyExternalToolDraft(session As AdminSession, tool As ExternalToolDto, draft As ExternalToolDto) As AdminResponseEnvelope
        If draft Is Nothing OrElse String.IsNullOrWhiteSpace(draft.Name) OrElse String.IsNullOrWhiteSpace(draft.CommandTemplate) Then
            Return Fail("InvalidRequest", "An external tool needs a name and a command.")
        End If
        Dim isGlobal = String.Equals(draft.Visibility, ServerState.ExternalToolGlobal, StringComparison.OrdinalIgnoreCase)
        If isGlobal AndAlso Not State.HasAnyPermission(session.User, {"ExternalTools.ManageGlobal"}) Then
            Return Fail("AccessDenied", "Global external tools need the permission ExternalTools.ManageGlobal.")
        End If
        tool.Name = draft.Name.Trim()
        tool.CommandTemplate = draft.CommandTemplate.Trim()
        tool.Visibility = If(isGlobal, ServerState.ExternalToolGlobal, ServerState.ExternalToolPersonal)
        If isGlobal Then
            tool.OwnerUserId = Nothing
        ElseIf Not tool.OwnerUserId.HasValue Then
            tool.OwnerUserId = session.User.UserId
        End If
        tool.Enabled = draft.Enabled
        tool.AvailableOnManagedDevices = draft.AvailableOnManagedDevices
        tool.AvailableOnNetworkScanResults = draft.AvailableOnNetworkScanResults
        tool.UpdatedUtc = DateTimeOffset.UtcNow
        Return Nothing
    End Function

    Private Function ExternalToolChanged(session As AdminSession, eventType As String, tool As ExternalToolDto, message As String, Optional reason As String = "") As AdminResponseEnvelope
        State.RecordAudit(session, eventType, "ExternalTools", "ExternalTool", tool.ToolId.ToString("D"), tool.Name, message, reason)
        Return Ok(New ExternalToolMutationResponseDto With {.ToolId = tool.ToolId, .Message = message})
    End Function

End Class
