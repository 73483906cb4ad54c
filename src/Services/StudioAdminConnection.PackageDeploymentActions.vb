' Sends package-management admin commands over the authenticated protocol connection and returns
' each reply as a typed response. Every method follows the same path: EnsureAuthenticated runs
' first, then SendRequestWithTimeoutAsync sends a named command with a timeout, a failed envelope
' becomes an InvalidOperationException, and a successful envelope's PayloadJson is deserialized
' into the matching response DTO. Commands that apply, retry, install or uninstall pass
' UploadRequestTimeoutSeconds as the timeout, while reset and the two list queries pass a literal
' 5.
Option Strict On
Option Explicit On

Imports System.Threading
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin

Namespace Services
Partial Public Class StudioAdminConnection

#Region "Package Reconciliation"

    ''' <summary>
    ''' Applies a package reconciliation through the "Package.Reconciliation.Apply" command and
    ''' returns the deserialized result.
    ''' </summary>
    Public Async Function ApplyPackageReconciliationAsync(request As PackageReconciliationRequestDto, cancellationToken As CancellationToken) As Task(Of PackageReconciliationResponseDto)
        EnsureAuthenticated()
        ' A null request is replaced by a default DTO, so the command is still sent rather than
        ' failing locally.
        Dim envelope = Await SendRequestWithTimeoutAsync(Of PackageReconciliationRequestDto)("Package.Reconciliation.Apply", If(request, New PackageReconciliationRequestDto()), cancellationToken, UploadRequestTimeoutSeconds)
        If Not envelope.Success Then
            ' The server's Message is preferred as the exception text and ErrorCode is the
            ' fallback. For example, a blank Message with ErrorCode "X" throws with text "X".
            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(envelope.Message), envelope.ErrorCode, envelope.Message))
        End If
        ' Only reached on success, so PayloadJson is expected to hold a
        ' PackageReconciliationResponseDto.
        Return JsonProtocolSerializer.DeserializeObject(Of PackageReconciliationResponseDto)(envelope.PayloadJson)
    End Function

#End Region

#Region "Package Failure Actions"

    ''' <summary>
    ''' Asks the server to retry a package failure at once, with the same longer timeout as the
    ''' reconciliation command.
    ''' </summary>
    Public Async Function RetryPackageFailureNowAsync(request As PackageFailureActionRequestDto, cancellationToken As CancellationToken) As Task(Of PackageFailureActionResponseDto)
        EnsureAuthenticated()
        Dim envelope = Await SendRequestWithTimeoutAsync(Of PackageFailureActionRequestDto)("Package.Failure.RetryNow", If(request, New PackageFailureActionRequestDto()), cancellationToken, UploadRequestTimeoutSeconds)
        If Not envelope.Success Then
            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(envelope.Message), envelope.ErrorCode, envelope.Message))
        End If
        Return JsonProtocolSerializer.DeserializeObject(Of PackageFailureActionResponseDto)(envelope.PayloadJson)
    End Function

    ''' <summary>
    ''' Reset shares its request and response types with RetryPackageFailureNowAsync. Only the
    ''' command name and the timeout differ.
    ''' </summary>
    Public Async Function ResetPackageFailureStateAsync(request As PackageFailureActionRequestDto, cancellationToken As CancellationToken) As Task(Of PackageFailureActionResponseDto)
        EnsureAuthenticated()
        ' Passes the literal 5 as the timeout instead of UploadRequestTimeoutSeconds.
        Dim envelope = Await SendRequestWithTimeoutAsync(Of PackageFailureActionRequestDto)("Package.Failure.Reset", If(request, New PackageFailureActionRequestDto()), cancellationToken, 5)
        If Not envelope.Success Then
            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(envelope.Message), envelope.ErrorCode, envelope.Message))
        End If
        Return JsonProtocolSerializer.DeserializeObject(Of PackageFailureActionResponseDto)(envelope.PayloadJson)
    End Function

