' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. Licensing: the stand-in validates no licence token, so it holds no licence and its
' licensed capacity is zero.
Imports Alverix.Protocol.Admin

Partial Public NotInheritable Class ServerState

    Public Const ComplianceCompliant As String = "Compliant"
    Public Const ComplianceRestrictedOverLimit As String = "RestrictedOverLimit"

    Private Const LicensedCapacity As Integer = 0

    ''' <summary>
    ''' The summary for this user: the licensed capacity against the approved devices, over the
    ''' limit (restricted) as soon as they outnumber it.
    ''' </summary>
    Public Function BuildLicenceSummary(user As UserAccount) As LicenceSummaryDto
        Dim approved = ApprovedDevices().Count()
        Return New LicenceSummaryDto With {
            .ComplianceState = If(approved > LicensedCapacity, ComplianceRestrictedOverLimit, ComplianceCompliant),
            .FreeAllowance = 0,
            .PaidAllowance = LicensedCapacity,
            .TotalAllowance = LicensedCapacity,
            .ApprovedActiveDeviceCount = approved,
            .OverLimitBy = Math.Max(0, approved - LicensedCapacity),
            .RemainingCapacity = LicensedCapacity - approved,
            .CanManageLicensing = HasAnyPermission(user, {"system.manage_licensing"})
        }
    End Function

End Class
