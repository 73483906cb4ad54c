' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. The script repository: a folder tree and the scripts in it.
Imports Alverix.Protocol.Admin

Partial Public NotInheritable Class StandInServer

    Private Sub RegisterScriptKinds()
        ' RemoteExecuteDialog browses the repository to pick a script to run.
        Dim viewers = {"studio.module.scripts", "scripts.view", "remote_execute.script.device", "remote_execute.script.group"}
        Register(Of ScriptFolderListRequestDto)("ScriptRepository.Folder.List", AddressOf ListScriptFolders, viewers)
        Register(Of ScriptFolderMutationRequestDto)("ScriptRepository.Folder.Create", AddressOf CreateScriptFolder, "scripts.manage_folders")
        Register(Of ScriptFolderMutationRequestDto)("ScriptRepository.Folder.Rename", AddressOf RenameScriptFolder, "scripts.manage_folders")
        Register(Of ScriptFolderMutationRequestDto)("ScriptRepository.Folder.Move", AddressOf MoveScriptFolder, "scripts.manage_folders")
        Register(Of ScriptFolderDeleteRequestDto)("ScriptRepository.Folder.Delete", AddressOf DeleteScriptFolder, "scripts.manage_folders")
        Register(Of ScriptListRequestDto)("ScriptRepository.Script.List", AddressOf ListScripts, viewers)
        Register(Of ScriptMutationRequestDto)("ScriptRepository.Script.Get", Function(s, r) WithScript(r, Function(script) script), viewers)
        Register(Of ScriptMutationRequestDto)("ScriptRepository.Script.Create", AddressOf CreateScript, "scripts.create")
        Register(Of ScriptMutationRequestDto)("ScriptRepository.Script.Duplicate", AddressOf DuplicateScript, "scripts.create")
        Register(Of ScriptMutationRequestDto)("ScriptRepository.Script.Save", AddressOf SaveScript, "scripts.edit")
        Register(Of ScriptMutationRequestDto)("ScriptRepository.Script.Rename", AddressOf RenameScript, "scripts.edit")
        Register(Of ScriptMutationRequestDto)("ScriptRepository.Script.Move", AddressOf MoveScript, "scripts.edit")
        Register(Of ScriptMutationRequestDto)("ScriptRepository.Script.Delete", AddressOf DeleteScript, "scripts.delete")
    End Sub

