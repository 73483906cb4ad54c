' Wraps admin protocol messages for managing external-tool launchers and hardware support link
' rules as awaitable methods on the connection. Every method calls EnsureAuthenticated first, then
' builds a request DTO (an empty one for listing) and awaits SendTypedRequestAsync with a fixed
' message name and the same trailing argument 5. The generic type pair on each call sets the
' request and response types for that message. No state is shared or kept here, so the methods can
' be called in any order once the connection is authenticated.
Imports System.Threading
Imports Alverix.Protocol.Admin

Namespace Services

    Partial Public Class StudioAdminConnection

#Region "External Tool CRUD"

        ''' <summary>
        ''' Updates an existing external-tool launcher via the <c>ExternalTool.Update</c>
        ''' admin message.
        ''' </summary>
        Public Async Function UpdateExternalToolAsync(tool As ExternalToolDto, cancellationToken As CancellationToken, Optional reason As String = "") _
            As Task(Of ExternalToolMutationResponseDto)

            ' Called before any payload is built, so the request is only sent after this returns.
            EnsureAuthenticated()

            ' If(reason, String.Empty) turns a Nothing reason into "", so Reason never carries
            ' Nothing even when a caller passes Nothing explicitly instead of relying on the
            ' default.
            Dim payload As New ExternalToolMutationRequestDto With {
                .Tool = tool,
                .Reason = If(reason, String.Empty)
            }

            ' The message name string is what routes this payload; Update and Delete both return
            ' ExternalToolMutationResponseDto.
            Return Await SendTypedRequestAsync(Of ExternalToolMutationRequestDto, ExternalToolMutationResponseDto)(
                "ExternalTool.Update", payload, cancellationToken, 5)
        End Function

        ''' <summary>
        ''' Deletes an external-tool launcher by Id via the <c>ExternalTool.Delete</c>
        ''' admin message.
        ''' </summary>
        Public Async Function DeleteExternalToolAsync(toolId As Guid, cancellationToken As CancellationToken, Optional reason As String = "") _
            As Task(Of ExternalToolMutationResponseDto)

            EnsureAuthenticated()

            ' The delete payload carries only the Id and the normalised reason, not a full tool.
            Dim payload As New ExternalToolDeleteRequestDto With {
                .ToolId = toolId,
                .Reason = If(reason, String.Empty)
            }

            Return Await SendTypedRequestAsync(Of ExternalToolDeleteRequestDto, ExternalToolMutationResponseDto)(
                "ExternalTool.Delete", payload, cancellationToken, 5)
        End Function

        ''' <summary>
        ''' Upserts per-user visibility / favourite / sort-order for an
        ''' external-tool launcher via the <c>ExternalTool.Preference.Set</c>
        ''' admin message.
        ''' </summary>
        Public Async Function SetExternalToolPreferenceAsync(toolId As Guid, hidden As Boolean, favourite As Boolean,
                                                             sortOrder As Integer?,
                                                             cancellationToken As CancellationToken) _
            As Task(Of ExternalToolMutationResponseDto)

            EnsureAuthenticated()

            ' Hidden and Favourite are always sent as given; SortOrder is nullable and passed
            ' through unchanged, so Nothing stays no value. Unlike Update and Delete, this request
            ' has no Reason.
            Dim payload As New ExternalToolPreferenceSetRequestDto With {
                .ToolId = toolId,
                .Hidden = hidden,
                .Favourite = favourite,
                .SortOrder = sortOrder
            }

            Return Await SendTypedRequestAsync(Of ExternalToolPreferenceSetRequestDto, ExternalToolMutationResponseDto)(
                "ExternalTool.Preference.Set", payload, cancellationToken, 5)
        End Function

#End Region

#Region "Hardware Support Link CRUD"

        ''' <summary>
        ''' Listing takes no filter: a new, empty HardwareSupportLinkListRequestDto is sent each
        ''' time.
        ''' </summary>
        Public Async Function GetHardwareSupportLinksAsync(cancellationToken As CancellationToken) _
            As Task(Of HardwareSupportLinkListResponseDto)

            EnsureAuthenticated()

            Return Await SendTypedRequestAsync(Of HardwareSupportLinkListRequestDto, HardwareSupportLinkListResponseDto)(
                "HardwareSupportLink.List", New HardwareSupportLinkListRequestDto, cancellationToken, 5)
        End Function

        ''' <summary>
        ''' Create and Update build the same HardwareSupportLinkMutationRequestDto around the rule;
        ''' only the message name differs.
        ''' </summary>
        Public Async Function CreateHardwareSupportLinkAsync(rule As HardwareSupportLinkRuleDto, cancellationToken As CancellationToken) _
            As Task(Of HardwareSupportLinkMutationResponseDto)

            EnsureAuthenticated()

            Dim payload As New HardwareSupportLinkMutationRequestDto With {
                .Rule = rule
            }

            Return Await SendTypedRequestAsync(Of HardwareSupportLinkMutationRequestDto, HardwareSupportLinkMutationResponseDto)(
                "HardwareSupportLink.Create", payload, cancellationToken, 5)
        End Function

        ''' <summary>
        ''' Identical to Create except for the "HardwareSupportLink.Update" message name.
        ''' </summary>
        Public Async Function UpdateHardwareSupportLinkAsync(rule As HardwareSupportLinkRuleDto, cancellationToken As CancellationToken) _
            As Task(Of HardwareSupportLinkMutationResponseDto)

            EnsureAuthenticated()

            Dim payload As New HardwareSupportLinkMutationRequestDto With {
                .Rule = rule
            }

            Return Await SendTypedRequestAsync(Of HardwareSupportLinkMutationRequestDto, HardwareSupportLinkMutationResponseDto)(
                "HardwareSupportLink.Update", payload, cancellationToken, 5)
        End Function

        ''' <summary>
        ''' Rule deletion sends only the rule Id; unlike external-tool deletion it takes no reason.
        ''' </summary>
        Public Async Function DeleteHardwareSupportLinkAsync(ruleId As Guid, cancellationToken As CancellationToken) _
            As Task(Of HardwareSupportLinkMutationResponseDto)

            EnsureAuthenticated()

            Dim payload As New HardwareSupportLinkDeleteRequestDto With {
                .RuleId = ruleId
            }

            Return Await SendTypedRequestAsync(Of HardwareSupportLinkDeleteRequestDto, HardwareSupportLinkMutationResponseDto)(
                "HardwareSupportLink.Delete", payload, cancellationToken, 5)
        End Function

#End Region

    End Class

End Namespace
