' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. Its configuration settings and the startup file (Startup.lvb) that holds them, both
' kept in memory.
Imports System.Globalization
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports Alverix.Protocol.Admin

''' <summary>
''' One setting the server knows: its group, its kind of value (Integer with a range, Boolean,
''' Choice among fixed values, or an IPv4 Address), its default, and who may change it.
''' </summary>
Public NotInheritable Class ServerSettingDefinition
    Public Property Group As String
    Public Property Key As String
    Public Property DisplayName As String
    Public Property Description As String
    Public Property Kind As String
    Public Property DefaultValue As String
    Public Property Minimum As Integer
    Public Property Maximum As Integer
    Public Property Choices As String() = {}
    Public Property ManagePermissions As String()
End Class

Partial Public NotInheritable Class ServerState

    Public Const AuditModeKey As String = "config.audit.mode"
    Public Const AuditRetentionDaysKey As String = "config.audit.retentionDays"
    Public Const AuditRequireReasonKey As String = "config.audit.requireReasonForSensitiveActions"
    Public Const AuditMinimumReasonLengthKey As String = "config.audit.minimumReasonLength"
    Public Const StartupFileName As String = "Startup.lvb"

    Private Shared ReadOnly ServerManagePermissions As String() = {"Settings.Manage", "Settings.Server.Manage"}

    ''' <summary>
    ''' The settings Studio reads and writes, by the keys it uses.
    ''' </summary>
    Public Shared ReadOnly SettingDefinitions As ServerSettingDefinition() = {
        IntegerSetting("DeviceState", "config.statusmonitorintervalseconds", "Status monitor interval (seconds)", "How often device states are re-evaluated.", 30, 5, 3600),
        IntegerSetting("DeviceState", "config.timedoutafterseconds", "Timed out after (seconds)", "Silence after which a device shows as timed out.", 120, 10, 86400),
        IntegerSetting("DeviceState", "config.lostafterseconds", "Lost after (seconds)", "Silence after which a device shows as lost.", 86400, 60, 2592000),
        New ServerSettingDefinition With {.Group = "WakeOnLan", .Key = "config.wakeonlanbroadcastaddress", .DisplayName = "Wake-on-LAN broadcast address", .Description = "IPv4 address the magic packet is sent to.", .Kind = "Address", .DefaultValue = "255.255.255.255", .ManagePermissions = ServerManagePermissions},
        IntegerSetting("WakeOnLan", "config.wakeonlanport", "Wake-on-LAN port", "UDP port of the magic packet.", 9, 1, 65535),
        IntegerSetting("WakeOnLan", "config.wakefollowupseconds", "Wake follow-up (seconds)", "How long a wake task waits for the device to appear.", 120, 0, 3600),
        ChoiceSetting("Audit", AuditModeKey, "Audit mode", "off records nothing; minimum and full record every change.", "full", {"off", "minimum", "full"}),
        IntegerSetting("Audit", AuditRetentionDaysKey, "Audit retention (days)", "How long audit events are kept.", 365, 1, 3650),
        BooleanSetting("Audit", AuditRequireReasonKey, "Require reason for sensitive actions", "Sensitive commands are refused without a reason.", False, ServerManagePermissions),
        IntegerSetting("Audit", AuditMinimumReasonLengthKey, "Minimum reason length", "Characters a required reason needs at least.", 10, 1, 500),
        ChoiceSetting("Auth", "config.auth.twoFactor.mode", "Two-factor mode", "off, optional or required for administrators.", "optional", {"off", "optional", "required"}),
        BooleanSetting("PackagePolicyAutomaticEnforcement", "config.packagepolicyautomaticenforcementenabled", "Automatic enforcement", "Package policy is enforced on a schedule.", False, {"package.policy.automatic_enforcement.manage"}),
        IntegerSetting("PackagePolicyAutomaticEnforcement", "config.packagepolicyautomaticenforcementintervalminutes", "Enforcement interval (minutes)", "Time between enforcement runs.", 60, 5, 1440, {"package.policy.automatic_enforcement.manage"}),
        BooleanSetting("PackagePolicyAutomaticEnforcement", "config.packagepolicyautomaticenforcementondeviceonline", "Enforce when a device comes online", "A device coming online is enforced at once.", False, {"package.policy.automatic_enforcement.manage"}),
        IntegerSetting("PackagePolicyAutomaticEnforcement", "config.packagepolicyautomaticenforcementmaxtasksperrun", "Maximum tasks per run", "Cap on the tasks one run starts.", 50, 1, 1000, {"package.policy.automatic_enforcement.manage"}),
        IntegerSetting("Uploads", "config.uploads.maxsinglemegabytes", "Largest upload (MB)", "Largest single file Studio may upload.", 2048, 1, 102400),
        IntegerSetting("FileTransfers", "config.transfers.maxsinglemegabytes", "Largest file transfer (MB)", "Largest single file sent to a device.", 2048, 1, 102400),
        BooleanSetting("FileTransfers", "config.transfers.allowFullClientDestinationPaths", "Allow full destination paths", "Files may be sent to any path, not only the device's transfer folder.", False, ServerManagePermissions),
        IntegerSetting("Client", "config.client.remoteDesktop.defaultPort", "Remote Desktop default port", "Port Studio connects Remote Desktop to.", 3389, 1, 65535, {"Settings.Manage", "Settings.Client.Manage"})
    }

    Private ReadOnly _settingValues As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' The text of Startup.lvb, one "key = value" line per setting; comments start with # or '.
    ''' </summary>
    Public Property StartupContent As String
    Public Property StartupModifiedUtc As DateTimeOffset

    Private Sub LoadSettings()
        For Each definition In SettingDefinitions
            _settingValues(definition.Key) = definition.DefaultValue
        Next
        StartupContent = "# " & StartupFileName & ": the settings the Alverix Server starts with." & Environment.NewLine &
                         String.Concat(SettingDefinitions.Select(Function(d) $"{d.Key} = {d.DefaultValue}{Environment.NewLine}"))
        StartupModifiedUtc = StartedUtc
    End Sub

    Public Shared Function FindSettingDefinition(key As String) As ServerSettingDefinition
        Return SettingDefinitions.FirstOrDefault(Function(d) String.Equals(d.Key, If(key, String.Empty).Trim(), StringComparison.OrdinalIgnoreCase))
    End Function

    Public Function GetSetting(key As String) As String
        Dim value As String = Nothing
        Return If(_settingValues.TryGetValue(key, value), value, String.Empty)
    End Function

    Public Function GetSettingBoolean(key As String) As Boolean
        Return String.Equals(GetSetting(key), "true", StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function GetSettingInteger(key As String) As Integer
        Dim value As Integer
        Return If(Integer.TryParse(GetSetting(key), NumberStyles.Integer, CultureInfo.InvariantCulture, value), value, 0)
    End Function

    ''' <summary>
    ''' The value as stored (booleans as true/false, choices in lower case), or Nothing with the
    ''' reason in errorMessage when the value does not fit the setting.
    ''' </summary>
    Public Shared Function NormalizeSettingValue(definition As ServerSettingDefinition, value As String, ByRef errorMessage As String) As String
        Dim text = If(value, String.Empty).Trim()
        Select Case definition.Kind
            Case "Integer"
                Dim number As Integer
                If Integer.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, number) AndAlso number >= definition.Minimum AndAlso number <= definition.Maximum Then
                    Return number.ToString(CultureInfo.InvariantCulture)
                End If
                errorMessage = $"{definition.DisplayName} must be a whole number from {definition.Minimum} to {definition.Maximum}."
            Case "Boolean"
                Dim flag As Boolean
                If Boolean.TryParse(text, flag) Then Return If(flag, "true", "false")
                errorMessage = $"{definition.DisplayName} must be true or false."
            Case "Choice"
                Dim choice = definition.Choices.FirstOrDefault(Function(c) String.Equals(c, text, StringComparison.OrdinalIgnoreCase))
                If choice IsNot Nothing Then Return choice
                errorMessage = $"{definition.DisplayName} must be one of {String.Join(", ", definition.Choices)}."
            Case Else
                Dim address As IPAddress = Nothing
                If IPAddress.TryParse(text, address) AndAlso address.AddressFamily = Sockets.AddressFamily.InterNetwork Then Return address.ToString()
                errorMessage = $"{definition.DisplayName} must be an IPv4 address."
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Applies checked values and writes each into its Startup.lvb line, appending a line for a
    ''' key the file does not hold yet.
    ''' </summary>
    Public Sub ApplySettings(values As IEnumerable(Of KeyValuePair(Of String, String)), writeToStartup As Boolean)
        Dim lines = SplitLines(StartupContent)
        For Each pair In values
            _settingValues(pair.Key) = pair.Value
            If Not writeToStartup Then Continue For
            Dim index = lines.FindIndex(Function(line) String.Equals(ParseStartupLine(line).Key, pair.Key, StringComparison.OrdinalIgnoreCase))
            If index < 0 Then
                lines.Add($"{pair.Key} = {pair.Value}")
            Else
                lines(index) = $"{pair.Key} = {pair.Value}"
            End If
        Next
        If writeToStartup Then
            StartupContent = String.Join(Environment.NewLine, lines) & Environment.NewLine
            StartupModifiedUtc = DateTimeOffset.UtcNow
        End If
    End Sub

    Public Shared Function SplitLines(content As String) As List(Of String)
        Dim lines = If(content, String.Empty).Replace(ControlChars.CrLf, ControlChars.Lf).Split(ControlChars.Lf).ToList()
        If lines.Count > 0 AndAlso lines(lines.Count - 1).Length = 0 Then lines.RemoveAt(lines.Count - 1)
        Return lines
    End Function

    ''' <summary>
    ''' The key and value of a "key = value" line; Nothing for both on a blank or comment line,
    ''' and a key with no value on any other line without "=".
    ''' </summary>
    Public Shared Function ParseStartupLine(line As String) As KeyValuePair(Of String, String)
        Dim text = If(line, String.Empty).Trim()
        If text.Length = 0 OrElse text.StartsWith("#"c) OrElse text.StartsWith("'"c) Then Return New KeyValuePair(Of String, String)(Nothing, Nothing)
        Dim separator = text.IndexOf("="c)
        If separator < 0 Then Return New KeyValuePair(Of String, String)(text, Nothing)
        Return New KeyValuePair(Of String, String)(text.Substring(0, separator).Trim(), text.Substring(separator + 1).Trim())
    End Function

    Public Shared Function HashStartupContent(content As String) As String
        Return Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(If(content, String.Empty))))
    End Function

    Public Function BuildSettingsMetadata() As ServerSettingsMetadataResponseDto
        Return New ServerSettingsMetadataResponseDto With {
            .Groups = SettingDefinitions.GroupBy(Function(d) d.Group).Select(Function(g) New ServerSettingsMetadataGroupDto With {
                .Key = g.Key,
                .Settings = g.Select(Function(d) New ServerSettingMetadataDto With {
                    .Key = d.Key,
                    .DisplayName = d.DisplayName,
                    .CurrentValue = GetSetting(d.Key),
                    .Description = d.Description
                }).ToList()
            }).ToList(),
            .AuditReasonPolicy = GetAuditReasonPolicy()
        }
    End Function

    Private Shared Function IntegerSetting(group As String, key As String, displayName As String, description As String, defaultValue As Integer, minimum As Integer, maximum As Integer, Optional managePermissions As String() = Nothing) As ServerSettingDefinition
        Return New ServerSettingDefinition With {.Group = group, .Key = key, .DisplayName = displayName, .Description = description, .Kind = "Integer",
                                                 .DefaultValue = defaultValue.ToString(CultureInfo.InvariantCulture), .Minimum = minimum, .Maximum = maximum,
                                                 .ManagePermissions = If(managePermissions, ServerManagePermissions)}
    End Function

    Private Shared Function BooleanSetting(group As String, key As String, displayName As String, description As String, defaultValue As Boolean, managePermissions As String()) As ServerSettingDefinition
        Return New ServerSettingDefinition With {.Group = group, .Key = key, .DisplayName = displayName, .Description = description, .Kind = "Boolean",
                                                 .DefaultValue = If(defaultValue, "true", "false"), .ManagePermissions = managePermissions}
    End Function

    Private Shared Function ChoiceSetting(group As String, key As String, displayName As String, description As String, defaultValue As String, choices As String()) As ServerSettingDefinition
        Return New ServerSettingDefinition With {.Group = group, .Key = key, .DisplayName = displayName, .Description = description, .Kind = "Choice",
                                                 .DefaultValue = defaultValue, .Choices = choices, .ManagePermissions = ServerManagePermissions}
    End Function

End Class
