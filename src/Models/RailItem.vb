' Represents one navigation rail entry with a name and glyph fixed at construction, plus an
' optional scan progress indicator that raises PropertyChanged when its visibility or percentage
' changes.
Imports System.ComponentModel

Namespace Models
Public NotInheritable Class RailItem
    Implements INotifyPropertyChanged

    Private _scanProgressVisible As Boolean
    Private _scanProgressPercent As Double

    Public Sub New(name As String, glyph As String)
        _Name = name
        _Glyph = glyph
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property
    Private _Name As String

    Public ReadOnly Property Glyph As String
        Get
            Return _Glyph
        End Get
    End Property
    Private _Glyph As String

    Public Property ScanProgressVisible As Boolean
        Get
            Return _scanProgressVisible
        End Get
        Set(value As Boolean)
            ' Raises the event only on an actual change.
            If _scanProgressVisible <> value Then
                _scanProgressVisible = value
                OnPropertyChanged(NameOf(ScanProgressVisible))
            End If
        End Set
    End Property

    Public Property ScanProgressPercent As Double
        Get
            Return _scanProgressPercent
        End Get
        Set(value As Double)
            ' Clamps to 0..100 and ignores changes smaller than 0.01, so tiny updates raise no
            ' event. Example: 150 is stored as 100, -5 as 0, and going from 42.000 to 42.005
            ' raises nothing.
            Dim clamped = Math.Max(0R, Math.Min(100R, value))
            If Math.Abs(_scanProgressPercent - clamped) < 0.01 Then
                Return
            End If
            _scanProgressPercent = clamped
            OnPropertyChanged(NameOf(ScanProgressPercent))
        End Set
    End Property

    Private Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
End Namespace
