' Adds package catalog operations to the admin connection, each following the same round trip: run
' EnsureAuthenticated, send a named command with its request object through
' SendRequestWithTimeoutAsync, turn an unsuccessful reply into an InvalidOperationException, and
' otherwise deserialize the reply's PayloadJson into the command's typed response. Lookups and the
' metadata update build their request from plain arguments and pass a timeout argument of 5.
' Download, delete and rename take a caller-built request and pass UploadRequestTimeoutSeconds. No
' fields are declared here, so calls share only the class's request plumbing.
Imports System.Collections.Concurrent
Imports System.Net.Security
Imports System.Net.WebSockets
Imports System.Runtime.InteropServices
Imports System.Security.Authentication
Imports System.Text.Json
Imports System.Net.Http
Imports System.Text.Json.Serialization
Imports System.Threading

Imports Alverix.Protocol
Imports Alverix.Protocol.Admin

Namespace Services
    Partial Public Class StudioAdminConnection
        Implements IDisposable

        ''' <summary>
        ''' Fetches one package by product and version. The product string fills both Product and
        ''' PackageId, and a Nothing argument is sent as an empty string.
        ''' </summary>
        Public Async Function GetPackageAsync(product As String, version As String, cancellationToken As CancellationToken) As Task(Of PackageGetResponseDto)
            EnsureAuthenticated()
            Dim response = Await SendRequestWithTimeoutAsync(Of PackageGetRequestDto)(
                "Package.Get",
                New PackageGetRequestDto() With {
                    .Product = If(product, String.Empty),
                    .PackageId = If(product, String.Empty),
                    .Version = If(version, String.Empty)
                },
                cancellationToken,
                5
            )

            If Not response.Success Then
                ' The error text uses the server's Message unless it is null, empty or whitespace,
                ' then falls back to ErrorCode; for example Message "  " with ErrorCode "E1"
                ' throws with "E1".
                Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
            End If

            ' Reached only on success, so PayloadJson is read as the response type that matches
            ' the command sent.
            Return JsonProtocolSerializer.DeserializeObject(Of PackageGetResponseDto)(response.PayloadJson)
        End Function

        ''' <summary>
        ''' Lists a package version's contents under "Package.Content.List", with the same request
        ''' shape and Nothing-to-empty rules as GetPackageAsync.
        ''' </summary>
        Public Async Function GetPackageContentListAsync(product As String, version As String, cancellationToken As CancellationToken) As Task(Of PackageContentListResponseDto)
            EnsureAuthenticated()
            Dim response = Await SendRequestWithTimeoutAsync(Of PackageContentListRequestDto)(
                "Package.Content.List",
                New PackageContentListRequestDto() With {
                    .Product = If(product, String.Empty),
                    .PackageId = If(product, String.Empty),
                    .Version = If(version, String.Empty)
                },
                cancellationToken,
                5
            )

            If Not response.Success Then
                Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
            End If

            Return JsonProtocolSerializer.DeserializeObject(Of PackageContentListResponseDto)(response.PayloadJson)
        End Function

        ''' <summary>
        ''' The original product and version identify the package to change, and metadata carries
        ''' the new values unchanged, even when it is Nothing.
        ''' </summary>
        Public Async Function UpdatePackageMetadataAsync(originalProduct As String, originalVersion As String, metadata As PackageMetadataDto, cancellationToken As CancellationToken, Optional reason As String = "") As Task(Of PackageMetadataUpdateResponseDto)
            EnsureAuthenticated()
            ' The optional reason defaults to an empty string, and an explicit Nothing is also
            ' sent as empty.
            Dim response = Await SendRequestWithTimeoutAsync(Of PackageMetadataUpdateRequestDto)(
                "Package.Metadata.Update",
                New PackageMetadataUpdateRequestDto() With {
                    .OriginalProduct = If(originalProduct, String.Empty),
                    .OriginalPackageId = If(originalProduct, String.Empty),
                    .OriginalVersion = If(originalVersion, String.Empty),
                    .Metadata = metadata,
                    .Reason = If(reason, String.Empty)
                },
                cancellationToken,
                5
            )

            If Not response.Success Then
                Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
            End If

            Return JsonProtocolSerializer.DeserializeObject(Of PackageMetadataUpdateResponseDto)(response.PayloadJson)
        End Function

        ''' <summary>
        ''' Fetches one chunk of package data as described by the caller's request. A Nothing
        ''' request is replaced by a default-constructed DTO, so a request object is always sent.
        ''' </summary>
        Public Async Function DownloadPackageChunkAsync(request As PackageDownloadChunkRequestDto, cancellationToken As CancellationToken) As Task(Of PackageDownloadChunkResponseDto)
            EnsureAuthenticated()
            ' Passes UploadRequestTimeoutSeconds instead of the fixed 5 used by the lookups, as
            ' the delete and rename calls below also do.
            Dim response = Await SendRequestWithTimeoutAsync(Of PackageDownloadChunkRequestDto)(
                "Package.DownloadChunk",
                If(request, New PackageDownloadChunkRequestDto()),
                cancellationToken,
                UploadRequestTimeoutSeconds
            )

            If Not response.Success Then
                Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
            End If

            Return JsonProtocolSerializer.DeserializeObject(Of PackageDownloadChunkResponseDto)(response.PayloadJson)
        End Function

        ''' <summary>
        ''' Removes a single package version, sending a default DTO when given Nothing.
        ''' </summary>
        Public Async Function DeletePackageVersionAsync(request As PackageDeleteVersionRequestDto, cancellationToken As CancellationToken) As Task(Of PackageDeleteVersionResponseDto)
            EnsureAuthenticated()
            Dim response = Await SendRequestWithTimeoutAsync(Of PackageDeleteVersionRequestDto)(
                "Package.DeleteVersion",
                If(request, New PackageDeleteVersionRequestDto()),
                cancellationToken,
                UploadRequestTimeoutSeconds
            )

            If Not response.Success Then
                Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
            End If

            Return JsonProtocolSerializer.DeserializeObject(Of PackageDeleteVersionResponseDto)(response.PayloadJson)
        End Function

        ''' <summary>
        ''' Removes a whole product through "Package.DeleteProduct", with the same Nothing handling
        ''' and error rule as the version delete.
        ''' </summary>
        Public Async Function DeletePackageProductAsync(request As PackageDeleteProductRequestDto, cancellationToken As CancellationToken) As Task(Of PackageDeleteProductResponseDto)
            EnsureAuthenticated()
            Dim response = Await SendRequestWithTimeoutAsync(Of PackageDeleteProductRequestDto)(
                "Package.DeleteProduct",
                If(request, New PackageDeleteProductRequestDto()),
                cancellationToken,
                UploadRequestTimeoutSeconds
            )

            If Not response.Success Then
                Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
            End If

            Return JsonProtocolSerializer.DeserializeObject(Of PackageDeleteProductResponseDto)(response.PayloadJson)
        End Function

        ''' <summary>
        ''' Renames a product through "Package.Product.Rename" and returns the reply as
        ''' PackageRenameProductResponseDto.
        ''' </summary>
        Public Async Function RenamePackageProductAsync(request As PackageRenameProductRequestDto, cancellationToken As CancellationToken) As Task(Of PackageRenameProductResponseDto)
            EnsureAuthenticated()
            Dim response = Await SendRequestWithTimeoutAsync(Of PackageRenameProductRequestDto)(
                "Package.Product.Rename",
                If(request, New PackageRenameProductRequestDto()),
                cancellationToken,
                UploadRequestTimeoutSeconds
            )

            If Not response.Success Then
                Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
            End If

            Return JsonProtocolSerializer.DeserializeObject(Of PackageRenameProductResponseDto)(response.PayloadJson)
        End Function

    End Class
End Namespace
