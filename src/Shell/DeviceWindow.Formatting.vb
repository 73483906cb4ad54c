Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports Alverix.Protocol.Admin

Namespace Shell
Partial Public Class DeviceWindow
    Inherits Window

#Region "Text formatting"

    ''' <summary>
    ''' Joins the non-blank values, trimmed, in argument order. The "-" placeholder that the
    ''' formatters return for a missing value counts as blank, so a missing part leaves no dangling
    ''' separator. No value at all gives an empty string.
    ''' </summary>
    Private Shared Function JoinNonBlank(separator As String, ParamArray values As String()) As String
        Dim parts = If(values, Array.Empty(Of String)()).
            Where(Function(value) Not String.IsNullOrWhiteSpace(value) AndAlso Not String.Equals(value.Trim(), "-", StringComparison.Ordinal)).
            Select(Function(value) value.Trim())
        Return String.Join(separator, parts)
    End Function

    Private Shared Function FormatNullableBoolean(value As Boolean?) As String
        If Not value.HasValue Then
            Return "Unknown"
        End If

        Return If(value.Value, "Yes", "No")
    End Function

    ''' <summary>
    ''' Binary units, one decimal place where it matters: 1536 gives "1.5 KB" and 17179869184 gives
    ''' "16 GB". A missing or negative size shows "-".
    ''' </summary>
    Private Shared Function FormatBytes(value As Long?) As String
        If Not value.HasValue OrElse value.Value < 0 Then
            Return "-"
        End If

        Dim units = {"B", "KB", "MB", "GB", "TB", "PB"}
        Dim size = CDbl(value.Value)
        Dim unitIndex = 0
        While size >= 1024.0 AndAlso unitIndex < units.Length - 1
            size /= 1024.0
            unitIndex += 1
        End While

        Return $"{size.ToString("0.#", CultureInfo.CurrentCulture)} {units(unitIndex)}"
    End Function

    ''' <summary>
    ''' Battery capacities arrive in milliwatt-hours and are shown as such, with digit grouping.
    ''' </summary>
    Private Shared Function FormatMWh(value As Long?) As String
        If Not value.HasValue OrElse value.Value <= 0 Then
            Return "Unknown"
        End If

        Return $"{value.Value.ToString("N0", CultureInfo.CurrentCulture)} mWh"
    End Function

    ''' <summary>
    ''' The value is already a percentage (85 means 85 %), unlike the Visual Basic FormatPercent
    ''' function, which expects a fraction and would show 8,500 %.
    ''' </summary>
    Private Shared Function FormatPercent(value As Integer?) As String
        If Not value.HasValue OrElse value.Value < 0 Then
            Return "Unknown"
        End If

        Return $"{value.Value.ToString(CultureInfo.InvariantCulture)}%"
    End Function

    ''' <summary>
    ''' Speeds are reported in bits per second and shown in the largest whole decimal unit, as
    ''' Windows does: 1000000000 gives "1 Gbps" and 866700000 gives "866.7 Mbps".
    ''' </summary>
    Private Shared Function FormatLinkSpeed(bitsPerSecond As Long?) As String
        If Not bitsPerSecond.HasValue OrElse bitsPerSecond.Value <= 0 Then
            Return "Unknown"
        End If

        Dim value = CDbl(bitsPerSecond.Value)
        If value >= 1000000000.0 Then
            Return $"{(value / 1000000000.0).ToString("0.#", CultureInfo.CurrentCulture)} Gbps"
        End If

        If value >= 1000000.0 Then
            Return $"{(value / 1000000.0).ToString("0.#", CultureInfo.CurrentCulture)} Mbps"
        End If

        If value >= 1000.0 Then
            Return $"{(value / 1000.0).ToString("0.#", CultureInfo.CurrentCulture)} Kbps"
        End If

        Return $"{bitsPerSecond.Value.ToString(CultureInfo.CurrentCulture)} bps"
    End Function

    ''' <summary>
    ''' The device's status and problem code, for example "Error; problem code 28". A warning that
    ''' carries neither shows "-".
    ''' </summary>
    Private Shared Function FormatDriverWarningDetails(item As DeviceDriverWarningDto) As String
        If item Is Nothing Then
            Return "-"
        End If

        Dim problemCode = If(item.ProblemCode.HasValue, $"problem code {item.ProblemCode.Value.ToString(CultureInfo.InvariantCulture)}", String.Empty)
        Return FormatValue(JoinNonBlank("; ", item.Status, problemCode))
    End Function

    ''' <summary>
    ''' Volume usage colours: red from 90 %, orange from 75 %, green below.
    ''' </summary>
    Private Shared Function GetUsageBrush(usagePercent As Double) As Brush
        If usagePercent >= 90.0 Then
            Return Brushes.Firebrick
        End If

        If usagePercent >= 75.0 Then
            Return Brushes.DarkOrange
        End If

        Return Brushes.ForestGreen
    End Function

    ''' <summary>
    ''' Case-insensitive substring test. A null or empty value never matches.
    ''' </summary>
    Private Shared Function ContainsText(value As String, text As String) As Boolean
        Return Not String.IsNullOrEmpty(value) AndAlso Not String.IsNullOrEmpty(text) AndAlso
               value.IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    Private Shared Function ContainsSearchValue(value As String, searchText As String) As Boolean
        Return ContainsText(value, searchText)
    End Function

