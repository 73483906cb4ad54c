' Loads and saves the Server-area settings panels of the main window over the authenticated admin
' connection. The four loaders share one pattern. A busy flag drops overlapping calls, and the
' connection state and the "Server" view permission are checked. The request is then awaited with
' the shared connection cancellation token, and either the response or an unavailable message is
' applied. The save handler checks the manage permission and the connection, rejects blank
' content, and asks for confirmation and a reason. It then sends the content with the stored hash,
' which each save refreshes from the server's response.
Imports System.Windows
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services


Namespace Shell
Partial Public Class MainWindow
    Inherits Window


    ''' <summary>
    ''' Being Async Sub, callers cannot await it, so every failure is handled inside. A call made
    ''' while a load is in flight returns at once and is not queued. Loading needs both the cached
    ''' connection state and the connection's own IsAuthenticated to agree.
    ''' </summary>
    Private Async Sub LoadServerStartupConfigAsync()
        If _isLoadingServerStartupConfig Then
            Return
        End If

        If _connectionState <> StudioAdminConnectionState.Authenticated OrElse Not _adminConnection.IsAuthenticated Then
            ApplyServerStartupConfigUnavailable("Connect to Alverix Server to load Startup.lvb.")
            Return
        End If

        If Not CanViewSettingsArea("Server") Then
            ApplyServerStartupConfigUnavailable("You do not have permission to view Startup.lvb.")
            Return
        End If

        ' The flag is set before the first Await, so a re-entrant call on the UI thread during the
        ' request sees it and returns.
        _isLoadingServerStartupConfig = True
        SetServerStartupConfigControlsEnabled(False)
        ServerStartupConfigEditorStatusText.Text = "Loading Startup.lvb from Alverix Server..."
        Try
            Dim response = Await _adminConnection.GetServerStartupConfigAsync(_connectionCancellation.Token)
            ApplyServerStartupConfig(response)
        Catch ex As OperationCanceledException
            ServerStartupConfigEditorStatusText.Text = "Startup.lvb load was cancelled."
        Catch ex As Exception
            ApplyServerStartupConfigUnavailable($"Startup.lvb is not available. {ex.Message}")
        Finally
            _isLoadingServerStartupConfig = False
            SetServerStartupConfigControlsEnabled(True)
        End Try
    End Sub

    ''' <summary>
    ''' Differs from the startup-config loader: refusals write the shared SettingsStatusText
    ''' directly, and the controls are enabled only after a successful apply.
    ''' </summary>
    Private Async Sub LoadNotificationSettingsAsync()
        If _isLoadingNotificationSettings Then
            Return
        End If

        If _connectionState <> StudioAdminConnectionState.Authenticated OrElse Not _adminConnection.IsAuthenticated Then
            SetNotificationSettingsControlsEnabled(False)
            SettingsStatusText.Text = "Connect to Alverix Server to edit settings."
            Return
        End If

        If Not CanViewSettingsArea("Server") Then
            SetNotificationSettingsControlsEnabled(False)
            SettingsStatusText.Text = "You do not have permission to view notification settings."
            Return
        End If

        _isLoadingNotificationSettings = True
        SetNotificationSettingsControlsEnabled(False)
        SettingsStatusText.Text = "Loading notification settings..."
        Try
            Dim response = Await _adminConnection.GetNotificationSettingsAsync(_connectionCancellation.Token)
            ApplyNotificationSettings(response)
            ' Prefers the server's own status message when it is not blank, otherwise shows a
            ' fixed success line.
            SettingsStatusText.Text = If(String.IsNullOrWhiteSpace(response.StatusMessage), "Notification settings loaded from Alverix Server.", response.StatusMessage)
            SetNotificationSettingsControlsEnabled(True)
        Catch ex As OperationCanceledException
            SettingsStatusText.Text = "Notification settings load was cancelled."
        Catch ex As Exception
            SettingsStatusText.Text = $"Unable to load notification settings. {ex.Message}"
            SetNotificationSettingsControlsEnabled(False)
        Finally
            _isLoadingNotificationSettings = False
        End Try
    End Sub

    ''' <summary>
    ''' Same guard sequence as the other loaders, but every non-success state, including progress,
    ''' is shown through ApplySettingsDiagnosticsUnavailable.
    ''' </summary>
    Private Async Sub LoadSettingsDiagnosticsAsync()
        If _isLoadingSettingsDiagnostics Then
            Return
        End If

        If _connectionState <> StudioAdminConnectionState.Authenticated OrElse Not _adminConnection.IsAuthenticated Then
            ApplySettingsDiagnosticsUnavailable("Connect to Alverix Server to view diagnostics.")
            Return
        End If

        If Not CanViewSettingsArea("Server") Then
            ApplySettingsDiagnosticsUnavailable("You do not have permission to view settings diagnostics.")
            Return
        End If

        _isLoadingSettingsDiagnostics = True
        ' Reuses the unavailable helper as a loading indicator, so the panel shows placeholder
        ' content until the response arrives.
        ApplySettingsDiagnosticsUnavailable("Loading diagnostics...")
        Try
            Dim response = Await _adminConnection.GetSettingsDiagnosticsAsync(_connectionCancellation.Token)
            ApplySettingsDiagnostics(response)
        Catch ex As OperationCanceledException
            ApplySettingsDiagnosticsUnavailable("Diagnostics load was cancelled.")
        Catch ex As Exception
            ApplySettingsDiagnosticsUnavailable($"Diagnostics are not available. {ex.Message}")
        Finally
            _isLoadingSettingsDiagnostics = False
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors the diagnostics loader step for step, using the metadata Apply helpers and messages.
    ''' </summary>
    Private Async Sub LoadServerSettingsMetadataAsync()
        If _isLoadingServerSettingsMetadata Then
            Return
        End If

        If _connectionState <> StudioAdminConnectionState.Authenticated OrElse Not _adminConnection.IsAuthenticated Then
            ApplyServerSettingsMetadataUnavailable("Connect to Alverix Server to view Server config metadata.")
            Return
        End If

        If Not CanViewSettingsArea("Server") Then
            ApplyServerSettingsMetadataUnavailable("You do not have permission to view Server config metadata.")
            Return
        End If

        _isLoadingServerSettingsMetadata = True
        ApplyServerSettingsMetadataUnavailable("Loading Server config metadata...")
        Try
            Dim response = Await _adminConnection.GetServerSettingsMetadataAsync(_connectionCancellation.Token)
            ApplyServerSettingsMetadata(response)
        Catch ex As OperationCanceledException
            ApplyServerSettingsMetadataUnavailable("Server config metadata load was cancelled.")
        Catch ex As Exception
            ApplyServerSettingsMetadataUnavailable($"Server config metadata is not available. {ex.Message}")
        Finally
            _isLoadingServerSettingsMetadata = False
        End Try
    End Sub

    ''' <summary>
    ''' Permission is checked before the connection, so a user without manage rights sees the
    ''' permission message even while disconnected.
    ''' </summary>
    Private Async Sub SettingsSaveServerConfigButton_Click(sender As Object, e As RoutedEventArgs)
        If Not CanManageSettingsArea("Server") Then
            ServerConfigSettingsStatusText.Text = "You can view Startup.lvb, but do not have permission to save it."
            Return
        End If

        If _connectionState <> StudioAdminConnectionState.Authenticated OrElse Not _adminConnection.IsAuthenticated Then
            SetServerStartupConfigControlsEnabled(False)
            ServerConfigSettingsStatusText.Text = "Connect to Alverix Server before saving Startup.lvb."
            Return
        End If

        ' The null-conditional read covers a missing text box. Null and whitespace-only content
        ' are both rejected before any prompt appears.
        Dim content = ServerStartupConfigTextBox?.Text
        If content Is Nothing OrElse String.IsNullOrWhiteSpace(content) Then
            ServerConfigSettingsStatusText.Text = "Startup.lvb content cannot be empty."
            Return
        End If

        ' Confirmation happens before the controls are disabled, so declining leaves the editor
        ' exactly as it was.
        If Not AlverixDialogService.ConfirmDanger(
               Me,
               "Save Startup.lvb",
               "Save this content to Startup.lvb on the Alverix Server? This overwrites the current startup file on the Server and creates a backup before writing.",
               "Save Startup.lvb",
               "Cancel") Then


            ServerConfigSettingsStatusText.Text = "Startup.lvb save cancelled."
            Return
        End If

        ' From here the Finally block re-enables the controls on every exit. That includes the
        ' early Returns inside Try for a cancelled reason or a missing response.
        SetServerStartupConfigControlsEnabled(False)
        ServerConfigSettingsStatusText.Text = "Saving Startup.lvb..."
        Try
            ' The reason prompt is keyed by the action id. A Cancelled result stops before any
            ' save request is sent.
            Dim reasonResult = Await StudioReasonPromptService.EnsureReasonAsync(
                Me,
                _adminConnection,
                "server.startupconfig.save",
                "Save Startup.lvb",
                "Alverix Server",
                _connectionCancellation.Token)
            If reasonResult.Cancelled Then
                ServerConfigSettingsStatusText.Text = "Startup.lvb save cancelled."
                Return
            End If

            ' Sends the hash recorded from the last load or save along with the new content and
            ' the reason entered.
            Dim response = Await _adminConnection.SaveServerStartupConfigAsync(
                content,
                _loadedServerStartupConfigHash,
                _connectionCancellation.Token,
                reasonResult.Reason)
            If response Is Nothing Then
                ServerConfigSettingsStatusText.Text = "Startup.lvb save did not return a response."
                Return
            End If

            ' Nothing from the response is stored as an empty string. The next save then sends
            ' whatever hash this response reported.
            _loadedServerStartupConfigHash = If(response.ContentHashSha256, String.Empty)
            _loadedServerStartupConfigPath = If(response.StartupFilePath, String.Empty)
            ServerStartupConfigPathText.Text = EmptyMarker(response.StartupFilePath)
            ServerStartupConfigModifiedText.Text = FormatSettingsDateTime(response.LastModifiedUtc)
            ServerStartupConfigSizeText.Text = FormatSettingsBytes(response.FileSizeBytes)
            ServerStartupConfigHashText.Text = ShortHash(response.ContentHashSha256)

            ' Builds the status from the non-blank parts in a fixed order: server message, backup
            ' path, warnings, then errors, joined by spaces. For example, message "Saved." and
            ' backup "b.lvb" with no warnings or errors give "Saved. Backup: b.lvb".
            Dim statusParts As New List(Of String)
            If Not String.IsNullOrWhiteSpace(response.StatusMessage) Then
                statusParts.Add(response.StatusMessage)
            End If
            If Not String.IsNullOrWhiteSpace(response.BackupPath) Then
                statusParts.Add($"Backup: {response.BackupPath}")
            End If
            If response.Warnings IsNot Nothing AndAlso response.Warnings.Count > 0 Then
                statusParts.Add(String.Join(" ", response.Warnings))
            End If
            If response.Errors IsNot Nothing AndAlso response.Errors.Count > 0 Then
                statusParts.Add(String.Join(" ", response.Errors))
            End If

            ' The generic text is used only when every part is empty, and Success chooses between
            ' the saved and not-saved wording.
            ServerConfigSettingsStatusText.Text = If(statusParts.Count = 0, If(response.Success, "Startup.lvb saved.", "Startup.lvb was not saved."), String.Join(" ", statusParts))
            ' Copies the same text to the editor status line, so both panels report the outcome of
            ' the save.
            ServerStartupConfigEditorStatusText.Text = ServerConfigSettingsStatusText.Text
            ' A response with Success False still updates the stored hash, path and file details
            ' above, but it gets no button feedback.
            If response.Success Then
                ShowSettingsSavedButtonFeedback(SettingsSaveServerConfigButton, "Save Startup.lvb")
            End If
        Catch ex As OperationCanceledException
            ServerConfigSettingsStatusText.Text = "Startup.lvb save was cancelled."
        Catch ex As Exception
            ServerConfigSettingsStatusText.Text = $"Unable to save Startup.lvb. {ex.Message}"
        Finally
            SetServerStartupConfigControlsEnabled(True)
        End Try
    End Sub


End Class
End Namespace
