Imports System.Text.Json.Serialization

Namespace Services

    ''' <summary>
    ''' A two-factor trusted-device token remembered for one server, port, user and server
    ''' identity. Only the protected form of the token is stored.
    ''' </summary>
    Public Class StudioTrustedDeviceRecord

        Public Property ServerHost As String = String.Empty
        Public Property AdminPort As Integer
        Public Property Username As String = String.Empty
        Public Property ServerIdentityThumbprint As String = String.Empty
        Public Property TrustedDeviceId As String = String.Empty
        Public Property ProtectedToken As String = String.Empty
        Public Property CreatedUtc As DateTimeOffset
        Public Property ExpiresUtc As DateTimeOffset
        Public Property ClientLabel As String = String.Empty

        ''' <summary>
        ''' The decrypted token, filled by TryGet; never written to the store.
        ''' </summary>
        <JsonIgnore>
        Public Property Token As String = String.Empty

    End Class

End Namespace
