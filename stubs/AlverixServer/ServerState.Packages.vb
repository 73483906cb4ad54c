' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. The package library (each version kept as the zip the Package Editor builds), package
' policy, and what each device is known to have installed.
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin

Partial Public NotInheritable Class SeedData
    Public Property Packages As New List(Of SeedPackage)()
    Public Property PackageAssignments As New List(Of PackageAssignmentDto)()
    Public Property DevicePackages As New List(Of DevicePackageState)()
End Class

''' <summary>
''' A seeded package version: its package.json, the text files of its content folder and its
''' approval state. The stand-in zips them as the Package Editor would.
''' </summary>
Public Class SeedPackage
    Public Property ApprovalState As String = ServerState.PackageImported
    Public Property Manifest As JsonObject
    Public Property Content As New Dictionary(Of String, String)()
End Class

Public Class PackageVersionRecord
    Public Property Metadata As PackageMetadataDto
    Public Property ZipBytes As Byte()
    Public Property Sha256 As String
End Class

''' <summary>
''' One product on one device: the installed version and the outcome of the last package task.
''' </summary>
Public Class DevicePackageState
    Public Property DeviceId As Guid
    Public Property Product As String = String.Empty
    Public Property InstalledVersion As String = String.Empty
    Public Property LastActionResult As String = String.Empty
    Public Property Failure As PackageFailureRecord
End Class

''' <summary>
''' A failed install or uninstall. Until MaxAttempts it is retried after a back-off; then it is
''' blocked until an administrator retries or resets it.
''' </summary>
Public Class PackageFailureRecord
    Public Property Action As String = String.Empty
    Public Property Version As String = String.Empty
    Public Property Source As String = String.Empty
    Public Property FailureSummary As String = String.Empty
    Public Property AttemptCount As Integer
    Public Property NextRetryUtc As DateTimeOffset?
    Public Property RelatedTaskId As Guid?
End Class

Partial Public NotInheritable Class ServerState

    Public Const PackageImported As String = "Imported"
    Public Const PackageApproved As String = "Approved"
    Public Const PackageTaskSource As String = "PackageDeployment"
    Public Const PackageMaxAttempts As Integer = 3
    Public Shared ReadOnly PackageRetryBackoff As TimeSpan = TimeSpan.FromMinutes(15)

    Public ReadOnly Property PackageVersions As New List(Of PackageVersionRecord)()
    Public ReadOnly Property PackageAssignments As New List(Of PackageAssignmentDto)()
    Public ReadOnly Property DevicePackages As New List(Of DevicePackageState)()

    ''' <summary>
    ''' Loads the seed sections of packages, uploads, scripts and remote execute.
    ''' </summary>
    Private Sub LoadPackages(seed As SeedData)
        For Each seedPackage In If(seed.Packages, New List(Of SeedPackage)())
            Dim zip = BuildPackageZip(seedPackage.Manifest.ToJsonString(), seedPackage.Content)
            Dim record = ReadPackageZip(zip, Nothing)
            record.Metadata.ApprovalState = seedPackage.ApprovalState
            PackageVersions.Add(record)
        Next
        For Each assignment In If(seed.PackageAssignments, New List(Of PackageAssignmentDto)())
            If assignment.AssignmentId = Guid.Empty Then assignment.AssignmentId = Guid.NewGuid()
            PackageAssignments.Add(assignment)
        Next
        DevicePackages.AddRange(If(seed.DevicePackages, New List(Of DevicePackageState)()))
        LoadScripts(seed)
    End Sub

