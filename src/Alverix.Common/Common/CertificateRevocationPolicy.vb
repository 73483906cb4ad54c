Imports System.Security.Cryptography.X509Certificates

Namespace Common

    ''' <summary>
    ''' Trust in admin and media endpoints comes from pinned fingerprints, not from a CA chain, so
    ''' the TLS handshake itself checks no revocation. A pinned certificate is then refused when it
    ''' is outside its validity period, or when it names a revocation list and a chain built
    ''' against that list reports it revoked.
    ''' </summary>
    Public NotInheritable Class CertificateRevocationPolicy

        Private Const CrlDistributionPointsOid As String = "2.5.29.31"

        Public Shared ReadOnly Property HandshakeRevocationMode As X509RevocationMode = X509RevocationMode.NoCheck

        Public Shared ReadOnly Property PinnedEphemeralCertificateRevocationMode As X509RevocationMode = X509RevocationMode.NoCheck

        Private Sub New()
        End Sub

        Public Shared Function ValidatePinnedServerCertificate(certificate As X509Certificate2, ByRef failureMessage As String) As Boolean
            failureMessage = String.Empty
            If certificate Is Nothing Then
                failureMessage = "The Server presented no certificate."
                Return False
            End If
            Dim now = DateTime.Now
            If now < certificate.NotBefore OrElse now > certificate.NotAfter Then
                failureMessage = $"The pinned Server certificate is outside its validity period ({certificate.NotBefore:u} to {certificate.NotAfter:u})."
                Return False
            End If
            If certificate.Extensions(CrlDistributionPointsOid) Is Nothing Then Return True

            Using chain As New X509Chain()
                chain.ChainPolicy.RevocationMode = X509RevocationMode.Online
                chain.ChainPolicy.RevocationFlag = X509RevocationFlag.EndCertificateOnly
                chain.ChainPolicy.VerificationFlags = X509VerificationFlags.AllowUnknownCertificateAuthority
                chain.Build(certificate)
                If chain.ChainStatus.Any(Function(s) s.Status = X509ChainStatusFlags.Revoked) Then
                    failureMessage = "The pinned Server certificate has been revoked."
                    Return False
                End If
            End Using
            Return True
        End Function

    End Class

End Namespace
