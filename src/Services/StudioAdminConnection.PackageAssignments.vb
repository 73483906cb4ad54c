' Admin client calls for package approval, package assignments, per-device desired state and
' reconciliation previews, each sent as a named command over the shared connection. Every method
' follows the same path. EnsureAuthenticated runs before anything is sent,
' SendRequestWithTimeoutAsync carries a command name and a request DTO, and a successful
' response's PayloadJson is deserialized into the matching response DTO. A failed response becomes
' an InvalidOperationException whose text is the server message, or the error code when the
' message is empty or whitespace.
Imports System.Buffers.Binary
Imports System.IO
Imports System.Net.Security
Imports System.Net.Security.SslPolicyErrors
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Security.Authentication
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin
Imports Alverix.Protocol.Security

Namespace Services
Partial Public Class StudioAdminConnection
    Implements IDisposable

    ''' <summary>
    ''' Sends Package.ApprovalState.Set and is the only call here that uses
    ''' UploadRequestTimeoutSeconds instead of the fixed 5, so changing that constant also changes
    ''' how long an approval change may wait.
    ''' </summary>
    Public Async Function SetPackageApprovalStateAsync(
        request As Protocol.Admin.PackageApprovalStateSetRequestDto,
        cancellationToken As CancellationToken
    ) As Task(Of Protocol.Admin.PackageApprovalStateSetResponseDto)

        EnsureAuthenticated()

        ' A null request is replaced by a default DTO, so a body is always sent and the server
        ' decides how to treat missing fields.
        Dim response = Await SendRequestWithTimeoutAsync(
            "Package.ApprovalState.Set",
            If(request, New Protocol.Admin.PackageApprovalStateSetRequestDto()),
            cancellationToken,
            UploadRequestTimeoutSeconds
        )

        If Not response.Success Then
            ' Example: Success False with Message "  " and ErrorCode "X" throws with text X, while
            ' a non-blank Message is used in place of the code.
            Throw New InvalidOperationException(
                If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
        End If

        Return JsonProtocolSerializer.DeserializeObject(Of Protocol.Admin.PackageApprovalStateSetResponseDto)(response.PayloadJson)

    End Function

    ''' <summary>
    ''' Lists package assignments via Package.Assignment.List with timeout argument 5, and a server
    ''' failure surfaces as an exception rather than an empty result.
    ''' </summary>
    Public Async Function GetPackageAssignmentsAsync(
        request As Protocol.Admin.PackageAssignmentListRequestDto,
        cancellationToken As CancellationToken
    ) As Task(Of Protocol.Admin.PackageAssignmentListResponseDto)

        EnsureAuthenticated()

        Dim response = Await SendRequestWithTimeoutAsync(
            "Package.Assignment.List",
            If(request, New Protocol.Admin.PackageAssignmentListRequestDto()),
            cancellationToken,
            5
        )

        If Not response.Success Then
            Throw New InvalidOperationException(
                If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
        End If

        Return JsonProtocolSerializer.DeserializeObject(Of Protocol.Admin.PackageAssignmentListResponseDto)(response.PayloadJson)

    End Function

    ''' <summary>
    ''' Create and Update share the same request and response DTO types and differ only in the
    ''' command name sent, so the server, not this client, tells them apart.
    ''' </summary>
    Public Async Function CreatePackageAssignmentAsync(
        request As Protocol.Admin.PackageAssignmentMutationRequestDto,
        cancellationToken As CancellationToken
    ) As Task(Of Protocol.Admin.PackageAssignmentMutationResponseDto)

        EnsureAuthenticated()

        Dim response = Await SendRequestWithTimeoutAsync(
            "Package.Assignment.Create",
            If(request, New Protocol.Admin.PackageAssignmentMutationRequestDto()),
            cancellationToken,
            5
        )

        If Not response.Success Then
            Throw New InvalidOperationException(
                If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
        End If

        Return JsonProtocolSerializer.DeserializeObject(Of Protocol.Admin.PackageAssignmentMutationResponseDto)(response.PayloadJson)

    End Function

    ''' <summary>
    ''' Same body as CreatePackageAssignmentAsync but sends Package.Assignment.Update, and a null
    ''' request still goes out as a default DTO instead of failing locally.
    ''' </summary>
    Public Async Function UpdatePackageAssignmentAsync(
        request As Protocol.Admin.PackageAssignmentMutationRequestDto,
        cancellationToken As CancellationToken
    ) As Task(Of Protocol.Admin.PackageAssignmentMutationResponseDto)

        EnsureAuthenticated()

        Dim response = Await SendRequestWithTimeoutAsync(
            "Package.Assignment.Update",
            If(request, New Protocol.Admin.PackageAssignmentMutationRequestDto()),
            cancellationToken,
            5
        )

        If Not response.Success Then
            Throw New InvalidOperationException(
                If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
        End If

        Return JsonProtocolSerializer.DeserializeObject(Of Protocol.Admin.PackageAssignmentMutationResponseDto)(response.PayloadJson)

    End Function

    ''' <summary>
    ''' Sends Package.Assignment.Delete, and a DTO is returned only after Success is checked, so a
    ''' returned value means the server reported success.
    ''' </summary>
    Public Async Function DeletePackageAssignmentAsync(
        request As Protocol.Admin.PackageAssignmentDeleteRequestDto,
        cancellationToken As CancellationToken
    ) As Task(Of Protocol.Admin.PackageAssignmentDeleteResponseDto)

        EnsureAuthenticated()

        Dim response = Await SendRequestWithTimeoutAsync(
            "Package.Assignment.Delete",
            If(request, New Protocol.Admin.PackageAssignmentDeleteRequestDto()),
            cancellationToken,
            5
        )

        If Not response.Success Then
            Throw New InvalidOperationException(
                If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
        End If

        Return JsonProtocolSerializer.DeserializeObject(Of Protocol.Admin.PackageAssignmentDeleteResponseDto)(response.PayloadJson)

    End Function

    ''' <summary>
    ''' Takes a bare device id and builds the request itself, so there is no null fallback and
    ''' Guid.Empty is sent as given.
    ''' </summary>
    Public Async Function GetPackageDesiredStateAsync(
        deviceId As Guid,
        cancellationToken As CancellationToken
    ) As Task(Of Protocol.Admin.PackageDesiredStateGetResponseDto)

        EnsureAuthenticated()

        Dim response = Await SendRequestWithTimeoutAsync(
            "Package.DesiredState.Get",
            New Protocol.Admin.PackageDesiredStateGetRequestDto() With {
                .DeviceId = deviceId
            },
            cancellationToken,
            5
        )

        If Not response.Success Then
            Throw New InvalidOperationException(
                If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
        End If

        Return JsonProtocolSerializer.DeserializeObject(Of Protocol.Admin.PackageDesiredStateGetResponseDto)(response.PayloadJson)

    End Function

    ''' <summary>
    ''' Sends Package.Reconciliation.Preview with timeout argument 5 and returns the server's
    ''' preview DTO, and nothing in this method applies the changes it describes.
    ''' </summary>
    Public Async Function PreviewPackageReconciliationAsync(
        request As Protocol.Admin.PackageReconciliationRequestDto,
        cancellationToken As CancellationToken
    ) As Task(Of Protocol.Admin.PackageReconciliationResponseDto)

        EnsureAuthenticated()

        Dim response = Await SendRequestWithTimeoutAsync(
            "Package.Reconciliation.Preview",
            If(request, New Protocol.Admin.PackageReconciliationRequestDto()),
            cancellationToken,
            5
        )

        If Not response.Success Then
            Throw New InvalidOperationException(
                If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
        End If

        Return JsonProtocolSerializer.DeserializeObject(Of Protocol.Admin.PackageReconciliationResponseDto)(response.PayloadJson)

    End Function

End Class
End Namespace
