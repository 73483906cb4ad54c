' Wraps the notification and watched-user commands of the admin connection as typed async calls.
' Every method follows the same path: it checks authentication, sends a named command with a
' request DTO through SendRequestWithTimeoutAsync, and turns an unsuccessful reply into an
' exception. On success it deserializes the reply's PayloadJson into the matching response DTO.
' EnsureAuthenticated runs before anything is sent, so these calls depend on the connection's
' login state held elsewhere in the class.
Imports Alverix.Protocol.Admin
Imports Alverix.Protocol

Namespace Services
Partial Public Class StudioAdminConnection

    ''' <summary>
    ''' A null userKey is sent as an empty string, so the request always carries a key value and the
    ''' server decides whether it is valid.
    ''' </summary>
    Public Async Function RemoveWatchedUserAsync(userKey As String,
                                                 cancellationToken As Threading.CancellationToken) As Task(Of WatchedUserMutationResponseDto)

        EnsureAuthenticated()
        Dim response = Await SendRequestWithTimeoutAsync(Of WatchedUserRemoveRequestDto)(
            "Watched.User.Remove",
            New WatchedUserRemoveRequestDto With {
                .UserKey = If(userKey, String.Empty)
            }, cancellationToken, 5)

        ' On failure the exception text is the server's Message, or ErrorCode when Message is
        ' null, empty or whitespace. The same rule is repeated in every method below.
        If Not response.Success Then
            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
        End If

        Return JsonProtocolSerializer.DeserializeObject(Of WatchedUserMutationResponseDto)(response.PayloadJson)
    End Function

    ''' <summary>
    ''' The limit and includeRead values are passed on without any checks. With the defaults, up to
    ''' 50 notifications are requested, and read ones are included.
    ''' </summary>
    Public Async Function GetRecentNotificationsAsync(cancellationToken As Threading.CancellationToken,
                                                      Optional limit As Integer = 50,
                                                      Optional includeRead As Boolean = True) As Task(Of NotificationListRecentResponseDto)

        EnsureAuthenticated()
        Dim response = Await SendRequestWithTimeoutAsync(Of NotificationListRecentRequestDto)(
            "Notification.ListRecent",
            New NotificationListRecentRequestDto With {
                .Limit = limit,
                .IncludeRead = includeRead
            }, cancellationToken, 5)

        If Not response.Success Then
            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
        End If

        Return JsonProtocolSerializer.DeserializeObject(Of NotificationListRecentResponseDto)(response.PayloadJson)
    End Function

    ''' <summary>
    ''' One id is wrapped in a single-element list because the request DTO takes a list. Passing
    ''' isRead = False sends the same command to mark the notification unread.
    ''' </summary>
    Public Async Function MarkNotificationReadAsync(notificationId As Guid,
                                                    cancellationToken As Threading.CancellationToken,
                                                    Optional isRead As Boolean = True) As Task(Of NotificationMarkReadResponseDto)

        EnsureAuthenticated()
        Dim response = Await SendRequestWithTimeoutAsync(Of NotificationMarkReadRequestDto)(
            "Notification.MarkRead",
            New NotificationMarkReadRequestDto With {
                .NotificationIds = New List(Of Guid) From {notificationId},
                .IsRead = isRead
            }, cancellationToken, 5)

        If Not response.Success Then
            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
        End If

        Return JsonProtocolSerializer.DeserializeObject(Of NotificationMarkReadResponseDto)(response.PayloadJson)
    End Function

    ''' <summary>
    ''' This reuses the MarkRead DTO type but leaves it empty; the "Notification.MarkAllRead"
    ''' command name alone selects the all-notifications behaviour.
    ''' </summary>
    Public Async Function MarkAllNotificationsReadAsync(cancellationToken As Threading.CancellationToken) As Task(Of NotificationMarkReadResponseDto)

        EnsureAuthenticated()
        Dim response = Await SendRequestWithTimeoutAsync(Of NotificationMarkReadRequestDto)(
            "Notification.MarkAllRead",
            New NotificationMarkReadRequestDto(), cancellationToken, 5)

        If Not response.Success Then
            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
        End If

        Return JsonProtocolSerializer.DeserializeObject(Of NotificationMarkReadResponseDto)(response.PayloadJson)
    End Function

    ''' <summary>
    ''' This delegates to DeleteNotificationsAsync, so its filtering also applies. A Guid.Empty id
    ''' is dropped and an empty list is sent.
    ''' </summary>
    Public Async Function DeleteNotificationAsync(notificationId As Guid,
                                                  cancellationToken As Threading.CancellationToken) As Task(Of NotificationDeleteResponseDto)

        Return Await DeleteNotificationsAsync(
            New List(Of Guid) From {notificationId},
            cancellationToken)
    End Function

    Public Async Function DeleteNotificationsAsync(notificationIds As IEnumerable(Of Guid),
                                                   cancellationToken As Threading.CancellationToken) As Task(Of NotificationDeleteResponseDto)

        EnsureAuthenticated()

        ' Null input becomes an empty sequence, Guid.Empty values are removed, and duplicates
        ' collapse. For example, {A, Empty, A, B} becomes {A, B}.
        Dim uniqueIds = If(notificationIds, Enumerable.Empty(Of Guid)()).
            Where(Function(notificationId) notificationId <> Guid.Empty).
            Distinct().
            ToList()

        ' The request is sent even when uniqueIds is empty; there is no early return for that
        ' case.
        Dim response = Await SendRequestWithTimeoutAsync(Of NotificationDeleteRequestDto)(
            "Notification.Delete",
            New NotificationDeleteRequestDto With {
                .NotificationIds = uniqueIds
            }, cancellationToken, 5)

        If Not response.Success Then
            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
        End If

        Return JsonProtocolSerializer.DeserializeObject(Of NotificationDeleteResponseDto)(response.PayloadJson)
    End Function

    ''' <summary>
    ''' Takes no parameters and sends an empty request DTO, so the server returns the current
    ''' settings as a whole.
    ''' </summary>
    Public Async Function GetNotificationSettingsAsync(cancellationToken As Threading.CancellationToken) As Task(Of NotificationSettingsResponseDto)
        EnsureAuthenticated()
        Dim response = Await SendRequestWithTimeoutAsync(Of NotificationSettingsGetRequestDto)(
            "Notification.Settings.Get",
            New NotificationSettingsGetRequestDto(), cancellationToken, 5)
        If Not response.Success Then
            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
        End If

        Return JsonProtocolSerializer.DeserializeObject(Of NotificationSettingsResponseDto)(response.PayloadJson)
    End Function

End Class
End Namespace
