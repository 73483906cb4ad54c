' Classifies a network scan row against an inventory of known devices. CreateIndex builds two
' lookup tables, keyed by normalized MAC text and normalized IP text. Match looks the row up in
' both tables and returns one of five outcomes: a conflict, a known device at the same IP, a known
' device at a different IP, a match by IP only, or unknown. The outcomes are built through the
' KnownDeviceMatchResult factory methods. An index can be built once and reused for many rows
' through the second Match overload.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Alverix.Studio.Models

Namespace Services
Public Class KnownDeviceScanMatcher
    Public Function Match(scanRow As ScanResultRow, knownDevices As IEnumerable(Of StudioDevice)) As KnownDeviceMatchResult
        ' Rebuilds the whole index on every call; when matching many rows, build it once with
        ' CreateIndex and use the overload below.
        Return Match(scanRow, CreateIndex(knownDevices))
    End Function

    Public Function Match(scanRow As ScanResultRow, index As KnownDeviceScanIndex) As KnownDeviceMatchResult
        If scanRow Is Nothing Then
            Return KnownDeviceMatchResult.Unknown()
        End If

        ' A Nothing index falls back to the shared empty index, so both lookups miss and the
        ' result is Unknown.
        Dim safeIndex = If(index, KnownDeviceScanIndex.Empty)
        Dim macText = NormalizeMac(scanRow.MacAddress)
        Dim ipText = NormalizeIp(scanRow.IpAddress)
        Dim macDevice As StudioDevice = Nothing

        If Not String.IsNullOrWhiteSpace(macText) Then
            safeIndex.MacDevices.TryGetValue(macText, macDevice)
        End If

        Dim ipDevice As StudioDevice = Nothing

        If Not String.IsNullOrWhiteSpace(ipText) Then
            safeIndex.IpDevices.TryGetValue(ipText, ipDevice)
        End If

        ' This check runs first, so a disagreement wins over every other outcome. For example, if
        ' the MAC points to device A and the IP points to device B, the result is Conflict
        ' reporting A as the matched device.
        If macDevice IsNot Nothing AndAlso ipDevice IsNot Nothing AndAlso macDevice.DeviceId <> ipDevice.DeviceId Then
            Return KnownDeviceMatchResult.Conflict(macDevice, ipDevice)
        End If

        If macDevice IsNot Nothing Then
            If IpMatches(macDevice.IpAddress, scanRow.IpAddress) OrElse String.IsNullOrWhiteSpace(macDevice.IpAddress) Then
                Return KnownDeviceMatchResult.Known(macDevice, "MAC+IP")
            End If

            Return KnownDeviceMatchResult.KnownDifferentIp(macDevice)
        End If

        ' Reached only when the MAC lookup found nothing, either because the row has no MAC or
        ' because the MAC is not in the index.
        If ipDevice IsNot Nothing Then
            Return KnownDeviceMatchResult.Known(ipDevice, "IP")
        End If

        Return KnownDeviceMatchResult.Unknown()
    End Function

    ''' <summary>
    ''' Null devices and null MAC lists are skipped. Because of the ContainsKey checks, the first
    ''' device with a given IP or MAC wins and later duplicates are ignored, so input order decides.
    ''' </summary>
    Public Function CreateIndex(knownDevices As IEnumerable(Of StudioDevice)) As KnownDeviceScanIndex
        Dim index = New KnownDeviceScanIndex()

        For Each device In If(knownDevices, Enumerable.Empty(Of StudioDevice)())
            If device Is Nothing Then
                Continue For
            End If

            Dim ipText = NormalizeIp(device.IpAddress)

            If Not String.IsNullOrWhiteSpace(ipText) AndAlso Not index.IpDevices.ContainsKey(ipText) Then
                index.IpDevices.Add(ipText, device)
            End If

            For Each macAddress In If(device.MacAddresses, Enumerable.Empty(Of String)())
                Dim macText = NormalizeMac(macAddress)

                If Not String.IsNullOrWhiteSpace(macText) AndAlso Not index.MacDevices.ContainsKey(macText) Then
                    index.MacDevices.Add(macText, device)
                End If
            Next
        Next

        Return index
    End Function

    ''' <summary>
    ''' Keeps only hex digits, uppercased, so separators and case differences vanish. Example:
    ''' "00:1a-2B.3c:4D:5e" becomes "001A2B3C4D5E". A value with no hex digits becomes empty and is
    ''' never looked up.
    ''' </summary>
    Public Shared Function NormalizeMac(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return String.Empty
        End If

        Dim builder As New StringBuilder()

        For Each item In value
            If Uri.IsHexDigit(item) Then
                builder.Append(Char.ToUpperInvariant(item))
            End If
        Next

        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Both sides are normalized before a case-insensitive comparison, and a blank value on either
    ''' side gives False.
    ''' </summary>
    Private Shared Function IpMatches(left As String, right As String) As Boolean
        Dim normalizedLeft = NormalizeIp(left)
        Dim normalizedRight = NormalizeIp(right)

        If Not String.IsNullOrWhiteSpace(normalizedLeft) AndAlso Not String.IsNullOrWhiteSpace(normalizedRight) Then
            Return String.Equals(normalizedLeft, normalizedRight, StringComparison.OrdinalIgnoreCase)
        End If

        Return Not String.IsNullOrWhiteSpace(left) AndAlso Not String.IsNullOrWhiteSpace(right) AndAlso String.Equals(left.Trim(), right.Trim(), StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function NormalizeIp(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return String.Empty
        End If

        Dim address As IPAddress = Nothing

        If IPAddress.TryParse(value.Trim(), address) AndAlso address.AddressFamily = AddressFamily.InterNetwork Then
            Return address.ToString()
        End If

        Return value.Trim()
    End Function
End Class

Public Class KnownDeviceScanIndex
    ''' <summary>
    ''' Shared instance that Match uses when the caller passes Nothing.
    ''' </summary>
    Friend Shared ReadOnly Empty As New KnownDeviceScanIndex()

    Public Sub New()
        ' Keys compare case-insensitively, so non-IPv4 text such as IPv6 matches regardless of
        ' letter case.
        MacDevices = New Dictionary(Of String, StudioDevice)(StringComparer.OrdinalIgnoreCase)
        IpDevices = New Dictionary(Of String, StudioDevice)(StringComparer.OrdinalIgnoreCase)
    End Sub

    Public ReadOnly Property MacDevices As Dictionary(Of String, StudioDevice)

    Public ReadOnly Property IpDevices As Dictionary(Of String, StudioDevice)