#End Region

#Region "Network adapters"

    ''' <summary>
    ''' The operational status the agent reported ("Up", "Down", ...), or "Unknown".
    ''' </summary>
    Private Shared Function GetAdapterState(adapter As DeviceNetworkAdapterDto) As String
        Dim status = If(adapter?.Status, String.Empty).Trim()
        Return If(String.IsNullOrWhiteSpace(status), "Unknown", status)
    End Function

    Private Shared Function GetAdapterStateDisplay(adapter As DeviceNetworkAdapterDto) As String
        Dim state = GetAdapterState(adapter)
        If String.Equals(state, "Up", StringComparison.OrdinalIgnoreCase) Then
            Return "Connected"
        End If

        If String.Equals(state, "Down", StringComparison.OrdinalIgnoreCase) Then
            Return "Disconnected"
        End If

        Return state
    End Function

    Private Shared Function GetAdapterStateBrush(adapter As DeviceNetworkAdapterDto) As Brush
        Return If(IsAdapterUp(adapter), Brushes.ForestGreen, Brushes.Gray)
    End Function

    ''' <summary>
    ''' Sorts an adapter into Bluetooth, WiFi, Virtual, Loopback or Ethernet. Names and descriptions
    ''' are checked before the reported interface type, because virtual and Bluetooth adapters
    ''' report themselves as Ethernet.
    ''' </summary>
    Private Shared Function GetAdapterType(adapter As DeviceNetworkAdapterDto) As String
        If adapter Is Nothing Then
            Return "Unknown"
        End If

        Dim reportedType = If(adapter.AdapterType, String.Empty)
        If IsBluetoothAdapter(adapter) Then
            Return "Bluetooth"
        End If

        If ContainsText(reportedType, "Loopback") OrElse ContainsAdapterText(adapter, "Loopback") Then
            Return "Loopback"
        End If

        If ContainsText(reportedType, "Tunnel") OrElse
           New String() {"Virtual", "Hyper-V", "VMware", "VirtualBox", "TAP-", "VPN", "WAN Miniport", "Pseudo"}.Any(Function(marker) ContainsAdapterText(adapter, marker)) Then
            Return "Virtual"
        End If

        If ContainsText(reportedType, "Wireless") OrElse Not String.IsNullOrWhiteSpace(adapter.WifiSsid) OrElse
           New String() {"Wi-Fi", "Wireless", "WLAN", "802.11"}.Any(Function(marker) ContainsAdapterText(adapter, marker)) Then
            Return "WiFi"
        End If

        If ContainsText(reportedType, "Ethernet") OrElse String.IsNullOrWhiteSpace(reportedType) Then
            Return "Ethernet"
        End If

        Return reportedType.Trim()
    End Function

    Private Shared Function GetAdapterTypeDisplay(adapter As DeviceNetworkAdapterDto) As String
        Dim adapterType = GetAdapterType(adapter)
        Return If(String.Equals(adapterType, "WiFi", StringComparison.OrdinalIgnoreCase), "Wi-Fi", adapterType)
    End Function

    Private Shared Function GetAdapterTypeBrush(adapter As DeviceNetworkAdapterDto) As Brush
        Select Case GetAdapterType(adapter)
            Case "Ethernet"
                Return Brushes.SteelBlue
            Case "WiFi"
                Return Brushes.MediumSeaGreen
            Case "Bluetooth"
                Return Brushes.RoyalBlue
            Case Else
                Return Brushes.Gray
        End Select
    End Function

    Private Shared Function IsAdapterUp(adapter As DeviceNetworkAdapterDto) As Boolean
        Return String.Equals(GetAdapterState(adapter), "Up", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' True when the adapter holds an IPv4 address that is neither link-local (169.254), loopback
    ''' nor unspecified.
    ''' </summary>
    Private Shared Function HasNormalIpv4Address(adapter As DeviceNetworkAdapterDto) As Boolean
        Return GetAdapterIpAddresses(adapter).Any(Function(value)
                                                      Dim address As IPAddress = Nothing
                                                      Return IPAddress.TryParse(value, address) AndAlso
                                                             address.AddressFamily = AddressFamily.InterNetwork AndAlso
                                                             Not IPAddress.IsLoopback(address) AndAlso
                                                             Not address.Equals(IPAddress.Any) AndAlso
                                                             Not IsLinkLocalIpv4(value)
                                                  End Function)
    End Function

    ''' <summary>
    ''' Virtual, loopback and Bluetooth adapters never describe the device's own network, so the
    ''' summary skips them while a physical adapter qualifies.
    ''' </summary>
    Private Shared Function IsExcludedSummaryAdapter(adapter As DeviceNetworkAdapterDto) As Boolean
        Dim adapterType = GetAdapterType(adapter)
        Return String.Equals(adapterType, "Virtual", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(adapterType, "Loopback", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(adapterType, "Bluetooth", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function AdapterContainsIpAddress(adapter As DeviceNetworkAdapterDto, ipAddress As String) As Boolean
        Dim wanted = If(ipAddress, String.Empty).Trim()
        Return Not String.IsNullOrWhiteSpace(wanted) AndAlso
               GetAdapterIpAddresses(adapter).Any(Function(address) String.Equals(address, wanted, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Shared Function IsBluetoothAdapter(adapter As DeviceNetworkAdapterDto) As Boolean
        Return adapter IsNot Nothing AndAlso (ContainsText(adapter.AdapterType, "Bluetooth") OrElse ContainsAdapterText(adapter, "Bluetooth"))
    End Function

    Private Shared Function ContainsAdapterText(adapter As DeviceNetworkAdapterDto, text As String) As Boolean
        Return adapter IsNot Nothing AndAlso (ContainsText(adapter.Name, text) OrElse ContainsText(adapter.Description, text))
    End Function

    ''' <summary>
    ''' True only for IPv4 addresses whose first two bytes are 169.254. IPv6 and unparsable text
    ''' return False.
    ''' </summary>
    Private Shared Function IsLinkLocalIpv4(value As String) As Boolean
        Dim address As IPAddress = Nothing
        If Not IPAddress.TryParse(If(value, String.Empty).Trim(), address) Then Return False
        Dim bytes = address.GetAddressBytes()
        Return bytes.Length = 4 AndAlso bytes(0) = 169 AndAlso bytes(1) = 254
    End Function

    ''' <summary>
    ''' The address Alverix knows the device by, unless it is link-local; then the primary
    ''' adapter's first normal IPv4 address stands in for it.
    ''' </summary>
    Private Shared Function GetSummaryIpAddress(primaryAdapter As DeviceNetworkAdapterDto, deviceIpAddress As String) As String
        If Not String.IsNullOrWhiteSpace(deviceIpAddress) AndAlso Not IsLinkLocalIpv4(deviceIpAddress) Then
            Return deviceIpAddress.Trim()
        End If

        Dim adapterAddress = GetAdapterIpAddresses(primaryAdapter).FirstOrDefault(Function(value)
                                                                                      Dim address As IPAddress = Nothing
                                                                                      Return IPAddress.TryParse(value, address) AndAlso
                                                                                             address.AddressFamily = AddressFamily.InterNetwork AndAlso
                                                                                             Not IsLinkLocalIpv4(value)
                                                                                  End Function)
        Return If(adapterAddress, If(deviceIpAddress, String.Empty))
    End Function

    ''' <summary>
    ''' The primary adapter's network name, else the name of any connected Wi-Fi adapter.
    ''' </summary>
    Private Shared Function GetSummaryWifiName(primaryAdapter As DeviceNetworkAdapterDto, response As DeviceHardwareInventoryResponseDto) As String
        If primaryAdapter IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(primaryAdapter.WifiSsid) Then
            Return primaryAdapter.WifiSsid.Trim()
        End If

        Dim wifiAdapter = If(response?.NetworkAdapters, New List(Of DeviceNetworkAdapterDto)()).
            FirstOrDefault(Function(adapter) adapter IsNot Nothing AndAlso IsAdapterUp(adapter) AndAlso Not String.IsNullOrWhiteSpace(adapter.WifiSsid))
        Return If(wifiAdapter Is Nothing, String.Empty, wifiAdapter.WifiSsid.Trim())
    End Function

#End Region

End Class
End Namespace
