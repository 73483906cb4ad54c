Imports System.Threading
Imports Alverix.Protocol.Admin

Namespace Services

    Partial Public Class StudioAdminConnection
        Implements IDisposable

        ''' <summary>
        ''' Revokes every trusted device of the signed-in account, so a stored trusted-device
        ''' token no longer skips the second factor; returns the two-factor status that follows.
        ''' </summary>
        Public Function RevokeCurrentTwoFactorTrustedDevicesAsync(cancellationToken As CancellationToken) As Task(Of AdminTwoFactorStatusResponseDto)
            EnsureAuthenticated()
            Return SendTypedRequestAsync(Of Object, AdminTwoFactorStatusResponseDto)("Admin.Auth.TwoFactor.Current.TrustedDevices.Revoke", Nothing, cancellationToken, 5)
        End Function

    End Class

End Namespace
