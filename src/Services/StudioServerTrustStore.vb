' Keeps a per-user list of server certificates the user chose to trust, keyed by host
' (case-insensitive) and port, in a single file. Every public method re-reads the whole file
' through LoadRecords, and each mutating method rewrites it whole through SaveRecords, so no state
' is cached between calls. Reads first try to unprotect the bytes with a fixed purpose string. If
' that throws, they fall back to plain UTF-8 JSON and then rewrite the file in protected form. A
' file that cannot be parsed makes every method throw instead of acting as an empty store.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Text
Imports System.Text.Json
Imports NLog
Imports Alverix.Common
Imports System.Runtime.Versioning

Namespace Services

    ''' <summary>
    ''' File-backed trust store for certificates trusted through Studio's explicit Server trust prompt.
    ''' </summary>
    Public Class StudioServerTrustStore

#Region "Fields"

        ''' <summary>
        ''' Passed to both protect and unprotect. Changing it makes existing files fail to
        ''' unprotect, and they then go down the plaintext path.
        ''' </summary>
        Private Const TrustStoreProtectionPurpose As String = "Alverix.Studio.ServerTrustStore"

        Private Shared ReadOnly Logger As Logger = LogManager.GetCurrentClassLogger()
        Private Shared ReadOnly JsonOptions As New JsonSerializerOptions() With {
        .WriteIndented = True,
        .PropertyNameCaseInsensitive = True
    }

        Private _TrustFilePath As String

#End Region

#Region "Properties"

        Public ReadOnly Property TrustFilePath As String
            Get
                Return _TrustFilePath
            End Get
        End Property

#End Region

#Region "Constructor"

        ''' <summary>
        ''' A blank or whitespace override selects the default path under the user's local
        ''' application data folder.
        ''' </summary>
        Public Sub New(Optional trustFilePathOverride As String = "")
            Dim localApplicationData As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            _TrustFilePath = If(
            String.IsNullOrWhiteSpace(trustFilePathOverride),
            Path.Combine(localApplicationData, "Dorretix", "Alverix", "Studio", "Bindary", "TrustedServers.bind"),
            trustFilePathOverride
        )
        End Sub

#End Region

#Region "Methods"

        Public Function Find(serverHost As String, serverPort As Integer) As StudioTrustedServerCertificateRecord
            Return LoadRecords().FirstOrDefault(Function(record) String.Equals(record.ServerHost, serverHost, StringComparison.OrdinalIgnoreCase) AndAlso record.ServerPort = serverPort)
        End Function

        Public Function Load() As List(Of StudioTrustedServerCertificateRecord)
            Return LoadRecords().OrderBy(Function(record) record.ServerHost, StringComparer.OrdinalIgnoreCase).ThenBy(Function(record) record.ServerPort).ToList()
        End Function

        ''' <summary>
        ''' Any record with the same host and port is replaced, so FirstTrustedUtc restarts at the
        ''' current time rather than keeping the earlier trust date.
        ''' </summary>
        Public Sub Save(serverHost As String, serverPort As Integer, certificateFingerprint As String, certificateSubject As String, certificateIssuer As String)
            Dim records = LoadRecords()
            records.RemoveAll(Function(record) String.Equals(record.ServerHost, serverHost, StringComparison.OrdinalIgnoreCase) AndAlso record.ServerPort = serverPort)
            Dim trustedUtc = DateTimeOffset.UtcNow
            records.Add(New StudioTrustedServerCertificateRecord() With {
            .ServerHost = serverHost,
            .ServerPort = serverPort,
            .CertificateFingerprint = certificateFingerprint,
            .FirstTrustedUtc = trustedUtc,
            .LastSeenUtc = trustedUtc,
            .CertificateSubject = If(certificateSubject, String.Empty),
            .CertificateIssuer = If(certificateIssuer, String.Empty)
        })
            SaveRecords(records)
        End Sub

        ''' <summary>
        ''' Does nothing and writes nothing when no record matches the host and port.
        ''' </summary>
        Public Sub MarkSeen(serverHost As String, serverPort As Integer)
            Dim records = LoadRecords()
            Dim record = records.FirstOrDefault(Function(item) String.Equals(item.ServerHost, serverHost, StringComparison.OrdinalIgnoreCase) AndAlso item.ServerPort = serverPort)
            If record Is Nothing Then
                Return
            End If

            record.LastSeenUtc = DateTimeOffset.UtcNow
            SaveRecords(records)
        End Sub

        ''' <summary>
        ''' Returns False without touching the file when nothing matched, and True after rewriting
        ''' the file.
        ''' </summary>
        Public Function Remove(serverHost As String, serverPort As Integer) As Boolean
            Dim records = LoadRecords()
            Dim removedCount = records.RemoveAll(Function(record) String.Equals(record.ServerHost, serverHost, StringComparison.OrdinalIgnoreCase) AndAlso record.ServerPort = serverPort)
            If removedCount = 0 Then
                Return False
            End If

            SaveRecords(records)
            Return True
        End Function

        ''' <summary>
        ''' A missing file means an empty store. Any read, unprotect-fallback or parse failure is
        ''' logged and rethrown as InvalidOperationException, never swallowed.
        ''' </summary>
        Private Function LoadRecords() As List(Of StudioTrustedServerCertificateRecord)
            If Not File.Exists(TrustFilePath) Then
                Return New List(Of StudioTrustedServerCertificateRecord)()
            End If

            Try
                Dim wasPlaintext As Boolean = False
                Dim envelope = JsonSerializer.Deserialize(Of List(Of StudioTrustedServerCertificateRecord))(ReadProtectedOrPlaintextJson(TrustFilePath, wasPlaintext), JsonOptions)
                ' A file containing the JSON literal null deserializes to Nothing and is treated
                ' as empty.
                If envelope Is Nothing Then
                    Return New List(Of StudioTrustedServerCertificateRecord)()
                End If
                ' Drops null entries and those with a blank host, a port of 0 or below, or a blank
                ' fingerprint. Because writers save this filtered list, such entries disappear
                ' from disk on the next write.
                Dim loadedRecords = envelope.Where(Function(record) record IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(record.ServerHost) AndAlso record.ServerPort > 0 AndAlso Not String.IsNullOrWhiteSpace(record.CertificateFingerprint)).ToList()
                ' Re-saves a file that was read as plaintext so that it is stored protected from
                ' then on.
                If wasPlaintext Then
                    SaveRecords(loadedRecords)
                End If
                Return loadedRecords
            Catch operationException As Exception
                Logger.Warn(operationException, "Studio trusted Server certificate store could not be loaded; refusing to treat it as empty. Path={0}", TrustFilePath)
                Throw New InvalidOperationException($"Studio trusted Server certificate store '{TrustFilePath}' is invalid. Reset Server trust only after verifying the Server certificate should be trusted again.", operationException)
            End Try
        End Function

        Private Sub SaveRecords(records As List(Of StudioTrustedServerCertificateRecord))
            Dim directoryPath = Path.GetDirectoryName(TrustFilePath)
            If Not String.IsNullOrWhiteSpace(directoryPath) Then
                Directory.CreateDirectory(directoryPath)
            End If

            ' A null list is written as an empty JSON array.
            Dim protectedBytes = DpapiPurposeProtection.ProtectForCurrentUser(Encoding.UTF8.GetBytes(JsonSerializer.Serialize(If(records, New List(Of StudioTrustedServerCertificateRecord)()), JsonOptions)), TrustStoreProtectionPurpose)
            File.WriteAllBytes(TrustFilePath, protectedBytes)
        End Sub

        Private Shared Function ReadProtectedOrPlaintextJson(path As String, ByRef wasPlaintext As Boolean) As String
            Dim persistedBytes = File.ReadAllBytes(path)
            Try
                Dim unprotectedBytes = DpapiPurposeProtection.UnprotectForCurrentUser(persistedBytes, TrustStoreProtectionPurpose)
                wasPlaintext = False
                Return Encoding.UTF8.GetString(unprotectedBytes)
            Catch
                wasPlaintext = True
                Return Encoding.UTF8.GetString(persistedBytes)
            End Try
        End Function

#End Region

    End Class

End Namespace
