' Keeps an in-memory map from six-hex-digit MAC address prefixes to manufacturer names, which is
' loaded from disk when the service is built and replaced by downloading the IEEE OUI registry
' CSV. The constructor sets the cache folder and file paths under the user's local application
' data, then calls LoadCache, which prefers the JSON cache and falls back to the raw CSV.
' RefreshAsync downloads to temporary files and parses them with ParseCsvFile. It writes the JSON
' and metadata files, moves all three into place, and only then swaps the dictionary and metadata
' under the shared lock. Lookups and status reads take the same lock, so they see either the old
' or the new data set, never a mix. Keys on both sides come from NormalizeOuiPrefix.
Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json

Namespace Services
    Public Class OuiManufacturerCacheService
        Private Const OuiCsvUrl As String = "https://standards-oui.ieee.org/oui/oui.csv"
        ''' <summary>
        ''' Shared by loading and refreshing. Case-insensitive property matching lets the metadata
        ''' file be read back whatever the casing of its property names.
        ''' </summary>
        Private Shared ReadOnly JsonOptions As New JsonSerializerOptions() With {
            .WriteIndented = True,
            .PropertyNameCaseInsensitive = True
        }
        Private ReadOnly _cacheFolder As String
        Private ReadOnly _csvPath As String
        Private ReadOnly _jsonPath As String
        Private ReadOnly _metaPath As String
        ''' <summary>
        ''' Guards _manufacturers and _metadata. Both are replaced as whole references and are never
        ''' edited in place.
        ''' </summary>
        Private ReadOnly _syncRoot As New Object()
        ''' <summary>
        ''' Keys are upper-case prefixes. The ignore-case comparer also matches lower-case keys read
        ''' back from a JSON file.
        ''' </summary>
        Private _manufacturers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Stays Nothing until a metadata file loads or a refresh succeeds.
        ''' </summary>
        Private _metadata As OuiCacheMetadata

        Public Sub New()
            Dim localAppData = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            Me._cacheFolder = Path.Combine(localAppData, "Dorretix", "Alverix", "Studio", "Oui")
            Me._csvPath = Path.Combine(Me._cacheFolder, "oui.csv")
            Me._jsonPath = Path.Combine(Me._cacheFolder, "oui-cache.json")
            Me._metaPath = Path.Combine(Me._cacheFolder, "oui-cache.meta.json")
            ' Reads whatever cache already exists, so lookups work at once. Construction does no
            ' network access.
            Me.LoadCache()
        End Sub

        Public ReadOnly Property CacheFolder As String
            Get
                Return Me._cacheFolder
            End Get
        End Property

        Public Function GetStatus() As OuiCacheStatus
            SyncLock Me._syncRoot
                ' Exists counts loaded entries, not files on disk. The CType makes the If result
                ' DateTimeOffset?, so missing metadata gives null rather than a default date.
                Return New OuiCacheStatus() With {
                .Exists = Me._manufacturers.Count > 0,
                .LastUpdatedUtc = If(Me._metadata Is Nothing, Nothing, CType(Me._metadata.LastUpdatedUtc, DateTimeOffset?)),
                .EntryCount = Me._manufacturers.Count,
                .CacheFolder = Me._cacheFolder
            }
            End SyncLock
        End Function

        ''' <summary>
        ''' Normalizes the input first, so "00:1a:2b:44:55:66" looks up "001A2B". Returns an empty
        ''' string for blank input or an unknown prefix. A short input such as "00:1a" becomes
        ''' "001A" and simply misses, because refreshes only store six-character keys.
        ''' </summary>
        Public Function TryLookupManufacturer(macAddress As String) As String
            Dim prefix As String = OuiManufacturerCacheService.NormalizeOuiPrefix(macAddress)
            If String.IsNullOrWhiteSpace(prefix) Then
                Return String.Empty
            End If

            ' RefreshAsync can swap the dictionary from another thread, so the read happens under
            ' the lock.
            SyncLock Me._syncRoot
                Dim manufacturer As String = Nothing
                If Me._manufacturers.TryGetValue(prefix, manufacturer) Then
                    Return manufacturer
                End If
            End SyncLock

            Return String.Empty
        End Function

        ''' <summary>
        ''' Runs from the constructor before the instance is shared, so it takes no lock. Any
        ''' exception resets both the entries and the metadata to empty, so a corrupt metadata file
        ''' also discards entries that loaded successfully.
        ''' </summary>
        Private Sub LoadCache()
            Try
                If File.Exists(Me._jsonPath) Then
                    Dim loaded = JsonSerializer.Deserialize(Of Dictionary(Of String, String))(File.ReadAllText(Me._jsonPath), OuiManufacturerCacheService.JsonOptions)
                    If loaded IsNot Nothing Then
                        ' Copied with the ignore-case comparer because the deserialized dictionary
                        ' compares keys case-sensitively.
                        Me._manufacturers = New Dictionary(Of String, String)(loaded, StringComparer.OrdinalIgnoreCase)
                    End If
                ElseIf File.Exists(Me._csvPath) Then
                    Me._manufacturers = OuiManufacturerCacheService.ParseCsvFile(Me._csvPath)
                End If

                If File.Exists(Me._metaPath) Then
                    Me._metadata = JsonSerializer.Deserialize(Of OuiCacheMetadata)(File.ReadAllText(Me._metaPath), OuiManufacturerCacheService.JsonOptions)
                End If
            Catch
                Me._manufacturers = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Me._metadata = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Finds columns by header name, so column order does not matter. Returns an empty map when
        ''' there is no header or either column is missing. Only six-digit prefixes are kept, and
        ''' the first row for each prefix wins.
        ''' </summary>
        Private Shared Function ParseCsvFile(path As String) As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

            ' The final True lets a byte order mark override the UTF-8 default.
            Using reader As New StreamReader(path, Encoding.UTF8, True)
                Dim headerLine As String = reader.ReadLine()
                If headerLine Is Nothing Then
                    Return result
                End If

                Dim headers = OuiManufacturerCacheService.ParseCsvLine(headerLine)
                Dim assignmentIndex As Integer = OuiManufacturerCacheService.FindColumnIndex(headers, "Assignment")
                Dim manufacturerIndex As Integer = OuiManufacturerCacheService.FindColumnIndex(headers, "Organization Name")
                If assignmentIndex < 0 OrElse manufacturerIndex < 0 Then
                    Return result
                End If

                While Not reader.EndOfStream
                    Dim line As String = reader.ReadLine()
                    If String.IsNullOrWhiteSpace(line) Then
                        Continue While
                    End If

                    Dim columns = OuiManufacturerCacheService.ParseCsvLine(line)
                    ' Skips rows that are too short for either column. For example, with the
                    ' columns at indexes 1 and 2, a row needs at least three fields.
                    If columns.Count <= Math.Max(assignmentIndex, manufacturerIndex) Then
                        Continue While
                    End If

                    Dim prefix As String = OuiManufacturerCacheService.NormalizeOuiPrefix(columns(assignmentIndex))
                    Dim manufacturer As String = columns(manufacturerIndex).Trim()
                    ' The length check drops assignments with fewer than six hex digits.
                    ' ContainsKey keeps duplicate prefixes from making Add throw.
                    If prefix.Length = 6 AndAlso Not String.IsNullOrWhiteSpace(manufacturer) AndAlso Not result.ContainsKey(prefix) Then
                        result.Add(prefix, manufacturer)
                    End If
                End While
            End Using

            Return result
        End Function

        ''' <summary>
        ''' Header cells are trimmed, so " Assignment" still matches. Returns -1 when the name is
        ''' absent.
        ''' </summary>
        Private Shared Function FindColumnIndex(headers As IReadOnlyList(Of String), name As String) As Integer
            For i As Integer = 0 To headers.Count - 1
                If String.Equals(headers(i).Trim(), name, StringComparison.OrdinalIgnoreCase) Then
                    Return i
                End If
            Next

            Return -1
        End Function

        ''' <summary>
        ''' Splits one physical line on commas outside quotes. For example, 1,"A, B ""C""",2 yields
        ''' three fields: 1, then A, B "C", then 2.
        ''' </summary>
        Private Shared Function ParseCsvLine(line As String) As List(Of String)
            Dim result As New List(Of String)()
            Dim current As New StringBuilder()
            Dim inQuotes As Boolean = False

            For i As Integer = 0 To line.Length - 1
                Dim ch As Char = line(i)

                If ch = """"c Then
                    ' A doubled quote inside a quoted field becomes one literal quote, and i += 1
                    ' skips the second quote. Any other quote only toggles the quoted state and is
                    ' not kept.
                    If inQuotes AndAlso i + 1 < line.Length AndAlso line(i + 1) = """"c Then
                        current.Append(""""c)
                        i += 1
                    Else
                        inQuotes = Not inQuotes
                    End If
                ElseIf ch = ","c AndAlso Not inQuotes Then
                    result.Add(current.ToString())
                    current.Clear()
                Else
                    current.Append(ch)
                End If
            Next

            ' Adds the last field after the loop. An empty line therefore gives one empty field,
            ' and a trailing comma gives a trailing empty field.
            result.Add(current.ToString())
            Return result
        End Function

        ''' <summary>
        ''' Keeps only hex digits, upper-cases them and stops at six. For example, "00-1a-2B-33"
        ''' becomes "001A2B", and "zz" becomes an empty string.
        ''' </summary>
        Private Shared Function NormalizeOuiPrefix(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then
                Return String.Empty
            End If

            Dim builder As New StringBuilder()
            Dim text As String = value.Trim()

            For i As Integer = 0 To text.Length - 1
                Dim ch As Char = text(i)
                If Uri.IsHexDigit(ch) Then
                    builder.Append(Char.ToUpperInvariant(ch))
                    If builder.Length = 6 Then
                        Exit For
                    End If
                End If
            Next

            Return builder.ToString()
        End Function

        ''' <summary>
        ''' Swallows every error, because it runs in a Finally block where a throw would replace the
        ''' refresh result.
        ''' </summary>
        Private Shared Sub DeleteQuietly(path As String)
            Try
                If Not String.IsNullOrWhiteSpace(path) AndAlso File.Exists(path) Then
                    File.Delete(path)
                End If
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Reports every outcome through OuiRefreshResult instead of throwing. On any failure, the
        ''' in-memory data stays as it was.
        ''' </summary>
        Public Async Function RefreshAsync(cancellationToken As Threading.CancellationToken) As Task(Of OuiRefreshResult)
            ' GUID names keep overlapping refreshes from colliding over the same temporary files.
            Dim downloadPath As String = Path.Combine(Me._cacheFolder, $"oui-{Guid.NewGuid():N}.csv.tmp")
            Dim jsonPath As String = Path.Combine(Me._cacheFolder, $"oui-cache-{Guid.NewGuid():N}.json.tmp")
            Dim metaPath As String = Path.Combine(Me._cacheFolder, $"oui-cache-{Guid.NewGuid():N}.meta.json.tmp")

            Try
                Directory.CreateDirectory(Me._cacheFolder)

                Using client As New HttpClient()
                    client.Timeout = TimeSpan.FromSeconds(45)

                    ' ResponseHeadersRead lets the status check run before the body streams to
                    ' disk.
                    Using response = Await client.GetAsync(OuiManufacturerCacheService.OuiCsvUrl, HttpCompletionOption.ResponseHeadersRead, cancellationToken)
                        If Not response.IsSuccessStatusCode Then
                            Return OuiRefreshResult.Fail($"IEEE OUI download failed: HTTP {CInt(response.StatusCode)} {response.ReasonPhrase}")
                        End If

                        Using sourceStream = Await response.Content.ReadAsStreamAsync(cancellationToken)
                            ' CreateNew throws if the file already exists, and the IOException
                            ' handler reports that case.
                            Using targetStream As New FileStream(downloadPath, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                                Await sourceStream.CopyToAsync(targetStream, cancellationToken)
                            End Using
                        End Using
                    End Using
                End Using

                Dim manufacturers = OuiManufacturerCacheService.ParseCsvFile(downloadPath)
                ' An unusable download, such as one with renamed headers, fails here, and the
                ' existing cache files are left untouched.
                If manufacturers.Count = 0 Then
                    Return OuiRefreshResult.Fail("IEEE OUI CSV did not contain any usable manufacturer prefixes.")
                End If

                Dim metadata As New OuiCacheMetadata() With {
                    .LastUpdatedUtc = DateTimeOffset.UtcNow,
                    .SourceUrl = OuiManufacturerCacheService.OuiCsvUrl,
                    .EntryCount = manufacturers.Count
                }

                Await File.WriteAllTextAsync(jsonPath, JsonSerializer.Serialize(manufacturers, OuiManufacturerCacheService.JsonOptions), Encoding.UTF8, cancellationToken)
                Await File.WriteAllTextAsync(metaPath, JsonSerializer.Serialize(metadata, OuiManufacturerCacheService.JsonOptions), Encoding.UTF8, cancellationToken)

                ' Nothing is moved until all three temporary files are written. After the moves,
                ' the Finally block's deletes find no files and do nothing.
                File.Move(downloadPath, Me._csvPath, True)
                File.Move(jsonPath, Me._jsonPath, True)
                File.Move(metaPath, Me._metaPath, True)

                ' The swap happens only after the disk files are in place, so memory and disk
                ' agree once the refresh succeeds.
                SyncLock Me._syncRoot
                    Me._manufacturers = manufacturers
                    Me._metadata = metadata
                End SyncLock

                Return OuiRefreshResult.Ok(manufacturers.Count, metadata.LastUpdatedUtc)
            Catch ex As OperationCanceledException
                Return OuiRefreshResult.Fail("OUI refresh was cancelled.")
            Catch ex As UnauthorizedAccessException
                Return OuiRefreshResult.Fail($"OUI cache could not be written: {ex.Message}")
            Catch ex As HttpRequestException
                Return OuiRefreshResult.Fail($"IEEE OUI download failed: {ex.Message}")
            Catch ex As IOException
                Return OuiRefreshResult.Fail($"OUI cache file operation failed: {ex.Message}")
            Catch ex As Exception
                Return OuiRefreshResult.Fail($"OUI refresh failed: {ex.Message}")
            Finally
                OuiManufacturerCacheService.DeleteQuietly(downloadPath)
                OuiManufacturerCacheService.DeleteQuietly(jsonPath)
                OuiManufacturerCacheService.DeleteQuietly(metaPath)
            End Try
        End Function
    End Class

    ''' <summary>
    ''' A snapshot built by GetStatus. LastUpdatedUtc is null when no metadata has loaded.
    ''' </summary>
    Public Class OuiCacheStatus
        Public Property Exists As Boolean
        Public Property LastUpdatedUtc As DateTimeOffset?
        Public Property EntryCount As Integer
        Public Property CacheFolder As String = String.Empty
    End Class

    ''' <summary>
    ''' Written to and read from the metadata JSON file next to the cache.
    ''' </summary>
    Public Class OuiCacheMetadata
        Public Property LastUpdatedUtc As DateTimeOffset
        Public Property SourceUrl As String = String.Empty
        Public Property EntryCount As Integer
    End Class

    ''' <summary>
    ''' EntryCount and LastUpdatedUtc are set only by Ok. Fail leaves them at 0 and null.
    ''' </summary>
    Public Class OuiRefreshResult
        Public Property Success As Boolean
        Public Property Message As String = String.Empty
        Public Property EntryCount As Integer
        Public Property LastUpdatedUtc As DateTimeOffset?

        Public Shared Function Ok(entryCount As Integer, lastUpdatedUtc As DateTimeOffset) As OuiRefreshResult
            Return New OuiRefreshResult() With {
                .Success = True,
                .EntryCount = entryCount,
                .LastUpdatedUtc = lastUpdatedUtc,
                .Message = $"OUI database refreshed. {entryCount} manufacturer prefix(es) loaded."
            }
        End Function

        ''' <summary>
        ''' A blank message is replaced with a generic one, so callers always get text to show.
        ''' </summary>
        Public Shared Function Fail(message As String) As OuiRefreshResult
            Return New OuiRefreshResult() With {
                .Success = False,
                .Message = If(String.IsNullOrWhiteSpace(message), "OUI refresh failed.", message)
            }
        End Function
    End Class
End Namespace