#Region "Folders"

    Private Function ListScriptFolders(session As AdminSession, request As ScriptFolderListRequestDto) As AdminResponseEnvelope
        Return Ok(New ScriptFolderListResponseDto With {
            .Folders = State.ScriptFolders.OrderBy(Function(f) f.SortOrder).ThenBy(Function(f) f.Name, StringComparer.OrdinalIgnoreCase).ToList()
        })
    End Function

    Private Function CreateScriptFolder(session As AdminSession, request As ScriptFolderMutationRequestDto) As AdminResponseEnvelope
        Dim problem = CheckScriptFolderPlace(Nothing, request.ParentFolderId, request.Name)
        If problem IsNot Nothing Then Return problem
        Dim folder As New ScriptFolderDto With {
            .FolderId = Guid.NewGuid(),
            .ParentFolderId = request.ParentFolderId,
            .Name = request.Name.Trim(),
            .SortOrder = State.ScriptFolders.Where(Function(f) Nullable.Equals(f.ParentFolderId, request.ParentFolderId)).Count()
        }
        State.ScriptFolders.Add(folder)
        Return Ok(New ScriptFolderMutationResponseDto With {.Folder = folder})
    End Function

    Private Function RenameScriptFolder(session As AdminSession, request As ScriptFolderMutationRequestDto) As AdminResponseEnvelope
        Dim folder = State.FindScriptFolder(request.FolderId)
        If folder Is Nothing Then Return ScriptFolderNotFound()
        Dim problem = CheckScriptFolderPlace(folder, folder.ParentFolderId, request.Name)
        If problem IsNot Nothing Then Return problem
        folder.Name = request.Name.Trim()
        Return Ok(New ScriptFolderMutationResponseDto With {.Folder = folder})
    End Function

    ''' <summary>
    ''' Nothing as the parent moves the folder to the root; a folder can't move into itself or
    ''' below itself.
    ''' </summary>
    Private Function MoveScriptFolder(session As AdminSession, request As ScriptFolderMutationRequestDto) As AdminResponseEnvelope
        Dim folder = State.FindScriptFolder(request.FolderId)
        If folder Is Nothing Then Return ScriptFolderNotFound()
        If request.ParentFolderId.HasValue AndAlso State.GetScriptFolderSubtree(folder.FolderId).Contains(request.ParentFolderId.Value) Then
            Return Fail("InvalidFolder", "A folder can't be moved into itself or one of its subfolders.")
        End If
        Dim problem = CheckScriptFolderPlace(folder, request.ParentFolderId, folder.Name)
        If problem IsNot Nothing Then Return problem
        folder.ParentFolderId = request.ParentFolderId
        Return Ok(New ScriptFolderMutationResponseDto With {.Folder = folder})
    End Function

    ''' <summary>
    ''' Deletes the folder with all its subfolders and their scripts.
    ''' </summary>
    Private Function DeleteScriptFolder(session As AdminSession, request As ScriptFolderDeleteRequestDto) As AdminResponseEnvelope
        If State.FindScriptFolder(request.FolderId) Is Nothing Then Return ScriptFolderNotFound()
        Dim subtree = State.GetScriptFolderSubtree(request.FolderId)
        State.ScriptFolders.RemoveAll(Function(f) subtree.Contains(f.FolderId))
        State.Scripts.RemoveAll(Function(s) s.FolderId.HasValue AndAlso subtree.Contains(s.FolderId.Value))
        Return Ok(New ScriptRepositoryMutationResponseDto())
    End Function

    ''' <summary>
    ''' A folder needs a name, an existing parent (or the root) and no sibling of the same name.
    ''' </summary>
    Private Function CheckScriptFolderPlace(folder As ScriptFolderDto, parentFolderId As Guid?, name As String) As AdminResponseEnvelope
        If String.IsNullOrWhiteSpace(name) Then Return Fail("InvalidFolder", "A folder needs a name.")
        If parentFolderId.HasValue AndAlso State.FindScriptFolder(parentFolderId) Is Nothing Then Return ScriptFolderNotFound()
        If State.ScriptFolders.Any(Function(f) f IsNot folder AndAlso Nullable.Equals(f.ParentFolderId, parentFolderId) AndAlso ServerState.SameText(f.Name, name)) Then
            Return Fail("InvalidFolder", $"A folder named {name.Trim()} is already there.")
        End If
        Return Nothing
    End Function

    Private Shared Function ScriptFolderNotFound() As AdminResponseEnvelope
        Return Fail("FolderNotFound", "That script folder no longer exists.")
    End Function

#End Region

