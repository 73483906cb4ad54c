' Holds one row of network-scan output as bindable string properties that raise PropertyChanged
' only when a value actually changes. Every string setter turns Nothing into an empty string and
' passes through SetProperty, which stores the value and signals the change. Two properties are
' derived and have no setter. IpSortValue is recomputed from IpAddress, and HasMatchedDevice is
' read from MatchedDeviceId, so the setters of those source properties also raise notifications
' for the derived ones.
Imports System.ComponentModel
Imports System.Net

Namespace Models
    Public Class ScanResultRow
        Implements INotifyPropertyChanged
        Private _ipAddress As String = String.Empty
        ''' <summary>
        ''' Starts at Long.MaxValue, the same value ParseIpSortValue gives for an empty or non-IPv4
        ''' address, so a row whose IpAddress was never set sorts together with the unparsable ones.
        ''' </summary>
        Private _ipSortValue As Long = Long.MaxValue
        Private _responseTime As String = String.Empty
        Private _responseType As String = String.Empty
        Private _macAddress As String = String.Empty
        Private _manufacturer As String = String.Empty
        Private _hostName As String = String.Empty
        Private _hostNameSource As String = String.Empty
        ''' <summary>
        ''' The defaults "Unknown Device" here and "None" for _matchType last only until the first
        ''' assignment. Assigning Nothing later stores an empty string, not these defaults.
        ''' </summary>
        Private _knownStatus As String = "Unknown Device"
        ''' <summary>
        ''' Left as Guid.Empty, which HasMatchedDevice treats as no matched device.
        ''' </summary>
        Private _matchedDeviceId As Guid
        Private _matchedDeviceName As String = String.Empty
        Private _matchType As String = "None"
        Private _statusDetail As String = String.Empty

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Property IpAddress As String
            Get
                Return _ipAddress
            End Get
            Set(value As String)
                ' The sort key is rebuilt only when SetProperty reports a real change. IpSortValue
                ' needs its own notification because it is read-only and nothing else would
                ' announce it.
                If SetProperty(_ipAddress, If(value, String.Empty), NameOf(IpAddress)) Then
                    _ipSortValue = ParseIpSortValue(_ipAddress)
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IpSortValue)))
                End If
            End Set
        End Property

        Public ReadOnly Property IpSortValue As Long
            Get
                Return _ipSortValue
            End Get
        End Property

        Public Property ResponseTime As String
            Get
                Return _responseTime
            End Get
            Set(value As String)
                SetProperty(_responseTime, If(value, String.Empty), NameOf(ResponseTime))
            End Set
        End Property

        Public Property ResponseType As String
            Get
                Return _responseType
            End Get
            Set(value As String)
                SetProperty(_responseType, If(value, String.Empty), NameOf(ResponseType))
            End Set
        End Property

        Public Property MacAddress As String
            Get
                Return _macAddress
            End Get
            Set(value As String)
                SetProperty(_macAddress, If(value, String.Empty), NameOf(MacAddress))
            End Set
        End Property

        Public Property Manufacturer As String
            Get
                Return _manufacturer
            End Get
            Set(value As String)
                SetProperty(_manufacturer, If(value, String.Empty), NameOf(Manufacturer))
            End Set
        End Property

        Public Property HostName As String
            Get
                Return _hostName
            End Get
            Set(value As String)
                SetProperty(_hostName, If(value, String.Empty), NameOf(HostName))
            End Set
        End Property

        ''' <summary>
        ''' Where HostName came from, e.g. "Reverse DNS"; empty until a lookup found a name.
        ''' </summary>
        Public Property HostNameSource As String
            Get
                Return _hostNameSource
            End Get
            Set(value As String)
                SetProperty(_hostNameSource, If(value, String.Empty), NameOf(HostNameSource))
            End Set
        End Property

        Public Property KnownStatus As String
            Get
                Return _knownStatus
            End Get
            Set(value As String)
                SetProperty(_knownStatus, If(value, String.Empty), NameOf(KnownStatus))
            End Set
        End Property

        Public Property MatchedDeviceId As Guid
            Get
                Return _matchedDeviceId
            End Get
            Set(value As Guid)
                ' Guid compares by value, so assigning the current id raises no events.
                If _matchedDeviceId = value Then
                    Return
                End If

                _matchedDeviceId = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(MatchedDeviceId)))
                ' HasMatchedDevice is derived from this field, so views bound to it need this
                ' extra notification to refresh.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(HasMatchedDevice)))
            End Set
        End Property

        Public Property MatchedDeviceName As String
            Get
                Return _matchedDeviceName
            End Get
            Set(value As String)
                SetProperty(_matchedDeviceName, If(value, String.Empty), NameOf(MatchedDeviceName))
            End Set
        End Property

        Public Property MatchType As String
            Get
                Return _matchType
            End Get
            Set(value As String)
                SetProperty(_matchType, If(value, String.Empty), NameOf(MatchType))
            End Set
        End Property

        Public Property StatusDetail As String
            Get
                Return _statusDetail
            End Get
            Set(value As String)
                SetProperty(_statusDetail, If(value, String.Empty), NameOf(StatusDetail))
            End Set
        End Property

        Public ReadOnly Property HasMatchedDevice As Boolean
            Get
                Return _matchedDeviceId <> Guid.Empty
            End Get
        End Property

        ''' <summary>
        ''' Writes through ByRef so the caller's backing field is updated. The comparison is
        ''' ordinal, so a change in letter case alone counts as a change and raises the event.
        ''' Returns True only when a new value was stored, which lets a caller such as IpAddress run
        ''' dependent work.
        ''' </summary>
        Private Function SetProperty(ByRef field As String, value As String, propertyName As String) As Boolean
            If String.Equals(field, value, StringComparison.Ordinal) Then
                Return False
            End If

            field = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
            Return True
        End Function

        Private Shared Function ParseIpSortValue(value As String) As Long
            Dim address As IPAddress = Nothing
            If Not System.Net.IPAddress.TryParse(If(value, String.Empty), address) OrElse address.AddressFamily <> System.Net.Sockets.AddressFamily.InterNetwork Then
                Return Long.MaxValue
            End If

            Dim bytes = address.GetAddressBytes()
            Return (CLng(bytes(0)) << 24) Or (CLng(bytes(1)) << 16) Or (CLng(bytes(2)) << 8) Or bytes(3)
        End Function
    End Class
End Namespace
