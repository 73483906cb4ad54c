' Fills the main window's Settings panel from server admin responses and decides which settings
' controls are enabled. Each server response type (Startup.lvb content, notification settings,
' diagnostics, settings metadata) has an Apply method. For the startup script, diagnostics and
' metadata, a Nothing response goes to an Unavailable variant that shows placeholders, and for the
' startup script and metadata it also disables editing. Enabled state is rebuilt from scratch on
' each call by combining a caller-supplied flag with the admin connection state and the
' Server-area view or manage permissions. The startup script's path and hash are stored in fields
' when loaded and cleared when unavailable, and the copy-path button follows the stored path. Edit
' controls are filled by searching the metadata groups for a key, case-insensitively, and turning
' its current value into digits, a Boolean or a combo selection.
Imports System.Buffers
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Timers
Imports System.Windows
Imports System.Windows.Controls
Imports Alverix.Common
Imports Alverix.Protocol
Imports Alverix.Studio.Data
Imports Microsoft.Win32
Imports QRCoder

Namespace Shell

    Partial Public Class MainWindow
        Inherits Window

        ''' <summary>
        ''' Shows the local studio settings file's path, whether it exists, its last write time and
        ''' a status line. The path is set before the Try block, so it still shows when FileInfo
        ''' throws, for example on an invalid path. A blank statusText falls back to the default
        ''' loaded message.
        ''' </summary>
        Private Sub UpdateStudioSettingsDiagnostics(statusText As String)
            StudioSettingsPathText.Text = _settingsStore.SettingsPath

            Try
                Dim file As New FileInfo(_settingsStore.SettingsPath)
                StudioSettingsExistsText.Text = If(file.Exists, "Yes", "No")
                ' The local LastWriteTime is wrapped in a DateTimeOffset with the local offset
                ' before formatting. The time is only read when the file exists, because FileInfo
                ' reports a placeholder timestamp for missing files; otherwise "-" is shown.
                StudioSettingsModifiedText.Text = If(file.Exists, FormatSettingsDateTime(New DateTimeOffset(file.LastWriteTime)), "-")
                StudioSettingsStatusText.Text = If(String.IsNullOrWhiteSpace(statusText), "Studio settings loaded.", statusText)
            Catch ex As Exception
                StudioSettingsExistsText.Text = "Not available"
                StudioSettingsModifiedText.Text = "-"
                StudioSettingsStatusText.Text = $"Studio settings diagnostics unavailable. {ex.Message}"
            End Try
        End Sub

        ''' <summary>
        ''' A Nothing response goes to the unavailable path, which also disables the reload and save
        ''' buttons. A real response fills the editor, but this method does not change which
        ''' controls are enabled.
        ''' </summary>
        Private Sub ApplyServerStartupConfig(response As Admin.ServerStartupConfigResponseDto)
            If response Is Nothing Then
                ApplyServerStartupConfigUnavailable("Startup.lvb is not available.")
                Return
            End If

            ' Nothing is stored as an empty string, so the IsNullOrWhiteSpace check on the path in
            ' SetServerStartupConfigControlsEnabled treats a missing path as no path.
            _loadedServerStartupConfigHash = If(response.ContentHashSha256, String.Empty)
            _loadedServerStartupConfigPath = If(response.StartupFilePath, String.Empty)
            ServerStartupConfigTextBox.Text = If(response.Content, String.Empty)
            ServerStartupConfigPathText.Text = EmptyMarker(response.StartupFilePath)
            ServerStartupConfigModifiedText.Text = FormatSettingsDateTime(response.LastModifiedUtc)
            ServerStartupConfigSizeText.Text = FormatSettingsBytes(response.FileSizeBytes)
            ServerStartupConfigHashText.Text = ShortHash(response.ContentHashSha256)
            ' Status fragments are joined with single spaces in a fixed order: server message,
            ' missing-file note, error message. For example, FileExists False with ErrorMessage
            ' "Denied" gives "The file does not exist yet; saving will create it. Denied".
            Dim statusParts As New List(Of String)()

            If Not String.IsNullOrWhiteSpace(response.StatusMessage) Then
                statusParts.Add(response.StatusMessage)
            End If

            If Not response.FileExists Then
                statusParts.Add("The file does not exist yet; saving will create it.")
            End If

            If Not String.IsNullOrWhiteSpace(response.ErrorMessage) Then
                statusParts.Add(response.ErrorMessage)
            End If

            ' An empty fragment list means the server reported nothing notable, so the generic
            ' loaded text is shown instead.
            ServerStartupConfigEditorStatusText.Text = If(statusParts.Count = 0, "Startup.lvb loaded.", String.Join(" ", statusParts))
            ServerConfigSettingsStatusText.Text = "Startup.lvb loaded from Alverix Server."
            ' The line-number gutter is refreshed explicitly here, so it matches the newly loaded
            ' content.
            UpdateServerStartupLineNumbers()
        End Sub

        ''' <summary>
        ''' Clears the stored path and hash first, so the copy-path button turns off when enabled
        ''' state is recalculated at the end. Each element is checked for Nothing, so this method
        ''' works even if some named controls are absent.
        ''' </summary>
        Private Sub ApplyServerStartupConfigUnavailable(message As String)
            _loadedServerStartupConfigHash = String.Empty
            _loadedServerStartupConfigPath = String.Empty

            If ServerStartupConfigTextBox IsNot Nothing Then
                ServerStartupConfigTextBox.Text = String.Empty
            End If

            If ServerStartupConfigPathText IsNot Nothing Then
                ServerStartupConfigPathText.Text = "-"
            End If

            If ServerStartupConfigModifiedText IsNot Nothing Then
                ServerStartupConfigModifiedText.Text = "-"
            End If

            If ServerStartupConfigSizeText IsNot Nothing Then
                ServerStartupConfigSizeText.Text = "-"
            End If

            If ServerStartupConfigHashText IsNot Nothing Then
                ServerStartupConfigHashText.Text = "-"
            End If

            If ServerStartupConfigEditorStatusText IsNot Nothing Then
                ' A blank message falls back to the same default text in both the editor status
                ' and the server-config status.
                ServerStartupConfigEditorStatusText.Text = If(String.IsNullOrWhiteSpace(message), "Startup.lvb is not available.", message)
            End If

            If ServerConfigSettingsStatusText IsNot Nothing Then
                ServerConfigSettingsStatusText.Text = If(String.IsNullOrWhiteSpace(message), "Startup.lvb is not available.", message)
            End If

            UpdateServerStartupLineNumbers()
            ' Passing False disables reload and save whatever the permissions are. The copy
            ' buttons turn off because the path and text were just cleared. Read-only still
            ' follows the manage permission only.
            SetServerStartupConfigControlsEnabled(False)
        End Sub

        ''' <summary>
        ''' A session counts only when the tracked state is Authenticated and the connection itself
        ''' reports IsAuthenticated. Reload needs view rights and save needs manage rights, and both
        ''' are also gated by isEnabled. The copy buttons ignore isEnabled and permissions and
        ''' depend only on the stored path and the editor text.
        ''' </summary>
        Private Sub SetServerStartupConfigControlsEnabled(isEnabled As Boolean)
            Dim hasAdminSession As Boolean = _connectionState = StudioAdminConnectionState.Authenticated AndAlso _adminConnection.IsAuthenticated
            Dim canView As Boolean = hasAdminSession AndAlso CanViewSettingsArea("Server")
            Dim canManage As Boolean = hasAdminSession AndAlso CanManageSettingsArea("Server")

            If SettingsReloadButton IsNot Nothing Then
                SettingsReloadButton.IsEnabled = isEnabled AndAlso canView
            End If

            If SettingsSaveServerConfigButton IsNot Nothing Then
                SettingsSaveServerConfigButton.IsEnabled = isEnabled AndAlso canManage
            End If

            If ServerStartupCopyPathButton IsNot Nothing Then
                ServerStartupCopyPathButton.IsEnabled = Not String.IsNullOrWhiteSpace(_loadedServerStartupConfigPath)
            End If

            If ServerStartupCopyAllButton IsNot Nothing Then
                ' This is a plain length check, so text that is only whitespace still enables Copy
                ' All.
                ServerStartupCopyAllButton.IsEnabled = ServerStartupConfigTextBox IsNot Nothing AndAlso ServerStartupConfigTextBox.Text.Length > 0
            End If

            If ServerStartupConfigTextBox IsNot Nothing Then
                ' Read-only ignores isEnabled, so a user with manage rights can keep typing while
                ' a load is in progress.
                ServerStartupConfigTextBox.IsReadOnly = Not canManage
            End If
        End Sub

        ''' <summary>
        ''' Runs on every edit. Passing the negated loading flag keeps reload and save disabled
        ''' while a startup-config load is still in progress.
        ''' </summary>
        Private Sub ServerStartupConfigTextBox_TextChanged(sender As Object, e As TextChangedEventArgs)
            UpdateServerStartupLineNumbers()
            SetServerStartupConfigControlsEnabled(Not _isLoadingServerStartupConfig)
        End Sub

        ''' <summary>
        ''' Renumbers the gutter by splitting on LF only, so CRLF text counts correctly because each
        ''' CR stays attached to its line.
        ''' </summary>
        Private Sub UpdateServerStartupLineNumbers()
            If ServerStartupConfigLineNumbersTextBox Is Nothing Then
                Return
            End If

            Dim text As String = If(ServerStartupConfigTextBox?.Text, String.Empty)
            ' Split always returns at least one element; Max(1, ...) also guarantees at least "1".
            ' For example, "a\nb\n" splits into 3 pieces, so a trailing newline gives numbers 1 to
            ' 3, the last for the empty final line.
            Dim lineCount As Integer = Math.Max(1, text.Split(New Char() {ControlChars.Lf}, StringSplitOptions.None).Length)
            ServerStartupConfigLineNumbersTextBox.Text = String.Join(Of Integer)(Environment.NewLine, Enumerable.Range(1, lineCount))
        End Sub

        ''' <summary>
        ''' Shortens a hash for display. Blank input gives "-", and trimmed values of 16 characters
        ''' or fewer come back whole. For example, a 64-character SHA-256 hex string becomes its
        ''' first 16 characters followed by "...", 19 characters in all.
        ''' </summary>
        Private Shared Function ShortHash(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then
                Return "-"
            End If

            Dim normalized As String = value.Trim()
            If normalized.Length <= 16 Then
                Return normalized
            End If

            Return $"{normalized.Substring(0, 16)}..."
        End Function

        ''' <summary>
        ''' A Nothing response is replaced by a new DTO, so the checkboxes take that DTO's default
        ''' property values instead of keeping stale state.
        ''' </summary>
        Private Sub ApplyNotificationSettings(response As Admin.NotificationSettingsResponseDto)
            Dim settings As Admin.NotificationSettingsResponseDto = If(response, New Admin.NotificationSettingsResponseDto())
            WatchedNotificationsEnabledCheckBox.IsChecked = settings.WatchedNotificationsEnabled
            WatchedNotifyInStudioCheckBox.IsChecked = settings.WatchedNotifyInStudio
            WatchedPopupEnabledCheckBox.IsChecked = settings.WatchedPopupEnabled
            TransferNotificationsEnabledCheckBox.IsChecked = settings.TransferNotificationsEnabled
            PackageNotificationsEnabledCheckBox.IsChecked = settings.PackageNotificationsEnabled
        End Sub

        ''' <summary>
        ''' The reload button here ignores isEnabled and needs only a session and view rights.
        ''' SetServerStartupConfigControlsEnabled also sets this same button, so whichever of the
        ''' two runs last decides its state.
        ''' </summary>
        Private Sub SetNotificationSettingsControlsEnabled(isEnabled As Boolean)
            Dim hasAdminSession As Boolean = _connectionState = StudioAdminConnectionState.Authenticated AndAlso _adminConnection.IsAuthenticated
            Dim canManage As Boolean = isEnabled AndAlso hasAdminSession AndAlso CanManageSettingsArea("Server")

            SettingsReloadButton.IsEnabled = hasAdminSession AndAlso CanViewSettingsArea("Server")
            SettingsSaveButton.IsEnabled = canManage
            WatchedNotificationsEnabledCheckBox.IsEnabled = canManage
            WatchedNotifyInStudioCheckBox.IsEnabled = canManage
            TransferNotificationsEnabledCheckBox.IsEnabled = canManage
            PackageNotificationsEnabledCheckBox.IsEnabled = canManage
            ' The popup checkbox is always disabled here, while ApplyNotificationSettings still
            ' shows its value.
            WatchedPopupEnabledCheckBox.IsEnabled = False
        End Sub

        ''' <summary>
        ''' Refreshes the notification and startup-config controls, only while SettingsPanel is visible.
        ''' </summary>
        Private Sub UpdateNotificationSettingsAvailability()
            ' The startup-config call runs second, so its rule (isEnabled and view rights) decides
            ' the final state of the shared reload button.
            If SettingsPanel IsNot Nothing AndAlso SettingsPanel.Visibility = Visibility.Visible Then
                SetNotificationSettingsControlsEnabled(Not _isLoadingNotificationSettings)
                SetServerStartupConfigControlsEnabled(Not _isLoadingServerStartupConfig)
            End If
        End Sub

        ''' <summary>
        ''' Each section that is Nothing is replaced by a new DTO, so every table still lists its
        ''' rows with that DTO's default values. Each row's third argument goes into a note column,
        ''' often a warning or status text.
        ''' </summary>
        Private Sub ApplySettingsDiagnostics(response As Admin.SettingsDiagnosticsResponseDto)
            If response Is Nothing Then
                ApplySettingsDiagnosticsUnavailable("Diagnostics are not available.")
                Return
            End If

            Dim network As Admin.SettingsNetworkDiagnosticsDto = If(response.Network, New Admin.SettingsNetworkDiagnosticsDto())
            ' Ports are formatted with InvariantCulture, so no culture-specific digit grouping
            ' appears. The server's source notes are attached to the admin port row.
            SettingsNetworkDiagnosticsItems.ItemsSource = New List(Of SettingsDiagnosticRow) From {
                CreateDiagnosticRow("Client listener port", network.ClientListenerPort.ToString(Globalization.CultureInfo.InvariantCulture), ""),
                CreateDiagnosticRow("Admin listener port", network.AdminListenerPort.ToString(Globalization.CultureInfo.InvariantCulture), network.SourceNotes),
                CreateDiagnosticRow("Client endpoint", EmptyMarker(network.ClientListenerEndpoint), ""),
                CreateDiagnosticRow("Admin endpoint", EmptyMarker(network.AdminListenerEndpoint), ""),
                CreateDiagnosticRow("Client listener", If(network.IsClientListenerRunning, "OK", "Not available"), network.ClientListenerStatus),
                CreateDiagnosticRow("Admin listener", If(network.IsAdminListenerRunning, "OK", "Not available"), network.AdminListenerStatus),
                CreateDiagnosticRow("Warnings", EmptyMarker(network.Warning), "")
            }

            Dim startup As Admin.SettingsStartupDiagnosticsDto = If(response.Startup, New Admin.SettingsStartupDiagnosticsDto())
            SettingsStartupDiagnosticsItems.ItemsSource = New List(Of SettingsDiagnosticRow) From {
                CreateDiagnosticRow("Startup.lvb path", EmptyMarker(startup.StartupScriptPath), ""),
                CreateDiagnosticRow("Exists", FormatYesNo(startup.Exists), ""),
                CreateDiagnosticRow("Status", EmptyMarker(startup.Status), startup.Warning),
                CreateDiagnosticRow("Last modified", FormatSettingsDateTime(startup.LastModifiedUtc), ""),
                CreateDiagnosticRow("File size", FormatSettingsBytes(startup.SizeBytes), ""),
                CreateDiagnosticRow("Recognised lines", FormatNullableInteger(startup.RecognizedLineCount), ""),
                CreateDiagnosticRow("Unknown lines", FormatNullableInteger(startup.UnknownLineCount), ""),
                CreateDiagnosticRow("Comment/blank lines", FormatNullableInteger(startup.CommentOrBlankLineCount), "")
            }

            Dim audit As Admin.SettingsAuditDiagnosticsDto = If(response.Audit, New Admin.SettingsAuditDiagnosticsDto())
            SettingsAuditDiagnosticsItems.ItemsSource = New List(Of SettingsDiagnosticRow) From {
                CreateDiagnosticRow("Store type", EmptyMarker(audit.AuditStoreType), ""),
                CreateDiagnosticRow("Primary store", EmptyMarker(audit.AuditDatabasePath), ""),
                CreateDiagnosticRow("Exists", FormatYesNo(audit.Exists), ""),
                CreateDiagnosticRow("Status", EmptyMarker(audit.Status), audit.Warning),
                CreateDiagnosticRow("Audit mode", EmptyMarker(audit.AuditMode), ""),
                CreateDiagnosticRow("Retention", $"{audit.AuditRetentionDays} days", audit.RetentionCleanupStatus),
                CreateDiagnosticRow("Retention eligible rows", FormatNullableInteger(audit.RetentionCleanupEligibleRows), $"Cutoff: {FormatSettingsDateTime(audit.RetentionCleanupCutoffUtc)}"),
                CreateDiagnosticRow("Reasons required", FormatYesNo(audit.RequireReasonForSensitiveActions), ""),
                CreateDiagnosticRow("Minimum reason length", audit.MinimumReasonLength.ToString(Globalization.CultureInfo.InvariantCulture), ""),
                CreateDiagnosticRow("Event count", audit.EventCount.ToString(Globalization.CultureInfo.InvariantCulture), ""),
                CreateDiagnosticRow("Oldest event", FormatSettingsDateTime(audit.OldestEventUtc), ""),
                CreateDiagnosticRow("Newest event", FormatSettingsDateTime(audit.NewestEventUtc), ""),
                CreateDiagnosticRow("Legacy JSONL mirror", If(audit.LegacyJsonMirrorEnabled, "Enabled", "Disabled"), audit.LegacyJsonMirrorStatus),
                CreateDiagnosticRow("Last write", FormatSettingsDateTime(audit.LastWriteTimeUtc), ""),
                CreateDiagnosticRow("File size", FormatSettingsBytes(audit.SizeBytes), "")
            }

            ' Storage and server paths come as item lists, so both go through BuildPathRows with
            ' their section warning.
            Dim storage As Admin.SettingsStorageDiagnosticsDto = If(response.Storage, New Admin.SettingsStorageDiagnosticsDto())
            SettingsStorageDiagnosticsItems.ItemsSource = BuildPathRows(storage.Items, storage.Warning)

            Dim paths As Admin.SettingsServerPathsDiagnosticsDto = If(response.Paths, New Admin.SettingsServerPathsDiagnosticsDto())
            SettingsServerPathDiagnosticsItems.ItemsSource = BuildPathRows(paths.Items, paths.Warning)

            Dim certificate As Admin.SettingsCertificateDiagnosticsDto = If(response.Certificate, New Admin.SettingsCertificateDiagnosticsDto())
            ' The pointer row prefers CertificateThumbprintPath and falls back to CertificatePath
            ' only when the thumbprint path is blank.
            SettingsCertificateDiagnosticsItems.ItemsSource = New List(Of SettingsDiagnosticRow) From {
                CreateDiagnosticRow("Certificate store", EmptyMarker(certificate.CertificateStore), ""),
                CreateDiagnosticRow("Thumbprint pointer", EmptyMarker(If(String.IsNullOrWhiteSpace(certificate.CertificateThumbprintPath), certificate.CertificatePath, certificate.CertificateThumbprintPath)), ""),
                CreateDiagnosticRow("Exists", FormatYesNo(certificate.Exists), ""),
                CreateDiagnosticRow("Status", EmptyMarker(certificate.Status), certificate.Warning),
                CreateDiagnosticRow("Subject", EmptyMarker(certificate.Subject), ""),
                CreateDiagnosticRow("Thumbprint", EmptyMarker(certificate.Thumbprint), ""),
                CreateDiagnosticRow("Valid from", FormatSettingsDateTime(certificate.NotBeforeUtc), ""),
                CreateDiagnosticRow("Valid to", FormatSettingsDateTime(certificate.NotAfterUtc), "")
            }

        End Sub

        ''' <summary>
        ''' Edit controls are loaded before the controls are enabled. Each section table is then
        ''' built by passing a fixed group name to BuildServerSettingRows.
        ''' </summary>
        Private Sub ApplyServerSettingsMetadata(response As Admin.ServerSettingsMetadataResponseDto)
            If response Is Nothing Then
                ApplyServerSettingsMetadataUnavailable("Server config metadata is not available.")
                Return
            End If

            LoadServerSettingsEditControls(response)
            SetServerConfigSettingsControlsEnabled(True)
            SettingsNetworkMetadataItems.ItemsSource = BuildServerSettingRows(response, "Network")
            SettingsDeviceStateMetadataItems.ItemsSource = BuildServerSettingRows(response, "DeviceState")
            SettingsWakeMetadataItems.ItemsSource = BuildServerSettingRows(response, "WakeOnLan")
            SettingsAuditMetadataItems.ItemsSource = BuildServerSettingRows(response, "Audit")
            SettingsAuthMetadataItems.ItemsSource = BuildServerSettingRows(response, "Auth")
            SettingsFileCacheMetadataItems.ItemsSource = BuildServerSettingRows(response, "FileCache")
            SettingsTasksMetadataItems.ItemsSource = BuildServerSettingRows(response, "Tasks")
            SettingsPackagePolicyMetadataItems.ItemsSource = BuildServerSettingRows(response, "PackagePolicyAutomaticEnforcement")
            SettingsUploadsMetadataItems.ItemsSource = BuildServerSettingRows(response, "Uploads")
            SettingsTransfersMetadataItems.ItemsSource = BuildServerSettingRows(response, "FileTransfers")
        End Sub

        ''' <summary>
        ''' A single one-row list instance is shared by all ten tables, and the edit controls are
        ''' disabled afterwards.
        ''' </summary>
        Private Sub ApplyServerSettingsMetadataUnavailable(message As String)
            Dim statusRows As New List(Of SettingsDiagnosticRow) From {
                CreateDiagnosticRow("Status", If(String.IsNullOrWhiteSpace(message), "Not available", message), "")
            }
            SettingsNetworkMetadataItems.ItemsSource = statusRows
            SettingsDeviceStateMetadataItems.ItemsSource = statusRows
            SettingsWakeMetadataItems.ItemsSource = statusRows
            SettingsAuditMetadataItems.ItemsSource = statusRows
            SettingsAuthMetadataItems.ItemsSource = statusRows
            SettingsFileCacheMetadataItems.ItemsSource = statusRows
            SettingsTasksMetadataItems.ItemsSource = statusRows
            SettingsPackagePolicyMetadataItems.ItemsSource = statusRows
            SettingsUploadsMetadataItems.ItemsSource = statusRows
            SettingsTransfersMetadataItems.ItemsSource = statusRows
            SetServerConfigSettingsControlsEnabled(False)
        End Sub

        ''' <summary>
        ''' Keys are matched case-insensitively by FindServerSetting, so the mixed casing among
        ''' these keys does not matter. Only the remote desktop port box is checked for Nothing
        ''' before use.
        ''' </summary>
        Private Sub LoadServerSettingsEditControls(response As Admin.ServerSettingsMetadataResponseDto)
            ServerStatusMonitorIntervalTextBox.Text = ExtractServerSettingInteger(response, "config.statusmonitorintervalseconds")
            ServerTimedOutAfterTextBox.Text = ExtractServerSettingInteger(response, "config.timedoutafterseconds")
            ServerLostAfterTextBox.Text = ExtractServerSettingInteger(response, "config.lostafterseconds")
            ServerWakeBroadcastAddressTextBox.Text = ExtractServerSettingValue(response, "config.wakeonlanbroadcastaddress")
            ServerWakePortTextBox.Text = ExtractServerSettingInteger(response, "config.wakeonlanport")
            ServerWakeFollowUpTextBox.Text = ExtractServerSettingInteger(response, "config.wakefollowupseconds")
            SelectServerAuditMode(ExtractServerSettingValue(response, "config.audit.mode"))
            SelectServerTwoFactorMode(ExtractServerSettingValue(response, "config.auth.twoFactor.mode"))
            ServerAuditRetentionDaysTextBox.Text = ExtractServerSettingInteger(response, "config.audit.retentionDays")
            ServerAuditRequireReasonCheckBox.IsChecked = ExtractServerSettingBoolean(response, "config.audit.requireReasonForSensitiveActions")
            ServerAuditMinimumReasonLengthTextBox.Text = ExtractServerSettingInteger(response, "config.audit.minimumReasonLength")
            ServerPackagePolicyAutoEnforcementEnabledCheckBox.IsChecked = ExtractServerSettingBoolean(response, "config.packagepolicyautomaticenforcementenabled")
            ServerPackagePolicyAutoEnforcementIntervalTextBox.Text = ExtractServerSettingInteger(response, "config.packagepolicyautomaticenforcementintervalminutes")
            ServerPackagePolicyAutoEnforcementOnlineCheckBox.IsChecked = ExtractServerSettingBoolean(response, "config.packagepolicyautomaticenforcementondeviceonline")
            ServerPackagePolicyAutoEnforcementMaxTasksTextBox.Text = ExtractServerSettingInteger(response, "config.packagepolicyautomaticenforcementmaxtasksperrun")
            If ClientRemoteDesktopDefaultPortTextBox IsNot Nothing Then
                ClientRemoteDesktopDefaultPortTextBox.Text = ExtractServerSettingInteger(response, "config.client.remoteDesktop.defaultPort")
            End If
        End Sub

        ''' <summary>
        ''' Returns an empty string when the key is not found or its current value is Nothing.
        ''' </summary>
        Private Shared Function ExtractServerSettingValue(response As Admin.ServerSettingsMetadataResponseDto, key As String) As String
            Dim setting As Admin.ServerSettingMetadataDto = FindServerSetting(response, key)
            Return If(setting?.CurrentValue, String.Empty)
        End Function

        ''' <summary>
        ''' Keeps only the leading run of digits after trimming. For example, "30 seconds" gives
        ''' "30", "1,000" gives "1", and "-5" gives an empty string because '-' is not a digit.
        ''' Char.IsDigit also accepts non-ASCII decimal digits.
        ''' </summary>
        Private Shared Function ExtractServerSettingInteger(response As Admin.ServerSettingsMetadataResponseDto, key As String) As String
            Dim value As String = ExtractServerSettingValue(response, key)
            If String.IsNullOrWhiteSpace(value) Then
                Return String.Empty
            End If

            Dim trimmed As String = value.Trim()
            Return New String(trimmed.TakeWhile(Function(ch) Char.IsDigit(ch)).ToArray())
        End Function

        ''' <summary>
        ''' Only "true", "yes", "enabled" and "on", in any casing, give True. Anything else gives
        ''' False, including "1", a missing key, or a padded " true", because the value is not
        ''' trimmed.
        ''' </summary>
        Private Shared Function ExtractServerSettingBoolean(response As Admin.ServerSettingsMetadataResponseDto, key As String) As Boolean
            Dim value As String = ExtractServerSettingValue(response, key)
            Return String.Equals(value, "true", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(value, "yes", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(value, "enabled", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(value, "on", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Searches groups and their settings in order and returns the first case-insensitive key
        ''' match. Groups, settings or entries that are Nothing are skipped, and a Nothing response
        ''' returns Nothing.
        ''' </summary>
        Private Shared Function FindServerSetting(response As Admin.ServerSettingsMetadataResponseDto, key As String) As Admin.ServerSettingMetadataDto
            For Each group As Admin.ServerSettingsMetadataGroupDto In If(response?.Groups, Enumerable.Empty(Of Admin.ServerSettingsMetadataGroupDto)())
                For Each setting As Admin.ServerSettingMetadataDto In If(group?.Settings, Enumerable.Empty(Of Admin.ServerSettingMetadataDto)())
                    If setting IsNot Nothing AndAlso String.Equals(setting.Key, key, StringComparison.OrdinalIgnoreCase) Then
                        Return setting
                    End If
                Next
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Selects the item whose string Tag matches the trimmed value. An item whose Tag is not a
        ''' string never matches. If nothing matches, the first item is chosen. Every entry in Items
        ''' must be a ComboBoxItem, or the For Each cast throws.
        ''' </summary>
        Private Sub SelectServerAuditMode(value As String)
            Dim normalized As String = If(value, String.Empty).Trim()
            For Each item As System.Windows.Controls.ComboBoxItem In ServerAuditModeComboBox.Items
                If String.Equals(TryCast(item.Tag, String), normalized, StringComparison.OrdinalIgnoreCase) Then
                    ServerAuditModeComboBox.SelectedItem = item
                    Return
                End If
            Next

            ServerAuditModeComboBox.SelectedIndex = 0
        End Sub

        ''' <summary>
        ''' Uses the same Tag-matching rule as SelectServerAuditMode. An unknown or empty two-factor
        ''' mode falls back to the first item.
        ''' </summary>
        Private Sub SelectServerTwoFactorMode(value As String)
            Dim normalized As String = If(value, String.Empty).Trim()
            For Each item As System.Windows.Controls.ComboBoxItem In ServerTwoFactorModeComboBox.Items
                If String.Equals(TryCast(item.Tag, String), normalized, StringComparison.OrdinalIgnoreCase) Then
                    ServerTwoFactorModeComboBox.SelectedItem = item
                    Return
                End If
            Next

            ServerTwoFactorModeComboBox.SelectedIndex = 0
        End Sub

        ''' <summary>
        ''' Save and Apply are enabled when the user has either general Server manage rights or the
        ''' package-policy permission. The fields are split: the general fields follow canManage,
        ''' and the four package-policy controls follow the dedicated permission.
        ''' </summary>
        Private Sub SetServerConfigSettingsControlsEnabled(isEnabled As Boolean)
            Dim hasAdminSession As Boolean = _connectionState = StudioAdminConnectionState.Authenticated AndAlso _adminConnection.IsAuthenticated
            Dim canManage As Boolean = isEnabled AndAlso hasAdminSession AndAlso CanManageSettingsArea("Server")
            Dim canManagePackagePolicyAutoEnforcement As Boolean = isEnabled AndAlso hasAdminSession AndAlso CanManagePackagePolicyAutomaticEnforcement()
            SettingsSaveServerConfigButton.IsEnabled = canManage OrElse canManagePackagePolicyAutoEnforcement
            SettingsApplyServerSettingsButton.IsEnabled = canManage OrElse canManagePackagePolicyAutoEnforcement
            ServerStatusMonitorIntervalTextBox.IsEnabled = canManage
            ServerTimedOutAfterTextBox.IsEnabled = canManage
            ServerLostAfterTextBox.IsEnabled = canManage
            ServerWakeBroadcastAddressTextBox.IsEnabled = canManage
            ServerWakePortTextBox.IsEnabled = canManage
            ServerWakeFollowUpTextBox.IsEnabled = canManage
            ServerAuditModeComboBox.IsEnabled = canManage
            ServerTwoFactorModeComboBox.IsEnabled = canManage
            ServerAuditRetentionDaysTextBox.IsEnabled = canManage
            ServerAuditRequireReasonCheckBox.IsEnabled = canManage
            ServerAuditMinimumReasonLengthTextBox.IsEnabled = canManage
            ServerPackagePolicyAutoEnforcementEnabledCheckBox.IsEnabled = canManagePackagePolicyAutoEnforcement
            ServerPackagePolicyAutoEnforcementIntervalTextBox.IsEnabled = canManagePackagePolicyAutoEnforcement
            ServerPackagePolicyAutoEnforcementOnlineCheckBox.IsEnabled = canManagePackagePolicyAutoEnforcement
            ServerPackagePolicyAutoEnforcementMaxTasksTextBox.IsEnabled = canManagePackagePolicyAutoEnforcement
        End Sub

        ''' <summary>
        ''' Gives HasAnyPermission the dedicated package-policy permission and full control as
        ''' alternatives.
        ''' </summary>
        Private Function CanManagePackagePolicyAutomaticEnforcement() As Boolean
            Return HasAnyPermission({"package.policy.automatic_enforcement.manage", "system.full_control"})
        End Function

    End Class

End Namespace
