Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services
Imports F = Alverix.Studio.Tests.StandInServerFixture

''' <summary>
''' Audit, server settings and the startup file, licences, external tools and hardware support
''' links through StudioAdminConnection against the stand-in server.
''' </summary>
<Collection("LocalAppData")>
Public Class AdministrationSettingsTests
    Inherits StandInServerTestBase

    Private Function SetSettingAsync(key As String, value As String, Optional reason As String = "") As Task(Of ServerSettingsUpdateResponseDto)
        Return _connection.UpdateServerSettingsAsync({New ServerSettingsUpdateItemDto With {.Key = key, .Value = value}}, _none, reason)
    End Function

    Private Shared Function SettingValue(metadata As ServerSettingsMetadataResponseDto, key As String) As String
        Return metadata.Groups.SelectMany(Function(g) g.Settings).Single(Function(s) s.Key = key).CurrentValue
    End Function

#Region "Audit"

    <Fact>
    Public Async Function AuditQueryFindsTheChangeJustMadeAndItsEvent() As Task
        Await SignInAsync()
        Await _connection.DeleteSecurityUserAsync(F.HelpdeskUser, _none, "Left the team")

        Dim found = Await _connection.QueryAuditAsync(New AuditQueryRequestDto With {.EventType = "security.user.delete", .Target = F.HelpdeskUser}, _none)

        Dim deleted = Assert.Single(found.Events)
        Assert.Equal(F.AdminUser, deleted.Actor)
        Assert.Equal("Left the team", deleted.Reason)
        Assert.Equal("Completed", deleted.Result)
        Assert.False(found.HasMore)
        Dim fetched = Await _connection.GetAuditEventAsync(deleted.EventId, _none)
        Assert.True(fetched.Success)
        Assert.Equal(deleted.Message, fetched.Event.Message)
        Dim export = Await _connection.ExportAuditCsvAsync(New AuditExportCsvRequestDto With {.Query = New AuditQueryRequestDto With {.EventType = "security.user.delete"}}, _none)
        Assert.Contains(",security.user.delete,", export.CsvContent)
    End Function

    <Fact>
    Public Async Function RequiredReasonIsAdvertisedToStudio() As Task
        Await SignInAsync()
        Await SetSettingAsync("config.audit.requireReasonForSensitiveActions", "True")
        Await SetSettingAsync("config.audit.minimumReasonLength", "12", "Audit policy change")

        Dim requirement = Await StudioReasonPromptService.GetRequirementAsync(_connection, "security.user.delete", _none)
        Assert.True(requirement.IsRequired)
        Assert.Equal(12, requirement.MinimumLength)
        Assert.False((Await StudioReasonPromptService.GetRequirementAsync(_connection, "security.role.create", _none)).IsRequired)
    End Function

#End Region

#Region "Settings and the startup file"

    <Fact>
    Public Async Function UpdatedSettingIsReadBackAndWrittenToTheStartupFile() As Task
        Await SignInAsync()

        Dim updated = Await SetSettingAsync("config.wakeonlanport", "7")

        Assert.Empty(updated.Errors)
        Assert.Equal("7", SettingValue(Await _connection.GetServerSettingsMetadataAsync(_none), "config.wakeonlanport"))
        Assert.Contains("config.wakeonlanport = 7", (Await _connection.GetServerStartupConfigAsync(_none)).Content)
        ' The Server page builds its file-transfer section from this group.
        Assert.Contains((Await _connection.GetServerSettingsMetadataAsync(_none)).Groups, Function(g) g.Key = "FileTransfers")
    End Function

    <Fact>
    Public Async Function SavedStartupFileIsApplied() As Task
        Await SignInAsync()
        Dim loaded = Await _connection.GetServerStartupConfigAsync(_none)

        Dim saved = Await _connection.SaveServerStartupConfigAsync(loaded.Content & "config.lostafterseconds = 7200" & Environment.NewLine, loaded.ContentHashSha256, _none)

        Assert.True(saved.Success)
        Assert.Equal("7200", SettingValue(Await _connection.GetServerSettingsMetadataAsync(_none), "config.lostafterseconds"))
    End Function

    <Fact>
    Public Async Function DiagnosticsDescribeTheRunningServer() As Task
        Await SignInAsync()

        Await SetSettingAsync("config.audit.mode", "off")

        Dim diagnostics = Await _connection.GetSettingsDiagnosticsAsync(_none)

        Assert.Equal(_fixture.Server.Port, diagnostics.Network.AdminListenerPort)
        Assert.Equal("Off", diagnostics.Audit.Status)
    End Function

#End Region

#Region "Licences"

    <Fact>
    Public Async Function AddedLicenceIsRefused() As Task
        Await SignInAsync()

        Dim added = Await _connection.AddLicenceAsync("ALVX-ANY-TOKEN", _none)

        Assert.False(added.Success)
    End Function

#End Region

#Region "External tools and hardware support links"

    <Fact>
    Public Async Function ExternalToolIsCreatedUpdatedHiddenAndDeleted() As Task
        Await SignInAsync()
        Dim draft As New ExternalToolDto With {.Name = "Ping", .CommandTemplate = "ping {device.ip}", .Visibility = "Personal", .Enabled = True, .AvailableOnManagedDevices = True}

        Dim created = Await _connection.CreateExternalToolAsync(draft, _none)
        draft.ToolId = created.ToolId
        draft.Name = "Ping device"
        Await _connection.UpdateExternalToolAsync(draft, _none)
        Await _connection.SetExternalToolPreferenceAsync(created.ToolId, True, False, 5, _none)

        Dim tool = Assert.Single((Await _connection.GetExternalToolsAsync(_none)).Tools)
        Assert.Equal("Ping device", tool.Name)
        Assert.True(tool.Hidden)

        Await _connection.DeleteExternalToolAsync(created.ToolId, _none)
        Assert.Empty((Await _connection.GetExternalToolsAsync(_none)).Tools)
    End Function

    <Fact>
    Public Async Function HardwareSupportLinkIsCreatedPreviewedResolvedAndDeleted() As Task
        Await SignInAsync()
        Dim rule As New HardwareSupportLinkRuleDto With {
            .Name = "Dell", .Enabled = True, .ManufacturerMatch = "Dell", .MatchMode = "StartsWith",
            .ModelUrlTemplate = "https://support.example/dell/{model}",
            .ModelFormatting = New HardwareSupportLinkFormattingDto With {.Lowercase = True, .SpaceHandling = "Hyphen"},
            .SerialUrlTemplate = "https://support.example/dell/tag/{serial}"
        }

        Dim created = Await _connection.CreateHardwareSupportLinkAsync(rule, _none)
        Dim preview = Await _connection.PreviewHardwareSupportLinkAsync(rule, "Dell Inc.", "Latitude 5440", "", _none)
        Dim lab = Await _connection.ResolveHardwareSupportLinksAsync(LabPc, "", "", "", _none)

        Assert.Equal("https://support.example/dell/latitude-5440", preview.ModelUrl)
        Assert.Equal("https://support.example/dell/tag/7XK2P93", lab.SerialUrl)
        Await _connection.DeleteHardwareSupportLinkAsync(created.RuleId, _none)
        Assert.Empty((Await _connection.GetHardwareSupportLinksAsync(_none)).Rules)
    End Function

#End Region

End Class
