Imports System.Threading
Imports Alverix.Protocol.Admin

Namespace Services

    ''' <summary>
    ''' Administration calls the settings pages make that had no method yet: the external-tool
    ''' list and create, and licence removal. A refusal from the Server throws
    ''' StudioAdminRequestException with the Server's error code and message.
    ''' </summary>
    Partial Public Class StudioAdminConnection

#Region "External tools"

        ''' <summary>
        ''' The tools the signed-in user may see: the global ones and the user's own, each with the
        ''' user's hidden, favourite and sort-order preferences.
        ''' </summary>
        Public Async Function GetExternalToolsAsync(cancellationToken As CancellationToken) As Task(Of ExternalToolListResponseDto)
            EnsureAuthenticated()
            Return Await SendTypedRequestAsync(Of Object, ExternalToolListResponseDto)(
                "ExternalTool.List", Nothing, cancellationToken, 5)
        End Function

        ''' <summary>
        ''' Creates a tool from the editor's draft; the Server assigns its id and owner. The reason
        ''' is sent as on update, Nothing as an empty string.
        ''' </summary>
        Public Async Function CreateExternalToolAsync(tool As ExternalToolDto, cancellationToken As CancellationToken, Optional reason As String = "") _
            As Task(Of ExternalToolMutationResponseDto)

            EnsureAuthenticated()
            Dim payload As New ExternalToolMutationRequestDto With {
                .Tool = tool,
                .Reason = If(reason, String.Empty)
            }
            Return Await SendTypedRequestAsync(Of ExternalToolMutationRequestDto, ExternalToolMutationResponseDto)(
                "ExternalTool.Create", payload, cancellationToken, 5)
        End Function

#End Region

#Region "Licences"

        ''' <summary>
        ''' Asks the Server to remove an installed licence. The reply says whether it did and
        ''' carries the licence summary that is in force afterwards.
        ''' </summary>
        Public Async Function RemoveLicenceAsync(licenceId As String, cancellationToken As CancellationToken) As Task(Of LicenceMutationResponseDto)
            EnsureAuthenticated()
            Return Await SendTypedRequestAsync(Of LicenceRemoveRequestDto, LicenceMutationResponseDto)(
                "Licence.Remove", New LicenceRemoveRequestDto With {.LicenceId = If(licenceId, String.Empty)}, cancellationToken, 5)
        End Function

#End Region

    End Class

End Namespace
