' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. Licence requests: the summary, and adding or removing a licence, which it always
' refuses because it validates no licence token.
Imports Alverix.Protocol.Admin

Partial Public NotInheritable Class StandInServer

    Private Const ManageLicensingPermission As String = "system.manage_licensing"

    Private Sub RegisterLicenceKinds()
        Register(Of LicenceSummaryGetRequestDto)("Licence.Summary.Get", Function(s, r) Ok(State.BuildLicenceSummary(s.User)))
        Register(Of LicenceAddRequestDto)("Licence.Add", Function(s, r) RefuseLicenceChange(s, "The Alverix stand-in server validates no licence tokens, so it can't add a licence."), ManageLicensingPermission)
        Register(Of LicenceRemoveRequestDto)("Licence.Remove", Function(s, r) RefuseLicenceChange(s, $"No licence {r?.LicenceId} is installed: the Alverix stand-in server holds no licences."), ManageLicensingPermission)
    End Sub

    Private Function RefuseLicenceChange(session As AdminSession, message As String) As AdminResponseEnvelope
        Return Ok(New LicenceMutationResponseDto With {
            .Success = False,
            .Message = message,
            .Summary = State.BuildLicenceSummary(session.User)
        })
    End Function

End Class