#Region "Library"

    Public Function FindPackage(product As String, version As String) As PackageVersionRecord
        Return PackageVersions.FirstOrDefault(Function(p) SameText(p.Metadata.Product, product) AndAlso SameText(p.Metadata.Version, version))
    End Function

    ''' <summary>
    ''' The versions of one product, newest first.
    ''' </summary>
    Public Function GetProductVersions(product As String) As List(Of PackageVersionRecord)
        Return PackageVersions.Where(Function(p) SameText(p.Metadata.Product, product)).
                               OrderByDescending(Function(p) p.Metadata.Version, VersionComparer).ToList()
    End Function

    Public Function GetLatestApprovedVersion(product As String) As String
        Return If(GetProductVersions(product).FirstOrDefault(Function(p) SameText(p.Metadata.ApprovalState, PackageApproved))?.Metadata.Version, String.Empty)
    End Function

    Public Function GetProducts() As List(Of String)
        Return PackageVersions.Select(Function(p) p.Metadata.Product).Distinct(StringComparer.OrdinalIgnoreCase).
                               OrderBy(Function(p) p, StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    Public Shared Function SameText(a As String, b As String) As Boolean
        Return String.Equals(If(a, String.Empty).Trim(), If(b, String.Empty).Trim(), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Compares dotted versions part by part, numerically where both parts are numbers.
    ''' </summary>
    Public Shared ReadOnly VersionComparer As IComparer(Of String) = Comparer(Of String).Create(
        Function(a, b)
            Dim left = If(a, String.Empty).Split("."c)
            Dim right = If(b, String.Empty).Split("."c)
            For index = 0 To Math.Max(left.Length, right.Length) - 1
                Dim l = If(index < left.Length, left(index), "0")
                Dim r = If(index < right.Length, right(index), "0")
                Dim ln, rn As Long
                Dim result = If(Long.TryParse(l, ln) AndAlso Long.TryParse(r, rn), ln.CompareTo(rn), String.Compare(l, r, StringComparison.OrdinalIgnoreCase))
                If result <> 0 Then Return result
            Next
            Return 0
        End Function)

#End Region

