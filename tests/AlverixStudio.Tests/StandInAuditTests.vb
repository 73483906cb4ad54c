Imports System.IO
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services
Imports F = Alverix.Studio.Tests.StandInServerFixture

''' <summary>
''' The audit of the device and package areas' changes, the audit-reason policy on device
''' commands, and the Server console's file.send /cache, through StudioAdminConnection against the
''' stand-in server.
''' </summary>
<Collection("LocalAppData")>
Public Class StandInAuditTests
    Inherits StandInServerTestBase

    <Fact>
    Public Async Function DeviceActionAndGroupChangeAreAuditedWithWhoWhatAndWhy() As Task
        Await SignInAsync()
        Await _connection.RebootDevicesAsync({LabPc}, _none, "Patch window", False)
        Await _connection.CreateGroupAsync("Kiosks", _none)

        ' The device window's audit page asks by the device id.
        Dim reboot = Assert.Single((Await _connection.QueryAuditAsync(New AuditQueryRequestDto With {.Target = LabPc.ToString("D")}, _none)).Events)
        Assert.Equal(F.AdminUser, reboot.Actor)
        Assert.Equal("device.reboot", reboot.EventType)
        Assert.Equal("Patch window", reboot.Reason)
        Assert.Equal(LabPc, reboot.TargetDeviceId)
        Dim created = Assert.Single((Await _connection.QueryAuditAsync(New AuditQueryRequestDto With {.EventType = "group.create"}, _none)).Events)
        Assert.Equal(F.AdminUser, created.Actor)
        Assert.Equal("Kiosks", created.TargetName)
    End Function

    <Fact>
    Public Async Function DeviceCommandWithoutTheRequiredReasonIsRefusedAndRunsNothing() As Task
        Await SignInAsync()
        Await _connection.UpdateServerSettingsAsync({New ServerSettingsUpdateItemDto With {.Key = "config.audit.requireReasonForSensitiveActions", .Value = "True"}}, _none)

        Dim refused = Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() _connection.RebootDevicesAsync({LabPc}, _none, "", False))

        Assert.StartsWith("device.reboot needs a reason", refused.Message)
        Assert.Empty((Await _connection.GetActiveTasksAsync(_none)).Tasks)
        Assert.Equal(1, (Await _connection.RebootDevicesAsync({LabPc}, _none, "Stuck update", False)).Results.Count)
    End Function

    <Fact>
    Public Async Function ConsoleSendsACachedFileAsATaskAndRefusesABadDestination() As Task
        Await SignInAsync()
        Dim localFile = Path.Combine(Directory.CreateTempSubdirectory("alverix-audit-").FullName, "notes.txt")
        File.WriteAllText(localFile, "release notes")
        Dim upload = Await New StudioUploadService(_connection).UploadLocalFileAsync(localFile, _none)
        Assert.True(upload.Success, upload.Message)

        Dim sent = Await _connection.ExecuteConsoleCommandAsync($"file.send /cache {upload.PayloadId:D} to {LabPc:D} ""Temp\notes.txt"" /overwrite", _none)
        Dim refused = Await _connection.ExecuteConsoleCommandAsync($"file.send /cache notes.txt to {LabPc:D} ""..\notes.txt""", _none)

        Assert.Equal(0, sent.ExitCode)
        Dim task = Assert.Single((Await _connection.GetActiveTasksAsync(_none)).Tasks)
        Assert.Equal("Send File", task.TaskType)
        Assert.Equal(LabPc, task.TargetDeviceId)
        Assert.Equal("notes.txt", task.ItemName)
        Assert.True(task.IsCompleted)
        Assert.Equal(1, refused.ExitCode)
        Assert.Equal("Red", Assert.Single(Assert.Single(refused.Output.Lines).Segments).ForegroundColor)
        Assert.Equal("file.send", Assert.Single((Await _connection.QueryAuditAsync(New AuditQueryRequestDto With {.Target = LabPc.ToString("D")}, _none)).Events).EventType)
        Directory.Delete(Path.GetDirectoryName(localFile), recursive:=True)
    End Function

End Class
