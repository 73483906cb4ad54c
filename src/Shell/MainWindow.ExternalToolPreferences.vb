' Sends one external tool's hidden, favourite and sort-order preference through the admin
' connection and shows the server's reply message in the status text. By default it then reloads
' the external tools list and reselects a row.
Imports System.Net.Sockets
Imports System.Text.Json.Serialization
Imports System.Windows
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services
Imports Alverix.Studio.Views
Imports Microsoft.Win32

Namespace Shell
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Returns without contacting the server when tool is Nothing or its ToolId is Guid.Empty.
    ''' Passing False for reloadAfterSave skips the reload after a successful save.
    ''' </summary>
    Private Async Function SaveExternalToolPreferenceAsync(tool As ExternalToolDto,
                                                           hidden As Boolean,
                                                           favourite As Boolean,
                                                           sortOrder As Integer?,
                                                           Optional selectedToolId As Guid = Nothing,
                                                           Optional reloadAfterSave As Boolean = True) As System.Threading.Tasks.Task
        If tool Is Nothing OrElse tool.ToolId = Guid.Empty Then
            Return
        End If

        Try
            Dim response = Await _adminConnection.SetExternalToolPreferenceAsync(tool.ToolId, hidden, favourite, sortOrder,
                                                                                 _connectionCancellation.Token)
            If ExternalToolsStatusText IsNot Nothing Then
                ExternalToolsStatusText.Text = response.Message
            End If
            If reloadAfterSave Then
                ' An unset selectedToolId (Guid.Empty) falls back to the saved tool. For example,
                ' saving tool A with selectedToolId B reselects B, and saving A with no
                ' selectedToolId reselects A.
                LoadExternalToolsAsync(If(selectedToolId = Guid.Empty, tool.ToolId, selectedToolId))
            End If
        Catch ex As Exception
            ' Any failure, including cancellation of the connection token, shows an error dialog
            ' and repeats the message in the status text. No reload happens.
            AlverixDialogService.ShowError(Me, "External Tools", ex.Message)
            If ExternalToolsStatusText IsNot Nothing Then
                ExternalToolsStatusText.Text = ex.Message
            End If
        End Try
    End Function

End Class
End Namespace
