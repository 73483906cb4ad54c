' Stores, reads and deletes a password in the Windows Credential Manager as a generic credential,
' calling advapi32 through P/Invoke. BuildAdminCredentialTarget produces the target string that
' keys an entry, and that same string must be passed to SavePassword, TryReadPassword and
' DeletePassword to reach the entry. Passwords are held as UTF-16 bytes: SavePassword records the
' byte count and TryReadPassword halves it to get the character count. On non-Windows systems,
' reads and deletes quietly do nothing, while saving throws.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Namespace Services
    Public NotInheritable Class WindowsCredentialStore
        ''' <summary>
        ''' Win32 values: 1 is CRED_TYPE_GENERIC, 2 is CRED_PERSIST_LOCAL_MACHINE (kept across logon
        ''' sessions on this computer), and 1168 is ERROR_NOT_FOUND.
        ''' </summary>
        Private Const CredentialTypeGeneric As UInteger = 1
        Private Const CredentialPersistLocalMachine As UInteger = 2
        Private Const ErrorNotFound As Integer = 1168

        ''' <summary>
        ''' On success the system allocates the CREDENTIALW buffer and returns its address in
        ''' credential; that buffer must be released with CredFree.
        ''' </summary>
        <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, EntryPoint:="CredRead", SetLastError:=True)>
        Private Shared Function CredRead(targetName As String,
                                         credentialType As UInteger,
                                         reservedFlag As Integer,
                                         ByRef credential As IntPtr) As Boolean
        End Function

        <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, EntryPoint:="CredWrite", SetLastError:=True)>
        Private Shared Function CredWrite(ByRef credential As NativeCredential, flags As UInteger) As Boolean
        End Function

        <DllImport("advapi32.dll", CharSet:=CharSet.Unicode, EntryPoint:="CredDelete", SetLastError:=True)>
        Private Shared Function CredDelete(targetName As String, credentialType As UInteger, flags As UInteger) As Boolean
        End Function

        <DllImport("advapi32.dll", EntryPoint:="CredFree")>
        Private Shared Sub CredFree(buffer As IntPtr)
        End Sub

        ''' <summary>
        ''' Private constructor, because the class exposes only Shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Host and username are trimmed, so " srv ", 8443, "admin" gives
        ''' "Alverix.Studio.Admin:srv:8443:admin". Each host, port and user combination gets its own
        ''' entry.
        ''' </summary>
        Public Shared Function BuildAdminCredentialTarget(serverHost As String, adminPort As Integer, username As String) As String
            Return $"Alverix.Studio.Admin:{If(serverHost, String.Empty).Trim()}:{adminPort}:{If(username, String.Empty).Trim()}"
        End Function

        Public Shared Function TryReadPassword(targetName As String, ByRef password As String) As Boolean
            password = String.Empty
            ' A blank target or a non-Windows system returns False without calling the API, the
            ' same result as a missing credential.
            If Not OperatingSystem.IsWindows() OrElse String.IsNullOrWhiteSpace(targetName) Then
                Return False
            End If

            Dim credentialPtr As IntPtr = IntPtr.Zero
            ' A missing credential and any other failure both give False, and no buffer is handed
            ' back to free.
            If Not CredRead(targetName, CredentialTypeGeneric, 0, credentialPtr) Then
                Return False
            End If

            Try
                Dim credential = Marshal.PtrToStructure(Of NativeCredential)(credentialPtr)
                ' An entry with no blob counts as having no password; the Finally still frees the
                ' buffer on this early return.
                If credential.CredentialBlob = IntPtr.Zero OrElse credential.CredentialBlobSize = 0 Then
                    Return False
                End If

                ' The blob is UTF-16 without a terminator, so the character count is the byte
                ' count divided by two: a 16-byte blob reads as 8 characters.
                password = Marshal.PtrToStringUni(credential.CredentialBlob, CInt(credential.CredentialBlobSize \ 2UI))
                Return Not String.IsNullOrEmpty(password)
            Finally
                CredFree(credentialPtr)
            End Try
        End Function

        Public Shared Sub SavePassword(targetName As String, username As String, password As String)
            If Not OperatingSystem.IsWindows() Then
                Throw New PlatformNotSupportedException("Windows Credential Manager is only available on Windows.")
            End If
            If String.IsNullOrWhiteSpace(targetName) Then
                Throw New ArgumentException("Credential target is required.", NameOf(targetName))
            End If
            If String.IsNullOrEmpty(password) Then
                Throw New ArgumentException("Password is required.", NameOf(password))
            End If

            ' Unmanaged UTF-16 copies are needed because the structure carries raw pointers; they
            ' stay allocated until CredWrite has returned.
            Dim targetPtr As IntPtr = Marshal.StringToCoTaskMemUni(targetName)
            Dim userPtr As IntPtr = Marshal.StringToCoTaskMemUni(If(username, String.Empty))
            Dim passwordPtr As IntPtr = Marshal.StringToCoTaskMemUni(password)
            Try
                ' Blob size is the password's UTF-16 byte count without a terminator, so "abc"
                ' gives 6. Writing to an existing target of the same type replaces that entry.
                Dim credential As New NativeCredential With {
                    .Type = CredentialTypeGeneric,
                    .TargetName = targetPtr,
                    .CredentialBlobSize = CUInt(Text.Encoding.Unicode.GetByteCount(password)),
                    .CredentialBlob = passwordPtr,
                    .Persist = CredentialPersistLocalMachine,
                    .UserName = userPtr
                }
                If Not CredWrite(credential, 0) Then
                    Throw New Win32Exception(Marshal.GetLastWin32Error(), "Could not save Alverix Studio credentials.")
                End If
            Finally
                ' The password copy is overwritten with zeros before it is freed; the target and
                ' user copies are only freed.
                Marshal.ZeroFreeCoTaskMemUnicode(passwordPtr)
                Marshal.FreeCoTaskMem(userPtr)
                Marshal.FreeCoTaskMem(targetPtr)
            End Try
        End Sub

        Public Shared Sub DeletePassword(targetName As String)
            If Not OperatingSystem.IsWindows() OrElse String.IsNullOrWhiteSpace(targetName) Then
                Return
            End If

            ' SetLastError:=True makes GetLastWin32Error meaningful right after the call. A
            ' missing credential is ignored, so deleting an entry twice does not throw.
            If Not CredDelete(targetName, CredentialTypeGeneric, 0) Then
                Dim err = Marshal.GetLastWin32Error()
                If err <> ErrorNotFound Then
                    Throw New Win32Exception(err, "Could not delete Alverix Studio credentials.")
                End If
            End If
        End Sub

        ''' <summary>
        ''' Field order and types mirror the native CREDENTIALW structure under sequential layout,
        ''' and reordering them would corrupt both reads and writes. Strings are IntPtr, so the
        ''' calling code controls their allocation and lifetime.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
        Private Structure NativeCredential
            Public Flags As UInteger
            Public [Type] As UInteger
            Public TargetName As IntPtr
            Public Comment As IntPtr
            Public LastWritten As System.Runtime.InteropServices.ComTypes.FILETIME
            Public CredentialBlobSize As UInteger
            Public CredentialBlob As IntPtr
            Public Persist As UInteger
            Public AttributeCount As UInteger
            Public Attributes As IntPtr
            Public TargetAlias As IntPtr
            Public UserName As IntPtr
        End Structure
    End Class
End Namespace