End Class

Public Class KnownDeviceMatchResult
    ''' <summary>
    ''' These defaults describe an unknown device, so a new instance not built by a factory method
    ''' reads like Unknown with a Guid.Empty id.
    ''' </summary>
    Public Property KnownStatus As String = "Unknown Device"

    Public Property MatchedDeviceId As Guid

    Public Property MatchedDeviceName As String = String.Empty

    Public Property MatchType As String = "None"

    Public Property StatusDetail As String = String.Empty

    ''' <summary>
    ''' A null device is tolerated and gives an empty id and name.
    ''' </summary>
    Public Shared Function Known(device As StudioDevice, matchType As String) As KnownDeviceMatchResult
        Return New KnownDeviceMatchResult() With {
            .KnownStatus = "Known Alverix Device",
            .MatchedDeviceId = If(device Is Nothing, Guid.Empty, device.DeviceId),
            .MatchedDeviceName = If(device Is Nothing, String.Empty, device.DeviceName),
            .MatchType = If(matchType, String.Empty),
            .StatusDetail = If(device Is Nothing, String.Empty, device.DeviceName)
        }
    End Function

    Public Shared Function KnownDifferentIp(device As StudioDevice) As KnownDeviceMatchResult
        Return New KnownDeviceMatchResult() With {
            .KnownStatus = "Known Alverix Device, Different IP",
            .MatchedDeviceId = If(device Is Nothing, Guid.Empty, device.DeviceId),
            .MatchedDeviceName = If(device Is Nothing, String.Empty, device.DeviceName),
            .MatchType = "MAC",
            .StatusDetail = If(device Is Nothing, String.Empty, $"Last known IP: {device.IpAddress}")
        }
    End Function

    ''' <summary>
    ''' The matched id and name come from the MAC-side device; the IP-side device appears only in
    ''' the detail text.
    ''' </summary>
    Public Shared Function Conflict(macDevice As StudioDevice, ipDevice As StudioDevice) As KnownDeviceMatchResult
        Dim macName = If(macDevice?.DeviceName, "unknown")
        Dim ipName = If(ipDevice?.DeviceName, "unknown")

        Return New KnownDeviceMatchResult() With {
            .KnownStatus = "Possible Identity Conflict",
            .MatchedDeviceId = If(macDevice Is Nothing, Guid.Empty, macDevice.DeviceId),
            .MatchedDeviceName = If(macDevice Is Nothing, String.Empty, macDevice.DeviceName),
            .MatchType = "Conflict",
            .StatusDetail = $"The scanned host's MAC address matches {macName}, but its IP address matches {ipName}. This can happen after DHCP changes, stale inventory, moved adapters/VMs, or duplicated device identities."
        }
    End Function

    Public Shared Function Unknown() As KnownDeviceMatchResult
        Return New KnownDeviceMatchResult() With {
            .KnownStatus = "Unknown Device",
            .MatchType = "None"
        }
    End Function
End Class
End Namespace
