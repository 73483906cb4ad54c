Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Namespace Common

    ''' <summary>
    ''' SHA-256 certificate fingerprints as upper-case hex without separators, so a fingerprint
    ''' typed or copied with colons, dashes or spaces compares equal to the computed one.
    ''' </summary>
    Public NotInheritable Class CertificateFingerprint

        Private Sub New()
        End Sub

        Public Shared Function FromCertificate(certificate As X509Certificate2) As String
            If certificate Is Nothing Then Return String.Empty
            Return Convert.ToHexString(SHA256.HashData(certificate.RawData))
        End Function

        Public Shared Function Normalize(fingerprint As String) As String
            If String.IsNullOrWhiteSpace(fingerprint) Then Return String.Empty
            Return New String(fingerprint.Where(Function(c) Uri.IsHexDigit(c)).Select(Function(c) Char.ToUpperInvariant(c)).ToArray())
        End Function

        Public Shared Function EqualsFingerprint(left As String, right As String) As Boolean
            Dim a = Normalize(left)
            Dim b = Normalize(right)
            If a.Length = 0 OrElse b.Length = 0 Then Return False
            Return CryptographicOperations.FixedTimeEquals(Text.Encoding.ASCII.GetBytes(a), Text.Encoding.ASCII.GetBytes(b))
        End Function

    End Class

End Namespace
