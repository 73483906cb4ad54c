' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. Notification requests: the recent list, read marks, deletion and settings.
Imports Alverix.Protocol.Admin

Partial Public NotInheritable Class StandInServer

    Private Sub RegisterNotificationKinds()
        Register(Of NotificationListRecentRequestDto)("Notification.ListRecent", AddressOf ListNotifications)
        Register(Of NotificationMarkReadRequestDto)("Notification.MarkRead", Function(s, r) MarkNotificationsRead(r, False))
        Register(Of NotificationMarkReadRequestDto)("Notification.MarkAllRead", Function(s, r) MarkNotificationsRead(r, True))
        Register(Of NotificationDeleteRequestDto)("Notification.Delete", AddressOf DeleteNotifications)
        Register(Of NotificationSettingsGetRequestDto)("Notification.Settings.Get", Function(s, r) Ok(State.NotificationSettings), "Settings.View", "Settings.Manage", "Settings.Server.View", "Settings.Server.Manage")
        Register(Of NotificationSettingsSetRequestDto)("Notification.Settings.Set", AddressOf SetNotificationSettings, "Settings.Manage", "Settings.Server.Manage")
    End Sub

    ''' <summary>
    ''' Newest first, unread only unless IncludeRead, at most Limit (default 50).
    ''' </summary>
    Private Function ListNotifications(session As AdminSession, request As NotificationListRecentRequestDto) As AdminResponseEnvelope
        Dim limit = If(request Is Nothing OrElse request.Limit < 1, 50, request.Limit)
        Return Ok(New NotificationListRecentResponseDto With {
            .Notifications = State.Notifications.Where(Function(n) Not n.IsRead OrElse If(request?.IncludeRead, False)).
                OrderByDescending(Function(n) n.CreatedUtc).Take(limit).ToList()
        })
    End Function

    Private Function MarkNotificationsRead(request As NotificationMarkReadRequestDto, all As Boolean) As AdminResponseEnvelope
        Dim ids = If(request?.NotificationIds, New List(Of Guid)())
        If Not all AndAlso ids.Count = 0 Then Return Fail("InvalidRequest", "At least one notification is required.")
        Dim isRead = If(request?.IsRead, True)
        For Each notification In State.Notifications.Where(Function(n) all OrElse ids.Contains(n.NotificationId))
            notification.IsRead = isRead
            notification.ReadUtc = If(isRead, DateTimeOffset.UtcNow, CType(Nothing, DateTimeOffset?))
        Next
        Return Ok(New NotificationMarkReadResponseDto())
    End Function

    Private Function DeleteNotifications(session As AdminSession, request As NotificationDeleteRequestDto) As AdminResponseEnvelope
        Dim ids = If(request?.NotificationIds, New List(Of Guid)())
        If ids.Count = 0 Then Return Fail("InvalidRequest", "At least one notification is required.")
        State.Notifications.RemoveAll(Function(n) ids.Contains(n.NotificationId))
        Return Ok(New NotificationDeleteResponseDto())
    End Function

    Private Function SetNotificationSettings(session As AdminSession, request As NotificationSettingsSetRequestDto) As AdminResponseEnvelope
        State.NotificationSettings = New NotificationSettingsResponseDto With {
            .WatchedNotificationsEnabled = request.WatchedNotificationsEnabled,
            .WatchedNotifyInStudio = request.WatchedNotifyInStudio,
            .WatchedPopupEnabled = request.WatchedPopupEnabled,
            .TransferNotificationsEnabled = request.TransferNotificationsEnabled,
            .PackageNotificationsEnabled = request.PackageNotificationsEnabled,
            .StatusMessage = "Notification settings saved."
        }
        Return Ok(State.NotificationSettings)
    End Function

    ''' <summary>
    ''' Adds a notification and pushes NotificationCreated to every signed-in Studio.
    ''' </summary>
    Friend Function Notify(category As String, severity As String, title As String, message As String) As NotificationDto
        Dim notification = State.AddNotification(category, severity, title, message)
        Dim unused = BroadcastEventAsync("NotificationCreated", New NotificationCreatedAdminEventDto With {.Notification = notification})
        Return notification
    End Function

End Class
