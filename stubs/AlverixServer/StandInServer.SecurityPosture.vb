' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. Estate-wide security posture requests: summary, findings and device searches, and
' the drill-down of a category, finding or device.
Imports Alverix.Protocol.Admin

Partial Public NotInheritable Class StandInServer

    Private Const PostureViewPermission As String = "security.posture.view"

    Private Sub RegisterSecurityPostureKinds()
        Register(Of SecurityPostureSummaryGetRequestDto)("SecurityPosture.Summary.Get", Function(s, r) Ok(State.BuildPostureSummary(State.ApprovedDevices())), PostureViewPermission)
        Register(Of SecurityPostureFindingsSearchRequestDto)("SecurityPosture.Findings.Search",
            Function(s, r) Ok(New SecurityPostureFindingsSearchResponseDto With {.Findings = State.SearchPostureFindings(r?.Severity, r?.Category, r?.TextSearch, If(r?.Limit, 0))}), PostureViewPermission)
        Register(Of SecurityPostureDevicesSearchRequestDto)("SecurityPosture.Devices.Search",
            Function(s, r) Ok(New SecurityPostureDevicesSearchResponseDto With {.Devices = State.SearchPostureDevices(If(r, New SecurityPostureDevicesSearchRequestDto()))}), PostureViewPermission)
        Register(Of SecurityPostureDrilldownGetRequestDto)("SecurityPosture.Drilldown.Get", AddressOf GetPostureDrilldown, PostureViewPermission)
    End Sub

    Private Function GetPostureDrilldown(session As AdminSession, request As SecurityPostureDrilldownGetRequestDto) As AdminResponseEnvelope
        Dim response = State.BuildPostureDrilldown(If(request, New SecurityPostureDrilldownGetRequestDto()))
        If response Is Nothing Then Return Fail("NotFound", "Drill down into a Category, a Finding or a known Device.")
        Return Ok(response)
    End Function

End Class