#Region "Package zips"

    ''' <summary>
    ''' Reads a package zip as the Package Editor writes it (package.json of schemaVersion 2 beside
    ''' a content folder); errorMessage tells why a zip is refused, and the result is then Nothing.
    ''' </summary>
    Public Shared Function ReadPackageZip(zipBytes As Byte(), ByRef errorMessage As String) As PackageVersionRecord
        Dim manifest As JsonObject
        Try
            Using archive As New ZipArchive(New MemoryStream(zipBytes), ZipArchiveMode.Read)
                Dim entry = archive.GetEntry("package.json")
                If entry Is Nothing Then
                    errorMessage = "The package zip has no package.json."
                    Return Nothing
                End If
                Using reader As New StreamReader(entry.Open())
                    manifest = TryCast(JsonNode.Parse(reader.ReadToEnd()), JsonObject)
                End Using
            End Using
        Catch ex As Exception When TypeOf ex Is InvalidDataException OrElse TypeOf ex Is JsonException
            errorMessage = $"The package zip could not be read: {ex.Message}"
            Return Nothing
        End Try

        Dim schemaVersion As Integer
        If manifest Is Nothing OrElse Not Integer.TryParse(manifest("schemaVersion")?.ToJsonString(), schemaVersion) OrElse schemaVersion <> 2 Then
            errorMessage = "package.json is not schemaVersion 2."
            Return Nothing
        End If
        Dim metadata As New PackageMetadataDto With {
            .SchemaVersion = schemaVersion,
            .Product = ManifestText(manifest, "product"),
            .PackageId = ManifestText(manifest, "product"),
            .Version = ManifestText(manifest, "version"),
            .Notes = ManifestText(manifest, "notes"),
            .Name = ManifestText(manifest, "notes"),
            .Description = ManifestText(manifest, "description"),
            .Publisher = ManifestText(manifest, "publisher"),
            .PackageType = ManifestText(manifest, "packageType"),
            .Architecture = ManifestText(manifest, "architecture"),
            .ContentRoot = If(ManifestText(manifest, "contentRoot"), "content"),
            .InstallCommand = ManifestText(manifest("install"), "command"),
            .InstallExpectedExitCodes = ManifestExitCodes(manifest("install")),
            .UninstallCommand = ManifestText(manifest("uninstall"), "command"),
            .UninstallExpectedExitCodes = ManifestExitCodes(manifest("uninstall")),
            .DetectionJson = manifest("detection")?.ToJsonString(),
            .RebootJson = manifest("reboot")?.ToJsonString(),
            .DeliveryJson = manifest("delivery")?.ToJsonString(),
            .DependenciesJson = manifest("dependencies")?.ToJsonString(),
            .ApprovalState = PackageImported,
            .CreatedUtc = DateTimeOffset.UtcNow,
            .UpdatedUtc = DateTimeOffset.UtcNow
        }
        If String.IsNullOrWhiteSpace(metadata.Product) OrElse String.IsNullOrWhiteSpace(metadata.Version) Then
            errorMessage = "package.json names no product or version."
            Return Nothing
        End If
        Return New PackageVersionRecord With {.Metadata = metadata, .ZipBytes = zipBytes, .Sha256 = Convert.ToHexString(SHA256.HashData(zipBytes))}
    End Function

    ''' <summary>
    ''' The files of a version's content folder, paths relative to it with forward slashes.
    ''' </summary>
    Public Shared Function ListPackageContent(record As PackageVersionRecord) As List(Of String)
        Dim prefix = $"{If(String.IsNullOrWhiteSpace(record.Metadata.ContentRoot), "content", record.Metadata.ContentRoot).TrimEnd("/"c)}/"
        Using archive As New ZipArchive(New MemoryStream(record.ZipBytes), ZipArchiveMode.Read)
            Return archive.Entries.Where(Function(e) e.FullName.StartsWith(prefix, StringComparison.Ordinal) AndAlso Not e.FullName.EndsWith("/"c)).
                                   Select(Function(e) e.FullName.Substring(prefix.Length)).ToList()
        End Using
    End Function

    ''' <summary>
    ''' Writes the version's metadata back into the package.json of its zip, so a download carries
    ''' what the library shows.
    ''' </summary>
    Public Shared Sub RewritePackageManifest(record As PackageVersionRecord)
        Dim m = record.Metadata
        Dim manifest As New JsonObject From {
            {"schemaVersion", 2},
            {"product", m.Product},
            {"version", m.Version},
            {"packageType", m.PackageType},
            {"architecture", m.Architecture},
            {"contentRoot", If(m.ContentRoot, "content")}
        }
        For Each pair In {("notes", m.Notes), ("description", m.Description), ("publisher", m.Publisher)}
            If Not String.IsNullOrWhiteSpace(pair.Item2) Then manifest(pair.Item1) = pair.Item2
        Next
        manifest("install") = New JsonObject From {{"command", m.InstallCommand}, {"expectedExitCodes", New JsonArray(If(m.InstallExpectedExitCodes, New List(Of Integer)()).Select(Function(c) CType(c, JsonNode)).ToArray())}}
        If Not String.IsNullOrWhiteSpace(m.UninstallCommand) OrElse If(m.UninstallExpectedExitCodes?.Count, 0) > 0 Then
            manifest("uninstall") = New JsonObject From {{"command", m.UninstallCommand}, {"expectedExitCodes", New JsonArray(If(m.UninstallExpectedExitCodes, New List(Of Integer)()).Select(Function(c) CType(c, JsonNode)).ToArray())}}
        End If
        For Each pair In {("detection", m.DetectionJson), ("reboot", m.RebootJson), ("delivery", m.DeliveryJson), ("dependencies", m.DependenciesJson)}
            If Not String.IsNullOrWhiteSpace(pair.Item2) Then manifest(pair.Item1) = JsonNode.Parse(pair.Item2)
        Next

        Using buffer As New MemoryStream()
            buffer.Write(record.ZipBytes)
            Using archive As New ZipArchive(buffer, ZipArchiveMode.Update, leaveOpen:=True)
                archive.GetEntry("package.json")?.Delete()
                Using writer As New StreamWriter(archive.CreateEntry("package.json").Open())
                    writer.Write(manifest.ToJsonString(New JsonSerializerOptions With {.WriteIndented = True}))
                End Using
            End Using
            record.ZipBytes = buffer.ToArray()
        End Using
        record.Sha256 = Convert.ToHexString(SHA256.HashData(record.ZipBytes))
    End Sub

    ''' <summary>
    ''' A zip laid out as the Package Editor's BuildPackageZip lays it out.
    ''' </summary>
    Public Shared Function BuildPackageZip(manifestJson As String, content As IDictionary(Of String, String)) As Byte()
        Using buffer As New MemoryStream()
            Using archive As New ZipArchive(buffer, ZipArchiveMode.Create, leaveOpen:=True)
                archive.CreateEntry("content/")
                Using writer As New StreamWriter(archive.CreateEntry("package.json").Open())
                    writer.Write(manifestJson)
                End Using
                For Each file In If(content, New Dictionary(Of String, String)())
                    Using writer As New StreamWriter(archive.CreateEntry($"content/{file.Key}").Open())
                        writer.Write(file.Value)
                    End Using
                Next
            End Using
            Return buffer.ToArray()
        End Using
    End Function

    Private Shared Function ManifestText(node As JsonNode, name As String) As String
        Dim value = TryCast(node, JsonObject)?(name)
        Return value?.ToString().Trim()
    End Function

    Private Shared Function ManifestExitCodes(section As JsonNode) As List(Of Integer)
        Dim codes = TryCast(TryCast(section, JsonObject)?("expectedExitCodes"), JsonArray)
        Dim code As Integer
        Return If(codes, New JsonArray()).Where(Function(c) Integer.TryParse(c?.ToString(), code)).Select(Function(c) Integer.Parse(c.ToString())).ToList()
    End Function

#End Region

#Region "Device package state"

    Public Function FindDevicePackage(deviceId As Guid, product As String) As DevicePackageState
        Return DevicePackages.FirstOrDefault(Function(s) s.DeviceId = deviceId AndAlso SameText(s.Product, product))
    End Function

    Private Function GetOrAddDevicePackage(deviceId As Guid, product As String) As DevicePackageState
        Dim state = FindDevicePackage(deviceId, product)
        If state Is Nothing Then
            state = New DevicePackageState With {.DeviceId = deviceId, .Product = product}
            DevicePackages.Add(state)
        End If
        Return state
    End Function

    ''' <summary>
    ''' Records a package install or uninstall as a task on the device. With no agents it succeeds
    ''' at once on an online device and fails on an offline one; a failure is kept, with the task
    ''' that failed, for retry and reset, and a retry of the task from the Tasks list runs the same
    ''' action again.
    ''' </summary>
    Public Function RunPackageTask(device As DeviceRecord, product As String, version As String, action As String, source As String) As ActiveTaskDto
        Dim run As Func(Of DeviceRecord, String) =
            Function(d)
                Dim state = GetOrAddDevicePackage(d.DeviceId, product)
                If Not d.IsOnline Then
                    Dim failure = state.Failure
                    If failure Is Nothing OrElse Not SameText(failure.Action, action) OrElse Not SameText(failure.Version, version) Then
                        failure = New PackageFailureRecord With {.Action = action, .Version = version, .Source = source}
                    End If
                    failure.AttemptCount += 1
                    failure.FailureSummary = $"{d.MachineName} is offline."
                    failure.NextRetryUtc = If(failure.AttemptCount < PackageMaxAttempts, DateTimeOffset.UtcNow.Add(PackageRetryBackoff), CType(Nothing, DateTimeOffset?))
                    state.Failure = failure
                    state.LastActionResult = $"{action} of {product} {version} failed: {failure.FailureSummary}"
                    Return failure.FailureSummary
                End If
                state.InstalledVersion = If(SameText(action, "Install"), version, String.Empty)
                state.Failure = Nothing
                state.LastActionResult = $"{action} of {product} {version} succeeded."
                Return Nothing
            End Function
        Dim task = RecordDeviceTask($"Package {action}", device, $"{product} {version}", run, PackageTaskSource)
        Dim failed = If(task.IsFailed, FindDevicePackage(device.DeviceId, product)?.Failure, Nothing)
        If failed IsNot Nothing Then failed.RelatedTaskId = Guid.Parse(task.TaskId)
        Return task
    End Function

    Public Shared Function ToFailureSummary(product As String, failure As PackageFailureRecord) As PackageFailureRetrySummaryDto
        If failure Is Nothing Then Return Nothing
        Return New PackageFailureRetrySummaryDto With {
            .Product = product,
            .PackageVersion = failure.Version,
            .Action = failure.Action,
            .Source = failure.Source,
            .Status = If(failure.AttemptCount >= PackageMaxAttempts, "Retry blocked", "Retry deferred"),
            .FailureSummary = failure.FailureSummary,
            .AttemptCount = failure.AttemptCount,
            .MaxAttempts = PackageMaxAttempts,
            .NextRetryUtc = failure.NextRetryUtc,
            .RelatedTaskId = failure.RelatedTaskId,
            .RetryAllowed = True,
            .ResetAllowed = True
        }
    End Function

#End Region

#Region "Policy"

    ''' <summary>
    ''' The assignment that decides each product on a device: its own, else that of its nearest
    ''' group; disabled assignments don't count.
    ''' </summary>
    Public Function GetDesiredAssignments(device As DeviceRecord) As Dictionary(Of String, PackageAssignmentDto)
        Dim chain = GetDeviceGroupChain(device)
        Dim result As New Dictionary(Of String, PackageAssignmentDto)(StringComparer.OrdinalIgnoreCase)
        For Each group In chain
            For Each assignment In PackageAssignments.Where(Function(a) a.Enabled AndAlso SameText(a.TargetType, "Group") AndAlso SameText(a.TargetId, group.GroupId.ToString()))
                result(assignment.PackageId) = assignment
            Next
        Next
        For Each assignment In PackageAssignments.Where(Function(a) a.Enabled AndAlso SameText(a.TargetType, "Device") AndAlso SameText(a.TargetId, device.DeviceId.ToString()))
            result(assignment.PackageId) = assignment
        Next
        Return result
    End Function

    ''' <summary>
    ''' What policy asks of each assigned product on a device, against what the device has.
    ''' </summary>
    Public Function BuildReconciliationRows(device As DeviceRecord) As List(Of PackageReconciliationRowDto)
        Dim rows As New List(Of PackageReconciliationRowDto)()
        For Each pair In GetDesiredAssignments(device)
            Dim assignment = pair.Value
            Dim state = FindDevicePackage(device.DeviceId, pair.Key)
            Dim installed = If(state?.InstalledVersion, String.Empty)
            Dim desiredVersion = If(SameText(assignment.VersionMode, "FixedVersion"), assignment.PackageVersion, GetLatestApprovedVersion(pair.Key))
            Dim row As New PackageReconciliationRowDto With {
                .Product = pair.Key,
                .DesiredIntent = assignment.Intent,
                .DesiredVersion = desiredVersion,
                .ActualState = If(installed.Length > 0, "Installed", "NotInstalled"),
                .ActualVersion = installed,
                .SourceDescription = If(SameText(assignment.TargetType, "Device"), "DirectDevice", $"InheritedGroup: {assignment.TargetName}"),
                .SourceAssignmentId = assignment.AssignmentId,
                .FailureRetry = ToFailureSummary(pair.Key, state?.Failure)
            }
            Dim failure = state?.Failure
            If SameText(assignment.Intent, "Exclude") Then
                row.Decision = "Excluded"
            ElseIf Not SameText(assignment.Intent, "Install") AndAlso Not SameText(assignment.Intent, "Uninstall") Then
                row.Decision = "NoAction"
            ElseIf SameText(assignment.Intent, "Install") AndAlso (FindPackage(pair.Key, desiredVersion) Is Nothing OrElse Not SameText(FindPackage(pair.Key, desiredVersion).Metadata.ApprovalState, PackageApproved)) Then
                row.Decision = "InvalidDesiredState"
                row.Reason = $"No approved version {desiredVersion} of {pair.Key} is in the library."
            ElseIf failure IsNot Nothing AndAlso failure.AttemptCount >= PackageMaxAttempts Then
                row.Decision = "FailedBlocked"
                row.Reason = failure.FailureSummary
            ElseIf failure IsNot Nothing AndAlso failure.NextRetryUtc.GetValueOrDefault() > DateTimeOffset.UtcNow Then
                row.Decision = "RetryDeferred"
                row.Reason = failure.FailureSummary
            ElseIf SameText(assignment.Intent, "Uninstall") Then
                row.Decision = If(installed.Length > 0, "UninstallPlanned", "AlreadyCompliant")
            Else
                row.Decision = If(installed.Length = 0, "InstallPlanned", If(SameText(installed, desiredVersion), "AlreadyCompliant", "UpgradePlanned"))
            End If
            rows.Add(row)
        Next
        Return rows
    End Function

#End Region

End Class
