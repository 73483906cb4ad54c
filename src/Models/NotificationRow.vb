' Wraps a NotificationDto in a row for display, copying its fields, replacing null strings with
' empty ones and precomputing a local-time creation string. FromDto builds a new row, and
' UpdateFromDto refreshes an existing one in place. Only IsRead raises PropertyChanged, together
' with IsUnread, so a change in read state shows in bound views. The other properties are plain
' auto-properties that raise no notification.
Imports System.ComponentModel
Imports Alverix.Protocol.Admin

Namespace Models
Public NotInheritable Class NotificationRow
    Implements INotifyPropertyChanged

    Private _isRead As Boolean

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property NotificationId As Guid
    Public Property CreatedUtc As DateTimeOffset
    Public Property Category As String = String.Empty
    Public Property Severity As String = String.Empty
    Public Property Title As String = String.Empty
    Public Property Message As String = String.Empty
    Public Property ReadUtc As DateTimeOffset?
    Public Property PayloadJson As String = String.Empty
    Public Property CreatedDisplay As String = String.Empty
    Public Property IsRead As Boolean
        Get
            Return _isRead
        End Get
        Set(value As Boolean)
            If _isRead <> value Then
                _isRead = value
                OnPropertyChanged(NameOf(IsRead))
                OnPropertyChanged(NameOf(IsUnread))
            End If
        End Set
    End Property

    Public ReadOnly Property IsUnread As Boolean
        Get
            Return Not IsRead
        End Get
    End Property

    ''' <summary>
    ''' Builds the row through UpdateFromDto. A Nothing dto gives a row with default values:
    ''' Guid.Empty, empty strings and unread.
    ''' </summary>
    Public Shared Function FromDto(dto As NotificationDto) As NotificationRow
        Dim row As New NotificationRow()
        row.UpdateFromDto(dto)
        Return row
    End Function

    Public Sub UpdateFromDto(dto As NotificationDto)
        ' A Nothing dto leaves every field as it was.
        If dto Is Nothing Then
            Return
        End If

        NotificationId = dto.NotificationId
        CreatedUtc = dto.CreatedUtc
        Category = If(dto.Category, String.Empty)
        Severity = If(dto.Severity, String.Empty)
        Title = If(dto.Title, String.Empty)
        Message = If(dto.Message, String.Empty)
        IsRead = dto.IsRead
        ReadUtc = dto.ReadUtc
        PayloadJson = If(dto.PayloadJson, String.Empty)
        CreatedDisplay = FormatDateTime(dto.CreatedUtc)
    End Sub

    Private Shared Function FormatDateTime(value As DateTimeOffset) As String
        ' MinValue is treated as "no date" and shown as an empty string instead of being
        ' formatted.
        If value = DateTimeOffset.MinValue Then
            Return String.Empty
        End If

        ' Converts to the machine's local time zone and uses the current culture's short date and
        ' short time pattern.
        Return value.ToLocalTime().ToString("g")
    End Function

    Private Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
End Namespace
