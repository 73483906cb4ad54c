' Lists the IPv4 subnets of the machine's active network adapters. Adapters that are down,
' loopback or tunnel are skipped. Addresses that are not IPv4, have no mask, or are rejected by
' ScanTargetParser are also skipped. Each remaining address becomes a start-to-end range of 32-bit
' numbers, and the list is sorted so that smaller networks come first.
Imports System.Net.NetworkInformation
Imports System.Net.Sockets

Namespace Services
Public Class LocalIpv4SubnetService
    Public Function GetActiveLocalSubnets() As List(Of LocalIpv4Subnet)
        Dim subnets As New List(Of LocalIpv4Subnet)()

        For Each adapter In NetworkInterface.GetAllNetworkInterfaces()
            If adapter.OperationalStatus <> OperationalStatus.Up Then Continue For
            If adapter.NetworkInterfaceType = NetworkInterfaceType.Loopback Then Continue For
            If adapter.NetworkInterfaceType = NetworkInterfaceType.Tunnel Then Continue For

            Dim properties = adapter.GetIPProperties()

            For Each unicast In properties.UnicastAddresses
                If unicast.Address Is Nothing OrElse unicast.Address.AddressFamily <> AddressFamily.InterNetwork Then Continue For
                If unicast.IPv4Mask Is Nothing Then Continue For

                Dim networkAddress As UInt32 = Ipv4AddressMath.ToUInt32(unicast.Address)

                If IsBlockedAddress(networkAddress) Then Continue For

                Dim prefixLength = Ipv4AddressMath.NetmaskToPrefix(unicast.IPv4Mask)

                ' Prefixes outside 1 to 32 are skipped, which excludes a zero prefix that would
                ' cover the whole address space.
                If prefixLength < 1 OrElse prefixLength > 32 Then Continue For

                Dim mask = Ipv4AddressMath.PrefixToMask(prefixLength)
                Dim networkStart = (networkAddress And mask)
                Dim networkEnd = (networkStart Or (Not mask))

                subnets.Add(New LocalIpv4Subnet() With {
                    .AdapterName = adapter.Name,
                    .Address = unicast.Address,
                    .PrefixLength = prefixLength,
                    .NetworkStart = networkStart,
                    .NetworkEnd = networkEnd
                })
            Next
        Next

        ' Prefixes of 24 or longer sort before shorter ones, then longer prefixes sort before
        ' shorter ones, then lower network starts come first. So a /24 network precedes a /16
        ' network.
        Return subnets _
            .OrderBy(Function(item) If(item.PrefixLength < 24, 1, 0)) _
            .ThenByDescending(Function(item) item.PrefixLength) _
            .ThenBy(Function(item) item.NetworkStart) _
            .ToList()
    End Function

    Private Shared Function IsBlockedAddress(address As UInt32) As Boolean
        Return ScanTargetParser.IsUnsafeOrNonLanAddress(address)
    End Function
End Class
End Namespace
