' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. Estate-wide security posture, computed from the findings the approved devices'
' agents reported.
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin

Partial Public NotInheritable Class ServerState

    Private Shared ReadOnly PostureStatusOrder As String() = {"Critical", "AtRisk", "AttentionNeeded", "Unknown", "Healthy"}

    ''' <summary>
    ''' The findings that count, one per device, with the key Studio uses to name a finding
    ''' across devices (category and title).
    ''' </summary>
    Private Function ActiveFindingsOf(devices As IEnumerable(Of DeviceRecord)) As List(Of (Device As DeviceRecord, Finding As SecurityPostureFindingDto, Key As String))
        Return devices.SelectMany(Function(d) GetActiveFindings(d).Select(Function(f) (Device:=d, Finding:=f, Key:=$"{f.Category}|{f.Title}"))).ToList()
    End Function

    Private Shared Function FindingMatches(finding As SecurityPostureFindingDto, severity As String, category As String, textSearch As String, Optional deviceName As String = Nothing) As Boolean
        Return (String.IsNullOrWhiteSpace(severity) OrElse String.Equals(finding.Severity, severity.Trim(), StringComparison.OrdinalIgnoreCase)) AndAlso
               (String.IsNullOrWhiteSpace(category) OrElse String.Equals(If(String.IsNullOrWhiteSpace(finding.Category), "Unknown", finding.Category), category.Trim(), StringComparison.OrdinalIgnoreCase)) AndAlso
               Matches(textSearch, finding.Title, finding.Category, finding.Evidence, finding.Recommendation, deviceName)
    End Function

    ''' <summary>
    ''' The matching findings grouped across devices, worst first, then by devices affected. Each
    ''' device's record of a finding is one occurrence; first and last seen are the earliest and
    ''' latest time an occurrence was seen.
    ''' </summary>
    Public Function SearchPostureFindings(severity As String, category As String, textSearch As String, limit As Integer,
                                          Optional devices As IEnumerable(Of DeviceRecord) = Nothing) As List(Of SecurityPostureFindingSummaryDto)
        Dim found = ActiveFindingsOf(If(devices, ApprovedDevices())).
            Where(Function(f) FindingMatches(f.Finding, severity, category, textSearch, f.Device.MachineName)).
            GroupBy(Function(f) f.Key, StringComparer.OrdinalIgnoreCase).
            Select(Function(g) New SecurityPostureFindingSummaryDto With {
                .FindingKey = g.Key,
                .Severity = g.First().Finding.Severity,
                .Category = g.First().Finding.Category,
                .Title = g.First().Finding.Title,
                .Recommendation = g.First().Finding.Recommendation,
                .AffectedDeviceCount = g.Select(Function(f) f.Device).Distinct().Count(),
                .OccurrenceCount = g.Count(),
                .FirstSeenUtc = g.Min(Function(f) f.Finding.LastSeenUtc),
                .LastSeenUtc = g.Max(Function(f) f.Finding.LastSeenUtc)
            }).
            OrderBy(Function(f) SeverityRank(f.Severity)).ThenByDescending(Function(f) f.AffectedDeviceCount).ThenBy(Function(f) f.Title, StringComparer.OrdinalIgnoreCase)
        Return If(limit > 0, found.Take(limit), found).ToList()
    End Function

    ''' <summary>
    ''' Approved devices by posture status; with a severity, category or text, only devices with a
    ''' matching finding (or, for text, a matching name). Devices without posture data only when
    ''' asked for.
    ''' </summary>
    Public Function SearchPostureDevices(request As SecurityPostureDevicesSearchRequestDto) As List(Of SecurityPostureDeviceSearchResultDto)
        Dim filtersFindings = Not String.IsNullOrWhiteSpace(request.Severity) OrElse Not String.IsNullOrWhiteSpace(request.Category)
        Dim found = ApprovedDevices().
            Where(Function(d)
                      Dim status = GetPostureStatus(d)
                      If Not String.IsNullOrWhiteSpace(request.Status) AndAlso Not String.Equals(status, request.Status.Trim(), StringComparison.OrdinalIgnoreCase) Then Return False
                      If status = "Unknown" AndAlso Not request.IncludeUnknownDevices Then Return False
                      Dim findings = GetActiveFindings(d)
                      If filtersFindings AndAlso Not findings.Any(Function(f) FindingMatches(f, request.Severity, request.Category, Nothing)) Then Return False
                      Return Matches(request.TextSearch, d.MachineName) OrElse findings.Any(Function(f) FindingMatches(f, request.Severity, request.Category, request.TextSearch))
                  End Function).
            Select(AddressOf ToPostureDeviceResult).
            OrderBy(Function(d) Array.IndexOf(PostureStatusOrder, d.PostureStatus)).ThenBy(Function(d) d.DeviceName, StringComparer.OrdinalIgnoreCase)
        Return If(request.Limit > 0, found.Take(request.Limit), found).ToList()
    End Function

    ''' <summary>
    ''' The detail panel for a category, one finding or one device.
    ''' </summary>
    Public Function BuildPostureDrilldown(request As SecurityPostureDrilldownGetRequestDto) As SecurityPostureDrilldownResponseDto
        Dim kind = If(request.ContextKind, String.Empty).Trim()
        Dim response As New SecurityPostureDrilldownResponseDto With {.ContextKind = kind}
        Dim devices = ApprovedDevices().Where(Function(d) String.IsNullOrWhiteSpace(request.Status) OrElse String.Equals(GetPostureStatus(d), request.Status.Trim(), StringComparison.OrdinalIgnoreCase)).ToList()
        Dim findings As List(Of (Device As DeviceRecord, Finding As SecurityPostureFindingDto, Key As String))
        Select Case kind.ToLowerInvariant()
            Case "category"
                findings = ActiveFindingsOf(devices).Where(Function(f) FindingMatches(f.Finding, request.Severity, request.Category, request.TextSearch) AndAlso
                                                                       Not String.IsNullOrWhiteSpace(request.Category)).ToList()
                response.Title = request.Category
                response.Category = request.Category
            Case "finding"
                findings = ActiveFindingsOf(devices).Where(Function(f) String.Equals(f.Key, request.FindingKey, StringComparison.OrdinalIgnoreCase)).ToList()
                response.Title = findings.Select(Function(f) f.Finding.Title).FirstOrDefault()
                response.Category = findings.Select(Function(f) f.Finding.Category).FirstOrDefault()
                response.Recommendation = findings.Select(Function(f) f.Finding.Recommendation).FirstOrDefault()
            Case "device"
                Dim device = FindDevice(request.DeviceId)
                If device Is Nothing Then Return Nothing
                findings = ActiveFindingsOf({device}).Where(Function(f) FindingMatches(f.Finding, request.Severity, Nothing, request.TextSearch)).ToList()
                response.Title = device.MachineName
                response.DeviceFindings = findings.Select(Function(f) f.Finding).OrderBy(Function(f) SeverityRank(f.Severity)).ToList()
                response.Devices.Add(ToPostureDeviceResult(device))
            Case Else
                Return Nothing
        End Select
        response.Severity = findings.Select(Function(f) f.Finding.Severity).OrderBy(AddressOf SeverityRank).FirstOrDefault()
        response.SampleEvidence = findings.Select(Function(f) f.Finding.Evidence).FirstOrDefault(Function(e) Not String.IsNullOrWhiteSpace(e))
        response.ActiveFindingCount = findings.Count
        response.AffectedDeviceCount = findings.Select(Function(f) f.Device).Distinct().Count()
        response.LatestLastSeenUtc = If(findings.Count = 0, Nothing, CType(findings.Max(Function(f) f.Finding.LastSeenUtc), DateTimeOffset?))
        Dim affected = findings.Select(Function(f) f.Device).Distinct().ToList()
        response.Findings = SearchPostureFindings(Nothing, Nothing, Nothing, 0, affected).
            Where(Function(s) findings.Any(Function(f) String.Equals(f.Key, s.FindingKey, StringComparison.OrdinalIgnoreCase))).ToList()
        If Not kind.Equals("device", StringComparison.OrdinalIgnoreCase) Then response.Devices = affected.Select(AddressOf ToPostureDeviceResult).ToList()
        Return response
    End Function

    ''' <summary>
    ''' A device's posture row. Its winget packages are the managed packages installed on it, the
    ''' ones a group window lists under Winget Packages.
    ''' </summary>
    Public Function ToPostureDeviceResult(device As DeviceRecord) As SecurityPostureDeviceSearchResultDto
        Dim findings = GetActiveFindings(device)
        Return New SecurityPostureDeviceSearchResultDto With {
            .DeviceId = device.DeviceId,
            .DeviceName = device.MachineName,
            .PostureStatus = GetPostureStatus(device),
            .WorstFindingTitle = findings.OrderBy(Function(f) SeverityRank(f.Severity)).Select(Function(f) f.Title).FirstOrDefault(),
            .ActiveFindingCount = findings.Count,
            .LastPostureCollectedUtc = device.SecurityPosture?.CollectedUtc,
            .LastSeenUtc = device.LastSeenUtc,
            .CurrentUser = device.CurrentUser,
            .Status = device.Status,
            .OccurrenceCount = findings.Count,
            .InventoryCollectedUtc = device.SoftwareInventoryCollectedAtUtc,
            .WingetPackageCount = DevicePackages.Where(Function(p) p.DeviceId = device.DeviceId AndAlso Not String.IsNullOrEmpty(p.InstalledVersion)).Count()
        }
    End Function

End Class
