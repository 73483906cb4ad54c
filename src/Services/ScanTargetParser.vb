' Turns comma-separated scan target text into validated IPv4 ranges. ParseAndValidate hands each
' piece to TryParsePart, which chooses CIDR, dash-range or single-address parsing. MergeRanges
' then sorts the ranges and joins any that overlap or touch. The merged ranges are checked against
' a host cap, then address by address against the LAN filter and the caller's local subnets. The
' first failure ends validation with its message, and ranges and host count are filled in only
' when every check passes.
Option Strict On
Option Explicit On

Namespace Services
    Public Class ScanTargetParser

        ''' <summary>
        ''' Limit on hosts across all merged ranges when the caller passes no hostCap.
        ''' </summary>
        Public Const DefaultHostCap As Integer = 4096

        Public Function ParseAndValidate(targetText As String, allowedSubnets As IReadOnlyList(Of LocalIpv4Subnet), Optional hostCap As Integer = DefaultHostCap) As ScanTargetParseResult
            Dim result As New ScanTargetParseResult()

            If String.IsNullOrWhiteSpace(targetText) Then
                result.Message = "Enter a scan target."
                Return result
            End If

            If allowedSubnets Is Nothing OrElse allowedSubnets.Count = 0 Then
                result.Message = "No active local IPv4 subnet was found on this Studio workstation."
                Return result
            End If

            Dim ranges As New List(Of ScanTargetRange)

            For Each part As String In targetText.Split(","c)
                Dim cleanPart As String = part.Trim()
                If cleanPart.Length = 0 Then Continue For

                Dim range As ScanTargetRange = Nothing
                Dim partMessage As String = String.Empty
                If Not TryParsePart(cleanPart, range, partMessage) Then
                    result.Message = partMessage
                    Return result
                End If

                ranges.Add(range)
            Next

            If ranges.Count = 0 Then
                result.Message = "Enter at least one scan target."
                Return result
            End If

            Dim mergedRanges As List(Of ScanTargetRange) = MergeRanges(ranges)
            Dim total As UInt32 = 0

            For Each range As ScanTargetRange In mergedRanges
                ' Each range is tested before it is added, so total never exceeds twice the cap.
                ' For any cap that fits in Integer this stays below UInt32.MaxValue, and the final
                ' total fits CInt.
                If range.Count > CUInt(hostCap) Then
                    result.Message = $"Scan target is too large. Limit this first scan slice to {hostCap} IPs or fewer."
                    Return result
                End If

                total += range.Count
                If total > CUInt(hostCap) Then
                    result.Message = $"Scan target is too large. Limit this first scan slice to {hostCap} IPs or fewer."
                    Return result
                End If

                ' Each address is tested on its own, so a range spanning two adjacent allowed
                ' subnets passes; the cap limits this loop to hostCap iterations in all.
                For value As UInt32 = range.StartAddress To range.EndAddress
                    If IsUnsafeOrNonLanAddress(value) Then
                        result.Message = "Scan targets must be LAN IPv4 host addresses. Loopback, multicast, unspecified and public ranges are blocked."
                        Return result
                    End If

                    If Not IsAllowedByLocalSubnet(value, allowedSubnets) Then
                        result.Message = "Scan target is outside the local IPv4 subnets available to this Studio workstation."
                        Return result
                    End If

                    ' Stops before the counter is incremented past the top UInt32 value, which
                    ' would overflow for a range ending at 255.255.255.255.
                    If value = UInt32.MaxValue Then Exit For
                Next
            Next

            result.IsValid = True
            result.Ranges = mergedRanges
            result.HostCount = CInt(total)
            result.Message = $"{result.HostCount} IP address(es) ready to scan."
            Return result
        End Function

        ''' <summary>
        ''' A part with a slash is read as CIDR even if it also has a dash; a part with neither
        ''' becomes a single-address range.
        ''' </summary>
        Private Shared Function TryParsePart(part As String, ByRef range As ScanTargetRange, ByRef message As String) As Boolean
            If part.Contains("/"c) Then
                Return TryParseCidr(part, range, message)
            End If

            If part.Contains("-"c) Then
                Return TryParseRange(part, range, message)
            End If

            Dim address As UInt32 = 0
            If Not Ipv4AddressMath.TryParseIpv4(part, address) Then
                message = $"Invalid IPv4 target: {part}"
                Return False
            End If

            range = New ScanTargetRange(address, address)
            Return True
        End Function

        Private Shared Function TryParseRange(part As String, ByRef range As ScanTargetRange, ByRef message As String) As Boolean
            Dim pieces As String() = part.Split("-"c)
            If pieces.Length <> 2 Then
                message = $"Invalid IP range: {part}"
                Return False
            End If

            Dim start As UInt32 = 0
            Dim [end] As UInt32 = 0
            If Not Ipv4AddressMath.TryParseIpv4(pieces(0), start) OrElse Not Ipv4AddressMath.TryParseIpv4(pieces(1), [end]) Then
                message = $"Invalid IP range: {part}"
                Return False
            End If

            If start > [end] Then
                message = $"Invalid IP range order: {part}"
                Return False
            End If

            range = New ScanTargetRange(start, [end])
            Return True
        End Function

        Private Shared Function TryParseCidr(part As String, ByRef range As ScanTargetRange, ByRef message As String) As Boolean
            Dim pieces As String() = part.Split("/"c)
            If pieces.Length <> 2 Then
                message = $"Invalid CIDR target: {part}"
                Return False
            End If

            Dim address As UInt32 = 0
            If Not Ipv4AddressMath.TryParseIpv4(pieces(0), address) Then
                message = $"Invalid CIDR address: {part}"
                Return False
            End If

            Dim prefix As Integer
            ' Prefix 0 is refused and /32 gives one address; wide prefixes such as /8 parse here
            ' but are then refused by the host cap.
            If Not Integer.TryParse(pieces(1).Trim(), prefix) OrElse prefix < 1 OrElse prefix > 32 Then
                message = $"Invalid CIDR prefix: {part}"
                Return False
            End If

            Dim mask As UInt32 = Ipv4AddressMath.PrefixToMask(prefix)
            Dim network As UInt32 = address And mask
            Dim broadcast As UInt32 = network Or Not mask
            range = New ScanTargetRange(network, broadcast)
            Return True
        End Function

        Private Shared Function MergeRanges(ranges As IEnumerable(Of ScanTargetRange)) As List(Of ScanTargetRange)
            ' Sorting by start, then by end, lets one pass merge everything, because any range
            ' that can join the last merged one comes right after it.
            Dim sorted As List(Of ScanTargetRange) = ranges.OrderBy(Function(item) item.StartAddress).ThenBy(Function(item) item.EndAddress).ToList()
            Dim merged As New List(Of ScanTargetRange)

            For Each current As ScanTargetRange In sorted
                If merged.Count = 0 Then
                    merged.Add(current)
                    Continue For
                End If

                Dim last As ScanTargetRange = merged(merged.Count - 1)
                If current.StartAddress <= last.EndAddress OrElse (last.EndAddress < UInt32.MaxValue AndAlso current.StartAddress = last.EndAddress + 1UI) Then
                    merged(merged.Count - 1) = New ScanTargetRange(last.StartAddress, Math.Max(last.EndAddress, current.EndAddress))
                Else
                    merged.Add(current)
                End If
            Next

            Return merged
        End Function

        Private Shared Function IsAllowedByLocalSubnet(addressValue As UInt32, allowedSubnets As IReadOnlyList(Of LocalIpv4Subnet)) As Boolean
            For Each subnet As LocalIpv4Subnet In allowedSubnets
                If addressValue >= subnet.NetworkStart AndAlso addressValue <= subnet.NetworkEnd Then
                    Return True
                End If
            Next

            Return False
        End Function

        Public Shared Function IsUnsafeOrNonLanAddress(addressValue As UInt32) As Boolean
            Dim a As Byte = CByte((addressValue >> 24) And &HFFUI)
            Dim b As Byte = CByte((addressValue >> 16) And &HFFUI)

            If a = 0 OrElse a = 127 OrElse a >= 224 Then Return True
            If a = 169 AndAlso b = 254 Then Return True
            If a = 10 Then Return False
            If a = 172 AndAlso b >= 16 AndAlso b <= 31 Then Return False
            If a = 192 AndAlso b = 168 Then Return False

            Return True
        End Function
    End Class
End Namespace
