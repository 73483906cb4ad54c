' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. Licensing: the stand-in validates no licence token, so it holds no licence and its
' licensed capacity is zero.
Imports Alverix.Protocol.Admin

Partial Public NotInheritable Class ServerState

    Public Const ComplianceCompliant As String = "Compliant"
    Public Const ComplianceRestrictedOverLimit As String = "RestrictedOverLimit"

    Private _testLicensedCapacity As Integer

    ''' <summary>
    ''' Gives the server licensed capacity for the test that calls it. No request kind, seed key or
    ''' start option reaches it; a running stand-in always has zero capacity.
    ''' </summary>
    Public Sub SetLicensedCapacityForTest(deviceCount As Integer)
        _testLicensedCapacity = Math.Max(0, deviceCount)
    End Sub

    ''' <summary>
    ''' The summary for this user: the licensed capacity against the approved devices, over the
    ''' limit (restricted) as soon as they outnumber it.
    ''' </summary>
    Public Function BuildLicenceSummary(user As UserAccount) As LicenceSummaryDto
        Dim approved = ApprovedDevices().Count()
        Return New LicenceSummaryDto With {
            .ComplianceState = If(approved > _testLicensedCapacity, ComplianceRestrictedOverLimit, ComplianceCompliant),
            .FreeAllowance = 0,
            .PaidAllowance = _testLicensedCapacity,
            .TotalAllowance = _testLicensedCapacity,
            .ApprovedActiveDeviceCount = approved,
            .OverLimitBy = Math.Max(0, approved - _testLicensedCapacity),
            .RemainingCapacity = _testLicensedCapacity - approved,
            .CanManageLicensing = HasAnyPermission(user, {"system.manage_licensing"})
        }
    End Function

End Class
