Imports System.IO
Imports System.IO.Compression
Imports System.Threading
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services
Imports F = Alverix.Studio.Tests.StandInServerFixture

''' <summary>
''' Uploads, the package library and deployment, file sending, the file cache, the script
''' repository and remote execute, through the program's services and StudioAdminConnection
''' against the stand-in server.
''' </summary>
<Collection("LocalAppData")>
Public Class PackageJobTests
    Inherits StandInServerTestBase

    ' The approved product of stubs/AlverixServer/seed.json.
    Private Const SeededProduct As String = "Contoso Agent Tools"
    Private Const SeededApprovedVersion As String = "2.1.0"

    Private ReadOnly _uploads As New StudioUploadService(_connection)
    Private ReadOnly _folder As String = Directory.CreateTempSubdirectory("alverix-packages-").FullName

    Public Overrides Sub Dispose()
        MyBase.Dispose()
        Directory.Delete(_folder, recursive:=True)
    End Sub

    Private Function WriteFile(name As String, text As String) As String
        Dim path = IO.Path.Combine(_folder, name)
        File.WriteAllText(path, text)
        Return path
    End Function

    ''' <summary>
    ''' A zip as the Package Editor's BuildPackageZip writes it: package.json beside content/.
    ''' </summary>
    Private Function WritePackageZip(product As String, version As String) As String
        Dim path = IO.Path.Combine(_folder, $"{product}-{version}.zip")
        Using archive = ZipFile.Open(path, ZipArchiveMode.Create)
            archive.CreateEntry("content/")
            Using writer As New StreamWriter(archive.CreateEntry("package.json").Open())
                writer.Write($"{{""schemaVersion"":2,""product"":""{product}"",""version"":""{version}"",""packageType"":""command"",""architecture"":""x64"",""contentRoot"":""content"",
                              ""install"":{{""command"":""setup.cmd"",""expectedExitCodes"":[0]}},""detection"":{{""operator"":""and"",""rules"":[]}},
                              ""reboot"":{{""behaviour"":""none"",""when"":""waitForNextBoot""}},""delivery"":{{""acquisition"":""serverTransfer"",""installSource"":""clientCache""}},
                              ""dependencies"":{{""installBefore"":[],""installAfter"":[]}}}}")
            End Using
            archive.CreateEntry("content/docs/")
            For Each entry In {"content/setup.cmd", "content/docs/readme.txt"}
                Using writer As New StreamWriter(archive.CreateEntry(entry).Open())
                    writer.Write($"{product} {version}: {entry}")
                End Using
            Next
        End Using
        Return path
    End Function

    Private Async Function ImportAsync(product As String, version As String) As Task(Of StudioPackageImportResult)
        Return Await ImportZipAsync(WritePackageZip(product, version))
    End Function

    Private Async Function ImportZipAsync(zipPath As String) As Task(Of StudioPackageImportResult)
        Dim import = New StudioPackageImportService(_connection, _uploads)
        Dim result = Await import.UploadAndImportAsync($"package.add ""{zipPath}""", Nothing, CancellationToken.None)
        Assert.True(result.Success, result.Message)
        Return result
    End Function

    Private Async Function FindVersionAsync(product As String, version As String) As Task(Of PackageVersionSummaryDto)
        Dim list = Await _connection.GetPackagesAsync(CancellationToken.None)
        Return list.Packages.Where(Function(p) p.Product = product).SelectMany(Function(p) p.Versions).FirstOrDefault(Function(v) v.Version = version)
    End Function

    Private Async Function DevicePackageAsync(deviceId As Guid, product As String) As Task(Of DevicePackageRowDto)
        Return (Await _connection.GetDevicePackagesAsync(deviceId, CancellationToken.None)).Packages.Single(Function(p) p.Product = product)
    End Function

