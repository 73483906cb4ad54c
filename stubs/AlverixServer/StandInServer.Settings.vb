' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. Server settings, the startup file and the settings diagnostics.
Imports Alverix.Protocol.Admin

Partial Public NotInheritable Class StandInServer

    Private Shared ReadOnly SettingsViewPermissions As String() = {"Settings.View", "Settings.Manage", "Settings.Server.View", "Settings.Server.Manage"}

    Private Sub RegisterSettingsKinds()
        ' Every signed-in user reads the metadata: it carries the audit-reason policy that
        ' Studio's reason prompt checks before any sensitive action.
        Register(Of ServerSettingsMetadataGetRequestDto)("Server.Settings.Metadata.Get", Function(s, r) Ok(State.BuildSettingsMetadata()))
        Register(Of ServerSettingsUpdateRequestDto)("Server.Settings.Update", AddressOf UpdateServerSettings,
                                                    ServerState.SettingDefinitions.SelectMany(Function(d) d.ManagePermissions).Distinct().ToArray())
        Register(Of ServerStartupConfigGetRequestDto)("Server.StartupConfig.Get", Function(s, r) Ok(BuildStartupConfigResponse()), SettingsViewPermissions)
        Register(Of ServerStartupConfigSaveRequestDto)("Server.StartupConfig.Save", AddressOf SaveStartupConfig, "Settings.Manage", "Settings.Server.Manage")
        Register(Of SettingsDiagnosticsGetRequestDto)("Settings.Diagnostics.Get", AddressOf GetSettingsDiagnostics,
                                                      "Settings.Diagnostics.View", "Settings.Diagnostics.Manage", "Settings.View", "Settings.Manage")
    End Sub

    ''' <summary>
    ''' Checks every item first: an unknown key or a value out of range changes nothing and comes
    ''' back in Errors. A key the user may not manage refuses the whole request.
    ''' </summary>
    Private Function UpdateServerSettings(session As AdminSession, request As ServerSettingsUpdateRequestDto) As AdminResponseEnvelope
        Dim refusal = RefuseWithoutReason("config.settings.update", request?.Reason)
        If refusal IsNot Nothing Then Return refusal
        Dim response As New ServerSettingsUpdateResponseDto()
        Dim accepted As New List(Of KeyValuePair(Of String, String))()
        For Each item In If(request?.Settings, New List(Of ServerSettingsUpdateItemDto)())
            Dim definition = ServerState.FindSettingDefinition(item?.Key)
            If definition Is Nothing Then
                response.Errors.Add($"Unknown setting '{item?.Key}'.")
                Continue For
            End If
            If Not State.HasAnyPermission(session.User, definition.ManagePermissions) Then
                Return Fail("AccessDenied", $"Changing {definition.Key} needs the permission {String.Join(" or ", definition.ManagePermissions)}.")
            End If
            Dim errorMessage As String = Nothing
            Dim value = ServerState.NormalizeSettingValue(definition, item.Value, errorMessage)
            If value Is Nothing Then
                response.Errors.Add(errorMessage)
            Else
                accepted.Add(New KeyValuePair(Of String, String)(definition.Key, value))
            End If
        Next

        If response.Errors.Count > 0 Then
            response.StatusMessage = "No settings were changed."
        Else
            Dim changes = accepted.Where(Function(p) p.Value <> State.GetSetting(p.Key)).Select(Function(p) $"{p.Key}: {State.GetSetting(p.Key)} -> {p.Value}").ToList()
            State.ApplySettings(accepted, writeToStartup:=True)
            If changes.Count > 0 Then
                State.RecordAudit(session, "config.settings.update", "Settings", "ServerSettings", ServerState.StartupFileName, "Server settings", String.Join("; ", changes), request.Reason)
            End If
            response.StatusMessage = $"{changes.Count} setting(s) changed, saved to {ServerState.StartupFileName} and applied."
        End If
        response.Metadata = State.BuildSettingsMetadata()
        Return Ok(response)
    End Function

    Private Function BuildStartupConfigResponse() As ServerStartupConfigResponseDto
        Return New ServerStartupConfigResponseDto With {
            .Content = State.StartupContent,
            .StartupFilePath = ServerState.StartupFileName,
            .FileExists = True,
            .LastModifiedUtc = State.StartupModifiedUtc,
            .FileSizeBytes = Text.Encoding.UTF8.GetByteCount(State.StartupContent),
            .ContentHashSha256 = ServerState.HashStartupContent(State.StartupContent),
            .StatusMessage = $"{ServerState.StartupFileName} is kept in the stand-in server's memory."
        }
    End Function

    ''' <summary>
    ''' Saves only over the content the editor loaded (its hash must match), then applies the
    ''' recognised settings; unknown lines and values out of range are kept and reported.
    ''' </summary>
    Private Function SaveStartupConfig(session As AdminSession, request As ServerStartupConfigSaveRequestDto) As AdminResponseEnvelope
        If String.IsNullOrWhiteSpace(request?.Content) Then Return Fail("InvalidRequest", $"{ServerState.StartupFileName} content cannot be empty.")
        If Not String.Equals(request.PreviousContentHashSha256, ServerState.HashStartupContent(State.StartupContent), StringComparison.OrdinalIgnoreCase) Then
            Return Fail("StartupConfigChanged", $"{ServerState.StartupFileName} was changed on the Server since it was loaded. Reload it before saving.")
        End If
        Dim refusal = RefuseWithoutReason("server.startupconfig.save", request.Reason)
        If refusal IsNot Nothing Then Return refusal

        Dim response As New ServerStartupConfigSaveResponseDto With {.Success = True, .StartupFilePath = ServerState.StartupFileName}
        Dim accepted As New List(Of KeyValuePair(Of String, String))()
        Dim lines = ServerState.SplitLines(request.Content)
        For index = 0 To lines.Count - 1
            Dim pair = ServerState.ParseStartupLine(lines(index))
            If pair.Key Is Nothing Then Continue For
            Dim definition = ServerState.FindSettingDefinition(pair.Key)
            Dim errorMessage As String = Nothing
            Dim value = If(definition Is Nothing, Nothing, ServerState.NormalizeSettingValue(definition, pair.Value, errorMessage))
            If value Is Nothing Then
                response.Warnings.Add($"Line {index + 1} is not applied: {If(definition Is Nothing, $"unknown setting '{pair.Key}'", errorMessage)}")
            Else
                accepted.Add(New KeyValuePair(Of String, String)(definition.Key, value))
            End If
        Next
        State.StartupContent = request.Content
        State.StartupModifiedUtc = DateTimeOffset.UtcNow
        State.ApplySettings(accepted, writeToStartup:=False)
        State.RecordAudit(session, "server.startupconfig.save", "Settings", "StartupConfig", ServerState.StartupFileName, ServerState.StartupFileName,
                          $"Saved {lines.Count} line(s); {accepted.Count} setting(s) applied.", request.Reason)

        Dim saved = BuildStartupConfigResponse()
        response.LastModifiedUtc = saved.LastModifiedUtc
        response.FileSizeBytes = saved.FileSizeBytes
        response.ContentHashSha256 = saved.ContentHashSha256
        response.StatusMessage = $"{ServerState.StartupFileName} saved; {accepted.Count} setting(s) applied."
        Return Ok(response)
    End Function

    Private Function GetSettingsDiagnostics(session As AdminSession, request As SettingsDiagnosticsGetRequestDto) As AdminResponseEnvelope
        Dim lines = ServerState.SplitLines(State.StartupContent)
        Dim keys = lines.Select(Function(l) ServerState.ParseStartupLine(l).Key).ToList()
        Dim recognised = keys.Where(Function(k) ServerState.FindSettingDefinition(k) IsNot Nothing).Count()
        Dim blank = keys.Where(Function(k) k Is Nothing).Count()
        Dim retentionCutoff = DateTimeOffset.UtcNow.AddDays(-State.GetSettingInteger(ServerState.AuditRetentionDaysKey))
        Dim memoryNote = "The stand-in server keeps its state in memory; it writes nothing to disk but its certificate file."
        Return Ok(New SettingsDiagnosticsResponseDto With {
            .Network = New SettingsNetworkDiagnosticsDto With {
                .AdminListenerPort = Port,
                .AdminListenerEndpoint = $"127.0.0.1:{Port}",
                .IsAdminListenerRunning = True,
                .AdminListenerStatus = "Running",
                .IsClientListenerRunning = False,
                .ClientListenerStatus = "Not running",
                .SourceNotes = "The stand-in server accepts admin connections only; it has no agents.",
                .Warning = String.Empty
            },
            .Startup = New SettingsStartupDiagnosticsDto With {
                .StartupScriptPath = ServerState.StartupFileName,
                .Exists = True,
                .Status = "Loaded",
                .LastModifiedUtc = State.StartupModifiedUtc,
                .SizeBytes = Text.Encoding.UTF8.GetByteCount(State.StartupContent),
                .RecognizedLineCount = recognised,
                .UnknownLineCount = keys.Count - recognised - blank,
                .CommentOrBlankLineCount = blank
            },
            .Audit = New SettingsAuditDiagnosticsDto With {
                .AuditStoreType = "Memory",
                .Exists = True,
                .Status = If(State.GetSetting(ServerState.AuditModeKey) = "off", "Off", "Recording"),
                .AuditMode = State.GetSetting(ServerState.AuditModeKey),
                .AuditRetentionDays = State.GetSettingInteger(ServerState.AuditRetentionDaysKey),
                .RetentionCleanupStatus = "Not run",
                .RetentionCleanupEligibleRows = State.AuditEvents.Where(Function(e) e.TimestampUtc < retentionCutoff).Count(),
                .RetentionCleanupCutoffUtc = retentionCutoff,
                .RequireReasonForSensitiveActions = State.GetSettingBoolean(ServerState.AuditRequireReasonKey),
                .MinimumReasonLength = State.GetSettingInteger(ServerState.AuditMinimumReasonLengthKey),
                .EventCount = State.AuditEvents.Count,
                .OldestEventUtc = State.AuditEvents.FirstOrDefault()?.TimestampUtc,
                .NewestEventUtc = State.AuditEvents.LastOrDefault()?.TimestampUtc
            },
            .Storage = New SettingsStorageDiagnosticsDto With {.Warning = memoryNote},
            .Paths = New SettingsServerPathsDiagnosticsDto With {.Warning = memoryNote},
            .Certificate = New SettingsCertificateDiagnosticsDto With {
                .CertificateStore = If(CertificatePath, "Made at start-up"),
                .Exists = True,
                .Status = "Valid",
                .Subject = Certificate.Subject,
                .Thumbprint = CertificateFingerprint,
                .NotBeforeUtc = New DateTimeOffset(Certificate.NotBefore.ToUniversalTime()),
                .NotAfterUtc = New DateTimeOffset(Certificate.NotAfter.ToUniversalTime())
            }
        })
    End Function

    ''' <summary>
    ''' A refusal when the audit-reason policy needs a longer reason for this command; Nothing
    ''' when the command may go ahead. Every area's handlers may use it.
    ''' </summary>
    Friend Function RefuseWithoutReason(commandName As String, reason As String) As AdminResponseEnvelope
        Dim refusal = State.GetReasonRefusal(commandName, reason)
        Return If(refusal Is Nothing, Nothing, Fail("ReasonRequired", refusal))
    End Function

End Class