#End Region

#Region "Device Package Operations"

    ''' <summary>
    ''' Lists the packages for one device. The caller gives only the device id, and this method
    ''' builds the request DTO.
    ''' </summary>
    Public Async Function GetDevicePackagesAsync(deviceId As Guid, cancellationToken As CancellationToken) As Task(Of DevicePackageListResponseDto)
        EnsureAuthenticated()
        ' The deviceId is copied as given, so Guid.Empty is sent unchanged with no local check.
        Dim request As New DevicePackageListRequestDto() With {.DeviceId = deviceId}
        Dim envelope = Await SendRequestWithTimeoutAsync(Of DevicePackageListRequestDto)("Device.Package.List", request, cancellationToken, 5)
        If Not envelope.Success Then
            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(envelope.Message), envelope.ErrorCode, envelope.Message))
        End If
        Return JsonProtocolSerializer.DeserializeObject(Of DevicePackageListResponseDto)(envelope.PayloadJson)
    End Function

    ''' <summary>
    ''' Install and uninstall take the same DevicePackageActionRequestDto. Only the command name
    ''' decides which operation the server performs.
    ''' </summary>
    Public Async Function InstallDevicePackageAsync(request As DevicePackageActionRequestDto, cancellationToken As CancellationToken) As Task(Of DevicePackageActionResponseDto)
        EnsureAuthenticated()
        ' A null request becomes an empty DTO, so the server, not this method, rejects any missing
        ' fields.
        Dim envelope = Await SendRequestWithTimeoutAsync(Of DevicePackageActionRequestDto)("Device.Package.Install", If(request, New DevicePackageActionRequestDto()), cancellationToken, UploadRequestTimeoutSeconds)
        If Not envelope.Success Then
            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(envelope.Message), envelope.ErrorCode, envelope.Message))
        End If
        Return JsonProtocolSerializer.DeserializeObject(Of DevicePackageActionResponseDto)(envelope.PayloadJson)
    End Function

    ''' <summary>
    ''' Mirrors InstallDevicePackageAsync with the same timeout and error handling, using the
    ''' "Device.Package.Uninstall" command.
    ''' </summary>
    Public Async Function UninstallDevicePackageAsync(request As DevicePackageActionRequestDto, cancellationToken As CancellationToken) As Task(Of DevicePackageActionResponseDto)
        EnsureAuthenticated()
        Dim envelope = Await SendRequestWithTimeoutAsync(Of DevicePackageActionRequestDto)("Device.Package.Uninstall", If(request, New DevicePackageActionRequestDto()), cancellationToken, UploadRequestTimeoutSeconds)
        If Not envelope.Success Then
            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(envelope.Message), envelope.ErrorCode, envelope.Message))
        End If
        Return JsonProtocolSerializer.DeserializeObject(Of DevicePackageActionResponseDto)(envelope.PayloadJson)
    End Function

#End Region

#Region "Group Package Operations"

    ''' <summary>
    ''' Lists the packages for a group, built the same way as GetDevicePackagesAsync but keyed by
    ''' groupId.
    ''' </summary>
    Public Async Function GetGroupPackagesAsync(groupId As Guid, cancellationToken As CancellationToken) As Task(Of GroupPackageListResponseDto)
        EnsureAuthenticated()
        Dim request As New GroupPackageListRequestDto() With {.GroupId = groupId}
        ' Uses the literal 5 timeout like the device list query. A failed envelope throws before
        ' any deserialization.
        Dim envelope = Await SendRequestWithTimeoutAsync(Of GroupPackageListRequestDto)("Group.Package.List", request, cancellationToken, 5)
        If Not envelope.Success Then
            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(envelope.Message), envelope.ErrorCode, envelope.Message))
        End If
        Return JsonProtocolSerializer.DeserializeObject(Of GroupPackageListResponseDto)(envelope.PayloadJson)
    End Function

#End Region

End Class
End Namespace
