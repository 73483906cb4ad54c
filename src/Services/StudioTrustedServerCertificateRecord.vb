' Holds one trusted certificate entry, identified by ServerHost and ServerPort and serialized as
' JSON by StudioServerTrustStore.
Namespace Services

    ''' <summary>
    ''' Studio local Server certificate trust record.
    ''' </summary>
    Public Class StudioTrustedServerCertificateRecord

        Public Property ServerHost As String = String.Empty
        Public Property ServerPort As Integer
        Public Property CertificateFingerprint As String = String.Empty
        Public Property FirstTrustedUtc As DateTimeOffset
        ''' <summary>
        ''' Nullable, so entries read from JSON without this value load without error.
        ''' StudioServerTrustStore.Save always sets it equal to FirstTrustedUtc.
        ''' </summary>
        Public Property LastSeenUtc As DateTimeOffset?
        Public Property CertificateSubject As String = String.Empty
        Public Property CertificateIssuer As String = String.Empty

    End Class

End Namespace