#Region "Uploads and file cache"

    <Fact>
    Public Async Function SecondUploadOfTheSameContentReusesTheServersCopy() As Task
        Await SignInAsync()
        Dim path = WriteFile("report.txt", New String("x"c, 600 * 1024))
        Dim countsSeen As New List(Of Integer)()
        AddHandler _uploads.UploadActivityChanged, Sub(sender, e) countsSeen.Add(_uploads.ActiveUploadCount)

        Dim first = Await _uploads.UploadLocalFileAsync(path, CancellationToken.None)
        Dim second = Await _uploads.UploadLocalFileAsync(WriteFile("copy.txt", File.ReadAllText(path)), CancellationToken.None)

        Assert.True(first.Success, first.Message)
        Assert.False(first.ServerUploadCacheReused)
        Assert.Equal(600 * 1024, first.SizeBytes)
        Assert.True(second.ServerUploadCacheReused)
        Assert.Equal(first.PayloadId, second.PayloadId)
        ' The last activity event tells listeners that no upload is running any more.
        Assert.Equal(0, countsSeen.Last())
    End Function

    <Fact>
    Public Async Function FileCacheListsAnUploadAndDeletesIt() As Task
        Await SignInAsync()
        Dim upload = Await _uploads.UploadLocalFileAsync(WriteFile("tool.exe", "MZ tool"), CancellationToken.None)

        Dim item = (Await _connection.GetServerFileCacheAsync(CancellationToken.None)).Items.Single()
        Assert.Equal(upload.PayloadId, item.PayloadId)
        Assert.Equal(upload.Sha256, item.Sha256)
        Assert.Equal(F.AdminUser, item.UploadedBy)

        Dim deleted = Await _connection.DeleteServerFileCacheItemsAsync({item.PayloadId}, CancellationToken.None)
        Assert.Equal(1, deleted.DeletedCount)
        Assert.Empty((Await _connection.GetServerFileCacheAsync(CancellationToken.None)).Items)
        Assert.False((Await _uploads.UploadLocalFileAsync(WriteFile("tool2.exe", "MZ tool"), CancellationToken.None)).ServerUploadCacheReused)
    End Function

#End Region

#Region "Package library"

    <Fact>
    Public Async Function ImportedPackageIsListedAndAnnounced() As Task
        Await SignInAsync()
        Dim announced As New TaskCompletionSource(Of PackageListChangedAdminEventDto)(TaskCreationOptions.RunContinuationsAsynchronously)
        AddHandler _connection.AdminEventReceived,
            Sub(sender, e)
                If e.EventName = "PackageListChanged" Then announced.TrySetResult(Alverix.Protocol.JsonProtocolSerializer.DeserializeObject(Of PackageListChangedAdminEventDto)(e.PayloadJson))
            End Sub

        Dim result = Await ImportAsync("Fabrikam Viewer", "1.0.0")

        Assert.Equal(("Fabrikam Viewer", "1.0.0", "command"), (result.Product, result.Version, result.PackageType))
        Assert.Equal("Imported", (Await FindVersionAsync("Fabrikam Viewer", "1.0.0")).ApprovalState)
        Dim changed = Await announced.Task.WaitAsync(TimeSpan.FromSeconds(5))
        Assert.Equal("Fabrikam Viewer", changed.Product)
    End Function

    <Fact>
    Public Async Function ContentListNamesTheFilesOfTheContentFolder() As Task
        Await SignInAsync()
        Await ImportAsync("Fabrikam Viewer", "1.0.0")

        Dim content = Await _connection.GetPackageContentListAsync("Fabrikam Viewer", "1.0.0", CancellationToken.None)

        Assert.Equal({"docs/readme.txt", "setup.cmd"}, content.Entries.Select(Function(e) e.RelativePath).OrderBy(Function(p) p))
    End Function

    <Fact>
    Public Async Function MetadataUpdateIsSaved() As Task
        Await SignInAsync()
        Await ImportAsync("Fabrikam Viewer", "1.0.0")
        Dim metadata = (Await _connection.GetPackageAsync("Fabrikam Viewer", "1.0.0", CancellationToken.None)).Package
        metadata.Description = "Viewer for Fabrikam drawings"
        metadata.Version = "1.0.1"

        Dim response = Await _connection.UpdatePackageMetadataAsync("Fabrikam Viewer", "1.0.0", metadata, CancellationToken.None)

        Assert.True(response.Success, response.Message)
        Assert.NotNull(Await FindVersionAsync("Fabrikam Viewer", "1.0.0"))
        Assert.Equal("Viewer for Fabrikam drawings", (Await _connection.GetPackageAsync("Fabrikam Viewer", "1.0.1", CancellationToken.None)).Package.Description)
    End Function

    <Fact>
    Public Async Function ApprovedVersionIsListedApproved() As Task
        Await SignInAsync()
        Await ImportAsync("Fabrikam Viewer", "1.0.0")

        Dim response = Await _connection.SetPackageApprovalStateAsync(New PackageApprovalStateSetRequestDto With {
            .Product = "Fabrikam Viewer", .PackageId = "Fabrikam Viewer", .Version = "1.0.0", .ApprovalState = "Approved"
        }, CancellationToken.None)

        Assert.Equal("Approved", response.NewApprovalState)
        Assert.Equal("Approved", (Await FindVersionAsync("Fabrikam Viewer", "1.0.0")).ApprovalState)
    End Function

    <Fact>
    Public Async Function RenameAndDeleteAProduct() As Task
        Await SignInAsync()
        Await ImportAsync("Fabrikam Viewer", "1.0.0")

        Dim renamed = Await _connection.RenamePackageProductAsync(New PackageRenameProductRequestDto With {.OldProduct = "Fabrikam Viewer", .NewProduct = "Fabrikam Reader"}, CancellationToken.None)
        Assert.True(renamed.Success, renamed.Message)
        Assert.NotNull(Await FindVersionAsync("Fabrikam Reader", "1.0.0"))
        Assert.Null(Await FindVersionAsync("Fabrikam Viewer", "1.0.0"))

        Dim deleted = Await _connection.DeletePackageProductAsync(New PackageDeleteProductRequestDto With {.Product = "Fabrikam Reader"}, CancellationToken.None)
        Assert.True(deleted.Success, deleted.Message)
        Assert.Null(Await FindVersionAsync("Fabrikam Reader", "1.0.0"))
    End Function

    <Fact>
    Public Async Function DownloadedPackageFileHasTheImportedBytes() As Task
        Await SignInAsync()
        Dim zip = WritePackageZip("Fabrikam Viewer", "1.0.0")
        Dim import = Await ImportZipAsync(zip)
        Dim target = Path.Combine(_folder, "download.zip")
        Dim percents As New List(Of Integer)()

        Await _connection.DownloadPackageFileAsync("Fabrikam Viewer", "1.0.0", target, New SynchronousProgress(Sub(p) percents.Add(p)), CancellationToken.None)

        Assert.Equal(File.ReadAllBytes(zip), File.ReadAllBytes(target))
        Assert.Equal(import.SizeBytes, New FileInfo(target).Length)
        Assert.Equal(100, percents.Last())
    End Function

    <Fact>
    Public Async Function ExistingVersionNeedsOverwrite() As Task
        Await SignInAsync()
        Dim zip = WritePackageZip("Fabrikam Viewer", "1.0.0")
        Await ImportZipAsync(zip)
        Dim import = New StudioPackageImportService(_connection, _uploads)

        Dim again = Await import.UploadAndImportAsync($"package.add ""{zip}""", Nothing, CancellationToken.None)
        Assert.False(again.Success)
        Assert.Equal("AlreadyExists", again.Status)
    End Function

