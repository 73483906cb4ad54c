Imports Alverix.Protocol.Admin

Namespace Shell

    Partial Public Class MainWindow
        Inherits Window

        ''' <summary>
        ''' Loads the external tools the signed-in user can see, in their sort order. The rows feed
        ''' both the Settings page and the device and scan-result tool menus, so this also runs
        ''' when the Settings page is not shown. selectedToolId (or the current selection) is
        ''' selected again afterwards.
        ''' </summary>
        Private Async Sub LoadExternalToolsAsync(Optional selectedToolId As Guid = Nothing)
            If _connectionState <> StudioAdminConnectionState.Authenticated OrElse Not _adminConnection.IsAuthenticated Then
                ApplyExternalToolsUnavailable("Connect to Alverix Server to load External Tools.")
                Return
            End If

            If Not HasAnyPermission("ExternalTools.View", "ExternalTools.ManageOwn", "ExternalTools.ManageGlobal") Then
                ApplyExternalToolsUnavailable("You do not have permission to view External Tools.")
                Return
            End If

            Try
                If selectedToolId = Guid.Empty Then
                    Dim selectedRow = TryCast(ExternalToolsGrid?.SelectedItem, ExternalToolRow)
                    If selectedRow IsNot Nothing Then selectedToolId = selectedRow.Tool.ToolId
                End If

                If ExternalToolsStatusText IsNot Nothing Then ExternalToolsStatusText.Text = "Loading External Tools..."
                Dim response = Await _adminConnection.GetExternalToolsAsync(_connectionCancellation.Token)
                _canViewExternalTools = _permissions.HasPermission("ExternalTools.View")
                _canManageOwnExternalTools = _permissions.HasPermission("ExternalTools.ManageOwn")
                _canManageGlobalExternalTools = _permissions.HasPermission("ExternalTools.ManageGlobal")
                _externalToolRows.Clear()
                For Each tool In If(response?.Tools, New List(Of ExternalToolDto)()).
                    Where(Function(item) item IsNot Nothing).
                    OrderBy(Function(item) item.EffectiveSortOrder).
                    ThenBy(Function(item) item.Name, StringComparer.OrdinalIgnoreCase)
                    _externalToolRows.Add(New ExternalToolRow(tool))
                Next
                If ExternalToolsGrid IsNot Nothing Then ExternalToolsGrid.ItemsSource = _externalToolRows
                SelectExternalToolRow(selectedToolId)
                UpdateExternalToolsVisibility()
                UpdateExternalToolsButtons()
                If ExternalToolsStatusText IsNot Nothing Then
                    ExternalToolsStatusText.Text = If(_externalToolRows.Count = 0,
                                                      "No External Tools are configured.",
                                                      $"Loaded {_externalToolRows.Count} External Tool(s).")
                End If
            Catch ex As OperationCanceledException
            Catch ex As Exception
                ApplyExternalToolsUnavailable($"External Tools are not available. {ex.Message}")
            End Try
        End Sub

    End Class

End Namespace
