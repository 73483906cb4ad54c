' Does a reverse DNS lookup for an IPv4 address and returns the host name with any trailing dot
' removed. Any other outcome returns an empty string: a null or non-IPv4 address, a cancelled
' token, a timeout, or a caught lookup error. The timeout is clamped to 250–10000 ms and linked
' with the caller's token, so whichever fires first ends the wait.
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Threading.Tasks

Namespace Services
    Public Class HostNameLookupService
        Public Async Function TryLookupHostNameAsync(address As IPAddress, timeoutMilliseconds As Integer, cancellationToken As CancellationToken) As Task(Of String)
            If address Is Nothing OrElse address.AddressFamily <> AddressFamily.InterNetwork Then
                Return String.Empty
            End If

            If cancellationToken.IsCancellationRequested Then
                Return String.Empty
            End If

            ' Clamps the timeout so callers cannot disable or stretch it, e.g. 50 becomes 250 and
            ' 30000 becomes 10000.
            Dim timeout = Math.Max(250, Math.Min(10000, timeoutMilliseconds))
            Using timeoutCts = New CancellationTokenSource(TimeSpan.FromMilliseconds(timeout))
                Using linkedCts = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken, timeoutCts.Token)
                    Try
                        ' WaitAsync only stops waiting on the linked token; it does not cancel the
                        ' DNS query already started.
                        Dim hostEntry = Await Dns.GetHostEntryAsync(address).WaitAsync(linkedCts.Token).ConfigureAwait(False)
                        Dim hostName = If(hostEntry?.HostName, String.Empty).Trim()
                        ' Fully qualified names can end with a root dot, e.g. "host.example."
                        ' becomes "host.example".
                        If hostName.EndsWith(".", StringComparison.Ordinal) Then
                            hostName = hostName.Substring(0, hostName.Length - 1)
                        End If

                        Return hostName
                    Catch ex As OperationCanceledException
                    Catch ex As SocketException
                    Catch ex As ArgumentException
                    Catch ex As InvalidOperationException
                    End Try
                End Using
            End Using

            ' Reached only when one of the caught exceptions ended the lookup, so failures and
            ' cancellation look like "no name".
            Return String.Empty
        End Function
    End Class
End Namespace