#End Region

#Region "Deployment"

    <Fact>
    Public Async Function GroupPolicyIsPreviewedAndAppliedOnAMemberDevice() As Task
        Await SignInAsync()

        Await _connection.CreatePackageAssignmentAsync(New PackageAssignmentMutationRequestDto With {.Assignment = New PackageAssignmentDto With {
            .TargetType = "Group", .TargetId = LabGroup.ToString(), .PackageId = SeededProduct, .Intent = "Install", .VersionMode = "LatestApproved", .Enabled = True
        }}, CancellationToken.None)
        Dim preview = Await _connection.PreviewPackageReconciliationAsync(New PackageReconciliationRequestDto With {.DeviceId = LabPc}, CancellationToken.None)
        Dim applied = Await _connection.ApplyPackageReconciliationAsync(New PackageReconciliationRequestDto With {.DeviceId = LabPc}, CancellationToken.None)
        Dim after = Await _connection.PreviewPackageReconciliationAsync(New PackageReconciliationRequestDto With {.DeviceId = LabPc}, CancellationToken.None)

        Assert.Equal("InstallPlanned", preview.Rows.Single(Function(r) r.Product = SeededProduct).Decision)
        Assert.Equal(SeededApprovedVersion, preview.Rows.Single(Function(r) r.Product = SeededProduct).DesiredVersion)
        ' The device's view of its group's policy, which it may exclude.
        Assert.Equal("InheritedGroup: Lab", preview.Rows.Single(Function(r) r.Product = SeededProduct).SourceDescription)
        Assert.Equal(1, applied.CreatedCount)
        Assert.Equal("AlreadyCompliant", after.Rows.Single(Function(r) r.Product = SeededProduct).Decision)
        Assert.Equal(SeededApprovedVersion, (Await DevicePackageAsync(LabPc, SeededProduct)).InstalledVersion)
    End Function

    <Fact>
    Public Async Function InstallAndUninstallOnADeviceAndOnAGroup() As Task
        Await SignInAsync()
        Dim request = New DevicePackageActionRequestDto With {.DeviceId = LabPc, .Product = SeededProduct}

        Await _connection.InstallDevicePackageAsync(request, CancellationToken.None)
        Assert.Equal("Installed", (Await DevicePackageAsync(LabPc, SeededProduct)).Status)
        Await _connection.UninstallDevicePackageAsync(request, CancellationToken.None)
        Assert.False((Await DevicePackageAsync(LabPc, SeededProduct)).Installed)

        ' LAB-PC-01 is the Lab group's only member.
        Dim groupRequest = New GroupPackageActionRequestDto With {.GroupId = LabGroup, .Product = SeededProduct}
        Dim installed = Await _connection.InstallGroupPackageAsync(groupRequest, CancellationToken.None)
        Assert.True(installed.Success, installed.Message)
        Assert.Equal(1, (Await _connection.GetGroupPackagesAsync(LabGroup, CancellationToken.None)).Packages.Single(Function(p) p.Product = SeededProduct).InstalledCount)
        Await _connection.UninstallGroupPackageAsync(groupRequest, CancellationToken.None)
        Assert.Equal(0, (Await _connection.GetGroupPackagesAsync(LabGroup, CancellationToken.None)).Packages.Single(Function(p) p.Product = SeededProduct).InstalledCount)
    End Function

    <Fact>
    Public Async Function FailedInstallIsRetriedThenReset() As Task
        Await SignInAsync()
        Await _connection.InstallDevicePackageAsync(New DevicePackageActionRequestDto With {.DeviceId = FinancePc, .Product = SeededProduct}, CancellationToken.None)
        Dim failure = (Await DevicePackageAsync(FinancePc, SeededProduct)).FailureRetry
        Assert.Equal(1, failure.AttemptCount)
        ' Deployments' "Open task" finds the failed task by this id.
        Assert.Contains((Await _connection.GetActiveTasksAsync(CancellationToken.None)).Tasks, Function(t) t.TaskId = failure.RelatedTaskId.Value.ToString("D") AndAlso t.IsFailed)
        Dim request = New PackageFailureActionRequestDto With {.DeviceId = FinancePc, .Product = failure.Product, .Version = failure.PackageVersion, .Action = failure.Action, .Source = failure.Source}

        Await _connection.RetryPackageFailureNowAsync(request, CancellationToken.None)
        Assert.Equal(2, (Await DevicePackageAsync(FinancePc, SeededProduct)).FailureRetry.AttemptCount)
        Await _connection.ResetPackageFailureStateAsync(request, CancellationToken.None)

        Dim row = Await DevicePackageAsync(FinancePc, SeededProduct)
        Assert.Null(row.FailureRetry)
        Assert.False(row.Installed)
    End Function