#Region "Scripts"

    Private Function ListScripts(session As AdminSession, request As ScriptListRequestDto) As AdminResponseEnvelope
        Return Ok(New ScriptListResponseDto With {
            .Scripts = State.Scripts.Where(Function(s) Nullable.Equals(s.FolderId, request.FolderId)).
                                     OrderBy(Function(s) s.Name, StringComparer.OrdinalIgnoreCase).
                                     Select(AddressOf ServerState.ToScriptSummary).ToList()
        })
    End Function

    Private Function CreateScript(session As AdminSession, request As ScriptMutationRequestDto) As AdminResponseEnvelope
        If request.FolderId.HasValue AndAlso State.FindScriptFolder(request.FolderId) Is Nothing Then Return ScriptFolderNotFound()
        If String.IsNullOrWhiteSpace(request.Name) Then Return Fail("InvalidScript", "A script needs a name.")
        Dim script As New ScriptRecord With {
            .ScriptId = Guid.NewGuid(),
            .FolderId = request.FolderId,
            .Name = request.Name.Trim(),
            .ScriptType = If(String.IsNullOrWhiteSpace(request.ScriptType), "PowerShell5", request.ScriptType),
            .RunContext = If(String.IsNullOrWhiteSpace(request.RunContext), "System", request.RunContext),
            .CreatedBy = session.User.Username
        }
        State.Scripts.Add(script)
        Return Ok(New ScriptResponseDto With {.Script = ServerState.ToScriptDto(script)})
    End Function

    ''' <summary>
    ''' Keeps the folder, the author and the created date; everything the editor shows besides.
    ''' </summary>
    Private Function SaveScript(session As AdminSession, request As ScriptMutationRequestDto) As AdminResponseEnvelope
        Dim edited = request.Script
        If edited Is Nothing OrElse String.IsNullOrWhiteSpace(edited.Name) Then Return Fail("InvalidScript", "A script needs a name.")
        Return WithScript(request, Function(script)
                                       script.Name = edited.Name.Trim()
                                       script.Description = If(edited.Description, String.Empty)
                                       script.ScriptType = If(String.IsNullOrWhiteSpace(edited.ScriptType), script.ScriptType, edited.ScriptType)
                                       script.RunContext = If(String.IsNullOrWhiteSpace(edited.RunContext), script.RunContext, edited.RunContext)
                                       script.Content = If(edited.Content, String.Empty)
                                       Return TouchScript(script)
                                   End Function)
    End Function

    Private Function RenameScript(session As AdminSession, request As ScriptMutationRequestDto) As AdminResponseEnvelope
        If String.IsNullOrWhiteSpace(request.Name) Then Return Fail("InvalidScript", "A script needs a name.")
        Return WithScript(request, Function(script)
                                       script.Name = request.Name.Trim()
                                       Return TouchScript(script)
                                   End Function)
    End Function

    Private Function DuplicateScript(session As AdminSession, request As ScriptMutationRequestDto) As AdminResponseEnvelope
        If String.IsNullOrWhiteSpace(request.Name) Then Return Fail("InvalidScript", "A script needs a name.")
        Return WithScript(request, Function(original)
                                       Dim copy As New ScriptRecord With {
                                           .ScriptId = Guid.NewGuid(),
                                           .FolderId = original.FolderId,
                                           .Name = request.Name.Trim(),
                                           .Description = original.Description,
                                           .ScriptType = original.ScriptType,
                                           .RunContext = original.RunContext,
                                           .Content = original.Content,
                                           .CreatedBy = session.User.Username
                                       }
                                       State.Scripts.Add(copy)
                                       Return copy
                                   End Function)
    End Function

    Private Function MoveScript(session As AdminSession, request As ScriptMutationRequestDto) As AdminResponseEnvelope
        If request.FolderId.HasValue AndAlso State.FindScriptFolder(request.FolderId) Is Nothing Then Return ScriptFolderNotFound()
        Return WithScript(request, Function(script)
                                       script.FolderId = request.FolderId
                                       Return TouchScript(script)
                                   End Function)
    End Function

    Private Function DeleteScript(session As AdminSession, request As ScriptMutationRequestDto) As AdminResponseEnvelope
        If State.Scripts.RemoveAll(Function(s) s.ScriptId = request.ScriptId) = 0 Then Return ScriptNotFound()
        Return Ok(New ScriptRepositoryMutationResponseDto())
    End Function

    ''' <summary>
    ''' Finds the request's script, applies change and answers with the script it returns.
    ''' </summary>
    Private Function WithScript(request As ScriptMutationRequestDto, change As Func(Of ScriptRecord, ScriptRecord)) As AdminResponseEnvelope
        Dim script = State.FindScript(request.ScriptId)
        If script Is Nothing Then Return ScriptNotFound()
        Return Ok(New ScriptResponseDto With {.Script = ServerState.ToScriptDto(change(script))})
    End Function

    Private Shared Function TouchScript(script As ScriptRecord) As ScriptRecord
        script.ModifiedUtc = DateTimeOffset.UtcNow
        Return script
    End Function

    Private Shared Function ScriptNotFound() As AdminResponseEnvelope
        Return Fail("ScriptNotFound", "That script no longer exists.")
    End Function

#End Region

End Class
