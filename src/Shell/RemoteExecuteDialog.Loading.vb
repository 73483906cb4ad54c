Imports Alverix.Protocol.Admin

Namespace Shell

    Partial Public Class RemoteExecuteDialog
        Inherits Window

        ''' <summary>
        ''' Fills the saved-command list. The constructor does not wait for it, so every failure is
        ''' logged and leaves the list empty; the form stays usable without saved commands.
        ''' </summary>
        Private Async Sub LoadTemplatesAsync()
            Try
                Dim response = Await _adminConnection.GetRemoteExecuteTemplatesAsync(_cancellationToken)
                _templates.Clear()
                For Each savedTemplate In If(response?.Templates, New List(Of RemoteExecuteTemplateDto)()).
                                     Where(Function(item) item IsNot Nothing).
                                     OrderBy(Function(item) item.Name, StringComparer.OrdinalIgnoreCase)
                    _templates.Add(savedTemplate)
                Next
            Catch ex As Exception
                Logger.Warn(ex, "Saved remote execute commands could not be loaded.")
            End Try
            UpdateTemplateButtons()
        End Sub

        ''' <summary>
        ''' Builds the repository tree: every folder under its parent (a folder whose parent is
        ''' unknown goes under the root), then the scripts of the root and of each folder.
        ''' </summary>
        Private Async Sub LoadScriptRepositoryAsync()
            ScriptStatusText.Text = "Loading script repository..."
            Try
                Dim folderResponse = Await _adminConnection.GetScriptFoldersAsync(_cancellationToken)
                Dim root = ScriptRepositoryNode.CreateRoot()
                Dim folderNodes = If(folderResponse?.Folders, New List(Of ScriptFolderDto)()).
                    Where(Function(folder) folder IsNot Nothing).
                    GroupBy(Function(folder) folder.FolderId).
                    ToDictionary(Function(group) group.Key, Function(group) New ScriptRepositoryNode(group.First()))
                For Each node In folderNodes.Values
                    Dim parentNode As ScriptRepositoryNode = Nothing
                    If Not node.ParentFolderId.HasValue OrElse Not folderNodes.TryGetValue(node.ParentFolderId.Value, parentNode) Then
                        parentNode = root
                    End If
                    parentNode.AddChild(node)
                Next

                Dim scriptCount = 0
                Dim folderIds As New List(Of Guid?) From {Nothing}
                folderIds.AddRange(folderNodes.Keys.Select(Function(id) New Guid?(id)))
                For Each folderId In folderIds
                    Dim scriptResponse = Await _adminConnection.GetScriptsAsync(folderId, _cancellationToken)
                    Dim folderNode = If(folderId.HasValue, folderNodes(folderId.Value), root)
                    For Each script In If(scriptResponse?.Scripts, New List(Of ScriptSummaryDto)()).Where(Function(item) item IsNot Nothing)
                        folderNode.Children.Add(New ScriptRepositoryNode(script, folderNode))
                        scriptCount += 1
                    Next
                Next

                SortScriptRepositoryTree(root)
                _scriptRepositoryNodes.Clear()
                _scriptRepositoryNodes.Add(root)
                ScriptStatusText.Text = If(scriptCount = 0, "The script repository has no scripts yet.", "Select a script to run.")
            Catch ex As Exception
                Logger.Warn(ex, "Script repository could not be loaded.")
                ScriptStatusText.Text = $"Script repository could not be loaded. {ex.Message}"
            End Try
        End Sub

    End Class

End Namespace
