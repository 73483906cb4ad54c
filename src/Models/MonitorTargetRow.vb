' Backs one editable, bindable row for a monitored target: its check settings, its latest result
' and a small trend series for a chart. Every stored setter except TrendPoints goes through
' SetProperty, which skips equal values and raises PropertyChanged with the caller's property
' name; string setters first turn Nothing into an empty string. OnPropertyChanged adds a second
' notification for IsLinkedDevice whenever LinkedDeviceId is reported, because that computed
' property has no setter of its own. Raw values and their display strings (ResponseTimeMs and
' ResponseTime, LastCheckedUtc and LastChecked, AvailabilityPercent and Availability) are stored
' separately, and setting one neither changes nor notifies the other.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows.Media

Namespace Models
Public NotInheritable Class MonitorTargetRow
    Implements INotifyPropertyChanged

    Private _monitorId As Guid

    Public Property MonitorId As Guid
        Get
            Return _monitorId
        End Get
        Set(value As Guid)
            SetProperty(_monitorId, value)
        End Set
    End Property

    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            ' Nothing is stored as an empty string, so readers never get a null Name, and
            ' assigning Nothing over an empty name raises no event.
            SetProperty(_name, If(value, String.Empty))
        End Set
    End Property
    Private _name As String = String.Empty
    Private _targetHost As String = String.Empty
    Private _target As String = String.Empty
    Private _checkType As String = String.Empty
    ''' <summary>
    ''' Nullable so that an unset port or warning threshold stays distinct from zero.
    ''' </summary>
    Private _port As Integer?
    Private _intervalSeconds As Integer
    Private _timeoutMilliseconds As Integer
    Private _warningThresholdMs As Integer?
    Private _downAfterFailures As Integer
    Private _isEnabled As Boolean
    ''' <summary>
    ''' Nothing and Guid.Empty both count as "no link" in IsLinkedDevice.
    ''' </summary>
    Private _linkedDeviceId As Guid?

    Public Property TargetHost As String
        Get
            Return _targetHost
        End Get
        Set(value As String)
            SetProperty(_targetHost, If(value, String.Empty))
        End Set
    End Property

    Public Property Target As String
        Get
            Return _target
        End Get
        Set(value As String)
            SetProperty(_target, If(value, String.Empty))
        End Set
    End Property

    Public Property CheckType As String
        Get
            Return _checkType
        End Get
        Set(value As String)
            SetProperty(_checkType, If(value, String.Empty))
        End Set
    End Property

    Public Property Port As Integer?
        Get
            Return _port
        End Get
        Set(value As Integer?)
            SetProperty(_port, value)
        End Set
    End Property

    Public Property IntervalSeconds As Integer
        Get
            Return _intervalSeconds
        End Get
        Set(value As Integer)
            SetProperty(_intervalSeconds, value)
        End Set
    End Property

    Public Property TimeoutMilliseconds As Integer
        Get
            Return _timeoutMilliseconds
        End Get
        Set(value As Integer)
            SetProperty(_timeoutMilliseconds, value)
        End Set
    End Property

    Public Property WarningThresholdMs As Integer?
        Get
            Return _warningThresholdMs
        End Get
        Set(value As Integer?)
            SetProperty(_warningThresholdMs, value)
        End Set
    End Property

    Public Property DownAfterFailures As Integer
        Get
            Return _downAfterFailures
        End Get
        Set(value As Integer)
            SetProperty(_downAfterFailures, value)
        End Set
    End Property

    Public Property IsEnabled As Boolean
        Get
            Return _isEnabled
        End Get
        Set(value As Boolean)
            SetProperty(_isEnabled, value)
        End Set
    End Property

    Public Property LinkedDeviceId As Guid?
        Get
            Return _linkedDeviceId
        End Get
        Set(value As Guid?)
            SetProperty(_linkedDeviceId, value)
        End Set
    End Property

    Public ReadOnly Property IsLinkedDevice As Boolean
        Get
            ' Needs both a value and a non-empty Guid. Example: setting LinkedDeviceId from
            ' Nothing to Guid.Empty raises events for both properties, yet this still returns
            ' False.
            Return _linkedDeviceId.HasValue AndAlso _linkedDeviceId.Value <> Guid.Empty
        End Get
    End Property

    Public Property Status As String
        Get
            Return _status
        End Get
        Set(value As String)
            SetProperty(_status, If(value, String.Empty))
        End Set
    End Property
    Private _status As String = String.Empty
    Private _responseTimeMs As Integer?
    Private _responseTime As String = String.Empty
    Private _lastCheckedUtc As DateTimeOffset?
    Private _lastChecked As String = String.Empty
    Private _availabilityPercent As Double?
    Private _availability As String = String.Empty
    Private _lastIssue As String = String.Empty
    ''' <summary>
    ''' Starts as an empty collection instead of Nothing, so readers get an empty point set before
    ''' any trend is assigned.
    ''' </summary>
    Private _trendPoints As New PointCollection()
    Private _hasTrendData As Boolean
    ''' <summary>
    ''' Nothing in this class ties HasTrendData or this text to the number of points in TrendPoints;
    ''' each is set on its own.
    ''' </summary>
    Private _trendPlaceholderText As String = "No data yet"

    Public Property ResponseTimeMs As Integer?
        Get
            Return _responseTimeMs
        End Get
        Set(value As Integer?)
            SetProperty(_responseTimeMs, value)
        End Set
    End Property

    Public Property ResponseTime As String
        Get
            Return _responseTime
        End Get
        Set(value As String)
            SetProperty(_responseTime, If(value, String.Empty))
        End Set
    End Property

    Public Property LastCheckedUtc As DateTimeOffset?
        Get
            Return _lastCheckedUtc
        End Get
        Set(value As DateTimeOffset?)
            SetProperty(_lastCheckedUtc, value)
        End Set
    End Property

    Public Property LastChecked As String
        Get
            Return _lastChecked
        End Get
        Set(value As String)
            SetProperty(_lastChecked, If(value, String.Empty))
        End Set
    End Property

    Public Property AvailabilityPercent As Double?
        Get
            Return _availabilityPercent
        End Get
        Set(value As Double?)
            SetProperty(_availabilityPercent, value)
        End Set
    End Property

    Public Property Availability As String
        Get
            Return _availability
        End Get
        Set(value As String)
            SetProperty(_availability, If(value, String.Empty))
        End Set
    End Property

    Public Property LastIssue As String
        Get
            Return _lastIssue
        End Get
        Set(value As String)
            SetProperty(_lastIssue, If(value, String.Empty))
        End Set
    End Property

    Public Property TrendPoints As PointCollection
        Get
            Return _trendPoints
        End Get
        Set(value As PointCollection)
            ' There is no equality check here, so every assignment raises PropertyChanged, even
            ' with the same instance, and Nothing becomes a new empty collection. Adding points to
            ' the existing collection raises no event from this row; only assigning a collection
            ' does.
            _trendPoints = If(value, New PointCollection())
            OnPropertyChanged()
        End Set
    End Property

    Public Property HasTrendData As Boolean
        Get
            Return _hasTrendData
        End Get
        Set(value As Boolean)
            ' Compared by hand instead of through SetProperty, with the same effect: no event when
            ' the value is unchanged.
            If _hasTrendData <> value Then
                _hasTrendData = value
                OnPropertyChanged()
            End If
        End Set
    End Property

    Public Property TrendPlaceholderText As String
        Get
            Return _trendPlaceholderText
        End Get
        Set(value As String)
            Dim normalized As String = If(value, String.Empty)

            ' Ordinal comparison, so a change in letter case alone counts as a change and raises
            ' the event.
            If Not String.Equals(_trendPlaceholderText, normalized, StringComparison.Ordinal) Then
                _trendPlaceholderText = normalized
                OnPropertyChanged()
            End If
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Shared by the setters. storage is passed ByRef so that the backing field itself is updated,
    ''' and CallerMemberName fills propertyName with the calling property's name (for example Port
    ''' when called from Port's setter). EqualityComparer(Of T).Default compares nullable values by
    ''' value, so Nothing to Nothing or 5 to 5 returns early without an event.
    ''' </summary>
    Private Sub SetProperty(Of T)(ByRef storage As T, value As T, <CallerMemberName> Optional propertyName As String = "")
        If EqualityComparer(Of T).Default.Equals(storage, value) Then
            Return
        End If

        storage = value
        OnPropertyChanged(propertyName)
    End Sub

    ''' <summary>
    ''' Called with no argument from a property setter, the name defaults to that property through
    ''' CallerMemberName.
    ''' </summary>
    Private Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        ' IsLinkedDevice is computed from LinkedDeviceId, so listeners are told to re-read it
        ' right after LinkedDeviceId changes. This fires even when the computed result stays the
        ' same.
        If String.Equals(propertyName, NameOf(LinkedDeviceId), StringComparison.Ordinal) Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsLinkedDevice)))
        End If
    End Sub
End Class
End Namespace
