' Decides whether an admin command needs an audit reason and, if it does, collects one from the
' user through a modal dialog. EnsureReasonAsync first asks GetRequirementAsync, which fetches the
' server settings metadata and reads its audit reason policy. Only then does it show
' ReasonRequiredDialog with the policy's minimum length. Callers get one of three results: not
' required (empty reason), cancelled, or the entered reason. They must check Cancelled before
' running the command.
Imports System.Threading
Imports System.Threading.Tasks

Namespace Services

    ''' <summary>
    ''' Studio-local presenter service for the shared Admin reason policy.
    ''' </summary>
    Friend NotInheritable Class StudioReasonPromptService

#Region "Constructor"

        Private Sub New()
        End Sub

#End Region

#Region "Methods"

        Public Shared Async Function EnsureReasonAsync(owner As System.Windows.Window,
                                                       connection As StudioAdminConnection,
                                                       commandName As String,
                                                       displayAction As String,
                                                       targetName As String,
                                                       cancellationToken As CancellationToken) As Task(Of StudioReasonPromptResult)
            ' With no authenticated connection or a blank command name, there is no policy to
            ' consult, so the call returns at once without contacting the server.
            If connection Is Nothing OrElse Not connection.IsAuthenticated OrElse String.IsNullOrWhiteSpace(commandName) Then
                Return NotRequired()
            End If

            ' Passing True means only commands listed in the policy's RequiredActions trigger the
            ' prompt.
            Dim requirement = Await GetRequirementAsync(connection, commandName, cancellationToken, True)
            If Not requirement.IsRequired Then
                Return NotRequired()
            End If

            ' The minimum length comes from GetRequirementAsync and is never below 1. Setting
            ' Owner keeps the modal dialog tied to the calling window.
            Dim dialog As New Shell.ReasonRequiredDialog(displayAction, targetName, requirement.MinimumLength) With {
            .Owner = owner
        }

            ' ShowDialog returns a nullable Boolean, and both False and Nothing count as
            ' cancellation.
            If Not dialog.ShowDialog().GetValueOrDefault(False) Then
                Return New StudioReasonPromptResult() With {
                .Cancelled = True
            }
            End If

            Return New StudioReasonPromptResult() With {
            .Cancelled = False,
            .Reason = dialog.Reason
        }
        End Function

        ''' <summary>
        ''' Returns IsRequired True only when every gate passes: authenticated connection, metadata
        ''' fetched, policy present and enabled, and (when requireKnownAction is set) the command is
        ''' listed.
        ''' </summary>
        Public Shared Async Function GetRequirementAsync(connection As StudioAdminConnection,
                                                          commandName As String,
                                                          cancellationToken As CancellationToken,
                                                          Optional requireKnownAction As Boolean = True) As Task(Of StudioReasonRequirement)
            Dim normalizedCommandName = commandName
            If connection Is Nothing OrElse Not connection.IsAuthenticated Then
                Return NotRequiredRequirement()
            End If

            Dim response As Alverix.Protocol.Admin.ServerSettingsMetadataResponseDto = Nothing
            ' Cancellation is rethrown to the caller. Any other failure while fetching metadata
            ' yields a not-required result, so the action proceeds without a prompt.
            Try
                response = Await connection.GetServerSettingsMetadataAsync(cancellationToken)
            Catch canceledException As System.OperationCanceledException
                Throw
            Catch metadataException As Exception
                Return NotRequiredRequirement()
            End Try

            Dim policy = response?.AuditReasonPolicy
            If policy Is Nothing OrElse Not policy.RequireReasonForSensitiveActions Then
                Return NotRequiredRequirement()
            End If

            If requireKnownAction Then
                ' A null RequiredActions list counts as empty. Names match case-insensitively, so
                ' "resetuser" matches "ResetUser".
                Dim isKnownAction = If(policy.RequiredActions, New List(Of Alverix.Protocol.Admin.AuditReasonRequiredActionDto)()).Any(Function(item) String.Equals(item.CommandName, normalizedCommandName, StringComparison.OrdinalIgnoreCase))
                If Not isKnownAction Then
                    Return NotRequiredRequirement()
                End If
            End If

            Return New StudioReasonRequirement() With {
            .IsRequired = True,
            .MinimumLength = Math.Max(1, policy.MinimumReasonLength)
        }
        End Function

        ''' <summary>
        ''' Used when no reason is needed. Cancelled False with an empty Reason lets callers proceed
        ''' exactly as after a successful prompt.
        ''' </summary>
        Private Shared Function NotRequired() As StudioReasonPromptResult
            Return New StudioReasonPromptResult() With {
            .Cancelled = False,
            .Reason = String.Empty
        }
        End Function

        Private Shared Function NotRequiredRequirement() As StudioReasonRequirement
            Return New StudioReasonRequirement() With {
            .IsRequired = False,
            .MinimumLength = 1
        }
        End Function

#End Region

    End Class

End Namespace
