' Manages per-user draft workspace folders kept under a fixed folder in local application data.
' Each draft is a GUID-named folder that counts as valid only when it holds a content folder and a
' package.json declaring schemaVersion 2. Listing runs a cleanup pass first, which retries pending
' deletes, removes empty folders, keeps valid or recently touched drafts, and moves the rest into
' a _Corrupt folder inside the same root. Deletion is confined to paths under the root, and a
' failed delete leaves a marker file so the next cleanup retries it. Every member is shared, and
' no state is held between calls.
Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.Json.Serialization

Namespace Services

    Public NotInheritable Class PackageDraftStore

        ''' <summary>
        ''' Written when a draft is created; validation and listing never read it.
        ''' </summary>
        Private Const DraftMetadataFileName As String = ".draft.json"
        ''' <summary>
        ''' Marker file whose presence makes cleanup retry deletion instead of validating the
        ''' folder.
        ''' </summary>
        Private Const DeletePendingFileName As String = ".delete-pending"
        Private Shared ReadOnly Logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()
        ''' <summary>
        ''' Invalid drafts whose folder write time falls within this window are left alone. A folder
        ''' last changed 3 minutes ago is kept, while one changed 6 minutes ago is moved to
        ''' _Corrupt.
        ''' </summary>
        Private Shared ReadOnly InvalidDraftGracePeriod As TimeSpan = TimeSpan.FromMinutes(5)

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Every containment check compares against this path.
        ''' </summary>
        Public Shared ReadOnly Property DraftsRoot As String
            Get
                Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Dorretix", "AlveRix", "Studio", "PackageEditor", "Drafts")
            End Get
        End Property

        ''' <summary>
        ''' Because the quarantine folder sits inside the drafts root, each enumeration of the root
        ''' must skip it via IsReservedDraftFolder.
        ''' </summary>
        Public Shared ReadOnly Property CorruptRoot As String
            Get
                Return Path.Combine(DraftsRoot, "_Corrupt")
            End Get
        End Property

        ''' <summary>
        ''' The new folder holds only the metadata file, so it is neither empty nor valid; cleanup
        ''' keeps it during the grace period and moves it to _Corrupt afterwards unless package.json
        ''' and content are added.
        ''' </summary>
        Public Shared Function CreateDraftRoot() As String
            Directory.CreateDirectory(DraftsRoot)

            ' The "N" format gives 32 hex digits without hyphens, which also becomes the draft id
            ' returned by ReadDraft.
            Dim draftPath As String = Path.Combine(DraftsRoot, Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(draftPath)

            WriteLocalDraftMetadata(draftPath, "New")

            Logger.Info("Draft workspace created: {0}", draftPath)

            Return draftPath
        End Function

        ''' <summary>
        ''' Cleanup runs first, so the list reflects folders after pending deletes, empty removals
        ''' and quarantine. Invalid drafts that cleanup kept are only logged and skipped here.
        ''' </summary>
        Public Shared Function ListDrafts() As List(Of PackageDraftSummary)
            Directory.CreateDirectory(DraftsRoot)
            CleanupDraftWorkspaces()

            Dim Result As New List(Of PackageDraftSummary)()

            ' Sorted newest first by folder write time, whereas each summary's ModifiedUtc comes
            ' from package.json's write time.
            For Each draftDirectory In Directory.EnumerateDirectories(DraftsRoot).OrderByDescending(Function(path) Directory.GetLastWriteTimeUtc(path))
                If IsReservedDraftFolder(draftDirectory) Then
                    Continue For
                End If

                Dim summary As PackageDraftSummary = Nothing
                Dim validationMessage As String = String.Empty

                If TryReadValidDraft(draftDirectory, summary, validationMessage) Then
                    Result.Add(summary)
                Else
                    Logger.Warn("Invalid draft workspace skipped during list. Path={0}; Reason={1}", draftDirectory, validationMessage)
                End If
            Next

            Return Result
        End Function

        ''' <summary>
        ''' Performs no validation and never reports failure. A missing package.json, or a JSON or
        ''' IO error, leaves only the path, the folder name as id and the folder write time.
        ''' </summary>
        Public Shared Function ReadDraft(draftPath As String) As PackageDraftSummary
            Dim normalizedPath As String = Path.GetFullPath(draftPath)
            Dim result As New PackageDraftSummary With {
                .DraftPath = normalizedPath,
                .DraftId = Path.GetFileName(normalizedPath),
                .ModifiedUtc = Directory.GetLastWriteTimeUtc(normalizedPath)
            }

            Dim packagePath = Path.Combine(normalizedPath, "package.json")

            If Not File.Exists(packagePath) Then
                Return result
            End If

            Try
                Using document As JsonDocument = JsonDocument.Parse(File.ReadAllText(packagePath))
                    Dim root = document.RootElement

                    result.Product = GetString(root, "product")
                    result.Version = GetString(root, "version")
                    result.Description = GetString(root, "description")
                    result.Notes = GetString(root, "notes")
                    result.Publisher = GetString(root, "publisher")
                    result.PackageType = GetString(root, "packageType")
                    result.Architecture = GetString(root, "architecture")
                End Using

                ' Replaces the folder time only after the file parsed successfully.
                result.ModifiedUtc = File.GetLastWriteTimeUtc(packagePath)
            Catch ex As JsonException
            Catch ex As IOException
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Throwing form of TryDeleteDraft for callers that treat a failed delete as an error.
        ''' </summary>
        Public Shared Sub DeleteDraft(draftPath As String)
            Dim errorMessage As String = String.Empty

            If Not TryDeleteDraft(draftPath, errorMessage) Then
                Throw New IOException(errorMessage)
            End If
        End Sub

        ''' <summary>
        ''' Returns True when the folder is gone or never existed. On an IO or access error it
        ''' returns False with a message and leaves a delete-pending marker for the next cleanup.
        ''' </summary>
        Public Shared Function TryDeleteDraft(draftPath As String, ByRef message As String) As Boolean
            message = String.Empty

            Dim normalizedPath As String = Path.GetFullPath(draftPath)

            ' Keeps the recursive delete from reaching outside the root; the root itself also
            ' fails this check.
            If Not IsUnderDraftsRoot(normalizedPath) Then
                message = "Draft path is outside the Studio draft folder."
                Return False
            End If

            Try
                ' A missing folder counts as already deleted, so repeated calls succeed.
                If Directory.Exists(normalizedPath) Then
                    Directory.Delete(normalizedPath, True)
                    Logger.Info("Draft workspace deleted: {0}", normalizedPath)
                End If

                Return True
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                message = $"Draft workspace could not be deleted and will be retried later. {ex.Message}"
                Logger.Warn(ex, "Draft workspace delete failed: {0}", normalizedPath)
                ' Only written if the folder still exists after the partial delete.
                MarkDeletePending(normalizedPath, ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The checks run in a fixed order: pending delete, empty, valid, recently modified, then
        ''' quarantine. Each folder has its own try block, so one failure is logged and the rest are
        ''' still processed.
        ''' </summary>
        Public Shared Sub CleanupDraftWorkspaces()
            Directory.CreateDirectory(DraftsRoot)
            Directory.CreateDirectory(CorruptRoot)

            ' Snapshotted with ToList because folders are deleted or moved while iterating.
            For Each draftDirectory In Directory.EnumerateDirectories(DraftsRoot).ToList()
                If IsReservedDraftFolder(draftDirectory) Then
                    Continue For
                End If

                Try
                    ' Checked before validation so that a half-deleted folder is not judged
                    ' invalid and moved to _Corrupt.
                    If IsDeletePending(draftDirectory) Then
                        Dim errorMessage As String = String.Empty

                        If TryDeleteDraft(draftDirectory, errorMessage) Then
                            Logger.Info("Delete-pending draft cleanup succeeded: {0}", draftDirectory)
                        Else
                            Logger.Warn("Delete-pending draft cleanup still blocked. Path={0}; Reason={1}", draftDirectory, errorMessage)
                        End If

                        Continue For
                    End If

                    If IsDirectoryEmpty(draftDirectory) Then
                        ' The delete is non-recursive, which matches the emptiness check just
                        ' made.
                        Directory.Delete(draftDirectory, False)
                        Logger.Info("Empty draft workspace cleaned up: {0}", draftDirectory)
                        Continue For
                    End If

                    Dim summary As PackageDraftSummary = Nothing
                    Dim validationMessage As String = String.Empty

                    If TryReadValidDraft(draftDirectory, summary, validationMessage) Then
                        Continue For
                    End If

                    If IsRecentlyModified(draftDirectory) Then
                        Logger.Debug("Invalid draft workspace is recent and was preserved for now. Path={0}; Reason={1}", draftDirectory, validationMessage)
                        Continue For
                    End If

                    MoveInvalidDraftToCorrupt(draftDirectory, validationMessage)
                Catch ex As Exception
                    Logger.Warn(ex, "Draft workspace cleanup failed: {0}", draftDirectory)
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Checks, in order, that the path resolves, lies under the root, has package.json and a
        ''' content folder, and that package.json parses with schemaVersion equal to 2. The summary
        ''' is read only after all checks pass.
        ''' </summary>
        Private Shared Function TryReadValidDraft(draftPath As String, ByRef summary As PackageDraftSummary, ByRef validationMessage As String) As Boolean
            summary = Nothing
            validationMessage = String.Empty

            Dim normalizedPath As String
            Try
                normalizedPath = Path.GetFullPath(draftPath)
            Catch ex As Exception
                validationMessage = "Draft path is invalid."
                Return False
            End Try

            If Not IsUnderDraftsRoot(normalizedPath) Then
                validationMessage = "Draft path is outside the Studio draft folder."
                Return False
            End If

            Dim packagePath As String = Path.Combine(normalizedPath, "package.json")

            If Not File.Exists(packagePath) Then
                validationMessage = "package.json is missing."
                Return False
            End If

            If Not Directory.Exists(Path.Combine(normalizedPath, "content")) Then
                validationMessage = "content folder is missing."
                Return False
            End If

            Try
                Using document As JsonDocument = JsonDocument.Parse(File.ReadAllText(packagePath))
                    Dim schemaVersion As JsonElement
                    Dim schemaVersionValue As Integer

                    ' Requires a JSON number. A string "2" or the number 3 fails, and so does a
                    ' missing property.
                    If Not document.RootElement.TryGetProperty("schemaVersion", schemaVersion) OrElse schemaVersion.ValueKind <> JsonValueKind.Number OrElse Not schemaVersion.TryGetInt32(schemaVersionValue) OrElse schemaVersionValue <> 2 Then
                        validationMessage = "package.json is not schemaVersion 2."
                        Return False
                    End If
                End Using
            Catch ex As JsonException
                validationMessage = "package.json is not valid JSON."
                Return False
            Catch ex As IOException
                validationMessage = $"package.json could not be read. {ex.Message}"
                Return False
            End Try

            summary = ReadDraft(normalizedPath)
            Return True
        End Function

        ''' <summary>
        ''' The final folder name is compared to "_Corrupt" case-insensitively, with trailing
        ''' separators trimmed so a path ending in a separator still yields the name.
        ''' </summary>
        Private Shared Function IsReservedDraftFolder(draftPath As String) As Boolean
            Return String.Equals(Path.GetFileName(Path.GetFullPath(draftPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)), "_Corrupt", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' The root gets one trailing separator so that a sibling such as "...\DraftsOld\x" does
        ''' not match the prefix "...\Drafts\"; the root itself also fails, because its normalized
        ''' form lacks the separator.
        ''' </summary>
        Private Shared Function IsUnderDraftsRoot(candidatePath As String) As Boolean
            Dim normalizedCandidate = Path.GetFullPath(candidatePath)
            Dim normalizedRoot = Path.GetFullPath(DraftsRoot).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar

            Return normalizedCandidate.StartsWith(normalizedRoot, StringComparison.OrdinalIgnoreCase)
        End Function

        Private Shared Function IsDirectoryEmpty(directoryPath As String) As Boolean
            ' A missing directory counts as not empty.
            Return Directory.Exists(directoryPath) AndAlso Not Directory.EnumerateFileSystemEntries(directoryPath).Any()
        End Function

        Private Shared Function IsRecentlyModified(directoryPath As String) As Boolean
            Dim modifiedUtc As DateTime = Directory.GetLastWriteTimeUtc(directoryPath)
            Return DateTime.UtcNow - modifiedUtc < InvalidDraftGracePeriod
        End Function

        Private Shared Function IsDeletePending(draftPath As String) As Boolean
            Return File.Exists(Path.Combine(draftPath, DeletePendingFileName))
        End Function

        ''' <summary>
        ''' The marker holds the failure message. Errors while writing it are only logged, so the
        ''' caller's result is unchanged.
        ''' </summary>
        Private Shared Sub MarkDeletePending(draftPath As String, reason As String)
            Try
                If Directory.Exists(draftPath) Then
                    File.WriteAllText(Path.Combine(draftPath, DeletePendingFileName), If(reason, String.Empty))
                    Logger.Info("Draft workspace marked for later cleanup: {0}", draftPath)
                End If
            Catch ex As Exception
                Logger.Warn(ex, "Could not mark draft workspace for later cleanup: {0}", draftPath)
            End Try
        End Sub

        ''' <summary>
        ''' Never throws on a failed move. A name already taken in _Corrupt gets a UTC timestamp and
        ''' a GUID suffix, for example "abc-20240101120000-&lt;guid&gt;".
        ''' </summary>
        Private Shared Sub MoveInvalidDraftToCorrupt(draftPath As String, reason As String)
            Directory.CreateDirectory(CorruptRoot)

            Dim baseName As String = Path.GetFileName(Path.GetFullPath(draftPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar))
            Dim targetPath As String = Path.Combine(CorruptRoot, baseName)

            If Directory.Exists(targetPath) Then
                targetPath = Path.Combine(CorruptRoot, $"{baseName}-{DateTime.UtcNow:yyyyMMddHHmmss}-{Guid.NewGuid():N}")
            End If

            Try
                Directory.Move(draftPath, targetPath)
                Logger.Warn("Invalid draft workspace moved to _Corrupt. Source={0}; Target={1}; Reason={2}", draftPath, targetPath, reason)
            Catch ex As Exception
                Logger.Warn(ex, "Invalid draft workspace could not be moved to _Corrupt. Path={0}; Reason={1}", draftPath, reason)
            End Try
        End Sub

        ''' <summary>
        ''' A failed write is logged, and draft creation still returns the folder.
        ''' </summary>
        Private Shared Sub WriteLocalDraftMetadata(draftPath As String, source As String)
            Try
                Dim now As DateTimeOffset = DateTimeOffset.UtcNow
                Dim metadata As New JsonObject From {
                    {"draftId", Path.GetFileName(Path.GetFullPath(draftPath))},
                    {"createdUtc", now.ToString("O")},
                    {"modifiedUtc", now.ToString("O")},
                    {"source", If(source, "New")}
                }

                File.WriteAllText(Path.Combine(draftPath, DraftMetadataFileName), metadata.ToJsonString(New JsonSerializerOptions With {.WriteIndented = True}))
            Catch ex As Exception
                Logger.Warn(ex, "Could not write draft metadata: {0}", draftPath)
            End Try
        End Sub

        ''' <summary>
        ''' Used to clean up after a failed operation. It logs the outcome instead of throwing and
        ''' keeps the root containment check.
        ''' </summary>
        Public Shared Sub DeletePartialDraft(draftPath As String, operationName As String)
            Dim errorMessage As String = String.Empty

            If TryDeleteDraft(draftPath, errorMessage) Then
                Logger.Info("Partial draft workspace cleaned up after {0}: {1}", operationName, draftPath)
            Else
                Logger.Warn("Partial draft workspace cleanup failed after {0}: {1}. {2}", operationName, draftPath, errorMessage)
            End If
        End Sub

        ''' <summary>
        ''' Does nothing for a blank or missing path. The logged reason is prefixed with the
        ''' operation name.
        ''' </summary>
        Public Shared Sub MovePartialDraftToCorrupt(draftPath As String, operationName As String, reason As String)
            If Not String.IsNullOrWhiteSpace(draftPath) AndAlso Directory.Exists(draftPath) Then
                MoveInvalidDraftToCorrupt(draftPath, $"{operationName}: {reason}")
            End If
        End Sub

        ''' <summary>
        ''' A freshly created draft holds the metadata file, so it is deleted here only if that
        ''' write failed.
        ''' </summary>
        Public Shared Sub DeleteDraftIfEmpty(draftPath As String)
            If Not String.IsNullOrWhiteSpace(draftPath) AndAlso Directory.Exists(draftPath) AndAlso IsDirectoryEmpty(draftPath) Then
                Directory.Delete(draftPath, True)
                Logger.Info("Empty draft workspace deleted: {0}", draftPath)
            End If
        End Sub

        ''' <summary>
        ''' Returns an empty string for a missing property, a JSON null, or any non-string value
        ''' such as a number.
        ''' </summary>
        Private Shared Function GetString(root As JsonElement, propertyName As String) As String
            Dim [property] As JsonElement

            If Not root.TryGetProperty(propertyName, [property]) OrElse [property].ValueKind <> JsonValueKind.String Then
                Return String.Empty
            End If

            Return If([property].GetString(), String.Empty)
        End Function
    End Class

End Namespace
