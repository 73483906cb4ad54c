' Two groups of code live here. The first is part of a nested validator that handles the Server
' certificate the first time it is seen: it asks the user to trust it, saves the accepted
' fingerprint, checks revocation for a pinned certificate, and warns when the certificate has
' changed. Every dialog is sent to the WPF dispatcher thread. The validation methods report
' refusals through LastValidationFailureMessage. The second group is the device admin requests:
' each one checks authentication, normalizes its input into a request DTO and sends it under a
' named request kind through SendRequestWithTimeoutAsync. A failed envelope becomes an
' InvalidOperationException, and a successful one is deserialized from PayloadJson.
Imports System.Collections.Concurrent
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Threading
Imports Alverix.Common
Imports Alverix.Studio.Dialogs
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin

Namespace Services

    Public Partial Class StudioAdminConnection : Implements IDisposable

        Partial Private NotInheritable Class StudioServerCertificateValidator

            ''' <summary>
            ''' Host and port appear in every dialog and failure message, and together they form the
            ''' key under which the trust store saves a fingerprint.
            ''' </summary>
            Private ReadOnly _serverHost As String
            Private ReadOnly _serverPort As Integer
            ''' <summary>
            ''' Store that receives the fingerprint, subject and issuer once the user accepts a
            ''' certificate; its TrustFilePath is quoted when saving fails.
            ''' </summary>
            Private ReadOnly _trustStore As StudioServerTrustStore

            ''' <summary>
            ''' Trust-on-first-use path. It returns True only when the user accepts and the
            ''' fingerprint is saved. Every outcome sets LastValidationFailureMessage: a refusal
            ''' text on either failure, or empty on success.
            ''' </summary>
            Private Function TrustPresentedCertificate(certificate As X509Certificate2,
                                                      fingerprint As String,
                                                      sslPolicyErrors As SslPolicyErrors) As Boolean

                ' A declined prompt refuses the connection and writes nothing to the trust store.
                If Not PromptTrustFirstUse(certificate, fingerprint, sslPolicyErrors) Then
                    LastValidationFailureMessage =
                        $"Server certificate for {_serverHost}:{_serverPort} was not trusted. Connection cancelled."
                    Return False
                End If

                ' A save failure also returns False, so an accepted certificate is never reported
                ' as trusted unless it has been recorded. The exception message is added to the
                ' failure text.
                Try
                    _trustStore.Save(_serverHost,
                                     _serverPort,
                                     fingerprint,
                                     certificate.Subject,
                                     certificate.Issuer)
                Catch ex As Exception
                    LastValidationFailureMessage =
                        $"Could not save trusted Server certificate fingerprint for " &
                        $"{_serverHost}:{_serverPort} to '{_trustStore.TrustFilePath}'. {ex.Message}"
                    Return False
                End Try

                ' Cleared on success so the caller does not read a refusal left over from an
                ' earlier validation.
                LastValidationFailureMessage = String.Empty
                Return True

            End Function

            ''' <summary>
            ''' Revocation check for a certificate already matched against the stored fingerprint.
            ''' On failure, whatever text the policy leaves in failureMessage gets " Connection
            ''' refused." appended. No dialog is shown on this path.
            ''' </summary>
            Private Function ValidateRevocationForPinnedServerCertificate(certificate As X509Certificate2) As Boolean

                Dim failureMessage As String = String.Empty

                If CertificateRevocationPolicy.ValidatePinnedServerCertificate(certificate, failureMessage) Then
                    Return True
                End If

                LastValidationFailureMessage = $"{failureMessage} Connection refused."
                Return False

            End Function

            ''' <summary>
            ''' Builds the first-use prompt from the host, port, fingerprint, subject, issuer and
            ''' TLS policy status. It returns True only when the user presses the accept button. The
            ''' dialog runs through InvokeOnUiThread, so it appears on the dispatcher thread
            ''' whichever thread the validation runs on.
            ''' </summary>
            Private Function PromptTrustFirstUse(certificate As X509Certificate2,
                                                fingerprint As String,
                                                sslPolicyErrors As SslPolicyErrors) As Boolean

                Return InvokeOnUiThread(Of Boolean)(
                    Function() As Boolean
                        Dim message As String =
                            $"Alverix Studio has not trusted this Server endpoint before." &
                            $"{Environment.NewLine}{Environment.NewLine}" &
                            $"Server: {_serverHost}:{_serverPort}{Environment.NewLine}" &
                            $"Certificate SHA-256 fingerprint:{Environment.NewLine}{fingerprint}{Environment.NewLine}{Environment.NewLine}" &
                            $"Subject: {certificate.Subject}{Environment.NewLine}" &
                            $"Issuer: {certificate.Issuer}{Environment.NewLine}" &
                            $"TLS policy status: {sslPolicyErrors}{Environment.NewLine}{Environment.NewLine}" &
                            "Only trust this certificate if you expected to connect to this Alverix Server."

                        Return ShowDecisionDialog(
                            "Trust Alverix Server Certificate",
                            message,
                            acceptText:="Trust and Continue",
                            cancelText:="Cancel")
                    End Function)
            End Function

            ''' <summary>
            ''' Warning for a presented fingerprint that differs from the stored one, with both
            ''' fingerprints shown. It returns True only for the "Remove Stored Trust" button.
            ''' Cancelling or closing the dialog yields False.
            ''' </summary>
            Private Function ShowCertificateChangedWarning(expectedFingerprint As String,
                                                          presentedFingerprint As String) As Boolean

                Return InvokeOnUiThread(Of Boolean)(
                    Function() As Boolean
                        Dim message As String =
                            $"The Alverix Server certificate changed for {_serverHost}:{_serverPort}.{Environment.NewLine}{Environment.NewLine}" &
                            "This may be a legitimate Server certificate replacement or reinstall, or it may indicate interception." &
                            $"{Environment.NewLine}" &
                            "Alverix Studio will not connect or overwrite the stored trust record automatically." &
                            $"{Environment.NewLine}" &
                            "If this certificate change is expected, remove the stored trust record, then reconnect and verify the new certificate before trusting it." &
                            $"{Environment.NewLine}{Environment.NewLine}" &
                            $"Expected SHA-256 fingerprint:{Environment.NewLine}{expectedFingerprint}{Environment.NewLine}{Environment.NewLine}" &
                            $"Presented SHA-256 fingerprint:{Environment.NewLine}{presentedFingerprint}"

                        Return ShowWarningDecisionDialog(
                            "Alverix Server Certificate Changed",
                            message,
                            acceptText:="Remove Stored Trust",
                            cancelText:="Keep Refusing")
                    End Function)
            End Function

            ''' <summary>
            ''' When there is no WPF Application, or the caller is already on the dispatcher thread,
            ''' the delegate runs inline. Otherwise Dispatcher.Invoke blocks the calling thread
            ''' until the delegate finishes on the UI thread, then returns its value.
            ''' </summary>
            Private Shared Function InvokeOnUiThread(Of T)(action As Func(Of T)) As T
                Dim uiDispatcher As Dispatcher = Application.Current?.Dispatcher

                If uiDispatcher Is Nothing OrElse uiDispatcher.CheckAccess() Then
                    Return action.Invoke()
                End If

                Return uiDispatcher.Invoke(action)
            End Function

            ''' <summary>
            ''' Same thread rules as the generic overload, for delegates that return nothing.
            ''' </summary>
            Private Shared Sub InvokeOnUiThread(action As Action)
                Dim uiDispatcher As Dispatcher = Application.Current?.Dispatcher

                If uiDispatcher Is Nothing OrElse uiDispatcher.CheckAccess() Then
                    action.Invoke()
                    Return
                End If

                uiDispatcher.Invoke(action)
            End Sub

            ''' <summary>
            ''' Maps the dialog to a Boolean: only AlverixDialogResult.OK counts as acceptance, so
            ''' Cancel or any other result is False.
            ''' </summary>
            Private Shared Function ShowDecisionDialog(title As String,
                                                      message As String,
                                                      acceptText As String,
                                                      cancelText As String) As Boolean

                Return AlverixDialogService.ShowMessage(
                    GetDialogOwner(),
                    title,
                    message,
                    AlverixDialogIcon.Question,
                    AlverixDialogButtons.OKCancel,
                    acceptText,
                    cancelText) = AlverixDialogResult.OK

            End Function

            Private Shared Sub ShowMessageDialog(title As String, message As String)
                AlverixDialogService.ShowWarning(GetDialogOwner(), title, message)
            End Sub

            ''' <summary>
            ''' Same OK-only mapping as ShowDecisionDialog, but with the warning icon used for the
            ''' certificate-changed prompt.
            ''' </summary>
            Private Shared Function ShowWarningDecisionDialog(title As String,
                                                             message As String,
                                                             acceptText As String,
                                                             cancelText As String) As Boolean

                Return AlverixDialogService.ShowMessage(
                    GetDialogOwner(),
                    title,
                    message,
                    AlverixDialogIcon.Warning,
                    AlverixDialogButtons.OKCancel,
                    acceptText,
                    cancelText) = AlverixDialogResult.OK

            End Function

            ''' <summary>
            ''' The owner is the application's main window. It is Nothing when no Application exists
            ''' or no main window has been set.
            ''' </summary>
            Private Shared Function GetDialogOwner() As Window
                Dim currentApplication As Application = Application.Current
                Dim owner As Window = currentApplication?.MainWindow
                Return owner
            End Function

        End Class

        ''' <summary>
        ''' Sends the "Device.Message.Show" request. Device ids are filtered and de-duplicated.
        ''' Unlike ExecuteDeviceActionAsync, an empty list is not rejected here and is sent as it
        ''' is.
        ''' </summary>
        Public Async Function SendMessageToDevicesAsync(deviceIds As IEnumerable(Of Guid),
                                                       messageText As String,
                                                       icon As String,
                                                       title As String,
                                                       onTop As Boolean,
                                                       cancellationToken As CancellationToken) As Task(Of DeviceActionResponseDto)

            ' Authentication is checked before anything is built, so an unauthenticated call fails
            ' without touching the network.
            EnsureAuthenticated()

            ' Normalization example: ids {A, Guid.Empty, A, B} become {A, B}. A null sequence
            ' becomes an empty list, and null text, icon or title become empty strings.
            Dim request As New DeviceActionRequestDto() With {
                .DeviceIds = If(deviceIds, Enumerable.Empty(Of Guid)()).
                    Where(Function(id) id <> Guid.Empty).
                    Distinct().
                    ToList(),
                .MessageText = If(messageText, String.Empty),
                .MessageIcon = If(icon, String.Empty),
                .MessageTitle = If(title, String.Empty),
                .MessageOnTop = onTop
            }

            ' The final 5 is passed in the timeout position of SendRequestWithTimeoutAsync.
            ' ConfigureAwait(False) lets the rest of the method run off the caller's context.
            Dim response As AdminResponseEnvelope =
                Await SendRequestWithTimeoutAsync(Of DeviceActionRequestDto)(
                    "Device.Message.Show",
                    request,
                    cancellationToken,
                    5).ConfigureAwait(False)

            ' The server's Message is preferred for the exception text. When it is null or
            ' whitespace, ErrorCode is used instead.
            If Not response.Success Then
                Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
            End If

            Return JsonProtocolSerializer.DeserializeObject(Of DeviceActionResponseDto)(response.PayloadJson)

        End Function

        ''' <summary>
        ''' Shared path for device actions named by kind. The timeout defaults to 5 and
        ''' inventoryType to Unknown, and both are forwarded unchanged along with force and reason.
        ''' </summary>
        Private Async Function ExecuteDeviceActionAsync(kind As String,
                                                       deviceIds As IEnumerable(Of Guid),
                                                       force As Boolean,
                                                       cancellationToken As CancellationToken,
                                                       Optional reason As String = "",
                                                       Optional timeoutSeconds As Integer = 5,
                                                       Optional inventoryType As InventoryType = InventoryType.Unknown) As Task(Of DeviceActionResponseDto)

            EnsureAuthenticated()

            ' Same filtering as SendMessageToDevicesAsync: Guid.Empty entries are dropped and
            ' duplicates collapse to one.
            Dim normalizedIds As List(Of Guid) = If(deviceIds, Enumerable.Empty(Of Guid)()).
                Where(Function(deviceId) deviceId <> Guid.Empty).
                Distinct().
                ToList()

            ' An input made only of Guid.Empty values, or an empty or null sequence, reaches zero
            ' here. It raises ArgumentException before any request is sent.
            If normalizedIds.Count = 0 Then
                Throw New ArgumentException("At least one DeviceId is required.", NameOf(deviceIds))
            End If

            Dim request As New DeviceActionRequestDto() With {
                .DeviceIds = normalizedIds,
                .Force = force,
                .Reason = If(reason, String.Empty),
                .InventoryType = inventoryType
            }

            ' The request kind comes from the caller, so one method serves every action that
            ' shares DeviceActionRequestDto.
            Dim response As AdminResponseEnvelope =
                Await SendRequestWithTimeoutAsync(Of DeviceActionRequestDto)(
                    kind,
                    request,
                    cancellationToken,
                    timeoutSeconds).ConfigureAwait(False)

            If Not response.Success Then
                Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
            End If

            Return JsonProtocolSerializer.DeserializeObject(Of DeviceActionResponseDto)(response.PayloadJson)

        End Function

        ''' <summary>
        ''' Fetches one device. Its authentication precondition is spelled out inline: the
        ''' authenticated flag must be set, and both _client and _stream must exist.
        ''' </summary>
        Public Async Function GetDeviceAsync(deviceId As Guid,
                                            cancellationToken As CancellationToken) As Task(Of DeviceGetResponseDto)

            If Not _isAuthenticated OrElse _client Is Nothing OrElse _stream Is Nothing Then
                Throw New InvalidOperationException("The admin connection is not authenticated.")
            End If

            ' Guid.Empty is rejected before a request is built, so no "Device.Get" call is made
            ' for a missing id.
            If deviceId = Guid.Empty Then
                Throw New ArgumentException("DeviceId is required.", NameOf(deviceId))
            End If

            Dim request As New DeviceGetRequestDto() With {.DeviceId = deviceId}
            Dim response As AdminResponseEnvelope =
                Await SendRequestWithTimeoutAsync(Of DeviceGetRequestDto)(
                    "Device.Get",
                    request,
                    cancellationToken,
                    5).ConfigureAwait(False)

            If Not response.Success Then
                Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
            End If

            ' The payload is deserialized only after Success is confirmed, so a failure envelope
            ' never reaches the deserializer.
            Return JsonProtocolSerializer.DeserializeObject(Of DeviceGetResponseDto)(response.PayloadJson)

        End Function

        ''' <summary>
        ''' Updates one device's RDP port override. The nullable value, including Nothing, is passed
        ''' through without any range check in this method.
        ''' </summary>
        Public Async Function UpdateDeviceRdpPortOverrideAsync(deviceId As Guid,
                                                               rdpPortOverride As Integer?,
                                                               cancellationToken As CancellationToken,
                                                               Optional reason As String = "") As Task(Of DeviceRdpPortOverrideUpdateResponseDto)

            EnsureAuthenticated()

            ' An empty id raises ArgumentException after the authentication check, so an
            ' unauthenticated call fails first even when the id is empty.
            If deviceId = Guid.Empty Then
                Throw New ArgumentException("DeviceId is required.", NameOf(deviceId))
            End If

            ' A null reason becomes an empty string, so the DTO's Reason is never Nothing.
            Dim request As New DeviceRdpPortOverrideUpdateRequestDto() With {
                .DeviceId = deviceId,
                .RdpPortOverride = rdpPortOverride,
                .Reason = If(reason, String.Empty)
            }

            Dim response As AdminResponseEnvelope =
                Await SendRequestWithTimeoutAsync(Of DeviceRdpPortOverrideUpdateRequestDto)(
                    "Device.RdpPortOverride.Update",
                    request,
                    cancellationToken,
                    5).ConfigureAwait(False)

            ' Failure handling is the same as in the other device requests: Message first,
            ' ErrorCode as the fallback, raised as InvalidOperationException.
            If Not response.Success Then
                Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
            End If

            Return JsonProtocolSerializer.DeserializeObject(Of DeviceRdpPortOverrideUpdateResponseDto)(response.PayloadJson)

        End Function

    End Class

End Namespace
