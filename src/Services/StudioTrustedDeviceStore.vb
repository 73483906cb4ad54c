' Keeps per-user trusted-device tokens keyed by server host, admin port, username and server
' identity thumbprint. Each public call reads the whole file afresh through Load, which first
' moves a file from the legacy location and rewrites a plaintext file in protected form. The call
' then edits the record list and writes it back through SaveRoot. Protection has two layers: each
' token is encrypted with DPAPI for the current user before it goes into a record, and the
' serialized list is protected again with the store's purpose string.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports Alverix.Common
Imports NLog

Namespace Services

Friend NotInheritable Class StudioTrustedDeviceStore

    ' The store file is bound to the current Windows user through DPAPI purpose
    ' protection. Purpose strings are non-secret, stable, and prevent
    ' cross-purpose payload reuse. Changing this value invalidates this store.
    Private Const StoreProtectionPurpose As String = "Alverix.Studio.TrustedDeviceStore"
    Private Shared ReadOnly JsonOptions As New JsonSerializerOptions() With {
        .PropertyNameCaseInsensitive = True,
        .WriteIndented = False
    }
    Private Shared ReadOnly Logger As Logger = LogManager.GetCurrentClassLogger()

    Private ReadOnly _path As String
    ' Older versions of this store wrote AuthTrust.bind directly into the Studio
    ' folder. It now lives in a dedicated Bindary subfolder; on first access the
    ' legacy file is moved forward so existing trust grants survive the upgrade.
    Private ReadOnly _legacyPath As String

    Public Sub New()
        Dim baseDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Dorretix", "Alverix", "Studio")
        _path = Path.Combine(baseDir, "Bindary", "AuthTrust.bind")
        _legacyPath = Path.Combine(baseDir, "AuthTrust.bind")
    End Sub

    ''' <summary>
    ''' Returns Nothing for a blank thumbprint, a missing record, an expired record, or a token that
    ''' cannot be decrypted. The last two cases also delete the record. On success the returned
    ''' record has Token filled with the decrypted text.
    ''' </summary>
    Public Function TryGet(serverHost As String, adminPort As Integer, username As String, serverIdentityThumbprint As String) As StudioTrustedDeviceRecord
        Dim hostText = serverHost
        Dim portValue = adminPort
        Dim usernameText = username
        Dim thumbprintText = serverIdentityThumbprint
        If String.IsNullOrWhiteSpace(thumbprintText) Then
            Return Nothing
        End If

        Dim root = Load()
        Dim nowUtc = DateTimeOffset.UtcNow
        Dim record = root.Records.FirstOrDefault(Function(item) Matches(item, hostText, portValue, usernameText, thumbprintText))
        If record Is Nothing Then
            Return Nothing
        End If

        ' Expiry is inclusive: a record whose ExpiresUtc equals the current time already counts as
        ' expired. Delete reloads and rewrites the file by itself.
        If nowUtc >= record.ExpiresUtc Then
            Delete(hostText, portValue, usernameText, thumbprintText)
            Return Nothing
        End If

        Try
            ' Invalid Base64, or data protected under another Windows user, throws here and is
            ' handled by the Catch below.
            Dim protectedBytes = Convert.FromBase64String(record.ProtectedToken)
            Dim tokenBytes = ProtectedData.Unprotect(protectedBytes, Nothing, DataProtectionScope.CurrentUser)
            record.Token = Encoding.UTF8.GetString(tokenBytes)
            Return record
        Catch ex As Exception
            Logger.Warn(ex, "Stored trusted-device token could not be unprotected and will be removed. ServerHost={0}; AdminPort={1}; Username={2}", NormalizeHost(hostText), portValue, NormalizeUsername(usernameText))
            Delete(hostText, portValue, usernameText, thumbprintText)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns without doing anything unless the thumbprint, device id and token are all non-blank.
    ''' Any existing record for the same key is removed first, so the file holds at most one record
    ''' per host, port, user and thumbprint.
    ''' </summary>
    Public Sub Save(serverHost As String, adminPort As Integer, username As String, serverIdentityThumbprint As String, trustedDeviceId As String, token As String, expiresUtc As DateTimeOffset, clientLabel As String)
        Dim hostText = serverHost
        Dim portValue = adminPort
        Dim usernameText = username
        Dim thumbprintText = serverIdentityThumbprint

        If String.IsNullOrWhiteSpace(thumbprintText) OrElse
           String.IsNullOrWhiteSpace(trustedDeviceId) OrElse
           String.IsNullOrWhiteSpace(token) Then
            Return
        End If

        Dim root = Load()
        root.Records.RemoveAll(Function(item) Matches(item, hostText, portValue, usernameText, thumbprintText))

        Dim tokenBytes = Encoding.UTF8.GetBytes(token)
        Dim protectedBytes = ProtectedData.Protect(tokenBytes, Nothing, DataProtectionScope.CurrentUser)
        ' Key fields are stored already normalized, so Matches compares normalized input against
        ' normalized stored values. For example, a thumbprint of " ab cd " is stored as "ABCD".
        root.Records.Add(New StudioTrustedDeviceRecord() With {
            .ServerHost = NormalizeHost(hostText),
            .AdminPort = portValue,
            .Username = NormalizeUsername(usernameText),
            .ServerIdentityThumbprint = NormalizeThumbprint(thumbprintText),
            .TrustedDeviceId = trustedDeviceId,
            .ProtectedToken = Convert.ToBase64String(protectedBytes),
            .CreatedUtc = DateTimeOffset.UtcNow,
            .ExpiresUtc = expiresUtc,
            .ClientLabel = If(clientLabel, String.Empty)
        })

        SaveRoot(root)
    End Sub

    Public Sub Delete(serverHost As String, adminPort As Integer, username As String, serverIdentityThumbprint As String)
        Dim hostText = serverHost
        Dim portValue = adminPort
        Dim usernameText = username
        Dim thumbprintText = serverIdentityThumbprint

        Dim root = Load()
        ' The file is rewritten only when at least one record was removed.
        If root.Records.RemoveAll(Function(item) Matches(item, hostText, portValue, usernameText, thumbprintText)) > 0 Then
            SaveRoot(root)
        End If
    End Sub

    ''' <summary>
    ''' Any failure while reading, unprotecting or parsing is logged and yields an empty root.
    ''' Callers then edit that empty list, so a following Save writes a file holding only its own
    ''' record.
    ''' </summary>
    Private Function Load() As StudioTrustedDeviceStoreRoot
        Try
            EnsureMigrated()
            If Not File.Exists(_path) Then
                Return New StudioTrustedDeviceStoreRoot()
            End If

            Dim wasPlaintext As Boolean = False
            Dim root = JsonSerializer.Deserialize(Of StudioTrustedDeviceStoreRoot)(ReadProtectedOrPlaintextJson(_path, wasPlaintext), JsonOptions)
            If root Is Nothing Then
                Return New StudioTrustedDeviceStoreRoot()
            End If

            ' A file containing "Records": null leaves the list null despite the property
            ' initializer, so it is replaced here before callers use it.
            If root.Records Is Nothing Then
                root.Records = New List(Of StudioTrustedDeviceRecord)()
            End If

            If wasPlaintext Then
                ' Older versions stored the trusted-device list as plaintext
                ' JSON. Migrate transparently so existing trust grants survive
                ' the upgrade.
                SaveRoot(root)
            End If

            Return root
        Catch ex As Exception
            Logger.Warn(ex, "Studio trusted-device store could not be loaded. Path={0}", _path)
            Return New StudioTrustedDeviceStoreRoot()
        End Try
    End Function

    ''' <summary>
    ''' Returns without writing when the path has no directory part. The temporary file sits in the
    ''' same folder as the target, so the final move replaces the file in one step.
    ''' </summary>
    Private Sub SaveRoot(root As StudioTrustedDeviceStoreRoot)
        Dim directoryPath = Path.GetDirectoryName(_path)
        If String.IsNullOrWhiteSpace(directoryPath) Then
            Return
        End If

        Directory.CreateDirectory(directoryPath)
        Dim json = JsonSerializer.Serialize(root, JsonOptions)
        Dim payload = DpapiPurposeProtection.ProtectForCurrentUser(Encoding.UTF8.GetBytes(json), StoreProtectionPurpose)

        ' Atomic write: a crash or power loss during the write would otherwise
        ' yield a partially written file that fails to unprotect.
        Dim tempPath = _path & String.Format(".{0:N}.tmp", Guid.NewGuid())
        File.WriteAllBytes(tempPath, payload)
        File.Move(tempPath, _path, overwrite:=True)
    End Sub

    ''' <summary>
    ''' Tries purpose-bound unprotection first. If that throws, the raw bytes are read as UTF-8, and
    ''' wasPlaintext tells Load to rewrite them in protected form. Bytes that are neither protected
    ''' data nor JSON make the later Deserialize throw, which Load catches.
    ''' </summary>
    Private Shared Function ReadProtectedOrPlaintextJson(path As String, ByRef wasPlaintext As Boolean) As String
        Dim raw = File.ReadAllBytes(path)
        Try
            Dim json = DpapiPurposeProtection.UnprotectForCurrentUser(raw, StoreProtectionPurpose)
            wasPlaintext = False
            Return Encoding.UTF8.GetString(json)
        Catch ex As Exception
            wasPlaintext = True
            Return Encoding.UTF8.GetString(raw)
        End Try
    End Function

    ''' <summary>
    ''' Moves the legacy file only when it exists and the new path is still empty, so an existing
    ''' file at the new location is never overwritten. A failed move is logged, and Load continues
    ''' with whatever is at the new path.
    ''' </summary>
    Private Sub EnsureMigrated()
        If String.IsNullOrWhiteSpace(_legacyPath) OrElse
           String.Equals(_path, _legacyPath, StringComparison.OrdinalIgnoreCase) OrElse
           File.Exists(_path) OrElse
           Not File.Exists(_legacyPath) Then
            Return
        End If

        Try
            Dim destDir = Path.GetDirectoryName(_path)
            If Not String.IsNullOrWhiteSpace(destDir) Then
                Directory.CreateDirectory(destDir)
            End If

            File.Move(_legacyPath, _path)
        Catch ex As Exception
            Logger.Warn(ex, "Studio trusted-device store migration failed. Source={0}; Destination={1}", _legacyPath, _path)
        End Try
    End Sub

    ''' <summary>
    ''' Null records never match, and the port must be equal. Host and username are trimmed, and
    ''' thumbprints have their spaces removed and are upper-cased, before a case-insensitive
    ''' comparison. As a result, null input matches a stored empty string.
    ''' </summary>
    Private Shared Function Matches(record As StudioTrustedDeviceRecord, serverHost As String, adminPort As Integer, username As String, serverIdentityThumbprint As String) As Boolean
        Return record IsNot Nothing AndAlso
               record.AdminPort = adminPort AndAlso
               String.Equals(record.ServerHost, NormalizeHost(serverHost), StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(record.Username, NormalizeUsername(username), StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(record.ServerIdentityThumbprint, NormalizeThumbprint(serverIdentityThumbprint), StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function NormalizeHost(value As String) As String
        Return If(value, String.Empty).Trim()
    End Function

    Private Shared Function NormalizeUsername(value As String) As String
        Return If(value, String.Empty).Trim()
    End Function

    Private Shared Function NormalizeThumbprint(value As String) As String
        Return If(value, String.Empty).Trim().Replace(" ", String.Empty).ToUpperInvariant()
    End Function

End Class

''' <summary>
''' Top-level JSON object of the store file. Records starts as an empty list, so a new root can take
''' records without a null check.
''' </summary>
Friend NotInheritable Class StudioTrustedDeviceStoreRoot
    Public Property Records As List(Of StudioTrustedDeviceRecord) = New List(Of StudioTrustedDeviceRecord)()
End Class

End Namespace
