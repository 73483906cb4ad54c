' Resolves an IPv4 address to a colon-separated hex MAC address using the Windows SendARP call.
' TryGetMacAddressAsync checks its input, runs the blocking native call on a thread-pool task, and
' passes the returned bytes to FormatMacAddress. Every failure, cancellation or unusable answer
' becomes an empty string, so callers only need to test for empty. Cancellation is checked before
' and after the native call but cannot interrupt it.
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Threading

Namespace Services
Public Class ArpLookupService

    Private Const MacAddressLength As Integer = 6

    Public Async Function TryGetMacAddressAsync(address As IPAddress, cancellationToken As CancellationToken) As Task(Of String)
        ' SendARP takes a 32-bit address, so only IPv4 is accepted.
        If address Is Nothing OrElse address.AddressFamily <> AddressFamily.InterNetwork Then
            Return String.Empty
        End If

        If cancellationToken.IsCancellationRequested Then
            Return String.Empty
        End If

        Try
            ' CancellationToken.None keeps Task.Run from cancelling before the work starts; the
            ' token is checked inside instead, so cancellation still yields an empty string rather
            ' than an exception.
            Return Await Task.Run(Function()
                                      If cancellationToken.IsCancellationRequested Then
                                          Return String.Empty
                                      End If

                                      Dim macAddress(MacAddressLength - 1) As Byte
                                      Dim addressLength As Integer = macAddress.Length
                                      Dim destinationBytes = address.GetAddressBytes()
                                      ' Reinterprets the four address bytes as an Int32 so they
                                      ' keep their in-memory order when passed to the native call.
                                      Dim destinationIp = BitConverter.ToInt32(destinationBytes, 0)
                                      ' addressLength is passed ByRef: it goes in as the buffer
                                      ' size and comes back as the number of bytes written.
                                      Dim result = SendARP(destinationIp, 0, macAddress, addressLength)

                                      If cancellationToken.IsCancellationRequested Then
                                          Return String.Empty
                                      End If

                                      ' A nonzero result is an error code from the call; the error
                                      ' itself is dropped.
                                      If result <> 0 OrElse addressLength <= 0 Then
                                          Return String.Empty
                                      End If

                                      ' Clamps the copy to six bytes; any shorter answer then
                                      ' fails the length check in FormatMacAddress and yields
                                      ' empty.
                                      Return FormatMacAddress(macAddress.Take(Math.Min(addressLength, MacAddressLength)).ToArray())
                                  End Function, CancellationToken.None).ConfigureAwait(False)
        Catch ex As OperationCanceledException
            Return String.Empty
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    <DllImport("iphlpapi.dll", EntryPoint:="SendARP", ExactSpelling:=True)>
    Private Shared Function SendARP(destinationIp As Integer, sourceIp As Integer, physicalAddress() As Byte, ByRef physicalAddressLength As Integer) As Integer
    End Function

    ''' <summary>
    ''' Accepts exactly six bytes, which are rendered as uppercase hex pairs; for example 0A 1B 2C
    ''' 3D 4E 5F becomes "0A:1B:2C:3D:4E:5F".
    ''' </summary>
    Private Shared Function FormatMacAddress(bytes() As Byte) As String
        If bytes Is Nothing OrElse bytes.Length <> MacAddressLength Then
            Return String.Empty
        End If

        ' An all-zero address is treated as no answer, not as a real MAC.
        If bytes.All(Function(value) value = 0) Then
            Return String.Empty
        End If

        Return String.Join(":", bytes.Select(Function(value) value.ToString("X2")))
    End Function

End Class
End Namespace
