' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. The script repository (a folder tree of scripts) and the saved remote-execute command
' lines.
Imports Alverix.Protocol.Admin

Partial Public NotInheritable Class SeedData
    Public Property ScriptFolders As New List(Of ScriptFolderDto)()
    Public Property Scripts As New List(Of ScriptRecord)()
    Public Property RemoteExecuteTemplates As New List(Of RemoteExecuteTemplateDto)()
End Class

Public Class ScriptRecord
    Public Property ScriptId As Guid
    Public Property FolderId As Guid?
    Public Property Name As String = String.Empty
    Public Property Description As String = String.Empty
    Public Property ScriptType As String = "PowerShell5"
    Public Property RunContext As String = "System"
    Public Property Content As String = String.Empty
    Public Property CreatedBy As String = String.Empty
    Public Property CreatedUtc As DateTimeOffset = DateTimeOffset.UtcNow
    Public Property ModifiedUtc As DateTimeOffset = DateTimeOffset.UtcNow
End Class

Partial Public NotInheritable Class ServerState

    Public ReadOnly Property ScriptFolders As New List(Of ScriptFolderDto)()
    Public ReadOnly Property Scripts As New List(Of ScriptRecord)()
    Public ReadOnly Property RemoteExecuteTemplates As New List(Of RemoteExecuteTemplateDto)()

    Private Sub LoadScripts(seed As SeedData)
        For Each folder In If(seed.ScriptFolders, New List(Of ScriptFolderDto)())
            If folder.FolderId = Guid.Empty Then folder.FolderId = Guid.NewGuid()
            ScriptFolders.Add(folder)
        Next
        For Each script In If(seed.Scripts, New List(Of ScriptRecord)())
            If script.ScriptId = Guid.Empty Then script.ScriptId = Guid.NewGuid()
            Scripts.Add(script)
        Next
        For Each template In If(seed.RemoteExecuteTemplates, New List(Of RemoteExecuteTemplateDto)())
            If template.TemplateId = Guid.Empty Then template.TemplateId = Guid.NewGuid()
            RemoteExecuteTemplates.Add(template)
        Next
    End Sub

    Public Function FindScriptFolder(folderId As Guid?) As ScriptFolderDto
        Return If(folderId.HasValue, ScriptFolders.FirstOrDefault(Function(f) f.FolderId = folderId.Value), Nothing)
    End Function

    Public Function FindScript(scriptId As Guid) As ScriptRecord
        Return Scripts.FirstOrDefault(Function(s) s.ScriptId = scriptId)
    End Function

    ''' <summary>
    ''' The folder and every folder below it.
    ''' </summary>
    Public Function GetScriptFolderSubtree(folderId As Guid) As List(Of Guid)
        Dim result As New List(Of Guid) From {folderId}
        Dim index = 0
        While index < result.Count
            Dim parent = result(index)
            result.AddRange(ScriptFolders.Where(Function(f) f.ParentFolderId.HasValue AndAlso f.ParentFolderId.Value = parent).Select(Function(f) f.FolderId))
            index += 1
        End While
        Return result
    End Function

    Public Shared Function ToScriptDto(script As ScriptRecord) As ScriptDto
        Return New ScriptDto With {
            .ScriptId = script.ScriptId,
            .Name = script.Name,
            .Description = script.Description,
            .ScriptType = script.ScriptType,
            .RunContext = script.RunContext,
            .CreatedBy = script.CreatedBy,
            .CreatedDateText = script.CreatedUtc.ToString("yyyy-MM-dd HH:mm"),
            .ModifiedDateText = script.ModifiedUtc.ToString("yyyy-MM-dd HH:mm"),
            .Content = script.Content
        }
    End Function

    Public Shared Function ToScriptSummary(script As ScriptRecord) As ScriptSummaryDto
        Return New ScriptSummaryDto With {
            .ScriptId = script.ScriptId,
            .FolderId = script.FolderId,
            .Name = script.Name,
            .Description = script.Description,
            .ScriptType = script.ScriptType,
            .RunContext = script.RunContext,
            .ModifiedUtc = script.ModifiedUtc,
            .ModifiedDateText = script.ModifiedUtc.ToString("yyyy-MM-dd HH:mm")
        }
    End Function

End Class