#End Region

#Region "File send"

    <Fact>
    Public Async Function FileIsSentToADeviceAndABadDestinationIsRefusedBeforeUpload() As Task
        Await SignInAsync()
        Dim path = WriteFile("notes.txt", "meeting notes")
        Dim send = New StudioFileSendService(_connection, _uploads)

        Dim refused = Await send.UploadAndSendAsync($"file.send ""{path}"" to LAB-PC-01 ""..\notes.txt""", Nothing, CancellationToken.None)
        Assert.False(refused.Success)
        Assert.Empty((Await _connection.GetServerFileCacheAsync(CancellationToken.None)).Items)

        Dim sent = Await send.UploadAndSendAsync($"file.send ""{path}"" to LAB-PC-01 ""Inbox\notes.txt"" /overwrite", Nothing, CancellationToken.None)
        Assert.True(sent.Success, sent.Message)
        Assert.Equal(("LAB-PC-01", "notes.txt", "Inbox\notes.txt", True), (sent.Target, sent.SourceFileName, sent.DestinationPath, sent.Overwrite))
        Assert.Contains((Await _connection.GetActiveTasksAsync(CancellationToken.None)).Tasks, Function(t) t.TaskType = "Send File" AndAlso t.TargetDeviceId = LabPc)
    End Function

#End Region

