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
    End Function

    <Fact>
    Public Async Function AuditExportIsCappedAndQuotesItsFields() As Task
        Await SignInAsync()
        For Each role In {"First", "Second", "Third"}
            Await _connection.CreateSecurityRoleAsync(role, "", _none)
        Next
        Await _connection.DeleteSecurityRoleAsync("Third", _none, "Merged, as ""planned""")

        Dim export = Await _connection.ExportAuditCsvAsync(New AuditExportCsvRequestDto With {.Query = New AuditQueryRequestDto With {.Category = "Security"}, .MaxRows = 3}, _none)

        Assert.True(export.Success)
        Assert.Equal(3, export.RowCount)
        Assert.Equal(4, export.TotalMatchingCount)
        Assert.True(export.Truncated)
        Dim lines = export.CsvContent.Split(Environment.NewLine, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(4, lines.Length)
        Assert.StartsWith("TimestampUtc,EventId,EventType", lines(0))
        Assert.Contains(",security.role.delete,", lines(1))
        Assert.Contains(",""Merged, as """"planned"""""",", lines(1))
    End Function

    <Fact>
    Public Async Function RequiredReasonIsAdvertisedToStudioAndEnforced() As Task
        Await SignInAsync()
        Await SetSettingAsync("config.audit.requireReasonForSensitiveActions", "True")
        Await SetSettingAsync("config.audit.minimumReasonLength", "12", "Audit policy change")

        Dim requirement = Await StudioReasonPromptService.GetRequirementAsync(_connection, "security.user.delete", _none)
        Assert.True(requirement.IsRequired)
        Assert.Equal(12, requirement.MinimumLength)
        Assert.False((Await StudioReasonPromptService.GetRequirementAsync(_connection, "security.role.create", _none)).IsRequired)

        Dim refused = Await Assert.ThrowsAsync(Of StudioAdminRequestException)(Function() _connection.DeleteSecurityUserAsync(F.HelpdeskUser, _none, "too short"))
        Assert.Equal("ReasonRequired", refused.ErrorCode)
        Await _connection.DeleteSecurityUserAsync(F.HelpdeskUser, _none, "Account closed by HR")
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
    End Function

    <Fact>
    Public Async Function InvalidValuesChangeNothingAndAKeyOutsideYourAreaIsDenied() As Task
        Await SignInAsync()
        Dim response = Await _connection.UpdateServerSettingsAsync({
            New ServerSettingsUpdateItemDto With {.Key = "config.wakeonlanport", .Value = "7"},
            New ServerSettingsUpdateItemDto With {.Key = "config.audit.mode", .Value = "loud"},
            New ServerSettingsUpdateItemDto With {.Key = "config.lostafterseconds", .Value = "59"}}, _none)
        Assert.Equal(2, response.Errors.Count)
        Assert.Equal("9", SettingValue(response.Metadata, "config.wakeonlanport"))

        Await _connection.CreateSecurityUserAsync("clientadmin", "", "Client-Admin-2024", _none)
        Await _connection.CreateSecurityRoleAsync("Client settings", "", _none)
        Await _connection.SetSecurityRolePermissionAsync("Client settings", "Settings.Client.Manage", True, _none)
        Await _connection.SetSecurityUserRoleAsync("clientadmin", "Client settings", True, _none)
        Await SignInAsync("clientadmin", "Client-Admin-2024")
        Await SetSettingAsync("config.client.remoteDesktop.defaultPort", "3390")
        Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() SetSettingAsync("config.audit.mode", "off"))
        Assert.Equal("full", SettingValue(Await _connection.GetServerSettingsMetadataAsync(_none), "config.audit.mode"))
    End Function

    <Fact>
    Public Async Function StartupFileSavesOverTheLoadedVersionOnly() As Task
        Await SignInAsync()
        Dim loaded = Await _connection.GetServerStartupConfigAsync(_none)

        Dim saved = Await _connection.SaveServerStartupConfigAsync(loaded.Content & "config.lostafterseconds = 7200" & Environment.NewLine & "bogus line" & Environment.NewLine, loaded.ContentHashSha256, _none)

        Assert.True(saved.Success)
        Assert.Single(saved.Warnings)
        Assert.Equal("7200", SettingValue(Await _connection.GetServerSettingsMetadataAsync(_none), "config.lostafterseconds"))
        Dim stale = Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() _connection.SaveServerStartupConfigAsync("config.wakeonlanport = 7", loaded.ContentHashSha256, _none))
        Assert.Contains("changed", stale.Message)
        Assert.Equal(saved.ContentHashSha256, (Await _connection.GetServerStartupConfigAsync(_none)).ContentHashSha256)
    End Function

    <Fact>
    Public Async Function DiagnosticsDescribeTheRunningServer() As Task
        Await SignInAsync()
        Await SetSettingAsync("config.wakeonlanport", "7")

        Dim diagnostics = Await _connection.GetSettingsDiagnosticsAsync(_none)

        Assert.Equal(_fixture.Server.Port, diagnostics.Network.AdminListenerPort)
        Assert.Equal(_fixture.Server.CertificateFingerprint, diagnostics.Certificate.Thumbprint)
        Assert.Equal(1, diagnostics.Audit.EventCount)
        Assert.Equal(Alverix.StandIn.ServerState.SettingDefinitions.Length, diagnostics.Startup.RecognizedLineCount)
    End Function

#End Region

#Region "Licences"

    <Fact>
    Public Async Function LicenceSummaryHasNoCapacityAndLicencesAreRefused() As Task
        Await SignInAsync()

        Dim summary = Await _connection.GetLicenceSummaryAsync(_none)
        Assert.Equal(0, summary.TotalAllowance)
        Assert.Equal(3, summary.ApprovedActiveDeviceCount)
        Assert.Equal("RestrictedOverLimit", summary.ComplianceState)
        Assert.Equal(3, summary.OverLimitBy)

        Dim added = Await _connection.AddLicenceAsync("ALVX-ANY-TOKEN", _none)
        Assert.False(added.Success)
        Assert.Equal(0, added.Summary.TotalAllowance)
        Dim removed = Await _connection.RemoveLicenceAsync("licence-1", _none)
        Assert.False(removed.Success)
        Assert.Equal("RestrictedOverLimit", removed.Summary.ComplianceState)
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
        Assert.Equal(5, tool.EffectiveSortOrder)
        Assert.False(tool.IsReadOnly)

        Await _connection.DeleteExternalToolAsync(created.ToolId, _none)
        Assert.Empty((Await _connection.GetExternalToolsAsync(_none)).Tools)
    End Function

    <Fact>
    Public Async Function PersonalToolsStayWithTheirOwnerAndGlobalOnesNeedGlobalRights() As Task
        Await SignInAsync()
        Await _connection.CreateExternalToolAsync(New ExternalToolDto With {.Name = "Admin's own", .CommandTemplate = "mstsc", .Visibility = "Personal"}, _none)
        Await _connection.CreateExternalToolAsync(New ExternalToolDto With {.Name = "Shared", .CommandTemplate = "ping {device.ip}", .Visibility = "Global"}, _none)
        Await _connection.CreateSecurityRoleAsync("Tool users", "", _none)
        Await _connection.SetSecurityRolePermissionAsync("Tool users", "ExternalTools.ManageOwn", True, _none)
        Await _connection.SetSecurityUserRoleAsync(F.HelpdeskUser, "Tool users", True, _none)

        Await SignInAsync(F.HelpdeskUser, F.HelpdeskPassword)
        Dim globalTool = Assert.Single((Await _connection.GetExternalToolsAsync(_none)).Tools)
        Assert.Equal("Shared", globalTool.Name)
        Assert.True(globalTool.IsReadOnly)
        globalTool.Name = "Renamed"
        Assert.True((Await Assert.ThrowsAsync(Of StudioAdminRequestException)(Function() _connection.UpdateExternalToolAsync(globalTool, _none))).IsAuthorizationDenied)
        Assert.True((Await Assert.ThrowsAsync(Of StudioAdminRequestException)(Function() _connection.CreateExternalToolAsync(New ExternalToolDto With {.Name = "Mine", .CommandTemplate = "calc", .Visibility = "Global"}, _none))).IsAuthorizationDenied)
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
        Dim finance = Await _connection.ResolveHardwareSupportLinksAsync(FinancePc, "LENOVO", "ThinkPad T14 Gen 3", "PF3K8Q2M", _none)

        Assert.Equal("https://support.example/dell/latitude-5440", preview.ModelUrl)
        Assert.Equal(String.Empty, preview.SerialUrl)
        Assert.Equal("https://support.example/dell/optiplex-7010", lab.ModelUrl)
        Assert.Equal("https://support.example/dell/tag/7XK2P93", lab.SerialUrl)
        Assert.Equal(String.Empty, finance.ModelUrl)
        Await _connection.DeleteHardwareSupportLinkAsync(created.RuleId, _none)
        Assert.Empty((Await _connection.GetHardwareSupportLinksAsync(_none)).Rules)
    End Function

#End Region

End Class
