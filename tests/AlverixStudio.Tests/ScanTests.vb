Imports System.Net
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services

''' <summary>
''' LAN scan: target parsing against the workstation's subnets, and matching scanned hosts to
''' known devices.
''' </summary>
Public Class ScanTests

    Private Shared Function Subnet(cidr As String) As LocalIpv4Subnet
        Dim parts = cidr.Split("/"c)
        Dim prefix = Integer.Parse(parts(1))
        Dim mask = Ipv4AddressMath.PrefixToMask(prefix)
        Dim start = Ipv4AddressMath.ToUInt32(IPAddress.Parse(parts(0))) And mask
        Return New LocalIpv4Subnet With {.Address = IPAddress.Parse(parts(0)), .PrefixLength = prefix, .NetworkStart = start, .NetworkEnd = start Or Not mask}
    End Function

    Private Shared ReadOnly HomeLan As IReadOnlyList(Of LocalIpv4Subnet) = {Subnet("192.168.1.0/24")}

    <Fact>
    Public Sub ParseMergesAddressesRangesAndCidrIntoSortedRanges()
        Dim result = New ScanTargetParser().ParseAndValidate("192.168.1.20, 192.168.1.3-192.168.1.5,, 192.168.1.0/30, 192.168.1.21", HomeLan)

        Assert.True(result.IsValid, result.Message)
        Assert.Equal(8, result.HostCount)
        Assert.Equal({"192.168.1.0-192.168.1.5", "192.168.1.20-192.168.1.21"},
                     result.Ranges.Select(Function(r) $"{Ipv4AddressMath.ToIPAddress(r.StartAddress)}-{Ipv4AddressMath.ToIPAddress(r.EndAddress)}"))
    End Sub

    <Theory>
    <InlineData("  ", 4096, "Enter a scan target.")>
    <InlineData(" , ,", 4096, "Enter at least one scan target.")>
    <InlineData("192.168.1.1, 192.168.1.300", 4096, "Invalid IPv4 target: 192.168.1.300")>
    <InlineData("192.168.1.1-192.168.1.2-192.168.1.3", 4096, "Invalid IP range: 192.168.1.1-192.168.1.2-192.168.1.3")>
    <InlineData("192.168.1.9-192.168.1.2", 4096, "Invalid IP range order: 192.168.1.9-192.168.1.2")>
    <InlineData("192.168.1.0/0", 4096, "Invalid CIDR prefix: 192.168.1.0/0")>
    <InlineData("192.168.1.0-192.168.1.9/24", 4096, "Invalid CIDR address: 192.168.1.0-192.168.1.9/24")>
    <InlineData("192.168.0.0/16", 4096, "Scan target is too large. Limit this first scan slice to 4096 IPs or fewer.")>
    <InlineData("192.168.1.0/30, 192.168.1.8/30", 6, "Scan target is too large. Limit this first scan slice to 6 IPs or fewer.")>
    <InlineData("192.168.1.1, 8.8.8.8", 4096, "Scan targets must be LAN IPv4 host addresses. Loopback, multicast, unspecified and public ranges are blocked.")>
    <InlineData("192.168.1.1, 192.168.2.1", 4096, "Scan target is outside the local IPv4 subnets available to this Studio workstation.")>
    Public Sub ParseRefusesTheWholeInputOnItsFirstFault(target As String, hostCap As Integer, expectedMessage As String)
        Dim result = New ScanTargetParser().ParseAndValidate(target, HomeLan, hostCap)

        Assert.False(result.IsValid)
        Assert.Equal(expectedMessage, result.Message)
        Assert.Empty(result.Ranges)
    End Sub

    <Fact>
    Public Sub ParseRefusesEveryTargetWithoutALocalSubnet()
        Dim result = New ScanTargetParser().ParseAndValidate("192.168.1.1", New List(Of LocalIpv4Subnet)())

        Assert.False(result.IsValid)
        Assert.Equal("No active local IPv4 subnet was found on this Studio workstation.", result.Message)
    End Sub

    Private Shared ReadOnly Alpha As New StudioDevice With {.DeviceId = Guid.NewGuid(), .DeviceName = "PC-ALPHA", .IpAddress = "192.168.1.10", .MacAddresses = New List(Of String) From {"aa-bb-cc-01-02-03"}}
    Private Shared ReadOnly Beta As New StudioDevice With {.DeviceId = Guid.NewGuid(), .DeviceName = "PC-BETA", .IpAddress = "192.168.1.20", .MacAddresses = New List(Of String) From {"AA:BB:CC:0A:0B:0C"}}
    Private Shared ReadOnly Gamma As New StudioDevice With {.DeviceId = Guid.NewGuid(), .DeviceName = "PC-GAMMA", .IpAddress = "", .MacAddresses = New List(Of String) From {"00:11:22:33:44:55"}}
    ''' <summary>Shares Alpha's IP and MAC; the first device in inventory order keeps both keys.</summary>
    Private Shared ReadOnly AlphaDuplicate As New StudioDevice With {.DeviceId = Guid.NewGuid(), .DeviceName = "PC-ALPHA-OLD", .IpAddress = "192.168.1.10", .MacAddresses = New List(Of String) From {"AABBCC010203"}}

    <Theory>
    <InlineData("AA:BB:CC:01:02:03", "192.168.1.10", "Known Alverix Device", "MAC+IP", "PC-ALPHA")>
    <InlineData("aabb.cc01.0203", "192.168.1.99", "Known Alverix Device, Different IP", "MAC", "PC-ALPHA")>
    <InlineData("00-11-22-33-44-55", "192.168.1.77", "Known Alverix Device", "MAC+IP", "PC-GAMMA")>
    <InlineData("", " 192.168.1.20 ", "Known Alverix Device", "IP", "PC-BETA")>
    <InlineData("AA:BB:CC:01:02:03", "192.168.1.20", "Possible Identity Conflict", "Conflict", "PC-ALPHA")>
    <InlineData("de:ad:be:ef:00:01", "192.168.1.55", "Unknown Device", "None", "")>
    Public Sub MatchFindsScannedHostsByMacThenIp(mac As String, ip As String, expectedStatus As String, expectedType As String, expectedName As String)
        Dim matcher As New KnownDeviceScanMatcher()
        Dim index = matcher.CreateIndex({Alpha, Beta, Nothing, Gamma, AlphaDuplicate})
        Dim row As New ScanResultRow With {.MacAddress = mac, .IpAddress = ip}

        Dim match = matcher.Match(row, index)

        Assert.Equal(expectedStatus, match.KnownStatus)
        Assert.Equal(expectedType, match.MatchType)
        Assert.Equal(expectedName, match.MatchedDeviceName)
        Assert.Equal(match.MatchedDeviceId <> Guid.Empty, expectedName <> "")
        ' The list overload, which the scan page uses without a prebuilt index, agrees.
        Assert.Equal(expectedStatus, matcher.Match(row, {Alpha, Beta, Gamma, AlphaDuplicate}).KnownStatus)
    End Sub

    <Fact>
    Public Sub ScanRowsSortNumericallyByIpWithUnparsableAddressesLast()
        Dim rows = {"10.0.0.10", "fe80::1", "10.0.0.2", "", "9.255.255.255"}.Select(Function(ip) New ScanResultRow With {.IpAddress = ip}).ToList()

        Assert.Equal({"9.255.255.255", "10.0.0.2", "10.0.0.10"}, rows.OrderBy(Function(r) r.IpSortValue).Take(3).Select(Function(r) r.IpAddress))
        Assert.Equal(Long.MaxValue, rows(1).IpSortValue)
        Assert.Equal(Long.MaxValue, rows(3).IpSortValue)
    End Sub

End Class
