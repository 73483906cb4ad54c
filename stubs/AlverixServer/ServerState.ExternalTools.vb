' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. External tools: launch commands shared by everyone (Global) or kept by one user
' (Personal), and each user's own hidden, favourite and order for them.
Imports Alverix.Protocol.Admin

Public Class ExternalToolPreference
    Public Property UserId As Guid
    Public Property ToolId As Guid
    Public Property Hidden As Boolean
    Public Property Favourite As Boolean
    Public Property SortOrder As Integer?
End Class

Partial Public NotInheritable Class ServerState

    Public Const ExternalToolGlobal As String = "Global"
    Public Const ExternalToolPersonal As String = "Personal"

    Public ReadOnly Property ExternalTools As New List(Of ExternalToolDto)()
    Public ReadOnly Property ExternalToolPreferences As New List(Of ExternalToolPreference)()

    ''' <summary>
    ''' A global tool, or the user's own personal one.
    ''' </summary>
    Public Shared Function IsExternalToolVisibleTo(tool As ExternalToolDto, user As UserAccount) As Boolean
        Return String.Equals(tool.Visibility, ExternalToolGlobal, StringComparison.OrdinalIgnoreCase) OrElse tool.OwnerUserId = user.UserId
    End Function

    ''' <summary>
    ''' Global tools need ExternalTools.ManageGlobal; personal ones ManageOwn (or ManageGlobal).
    ''' </summary>
    Public Function CanManageExternalTool(tool As ExternalToolDto, user As UserAccount) As Boolean
        If String.Equals(tool.Visibility, ExternalToolGlobal, StringComparison.OrdinalIgnoreCase) Then
            Return HasAnyPermission(user, {"ExternalTools.ManageGlobal"})
        End If
        Return tool.OwnerUserId = user.UserId AndAlso HasAnyPermission(user, {"ExternalTools.ManageOwn", "ExternalTools.ManageGlobal"})
    End Function

    Public Function FindExternalToolPreference(tool As ExternalToolDto, user As UserAccount) As ExternalToolPreference
        Return ExternalToolPreferences.FirstOrDefault(Function(p) p.ToolId = tool.ToolId AndAlso p.UserId = user.UserId)
    End Function

    ''' <summary>
    ''' The tool as this user sees it: with the user's preferences, read-only when the user may
    ''' not manage it.
    ''' </summary>
    Public Function ToExternalToolView(tool As ExternalToolDto, user As UserAccount) As ExternalToolDto
        Dim preference = FindExternalToolPreference(tool, user)
        Return New ExternalToolDto With {
            .ToolId = tool.ToolId,
            .Name = tool.Name,
            .CommandTemplate = tool.CommandTemplate,
            .Visibility = tool.Visibility,
            .OwnerUserId = tool.OwnerUserId,
            .CreatedByUserId = tool.CreatedByUserId,
            .Enabled = tool.Enabled,
            .AvailableOnManagedDevices = tool.AvailableOnManagedDevices,
            .AvailableOnNetworkScanResults = tool.AvailableOnNetworkScanResults,
            .SortOrder = tool.SortOrder,
            .UserSortOrder = preference?.SortOrder,
            .Hidden = If(preference?.Hidden, False),
            .Favourite = If(preference?.Favourite, False),
            .IsReadOnly = Not CanManageExternalTool(tool, user),
            .CreatedUtc = tool.CreatedUtc,
            .UpdatedUtc = tool.UpdatedUtc
        }
    End Function

End Class
