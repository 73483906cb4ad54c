' Plain data holders for network scanning: a local IPv4 subnet with its bounds as unsigned
' integers, an inclusive range of scan targets, the result of parsing target text, and the outcome
' of probing one host.
Imports System.Net

Namespace Services
    Public Class LocalIpv4Subnet
        Public Property AdapterName As String = String.Empty

        Public Property Address As IPAddress

        Public Property PrefixLength As Integer

        Public Property NetworkStart As UInteger

        Public Property NetworkEnd As UInteger

        Public ReadOnly Property DisplayText As String
            Get
                If Address Is Nothing Then
                    Return String.Empty
                End If

                Return $"{Address}/{PrefixLength}"
            End Get
        End Property
    End Class

    Public Class ScanTargetRange
        Public Sub New(startAddress As UInteger, endAddress As UInteger)
            Me.StartAddress = startAddress
            Me.EndAddress = endAddress
        End Sub

        Public ReadOnly Property StartAddress As UInteger

        Public ReadOnly Property EndAddress As UInteger

        ''' <summary>
        ''' Both ends are inclusive, so a range from 10 to 20 counts 20 - 10 + 1 = 11 hosts, and a
        ''' single-address range counts 1.
        ''' </summary>
        Public ReadOnly Property Count As UInteger
            Get
                Return EndAddress - StartAddress + 1UI
            End Get
        End Property
    End Class

    Public Class ScanTargetParseResult
        Public Property IsValid As Boolean

        Public Property Message As String = String.Empty

        Public Property HostCount As Integer

        Public Property Ranges As New List(Of ScanTargetRange)
    End Class

    Public Class ScanProbeResult
        Public Property Address As IPAddress

        Public Property RoundtripTimeMilliseconds As Long?

        Public Property ResponseType As String = String.Empty

        Public Property MacAddress As String = String.Empty

        Public Property RespondedToIcmp As Boolean

        Public Property FoundByArp As Boolean
    End Class
End Namespace
