Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Threading
Imports Alverix.Studio.Models

Namespace Shell

    Partial Public Class MainWindow
        Inherits Window

#Region "Scan host names and roles"

        ''' <summary>
        ''' A host name found for a scanned address and where it came from.
        ''' </summary>
        Private Structure ScanHostNameLookup
            Public HostName As String
            Public Source As String
        End Structure

        ''' <summary>
        ''' Reverse DNS with the scan's host-name timeout; Nothing when no name was found.
        ''' </summary>
        Private Async Function ResolveScanHostNameAsync(address As IPAddress, cancellationToken As CancellationToken) As Task(Of ScanHostNameLookup?)
            Dim hostName = Await _hostNameLookupService.TryLookupHostNameAsync(address, _hostNameLookupTimeoutMilliseconds, cancellationToken).ConfigureAwait(False)
            If String.IsNullOrWhiteSpace(hostName) Then Return Nothing
            Return New ScanHostNameLookup With {.HostName = hostName, .Source = "Reverse DNS"}
        End Function

        ''' <summary>
        ''' A scanned address that this workstation uses as its gateway, DNS server or DHCP server
        ''' is marked with that role in the row's detail, next to the managed-device match.
        ''' </summary>
        Private Sub UpdateScanResultInfrastructureRoles(row As ScanResultRow, lookup As ScanHostNameLookup)
            If row Is Nothing OrElse String.IsNullOrWhiteSpace(row.IpAddress) Then Return

            Dim roles As New List(Of String)()
            Try
                For Each adapter In NetworkInterface.GetAllNetworkInterfaces().Where(Function(item) item.OperationalStatus = OperationalStatus.Up)
                    Dim properties = adapter.GetIPProperties()
                    If properties.GatewayAddresses.Any(Function(item) item.Address.ToString() = row.IpAddress) Then roles.Add("Default gateway")
                    If properties.DnsAddresses.Any(Function(item) item.AddressFamily = AddressFamily.InterNetwork AndAlso item.ToString() = row.IpAddress) Then roles.Add("DNS server")
                    If properties.DhcpServerAddresses.Any(Function(item) item.ToString() = row.IpAddress) Then roles.Add("DHCP server")
                Next
            Catch ex As NetworkInformationException
                Return
            End Try

            Dim roleText = String.Join(", ", roles.Distinct(StringComparer.OrdinalIgnoreCase))
            If roleText.Length = 0 OrElse row.StatusDetail.IndexOf(roleText, StringComparison.OrdinalIgnoreCase) >= 0 Then Return
            row.StatusDetail = If(String.IsNullOrWhiteSpace(row.StatusDetail), roleText, $"{row.StatusDetail}; {roleText}")
        End Sub

#End Region

    End Class

End Namespace
