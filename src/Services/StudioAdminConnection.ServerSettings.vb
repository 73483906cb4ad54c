' Wraps the admin server's notification, settings, startup-config and package operations as typed
' async calls on the partial connection class. Every method follows the same path. It calls
' EnsureAuthenticated first, then builds a request DTO and passes it to
' SendRequestWithTimeoutAsync with an operation name and a timeout argument of 5. It then turns
' the returned envelope into either an InvalidOperationException or a response DTO deserialized
' from PayloadJson. No state is held in this part of the class beyond what those shared helpers
' use.
Namespace Services
    Partial Public Class StudioAdminConnection
        Implements IDisposable

        ''' <summary>
        ''' All five flags travel in one request, so a caller who wants to change a single flag must
        ''' still pass the current values of the other four.
        ''' </summary>
        Public Async Function SetNotificationSettingsAsync(watchedNotificationsEnabled As Boolean, watchedNotifyInStudio As Boolean, watchedPopupEnabled As Boolean, transferNotificationsEnabled As Boolean, packageNotificationsEnabled As Boolean, cancellationToken As Threading.CancellationToken) As Task(Of Protocol.Admin.NotificationSettingsResponseDto)
            ' Called at the top of every method here, before any request object is built or sent.
            EnsureAuthenticated()
            Dim envelope = Await SendRequestWithTimeoutAsync(Of Protocol.Admin.NotificationSettingsSetRequestDto)(
                "Notification.Settings.Set",
                New Protocol.Admin.NotificationSettingsSetRequestDto With {
                    .WatchedNotificationsEnabled = watchedNotificationsEnabled,
                    .WatchedNotifyInStudio = watchedNotifyInStudio,
                    .WatchedPopupEnabled = watchedPopupEnabled,
                    .TransferNotificationsEnabled = transferNotificationsEnabled,
                    .PackageNotificationsEnabled = packageNotificationsEnabled
                },
                cancellationToken,
                5)
            ' The envelope's Success flag decides the outcome. Payload parsing below happens only
            ' when it is true.
            If Not envelope.Success Then
                ' Prefers the server's Message and falls back to ErrorCode when Message is
                ' Nothing, empty or whitespace. For example, Message "  " with ErrorCode "E1"
                ' produces exception text "E1".
                Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(envelope.Message), envelope.ErrorCode, envelope.Message))
            End If
            ' The response type named here must match what the server puts in PayloadJson for this
            ' operation name.
            Return Protocol.JsonProtocolSerializer.DeserializeObject(Of Protocol.Admin.NotificationSettingsResponseDto)(envelope.PayloadJson)
        End Function

        ''' <summary>
        ''' Sends an empty request DTO, since the operation name alone selects what the server
        ''' returns.
        ''' </summary>
        Public Async Function GetSettingsDiagnosticsAsync(cancellationToken As Threading.CancellationToken) As Task(Of Protocol.Admin.SettingsDiagnosticsResponseDto)
            EnsureAuthenticated()
            Dim envelope = Await SendRequestWithTimeoutAsync(Of Protocol.Admin.SettingsDiagnosticsGetRequestDto)(
                "Settings.Diagnostics.Get",
                New Protocol.Admin.SettingsDiagnosticsGetRequestDto(),
                cancellationToken,
                5)
            If Not envelope.Success Then
                Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(envelope.Message), envelope.ErrorCode, envelope.Message))
            End If
            Return Protocol.JsonProtocolSerializer.DeserializeObject(Of Protocol.Admin.SettingsDiagnosticsResponseDto)(envelope.PayloadJson)
        End Function

        ''' <summary>
        ''' Same request shape as the diagnostics call, with only the operation name and response
        ''' type differing.
        ''' </summary>
        Public Async Function GetServerSettingsMetadataAsync(cancellationToken As Threading.CancellationToken) As Task(Of Protocol.Admin.ServerSettingsMetadataResponseDto)
            EnsureAuthenticated()
            Dim envelope = Await SendRequestWithTimeoutAsync(Of Protocol.Admin.ServerSettingsMetadataGetRequestDto)(
                "Server.Settings.Metadata.Get",
                New Protocol.Admin.ServerSettingsMetadataGetRequestDto(),
                cancellationToken,
                5)
            If Not envelope.Success Then
                Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(envelope.Message), envelope.ErrorCode, envelope.Message))
            End If
            Return Protocol.JsonProtocolSerializer.DeserializeObject(Of Protocol.Admin.ServerSettingsMetadataResponseDto)(envelope.PayloadJson)
        End Function

        ''' <summary>
        ''' Settings may be Nothing and reason defaults to an empty string. Both are normalized
        ''' before sending.
        ''' </summary>
        Public Async Function UpdateServerSettingsAsync(settings As IEnumerable(Of Protocol.Admin.ServerSettingsUpdateItemDto), cancellationToken As Threading.CancellationToken, Optional reason As String = "") As Task(Of Protocol.Admin.ServerSettingsUpdateResponseDto)
            EnsureAuthenticated()
            ' ApplyMode is fixed to "SaveToStartupAndApply", so callers of this method cannot pick
            ' another mode.
            Dim request = New Protocol.Admin.ServerSettingsUpdateRequestDto With {
                .ApplyMode = "SaveToStartupAndApply",
                .Settings = If(settings, Enumerable.Empty(Of Protocol.Admin.ServerSettingsUpdateItemDto)()).ToList(),
                .Reason = If(reason, String.Empty)
            }
            Dim envelope = Await SendRequestWithTimeoutAsync(Of Protocol.Admin.ServerSettingsUpdateRequestDto)(
                "Server.Settings.Update",
                request,
                cancellationToken,
                5)
            If Not envelope.Success Then
                Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(envelope.Message), envelope.ErrorCode, envelope.Message))
            End If
            Return Protocol.JsonProtocolSerializer.DeserializeObject(Of Protocol.Admin.ServerSettingsUpdateResponseDto)(envelope.PayloadJson)
        End Function

        ''' <summary>
        ''' Reads the startup configuration. SaveServerStartupConfigAsync takes back its content
        ''' together with a previous hash.
        ''' </summary>
        Public Async Function GetServerStartupConfigAsync(cancellationToken As Threading.CancellationToken) As Task(Of Protocol.Admin.ServerStartupConfigResponseDto)
            EnsureAuthenticated()
            Dim envelope = Await SendRequestWithTimeoutAsync(Of Protocol.Admin.ServerStartupConfigGetRequestDto)(
                "Server.StartupConfig.Get",
                New Protocol.Admin.ServerStartupConfigGetRequestDto(),
                cancellationToken,
                5)
            If Not envelope.Success Then
                Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(envelope.Message), envelope.ErrorCode, envelope.Message))
            End If
            Return Protocol.JsonProtocolSerializer.DeserializeObject(Of Protocol.Admin.ServerStartupConfigResponseDto)(envelope.PayloadJson)
        End Function

        ''' <summary>
        ''' Content is passed through unchanged, Nothing included. Only previousHash and reason are
        ''' normalized.
        ''' </summary>
        Public Async Function SaveServerStartupConfigAsync(content As String, previousHash As String, cancellationToken As Threading.CancellationToken, Optional reason As String = "") As Task(Of Protocol.Admin.ServerStartupConfigSaveResponseDto)
            EnsureAuthenticated()
            Dim request = New Protocol.Admin.ServerStartupConfigSaveRequestDto With {
                .Content = content,
                .PreviousContentHashSha256 = If(previousHash, String.Empty),
                .Reason = If(reason, String.Empty)
            }
            Dim envelope = Await SendRequestWithTimeoutAsync(Of Protocol.Admin.ServerStartupConfigSaveRequestDto)(
                "Server.StartupConfig.Save",
                request,
                cancellationToken,
                5)
            If Not envelope.Success Then
                Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(envelope.Message), envelope.ErrorCode, envelope.Message))
            End If
            Return Protocol.JsonProtocolSerializer.DeserializeObject(Of Protocol.Admin.ServerStartupConfigSaveResponseDto)(envelope.PayloadJson)
        End Function

        ''' <summary>
        ''' Lists packages with an empty request and the same envelope handling as the other calls.
        ''' </summary>
        Public Async Function GetPackagesAsync(cancellationToken As Threading.CancellationToken) As Task(Of Protocol.Admin.PackageListResponseDto)
            EnsureAuthenticated()
            Dim envelope = Await SendRequestWithTimeoutAsync(Of Protocol.Admin.PackageListRequestDto)(
                "Package.List",
                New Protocol.Admin.PackageListRequestDto(),
                cancellationToken,
                5)
            If Not envelope.Success Then
                Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(envelope.Message), envelope.ErrorCode, envelope.Message))
            End If
            Return Protocol.JsonProtocolSerializer.DeserializeObject(Of Protocol.Admin.PackageListResponseDto)(envelope.PayloadJson)
        End Function

    End Class
End Namespace
