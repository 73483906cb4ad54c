' Scans IPv4 ranges by expanding them into numeric addresses and probing each one with an ICMP
' ping and then an ARP lookup, with a bounded number of probes in flight. Hosts found are reported
' through a result callback, and every finished probe reports progress. ScanAsync schedules the
' probes, ProbeAsync runs each one, and PublishResult builds the reported record with its label
' from FormatResponseType. A host that answers ping and also has an ARP entry is published twice:
' once as "ICMP" and again as "ICMP + ARP" with its MAC address. Ipv4AddressMath holds addresses
' as UInt32 values with the first octet in the high byte.
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports System.Threading.Tasks

Namespace Services
    Public Class IcmpLanScanner
        ''' <summary>
        ''' Upper limit applied to the caller's maxConcurrency in ScanAsync.
        ''' </summary>
        Public Const MaxConcurrencyUpperBound As Integer = 256

        Private ReadOnly _arpLookupService As ArpLookupService

        Public Sub New()
            _arpLookupService = New ArpLookupService()
        End Sub

        ''' <summary>
        ''' Drops results that neither answered ping nor had an ARP entry, so only hosts that were
        ''' found reach the callback.
        ''' </summary>
        Private Shared Sub PublishResult(resultCallback As Action(Of ScanProbeResult), address As IPAddress, roundtripTime As Long?, respondedToIcmp As Boolean, foundByArp As Boolean, macAddress As String)
            If resultCallback Is Nothing OrElse (Not respondedToIcmp AndAlso Not foundByArp) Then
                Return
            End If

            resultCallback.Invoke(New ScanProbeResult With {
                .Address = address,
                .RoundtripTimeMilliseconds = roundtripTime,
                .ResponseType = FormatResponseType(respondedToIcmp, foundByArp),
                .MacAddress = If(macAddress, String.Empty),
                .RespondedToIcmp = respondedToIcmp,
                .FoundByArp = foundByArp
            })
        End Sub

        Private Shared Function FormatResponseType(respondedToIcmp As Boolean, foundByArp As Boolean) As String
            If respondedToIcmp AndAlso foundByArp Then
                Return "ICMP + ARP"
            End If

            If foundByArp Then
                Return "ARP"
            End If

            Return "ICMP"
        End Function

        Public Async Function ScanAsync(ranges As IReadOnlyList(Of ScanTargetRange), maxConcurrency As Integer, timeoutMilliseconds As Integer, resultCallback As Action(Of ScanProbeResult), progressCallback As Action(Of Integer, Integer), cancellationToken As CancellationToken) As Task
            If ranges Is Nothing Then
                Throw New ArgumentNullException(NameOf(ranges))
            End If

            ' Every address is collected before probing starts, so a wide range produces a
            ' correspondingly large list. A range whose start is above its end adds nothing.
            Dim addresses As New List(Of UInt32)()

            For Each target In ranges
                For current As UInteger = target.StartAddress To target.EndAddress
                    addresses.Add(current)

                    If current = UInt32.MaxValue Then
                        Exit For
                    End If
                Next
            Next

            ' Keeps at least one probe and at most 256 in flight, e.g. 0 becomes 1 and 1000
            ' becomes 256.
            Dim concurrency = Math.Max(1, Math.Min(MaxConcurrencyUpperBound, maxConcurrency))
            Dim timeout = Math.Max(100, Math.Min(10000, timeoutMilliseconds))
            Using concurrencyLimiter As New SemaphoreSlim(concurrency, concurrency)
                Dim completed As Integer = 0
                Dim totalCount As Integer = addresses.Count
                Dim probeTasks As New List(Of Task)()
                Dim loopFailure As ExceptionDispatchInfo = Nothing
                Try
                For Each addressValue In addresses
                    cancellationToken.ThrowIfCancellationRequested()
                    ' A permit is taken before each probe starts and returned when it finishes,
                    ' which holds in-flight probes to the concurrency limit.
                    Await concurrencyLimiter.WaitAsync(cancellationToken).ConfigureAwait(False)

                    probeTasks.Add(Task.Run(Async Function()
                                                Try
                                                    Await ProbeAsync(addressValue, timeout, resultCallback, cancellationToken).ConfigureAwait(False)
                                                Finally
                                                    ' Probes finish on different threads, so the counter
                                                    ' is incremented atomically. Failed probes count as
                                                    ' done too.
                                                    Dim done = Interlocked.Increment(completed)
                                                    If progressCallback IsNot Nothing Then
                                                        ' Progress can be invoked concurrently from pool
                                                        ' threads, and the done values may arrive out of
                                                        ' order.
                                                        progressCallback.Invoke(done, totalCount)
                                                    End If

                                                    ' Released in Finally so a probe that throws still
                                                    ' frees its slot for the next address.
                                                    concurrencyLimiter.Release()
                                                End Try
                                            End Function, cancellationToken))
                Next
                Catch ex As Exception
                    ' Captured rather than thrown at once, so started probes can finish before the
                    ' semaphore is disposed; Throw later keeps the original stack trace.
                    loopFailure = ExceptionDispatchInfo.Capture(ex)
                End Try

                ' Probes already started still hold permits, so they finish before the semaphore is
                ' disposed, also when starting the rest failed; that failure is then the one thrown.
                Try
                    ' When the loop did not fail, a probe exception, including cancellation,
                    ' propagates from here.
                    Await Task.WhenAll(probeTasks).ConfigureAwait(False)
                Catch When loopFailure IsNot Nothing
                End Try
                loopFailure?.Throw()
            End Using
        End Function

        ''' <summary>
        ''' Runs the ping first and then the ARP lookup in every case, passing the round-trip time,
        ''' if any, into the ARP result.
        ''' </summary>
        Private Async Function ProbeAsync(addressValue As UInt32, timeoutMilliseconds As Integer, resultCallback As Action(Of ScanProbeResult), cancellationToken As CancellationToken) As Task
            Dim address As IPAddress = Ipv4AddressMath.ToIPAddress(addressValue)
            Dim icmpOk As Boolean = False
            Dim roundtripTime As Long? = Nothing
            Try
                Using ping As New Ping()
                    ' The Ping's own timeout bounds the reply time, and WaitAsync lets the
                    ' caller's token end the wait early.
                    Dim pingResult = Await ping.SendPingAsync(address, timeoutMilliseconds).WaitAsync(cancellationToken).ConfigureAwait(False)
                    If pingResult IsNot Nothing AndAlso pingResult.Status = IPStatus.Success Then
                        icmpOk = True
                        roundtripTime = pingResult.RoundtripTime
                        PublishResult(resultCallback, address, roundtripTime, icmpOk, False, String.Empty)
                    End If
                End Using
            Catch ex As OperationCanceledException
                ' Cancellation is rethrown so the scan stops. The other caught errors are treated
                ' as "no reply" and fall through to ARP.
                Throw
            Catch ex As PingException
            Catch ex As ObjectDisposedException
            Catch ex As InvalidOperationException
            End Try

            ' ARP is tried even without a ping reply, so hosts that ignore ICMP can still be
            ' found.
            Dim macAddress = Await _arpLookupService.TryGetMacAddressAsync(address, cancellationToken).ConfigureAwait(False)
            If Not String.IsNullOrWhiteSpace(macAddress) Then
                PublishResult(resultCallback, address, roundtripTime, icmpOk, True, macAddress)
            End If
        End Function
    End Class

    Public Module Ipv4AddressMath
        Public Function TryParseIpv4(text As String, ByRef addressValue As UInt32) As Boolean
            Dim parsed As IPAddress = Nothing
            ' Trims the input and rejects IPv6 results. On failure the out value is set to 0.
            If Not IPAddress.TryParse(If(text, String.Empty).Trim(), parsed) OrElse parsed.AddressFamily <> AddressFamily.InterNetwork Then
                addressValue = 0UI
                Return False
            End If

            addressValue = ToUInt32(parsed)
            Return True
        End Function

        Public Function ToUInt32(address As IPAddress) As UInt32
            Dim bytes = address.GetAddressBytes()
            If bytes.Length <> 4 Then
                Throw New ArgumentException("Only IPv4 addresses are supported.", NameOf(address))
            End If

            Return (CUInt(bytes(0)) << 24) Or (CUInt(bytes(1)) << 16) Or (CUInt(bytes(2)) << 8) Or CUInt(bytes(3))
        End Function

        Public Function ToIPAddress(value As UInt32) As IPAddress
            ' Inverse of ToUInt32, with the high byte becoming the first octet.
            Dim bytes As Byte() = {CByte((value >> 24) And &HFFUI), CByte((value >> 16) And &HFFUI), CByte((value >> 8) And &HFFUI), CByte(value And &HFFUI)}
            Return New IPAddress(bytes)
        End Function

        Public Function PrefixToMask(prefixLength As Integer) As UInt32
            ' Handled separately because a UInt32 shift count is taken modulo 32, so shifting by
            ' 32 would leave all bits set instead of clearing them.
            If prefixLength <= 0 Then
                Return 0UI
            End If

            If prefixLength >= 32 Then
                Return UInt32.MaxValue
            End If

            Return UInt32.MaxValue << (32 - prefixLength)
        End Function

        Public Function NetmaskToPrefix(mask As IPAddress) As Integer
            Dim value = ToUInt32(mask)
            Dim prefixLength As Integer = 0
            Dim zeroSeen As Boolean = False
            For bitIndex As Integer = 31 To 0 Step -1
                Dim bitValue As UInt32 = (value >> bitIndex) And 1UI
                If bitValue = 1UI Then
                    If zeroSeen Then
                        Return -1
                    End If

                    prefixLength += 1
                Else
                    zeroSeen = True
                End If
            Next

            Return prefixLength
        End Function

        Public Function IsInRange(value As UInt32, range As ScanTargetRange) As Boolean
            ' Both ends are inclusive, which matches how ScanAsync expands a range.
            Return value >= range.StartAddress AndAlso value <= range.EndAddress
        End Function
    End Module
End Namespace