#Region "Script repository"

    <Fact>
    Public Async Function ScriptFolderIsCreatedRenamedMovedAndDeleted() As Task
        Await SignInAsync()
        Dim parent = (Await _connection.CreateScriptFolderAsync(Nothing, "Network", CancellationToken.None)).Folder
        Dim child = (Await _connection.CreateScriptFolderAsync(Nothing, "DNS", CancellationToken.None)).Folder

        Await _connection.RenameScriptFolderAsync(child.FolderId, "Name resolution", CancellationToken.None)
        Await _connection.MoveScriptFolderAsync(child.FolderId, parent.FolderId, CancellationToken.None)
        Dim moved = (Await _connection.GetScriptFoldersAsync(CancellationToken.None)).Folders.Single(Function(f) f.FolderId = child.FolderId)
        Assert.Equal(("Name resolution", CType(parent.FolderId, Guid?)), (moved.Name, moved.ParentFolderId))

        Await _connection.DeleteScriptFolderAsync(parent.FolderId, CancellationToken.None)
        Dim remaining = (Await _connection.GetScriptFoldersAsync(CancellationToken.None)).Folders
        Assert.DoesNotContain(remaining, Function(f) f.FolderId = parent.FolderId OrElse f.FolderId = child.FolderId)
    End Function

    <Fact>
    Public Async Function ScriptIsCreatedSavedRenamedDuplicatedMovedAndDeleted() As Task
        Await SignInAsync()
        Dim folderA = (Await _connection.CreateScriptFolderAsync(Nothing, "A", CancellationToken.None)).Folder.FolderId
        Dim folderB = (Await _connection.CreateScriptFolderAsync(Nothing, "B", CancellationToken.None)).Folder.FolderId

        Dim script = (Await _connection.CreateScriptAsync(folderA, "Flush DNS", "PowerShell5", "System", CancellationToken.None)).Script
        script.Content = "Clear-DnsClientCache"
        Await _connection.SaveScriptAsync(script, CancellationToken.None)
        Await _connection.RenameScriptAsync(script.ScriptId, "Flush DNS cache", CancellationToken.None)
        Dim copy = (Await _connection.DuplicateScriptAsync(script.ScriptId, "Flush DNS cache (copy)", CancellationToken.None)).Script
        Await _connection.MoveScriptAsync(copy.ScriptId, folderB, CancellationToken.None)
        Await _connection.DeleteScriptAsync(script.ScriptId, CancellationToken.None)

        Assert.Empty((Await _connection.GetScriptsAsync(folderA, CancellationToken.None)).Scripts)
        Dim moved = (Await _connection.GetScriptsAsync(folderB, CancellationToken.None)).Scripts.Single()
        Assert.Equal("Flush DNS cache (copy)", moved.Name)
        Assert.Equal("Clear-DnsClientCache", (Await _connection.GetScriptAsync(moved.ScriptId, CancellationToken.None)).Script.Content)
    End Function

#End Region

#Region "Remote execute"

    <Fact>
    Public Async Function RemoteExecuteTemplateIsCreatedUpdatedAndDeleted() As Task
        Await SignInAsync()
        Dim created = (Await _connection.CreateRemoteExecuteTemplateAsync(New RemoteExecuteTemplateDto With {.Name = "IP config", .CommandLine = "ipconfig /all", .RunContext = "System"}, CancellationToken.None)).Template
        created.CommandLine = "ipconfig /renew"
        Await _connection.UpdateRemoteExecuteTemplateAsync(created, CancellationToken.None)
        Assert.Equal("ipconfig /renew", (Await _connection.GetRemoteExecuteTemplatesAsync(CancellationToken.None)).Templates.Single(Function(t) t.TemplateId = created.TemplateId).CommandLine)

        Await _connection.DeleteRemoteExecuteTemplateAsync(created.TemplateId, CancellationToken.None)
        Assert.DoesNotContain((Await _connection.GetRemoteExecuteTemplatesAsync(CancellationToken.None)).Templates, Function(t) t.TemplateId = created.TemplateId)
    End Function

    <Fact>
    Public Async Function RemoteExecuteRunsOnADeviceAsATask() As Task
        Await SignInAsync()

        Dim response = Await _connection.StartRemoteExecuteAsync({LabPc}, New RemoteExecuteStartRequestDto With {
            .ExecutionMode = "Command", .CommandLine = "hostname", .RunContext = "System"
        }, CancellationToken.None)

        Assert.Equal(0, response.FailedCount)
        Assert.Contains((Await _connection.GetActiveTasksAsync(CancellationToken.None)).Tasks, Function(t) t.TaskType = "Remote Execute" AndAlso t.ItemName = "hostname" AndAlso t.TargetDeviceId = LabPc)
    End Function

#End Region

    ''' <summary>
    ''' Reports on the caller's thread, unlike Progress(Of T).
    ''' </summary>
    Private NotInheritable Class SynchronousProgress
        Implements IProgress(Of Integer)

        Private ReadOnly _report As Action(Of Integer)

        Public Sub New(report As Action(Of Integer))
            _report = report
        End Sub

        Public Sub Report(value As Integer) Implements IProgress(Of Integer).Report
            _report(value)
        End Sub
    End Class

End Class
