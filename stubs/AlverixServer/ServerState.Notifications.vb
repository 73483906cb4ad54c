' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. The notifications it shows administrators, and their settings.
Imports Alverix.Protocol.Admin

Partial Public NotInheritable Class SeedData
    Public Property Notifications As New List(Of NotificationDto)()
    Public Property NotificationSettings As New NotificationSettingsResponseDto()
End Class

Partial Public NotInheritable Class ServerState

    ''' <summary>
    ''' Every notification, oldest first.
    ''' </summary>
    Public ReadOnly Property Notifications As New List(Of NotificationDto)()

    Public Property NotificationSettings As New NotificationSettingsResponseDto()

    Private Sub LoadNotifications(seed As SeedData)
        For Each notification In If(seed.Notifications, New List(Of NotificationDto)())
            If notification.NotificationId = Guid.Empty Then notification.NotificationId = Guid.NewGuid()
            Notifications.Add(notification)
        Next
        NotificationSettings = If(seed.NotificationSettings, New NotificationSettingsResponseDto())
    End Sub

    ''' <summary>
    ''' Adds a notification; the caller pushes NotificationCreated with it.
    ''' </summary>
    Public Function AddNotification(category As String, severity As String, title As String, message As String) As NotificationDto
        Dim notification As New NotificationDto With {
            .NotificationId = Guid.NewGuid(),
            .CreatedUtc = DateTimeOffset.UtcNow,
            .Category = category,
            .Severity = severity,
            .Title = title,
            .Message = message
        }
        Notifications.Add(notification)
        Return notification
    End Function

End Class
