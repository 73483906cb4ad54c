Namespace Services

    ''' <summary>
    ''' A request the Server answered without success, keeping its error code so callers can tell
    ''' a missing permission from other refusals.
    ''' </summary>
    Public Class StudioAdminRequestException
        Inherits Exception

        Public Sub New(errorCode As String, message As String)
            MyBase.New(If(String.IsNullOrWhiteSpace(message), If(String.IsNullOrWhiteSpace(errorCode), "The Server refused the request.", errorCode), message))
            Me.ErrorCode = If(errorCode, String.Empty)
        End Sub

        Public ReadOnly Property ErrorCode As String

        Public ReadOnly Property IsAuthorizationDenied As Boolean
            Get
                Return String.Equals(ErrorCode, "AccessDenied", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

    End Class

End Namespace
