' Turns an admin monitor alert DTO into a flat row for display. It copies identifiers and the
' acknowledged flag, replaces null text with empty strings, and precomputes a local-time creation
' string.
Imports ProtocolMonitorAlertDto = Alverix.Protocol.Admin.MonitorAlertDto

Namespace Models
    Public NotInheritable Class MonitorAlertRow
        Public Property AlertId As Guid
        Public Property MonitorId As Guid
        Public Property CreatedUtc As DateTimeOffset
        Public Property CreatedDisplay As String = String.Empty
        Public Property Severity As String = String.Empty
        Public Property MonitorName As String = String.Empty
        Public Property Title As String = String.Empty
        Public Property Message As String = String.Empty
        Public Property IsAcknowledged As Boolean

        ''' <summary>
        ''' Returns Nothing for a null DTO, so callers must not add the result blindly. The "g"
        ''' pattern follows the current culture's short date and time, so CreatedDisplay differs
        ''' between machines.
        ''' </summary>
        Public Shared Function FromDto(dto As ProtocolMonitorAlertDto) As MonitorAlertRow
            If dto Is Nothing Then
                Return Nothing
            End If

            Return New MonitorAlertRow With {
                .AlertId = dto.AlertId,
                .MonitorId = dto.MonitorId,
                .CreatedUtc = dto.CreatedUtc,
                .CreatedDisplay = dto.CreatedUtc.ToLocalTime().ToString("g"),
                .Severity = If(dto.Severity, String.Empty),
                .MonitorName = If(dto.MonitorName, String.Empty),
                .Title = If(dto.Title, String.Empty),
                .Message = If(dto.Message, String.Empty),
                .IsAcknowledged = dto.IsAcknowledged
            }
        End Function
    End Class
End Namespace
