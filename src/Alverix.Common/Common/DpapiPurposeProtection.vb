Imports System.IO
Imports Microsoft.AspNetCore.DataProtection

Namespace Common

    ''' <summary>
    ''' Protects bytes for the current user under a purpose string, so data written for one store
    ''' can't be read as another's. The keys live in the user's local application data (encrypted
    ''' at rest with DPAPI on Windows).
    ''' </summary>
    Public NotInheritable Class DpapiPurposeProtection

        Private Sub New()
        End Sub

        Public Shared Function ProtectForCurrentUser(data As Byte(), purpose As String) As Byte()
            Return CreateProtector(purpose).Protect(data)
        End Function

        ''' <summary>
        ''' Throws a CryptographicException for data that was not protected for this user and
        ''' purpose.
        ''' </summary>
        Public Shared Function UnprotectForCurrentUser(data As Byte(), purpose As String) As Byte()
            Return CreateProtector(purpose).Unprotect(data)
        End Function

        Private Shared Function CreateProtector(purpose As String) As IDataProtector
            Dim keyFolder = New DirectoryInfo(Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "Dorretix", "Alverix", "DataProtection-Keys"))
            ' A key folder of its own turns off the default encryption of the keys at rest, so on
            ' Windows DPAPI is asked for by name.
            Return DataProtectionProvider.Create(keyFolder,
                                                 Sub(builder)
                                                     If OperatingSystem.IsWindows() Then builder.ProtectKeysWithDpapi()
                                                 End Sub).CreateProtector(purpose)
        End Function

    End Class

End Namespace
