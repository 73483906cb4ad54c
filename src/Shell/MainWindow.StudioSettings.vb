' Backs the Studio settings pages of the main window: it lists and removes locally stored Server
' trust records, drives the button state, selection and scrolling of the External Tools and
' Hardware Support Links grids, and loads, validates and saves the Studio settings form. Each grid
' keeps its rows in a window-level collection that is cleared and rebound as the grid's
' ItemsSource, and its button states are recomputed from the current selection, connection state
' and permissions. Settings saves re-read the store, overwrite only the edited fields and reload
' the form. The flag _isLoadingStudioSettingsControls stops selection handlers from treating these
' programmatic updates as user choices.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Alverix.Studio.Services

Namespace Shell

    Partial Public Class MainWindow
        Inherits System.Windows.Window

        ''' <summary>
        ''' Rebuilds the trusted endpoint rows from the trust store and reports the count in the
        ''' status text. It returns early while the grid control does not exist yet, so it can be
        ''' called before the page is built.
        ''' </summary>
        Private Sub LoadTrustedServers()
            If StudioTrustedServersGrid Is Nothing Then Return
            ' The rows collection is cleared before loading, so a refresh never appends duplicates
            ' of records that are already shown.
            _trustedServerRows.Clear()

            Try
                For Each record In _studioServerTrustStore.Load()
                    _trustedServerRows.Add(New TrustedServerRow() With {
                        .Host = record.ServerHost,
                        .Port = record.ServerPort,
                        .Fingerprint = record.CertificateFingerprint,
                        .FirstTrusted = FormatSettingsDateTime(record.FirstTrustedUtc),
                        .LastSeen = If(record.LastSeenUtc.HasValue, FormatSettingsDateTime(record.LastSeenUtc.Value), "-"),
                        .Subject = EmptyMarker(record.CertificateSubject),
                        .Issuer = EmptyMarker(record.CertificateIssuer)
                    })
                Next
                StudioTrustedServersGrid.ItemsSource = _trustedServerRows
                ' Rebinding can leave an earlier selection in place, so Remove is enabled only if
                ' the grid still reports a selected item.
                RemoveTrustedServerButton.IsEnabled = StudioTrustedServersGrid.SelectedItem IsNot Nothing
                TrustedServersStatusText.Text = If(_trustedServerRows.Count = 0,
                    "No trusted Alverix Server admin endpoints are stored locally.",
                    $"Loaded {_trustedServerRows.Count} trusted endpoint(s).")
            Catch ex As Exception
                ' The grid is still bound on failure, so it shows whatever rows were added before
                ' the exception, which may be none. Remove stays disabled and the exception
                ' message is shown instead of the count.
                StudioTrustedServersGrid.ItemsSource = _trustedServerRows
                RemoveTrustedServerButton.IsEnabled = False
                TrustedServersStatusText.Text = $"Trusted Servers are not available. {ex.Message}"
            End Try
        End Sub

        Private Sub StudioTrustedServersGrid_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
            If RemoveTrustedServerButton Is Nothing Then Return
            ' The type check also covers a null grid, because TypeOf on a null-conditional result
            ' that yields Nothing evaluates to False.
            RemoveTrustedServerButton.IsEnabled = TypeOf StudioTrustedServersGrid?.SelectedItem Is TrustedServerRow
        End Sub

        ''' <summary>
        ''' Lets the wheel scroll the trusted servers grid while it can still move, and otherwise
        ''' hands the wheel to the settings page's outer scroll viewer so the page keeps scrolling
        ''' past the grid.
        ''' </summary>
        Private Sub StudioTrustedServersGrid_PreviewMouseWheel(sender As Object, e As System.Windows.Input.MouseWheelEventArgs)
            ' The Studio content viewer is used only while the Studio page is visible. Every other
            ' case, including missing controls, falls back to the Server page's viewer.
            Dim outerScrollViewer As ScrollViewer =
                If(SettingsStudioContentScrollViewer IsNot Nothing AndAlso SettingsStudioPage IsNot Nothing AndAlso SettingsStudioPage.Visibility = System.Windows.Visibility.Visible, SettingsStudioContentScrollViewer, SettingsServerContentScrollViewer)
            If outerScrollViewer Is Nothing Then Return

            Dim senderGrid = TryCast(sender, DataGrid)
            Dim childScrollViewer As ScrollViewer = If(senderGrid Is Nothing, Nothing, FindVisualChild(Of ScrollViewer)(senderGrid))
            If childScrollViewer IsNot Nothing Then
                ' Example: a wheel-up notch has a positive Delta such as 120. If the grid is
                ' already at VerticalOffset 0, canScrollUp is False, and when canScrollDown is
                ' also False the event is forwarded to the outer viewer.
                Dim canScrollUp = e.Delta > 0 AndAlso childScrollViewer.VerticalOffset > 0
                Dim canScrollDown = e.Delta < 0 AndAlso childScrollViewer.VerticalOffset < childScrollViewer.ScrollableHeight
                ' While the inner grid can still move in the wheel direction, the event is left
                ' unhandled so the grid's own scroll viewer consumes it.
                If canScrollUp OrElse canScrollDown Then Return
            End If

            ' The original event is marked handled so the grid does not also react to it. A fresh
            ' MouseWheel event with the same device, timestamp and delta is then raised directly
            ' on the outer viewer.
            e.Handled = True
            Dim wheelArgs As New System.Windows.Input.MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta) With {
                .RoutedEvent = UIElement.MouseWheelEvent,
                .Source = sender
            }
            outerScrollViewer.RaiseEvent(wheelArgs)
        End Sub

        Private Sub RefreshTrustedServersButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
            LoadTrustedServers()
        End Sub

        Private Sub RemoveTrustedServerButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
            ' A missing grid or a non-row selection both give Nothing here, so the user gets a
            ' prompt rather than an exception.
            Dim row = TryCast(StudioTrustedServersGrid?.SelectedItem, TrustedServerRow)
            If row Is Nothing Then
                TrustedServersStatusText.Text = "Select a trusted Server endpoint first."
                Return
            End If

            Dim message =
                $"Remove local Studio trust for {row.Host}:{row.Port}?{Environment.NewLine}{Environment.NewLine}" &
                "Remove trust only if the Server certificate was deliberately replaced or the Server was reinstalled. The next connection will ask you to trust the Server certificate again."
            ' Nothing is removed unless the user confirms the danger dialog. Cancelling leaves the
            ' status text unchanged.
            If Not AlverixDialogService.ConfirmDanger(Me, "Remove Server Trust", message) Then Return

            Try
                ' Remove reports whether a record matched host and port. A False result is
                ' reported as not found rather than as an error.
                Dim removed = _studioServerTrustStore.Remove(row.Host, row.Port)
                ' The list is reloaded before the status is set, so this message replaces the
                ' "Loaded n endpoint(s)" text that LoadTrustedServers writes. The captured row
                ' still supplies host and port after the grid is rebuilt.
                LoadTrustedServers()
                If removed Then
                    TrustedServersStatusText.Text = $"Removed local Studio trust for {row.Host}:{row.Port}."
                Else
                    TrustedServersStatusText.Text = $"No local Studio trust record was found for {row.Host}:{row.Port}."
                End If
            Catch ex As Exception
                TrustedServersStatusText.Text = $"Could not remove local Studio trust. {ex.Message}"
            End Try
        End Sub

        ''' <summary>
        ''' Puts the External Tools page into an empty state with the given message. It still
        ''' recomputes the three permission flags from _permissions, so visibility and button states
        ''' match the user's current rights even though no tools are listed.
        ''' </summary>
        Private Sub ApplyExternalToolsUnavailable(message As String)
            _externalToolRows.Clear()
            If ExternalToolsGrid IsNot Nothing Then ExternalToolsGrid.ItemsSource = _externalToolRows
            _canViewExternalTools = _permissions.HasPermission("ExternalTools.View")
            _canManageOwnExternalTools = _permissions.HasPermission("ExternalTools.ManageOwn")
            _canManageGlobalExternalTools = _permissions.HasPermission("ExternalTools.ManageGlobal")
            If ExternalToolsStatusText IsNot Nothing Then ExternalToolsStatusText.Text = message
            UpdateExternalToolsVisibility()
            UpdateExternalToolsButtons()
        End Sub

        ''' <summary>
        ''' Reselects a tool by id after the rows have been rebuilt and scrolls it into view. An
        ''' empty id or an id that is no longer present leaves the selection as it is.
        ''' </summary>
        Private Sub SelectExternalToolRow(toolId As Guid)
            If ExternalToolsGrid Is Nothing OrElse toolId = Guid.Empty Then Return
            Dim row = _externalToolRows.FirstOrDefault(Function(candidate) candidate.Tool.ToolId = toolId)
            If row Is Nothing Then Return
            ExternalToolsGrid.SelectedItem = row
            ExternalToolsGrid.ScrollIntoView(row)
        End Sub

        ''' <summary>
        ''' After refreshing which settings areas are visible, this moves away from the External
        ''' Tools page if it is on screen but the user may no longer view that area, by asking
        ''' ShowSettingsArea to re-apply the selected area.
        ''' </summary>
        Private Sub UpdateExternalToolsVisibility()
            UpdateSettingsAreaVisibility()
            If SettingsExternalToolsPage IsNot Nothing AndAlso Not CanViewSettingsArea("ExternalTools") AndAlso SettingsExternalToolsPage.Visibility = Visibility.Visible Then
                ShowSettingsArea(_selectedSettingsArea)
            End If
        End Sub

        ''' <summary>
        ''' Recomputes every External Tools button from the selected row. Add needs an authenticated
        ''' connection and either manage permission. Edit and Remove depend only on the row not
        ''' being read-only. Hide, reordering and Favourite need view permission.
        ''' </summary>
        Private Sub UpdateExternalToolsButtons()
            Dim selectedRow = TryCast(ExternalToolsGrid?.SelectedItem, ExternalToolRow)
            If ExternalToolsAddButton IsNot Nothing Then ExternalToolsAddButton.IsEnabled = _connectionState = StudioAdminConnectionState.Authenticated AndAlso (_canManageOwnExternalTools OrElse _canManageGlobalExternalTools)
            If ExternalToolsEditButton IsNot Nothing Then ExternalToolsEditButton.IsEnabled = selectedRow IsNot Nothing AndAlso Not selectedRow.IsReadOnly
            If ExternalToolsRemoveButton IsNot Nothing Then ExternalToolsRemoveButton.IsEnabled = selectedRow IsNot Nothing AndAlso Not selectedRow.IsReadOnly
            If ExternalToolsHideButton IsNot Nothing Then
                ExternalToolsHideButton.IsEnabled = selectedRow IsNot Nothing AndAlso _canViewExternalTools
                ' The caption follows the row's current state, so the same button toggles: a
                ' hidden row shows "Unhide".
                ExternalToolsHideButton.Content = If(selectedRow IsNot Nothing AndAlso selectedRow.Hidden, "Unhide", "Hide")
            End If
            If ExternalToolsMoveUpButton IsNot Nothing Then ExternalToolsMoveUpButton.IsEnabled = selectedRow IsNot Nothing AndAlso _canViewExternalTools AndAlso _externalToolRows.IndexOf(selectedRow) > 0
            ' Example: with three rows and the last one selected, IndexOf gives 2 and 2 < 2 is
            ' False, so Move Down is disabled. The >= 0 test covers a selected row that is no
            ' longer in the collection.
            If ExternalToolsMoveDownButton IsNot Nothing Then ExternalToolsMoveDownButton.IsEnabled = selectedRow IsNot Nothing AndAlso _canViewExternalTools AndAlso _externalToolRows.IndexOf(selectedRow) >= 0 AndAlso _externalToolRows.IndexOf(selectedRow) < _externalToolRows.Count - 1
            If ExternalToolsFavouriteButton IsNot Nothing Then
                ExternalToolsFavouriteButton.IsEnabled = selectedRow IsNot Nothing AndAlso _canViewExternalTools
                ExternalToolsFavouriteButton.Content = If(selectedRow IsNot Nothing AndAlso selectedRow.Favourite, "Unfavourite", "Favourite")
            End If
        End Sub

        Private Sub ExternalToolsGrid_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
            UpdateExternalToolsButtons()
        End Sub

        ''' <summary>
        ''' Opens the editor on a double-click only when the click landed inside a data row. A
        ''' double-click on a header or empty space would otherwise edit whatever row is still
        ''' selected.
        ''' </summary>
        Private Sub ExternalToolsGrid_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
            If FindVisualParent(Of DataGridRow)(TryCast(e.OriginalSource, DependencyObject)) Is Nothing Then Return
            Dim selectedRow = TryCast(ExternalToolsGrid?.SelectedItem, ExternalToolRow)
            ' Read-only rows are skipped here as well, matching the disabled Edit button, so a
            ' double-click cannot reach the editor for them.
            If selectedRow Is Nothing OrElse selectedRow.IsReadOnly Then Return
            ExternalToolsEditButton_Click(sender, New RoutedEventArgs())
        End Sub

        ''' <summary>
        ''' Uses the same wheel hand-off as the trusted servers grid, but the outer viewer is
        ''' whichever settings page is currently visible. Nothing happens if no page is visible.
        ''' </summary>
        Private Sub ExternalToolsGrid_PreviewMouseWheel(sender As Object, e As System.Windows.Input.MouseWheelEventArgs)
            Dim outerScrollViewer As ScrollViewer = GetVisibleSettingsScrollViewer()
            If outerScrollViewer Is Nothing Then Return

            Dim senderGrid = TryCast(sender, DataGrid)
            Dim childScrollViewer As ScrollViewer = If(senderGrid Is Nothing, Nothing, FindVisualChild(Of ScrollViewer)(senderGrid))
            If childScrollViewer IsNot Nothing Then
                Dim canScrollUp = e.Delta > 0 AndAlso childScrollViewer.VerticalOffset > 0
                Dim canScrollDown = e.Delta < 0 AndAlso childScrollViewer.VerticalOffset < childScrollViewer.ScrollableHeight
                If canScrollUp OrElse canScrollDown Then Return
            End If

            e.Handled = True
            Dim wheelArgs As New System.Windows.Input.MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta) With {
                .RoutedEvent = UIElement.MouseWheelEvent,
                .Source = sender
            }
            outerScrollViewer.RaiseEvent(wheelArgs)
        End Sub

        Private Sub ExternalToolsRefreshButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
            ' Guid.Empty is the same value SelectExternalToolRow treats as having no tool to
            ' reselect.
            LoadExternalToolsAsync(Guid.Empty)
        End Sub

        ''' <summary>
        ''' Empties the Hardware Support Links grid, shows the message and recomputes the buttons.
        ''' Since there are no rows and so no selection, only Add can stay enabled, and only when
        ''' manage rights allow it.
        ''' </summary>
        Private Sub ApplyHardwareSupportLinksUnavailable(message As String)
            _hardwareSupportLinkRows.Clear()
            If HardwareSupportLinksGrid IsNot Nothing Then HardwareSupportLinksGrid.ItemsSource = _hardwareSupportLinkRows
            If HardwareSupportLinksStatusText IsNot Nothing Then HardwareSupportLinksStatusText.Text = message
            UpdateHardwareSupportLinksButtons()
        End Sub

        ''' <summary>
        ''' Same reselection rule as for external tools, matched on the rule id instead of the tool
        ''' id.
        ''' </summary>
        Private Sub SelectHardwareSupportLinkRow(ruleId As Guid)
            If HardwareSupportLinksGrid Is Nothing OrElse ruleId = Guid.Empty Then Return
            Dim row = _hardwareSupportLinkRows.FirstOrDefault(Function(candidate) candidate.Rule.Id = ruleId)
            If row Is Nothing Then Return
            HardwareSupportLinksGrid.SelectedItem = row
            HardwareSupportLinksGrid.ScrollIntoView(row)
        End Sub

        Private Sub UpdateHardwareSupportLinksButtons()
            ' Managing needs the connection-state field and the live admin connection to both
            ' report authenticated, plus manage rights for the HardwareSupportLinks area. Edit,
            ' Delete and Enable also need a selected row.
            Dim canManage = _connectionState = StudioAdminConnectionState.Authenticated AndAlso _adminConnection.IsAuthenticated AndAlso CanManageSettingsArea("HardwareSupportLinks")
            Dim selectedRow = TryCast(HardwareSupportLinksGrid?.SelectedItem, HardwareSupportLinkRow)
            If HardwareSupportLinksAddButton IsNot Nothing Then HardwareSupportLinksAddButton.IsEnabled = canManage
            If HardwareSupportLinksEditButton IsNot Nothing Then HardwareSupportLinksEditButton.IsEnabled = canManage AndAlso selectedRow IsNot Nothing
            If HardwareSupportLinksDeleteButton IsNot Nothing Then HardwareSupportLinksDeleteButton.IsEnabled = canManage AndAlso selectedRow IsNot Nothing
            If HardwareSupportLinksEnableButton IsNot Nothing Then
                HardwareSupportLinksEnableButton.IsEnabled = canManage AndAlso selectedRow IsNot Nothing
                ' A selected enabled rule shows "Disable"; with no selection the caption falls
                ' back to "Enable".
                HardwareSupportLinksEnableButton.Content = If(selectedRow IsNot Nothing AndAlso selectedRow.Enabled, "Disable", "Enable")
            End If
        End Sub

        Private Sub HardwareSupportLinksGrid_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
            UpdateHardwareSupportLinksButtons()
        End Sub

        ''' <summary>
        ''' Like the External Tools double-click, this ignores clicks outside a data row. There is
        ''' no read-only check here, so the edit handler receives every selected rule.
        ''' </summary>
        Private Sub HardwareSupportLinksGrid_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
            If FindVisualParent(Of DataGridRow)(TryCast(e.OriginalSource, DependencyObject)) Is Nothing Then Return
            If TypeOf HardwareSupportLinksGrid?.SelectedItem Is HardwareSupportLinkRow Then
                HardwareSupportLinksEditButton_Click(sender, New RoutedEventArgs())
            End If
        End Sub

        Private Sub HardwareSupportLinksGrid_PreviewMouseWheel(sender As Object, e As System.Windows.Input.MouseWheelEventArgs)
            ' Reuses the External Tools wheel logic, which finds the outer viewer through the
            ' visible page and so works for this page as well.
            ExternalToolsGrid_PreviewMouseWheel(sender, e)
        End Sub

        Private Sub HardwareSupportLinksRefreshButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
            LoadHardwareSupportLinksAsync(Guid.Empty)
        End Sub

        ''' <summary>
        ''' Builds an independent copy of a rule, so that edits made on the copy do not change the
        ''' DTO held by a grid row. A null rule yields a copy of a default DTO instead of an
        ''' exception. The three formatting objects are copied through
        ''' CloneHardwareSupportLinkFormatting rather than shared.
        ''' </summary>
        Private Shared Function CloneHardwareSupportLinkRule(rule As Alverix.Protocol.Admin.HardwareSupportLinkRuleDto) As Alverix.Protocol.Admin.HardwareSupportLinkRuleDto
            Dim source = If(rule, New Alverix.Protocol.Admin.HardwareSupportLinkRuleDto())
            Return New Alverix.Protocol.Admin.HardwareSupportLinkRuleDto() With {
                .Id = source.Id,
                .Name = source.Name,
                .Enabled = source.Enabled,
                .ManufacturerMatch = source.ManufacturerMatch,
                .MatchMode = source.MatchMode,
                .ManufacturerUrlTemplate = source.ManufacturerUrlTemplate,
                .ModelUrlTemplate = source.ModelUrlTemplate,
                .SerialUrlTemplate = source.SerialUrlTemplate,
                .ManufacturerFormatting = CloneHardwareSupportLinkFormatting(source.ManufacturerFormatting),
                .ModelFormatting = CloneHardwareSupportLinkFormatting(source.ModelFormatting),
                .SerialFormatting = CloneHardwareSupportLinkFormatting(source.SerialFormatting),
                .CreatedUtc = source.CreatedUtc,
                .UpdatedUtc = source.UpdatedUtc
            }
        End Function

        ''' <summary>
        ''' Copies one formatting block and normalises its space handling on the way. A null block
        ''' copies a default DTO.
        ''' </summary>
        Private Shared Function CloneHardwareSupportLinkFormatting(formatting As Alverix.Protocol.Admin.HardwareSupportLinkFormattingDto) As Alverix.Protocol.Admin.HardwareSupportLinkFormattingDto
            Dim source = If(formatting, New Alverix.Protocol.Admin.HardwareSupportLinkFormattingDto())
            ' Example: a null SpaceHandling becomes "Raw". A value of "urlencodespaces", compared
            ' without regard to case, is rewritten to "UrlEncode". Any other value is copied
            ' unchanged.
            Dim spaceHandling = If(source.SpaceHandling, "Raw")
            If String.Equals(spaceHandling, "UrlEncodeSpaces", StringComparison.OrdinalIgnoreCase) Then spaceHandling = "UrlEncode"
            Return New Alverix.Protocol.Admin.HardwareSupportLinkFormattingDto() With {
                .Lowercase = source.Lowercase,
                .RemovePunctuation = source.RemovePunctuation,
                .SpaceHandling = spaceHandling
            }
        End Function

        ''' <summary>
        ''' Pages are checked in a fixed order and the first visible one wins. If no settings page
        ''' is visible the result is Nothing, which callers treat as nothing to scroll.
        ''' </summary>
        Private Function GetVisibleSettingsScrollViewer() As ScrollViewer
            If SettingsServerPage.Visibility = Visibility.Visible Then Return SettingsServerContentScrollViewer
            If SettingsStudioPage.Visibility = Visibility.Visible Then Return SettingsStudioContentScrollViewer
            If SettingsExternalToolsPage.Visibility = Visibility.Visible Then Return SettingsExternalToolsContentScrollViewer
            If SettingsHardwareSupportLinksPage.Visibility = Visibility.Visible Then Return SettingsHardwareSupportLinksContentScrollViewer
            If SettingsClientPage.Visibility = Visibility.Visible Then Return SettingsClientContentScrollViewer
            If SettingsAgentPage.Visibility = Visibility.Visible Then Return SettingsAgentContentScrollViewer
            Return Nothing
        End Function

        ''' <summary>
        ''' Copies the stored settings into the form. The loading flag is raised first, so the theme
        ''' combo's SelectionChanged does not apply a theme or overwrite the status while values are
        ''' being set. The Finally block clears the flag even if setting a control throws.
        ''' </summary>
        Private Sub LoadStudioSettingsControls()
            _isLoadingStudioSettingsControls = True
            Dim settings = _settingsStore.Load()
            Try
                SelectStudioThemeMode(settings.ThemeMode)
                StudioServerHostTextBox.Text = settings.ServerHost
                ' Numbers are written with the invariant culture, which matches the
                ' culture-neutral Int32.TryParse used when saving.
                StudioAdminPortTextBox.Text = settings.AdminPort.ToString(CultureInfo.InvariantCulture)
                StudioLastUsernameText.Text = If(String.IsNullOrWhiteSpace(settings.LastUsername), "(none)", settings.LastUsername)
                StudioRememberCredentialsCheckBox.IsChecked = settings.RememberCredentials
                StudioAutoRefreshEnabledCheckBox.IsChecked = settings.AutoRefreshEnabled
                StudioAutoRefreshIntervalTextBox.Text = settings.AutoRefreshIntervalSeconds.ToString(CultureInfo.InvariantCulture)
                StudioConsoleAutocompleteCheckBox.IsChecked = settings.ConsoleCommandAutocompleteEnabled
                StudioConsoleHelpHintsCheckBox.IsChecked = settings.ConsoleCommandHelpHintsEnabled
                StudioConsoleHelpHintDelayTextBox.Text = settings.ConsoleCommandHelpHintDelayMs.ToString(CultureInfo.InvariantCulture)
                UpdateStudioSettingsDiagnostics("Studio settings loaded.")
            Finally
                _isLoadingStudioSettingsControls = False
            End Try
        End Sub

        ''' <summary>
        ''' Selects the combo item whose string Tag equals the normalised mode, ignoring case. If no
        ''' tag matches, the first item is selected, so the combo never stays without a selection.
        ''' </summary>
        Private Sub SelectStudioThemeMode(themeMode As String)
            Dim normalized = StudioThemeManager.NormalizeThemeMode(themeMode)
            For Each item In StudioThemeModeComboBox.Items.OfType(Of ComboBoxItem)()
                If String.Equals(TryCast(item.Tag, String), normalized, StringComparison.OrdinalIgnoreCase) Then
                    StudioThemeModeComboBox.SelectedItem = item
                    Return
                End If
            Next
            StudioThemeModeComboBox.SelectedIndex = 0
        End Sub

        Private Function GetSelectedStudioThemeMode() As String
            Dim selectedItem = TryCast(StudioThemeModeComboBox.SelectedItem, ComboBoxItem)
            ' A missing selection or a non-string Tag passes Nothing to NormalizeThemeMode, which
            ' decides what mode that maps to.
            Return StudioThemeManager.NormalizeThemeMode(TryCast(selectedItem?.Tag, String))
        End Function

        ''' <summary>
        ''' Applies a chosen theme at once but does not persist it; saving the form is what stores
        ''' it.
        ''' </summary>
        Private Sub StudioThemeModeComboBox_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
            If _isLoadingStudioSettingsControls Then Return
            ' While a network scan runs the theme cannot change. The combo is put back to the
            ' current _themeMode, with the loading flag raised so that the re-entrant
            ' SelectionChanged returns at the first check instead of applying anything.
            If IsNetworkScanRunning() Then
                _isLoadingStudioSettingsControls = True
                Try
                    SelectStudioThemeMode(_themeMode)
                Finally
                    _isLoadingStudioSettingsControls = False
                End Try
                Return
            End If
            _themeMode = GetSelectedStudioThemeMode()
            StudioThemeManager.ApplyTheme(_themeMode)
            UpdateThemeModeButtons()
            StudioSettingsStatusText.Text = "Theme applied. Save Studio settings to keep this choice."
        End Sub

        ''' <summary>
        ''' Validates the form fields in order and stops at the first invalid one, setting a message
        ''' and focusing that field. Nothing is saved until all four checks pass. Users without
        ''' manage rights for the Studio area get a message and no save.
        ''' </summary>
        Private Sub StudioSettingsSaveButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
            If Not CanManageSettingsArea("Studio") Then
                StudioSettingsStatusText.Text = "You can view Studio settings, but do not have permission to change them."
                Return
            End If
            Dim serverHost = If(StudioServerHostTextBox.Text, String.Empty).Trim()
            If String.IsNullOrWhiteSpace(serverHost) Then
                StudioSettingsStatusText.Text = "Server host is required."
                StudioServerHostTextBox.Focus()
                Return
            End If

            Dim adminPort As Int32
            ' Blank or non-numeric text fails TryParse. Example: "70000" parses but exceeds 65535
            ' and is rejected, while " 8443 " is trimmed and accepted.
            If Not Int32.TryParse(If(StudioAdminPortTextBox.Text, String.Empty).Trim(), adminPort) OrElse adminPort < 1 OrElse adminPort > 65535 Then
                StudioSettingsStatusText.Text = "Admin port must be between 1 and 65535."
                StudioAdminPortTextBox.Focus()
                Return
            End If

            Dim refreshIntervalSeconds As Int32
            ' There is a lower bound of 5 seconds and no upper bound, so "4" is rejected and
            ' "3600" is accepted.
            If Not Int32.TryParse(If(StudioAutoRefreshIntervalTextBox.Text, String.Empty).Trim(), refreshIntervalSeconds) OrElse refreshIntervalSeconds < 5 Then
                StudioSettingsStatusText.Text = "Auto refresh interval must be at least 5 seconds."
                StudioAutoRefreshIntervalTextBox.Focus()
                Return
            End If

            Dim hintDelayMs As Int32
            ' Both ends are inclusive: 50 and 2000 pass, 49 and 2001 are rejected.
            If Not Int32.TryParse(If(StudioConsoleHelpHintDelayTextBox.Text, String.Empty).Trim(), hintDelayMs) OrElse hintDelayMs < 50 OrElse hintDelayMs > 2000 Then
                StudioSettingsStatusText.Text = "Console help hint delay must be between 50 and 2000 milliseconds."
                StudioConsoleHelpHintDelayTextBox.Focus()
                Return
            End If

            ' The store is read twice. updated receives the edits, while previousSettings keeps
            ' the host, port and username from before the save, so DeleteStoredAdminCredential can
            ' target the credential stored under the old values. Stored fields that the form does
            ' not show are carried over unchanged.
            Dim updated = _settingsStore.Load()
            Dim previousSettings = _settingsStore.Load()
            updated.ThemeMode = GetSelectedStudioThemeMode()
            updated.ServerHost = serverHost
            updated.AdminPort = adminPort
            ' An indeterminate check box (Nothing) is saved as False.
            updated.RememberCredentials = StudioRememberCredentialsCheckBox.IsChecked.GetValueOrDefault(False)
            updated.AutoRefreshEnabled = StudioAutoRefreshEnabledCheckBox.IsChecked.GetValueOrDefault(False)
            updated.AutoRefreshIntervalSeconds = refreshIntervalSeconds
            updated.ConsoleCommandAutocompleteEnabled = StudioConsoleAutocompleteCheckBox.IsChecked.GetValueOrDefault(False)
            updated.ConsoleCommandHelpHintsEnabled = StudioConsoleHelpHintsCheckBox.IsChecked.GetValueOrDefault(False)
            updated.ConsoleCommandHelpHintDelayMs = hintDelayMs
            _settingsStore.Save(updated)
            _themeMode = updated.ThemeMode
            StudioThemeManager.ApplyTheme(_themeMode)
            UpdateThemeModeButtons()
            UpdateConsoleIntellisenseAvailability()
            ' Auto refresh is restarted with the new interval only while both connection checks
            ' report authenticated. A disconnected Studio picks up the setting later.
            If _connectionState = StudioAdminConnectionState.Authenticated AndAlso _adminConnection.IsAuthenticated Then StartAutoRefresh(updated)
            ' Reloading the form shows the values as actually stored. The status text is set
            ' afterwards so it replaces the message written during the reload.
            LoadStudioSettingsControls()
            StudioSettingsStatusText.Text = "Studio settings saved. Connection changes apply the next time Studio connects."
            ' This runs after the success message, so a failure to delete the stored credential
            ' replaces that message with an error.
            If Not updated.RememberCredentials Then DeleteStoredAdminCredential(previousSettings)
            ShowSettingsSavedButtonFeedback(StudioSettingsSaveButton, "Save Studio settings")
        End Sub

        ''' <summary>
        ''' Deletes the Windows credential stored under the host, port and username of the given
        ''' settings. Without a username there is no target to build, so the method returns.
        ''' Failures are shown in the status text, not thrown.
        ''' </summary>
        Private Sub DeleteStoredAdminCredential(settings As StudioSettings)
            If settings Is Nothing OrElse String.IsNullOrWhiteSpace(settings.LastUsername) Then Return
            Try
                WindowsCredentialStore.DeletePassword(WindowsCredentialStore.BuildAdminCredentialTarget(settings.ServerHost, settings.AdminPort, settings.LastUsername))
            Catch ex As Exception
                StudioSettingsStatusText.Text = $"Studio settings saved. Saved credential could not be cleared. {ex.Message}"
            End Try
        End Sub

        ''' <summary>
        ''' Clears the remembered username and turns off credential remembering, then deletes the
        ''' stored credential. previousSettings is needed here because updated now has an empty
        ''' username, which DeleteStoredAdminCredential would ignore.
        ''' </summary>
        Private Sub StudioClearLastUsernameButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
            Dim updated = _settingsStore.Load()
            Dim previousSettings = _settingsStore.Load()
            updated.LastUsername = String.Empty
            updated.RememberCredentials = False
            _settingsStore.Save(updated)
            LoadStudioSettingsControls()
            StudioSettingsStatusText.Text = "Last username cleared."
            DeleteStoredAdminCredential(previousSettings)
        End Sub

        ''' <summary>
        ''' Runs the dashboard's own reset handler and then overwrites the status text on this page.
        ''' </summary>
        Private Sub SettingsResetDashboardCardsButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
            DashboardCardsResetButton_Click(sender, e)
            StudioSettingsStatusText.Text = "Dashboard cards reset to defaults."
        End Sub

        Private Sub SettingsResetDeviceColumnsButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
            ResetDeviceGridColumns()
            StudioSettingsStatusText.Text = "Device list columns reset to defaults."
        End Sub

        Private Sub SettingsResetDeviceSortButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
            ' Sorting is reset through the device grid helper, and the search box is emptied as
            ' well, so that the device list shows every row again.
            ResetDeviceGridSortToDefault(True)
            If SearchBox IsNot Nothing Then SearchBox.Text = String.Empty
            StudioSettingsStatusText.Text = "Device list sort and search reset to defaults."
        End Sub

        ''' <summary>
        ''' Clears the in-memory list of recent scan targets and the persisted history together,
        ''' then feeds the saved settings back into the scan controls and this form so both show the
        ''' empty history.
        ''' </summary>
        Private Sub SettingsClearScanHistoryButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
            _scanRecentTargets.Clear()
            Dim updated = _settingsStore.Load()
            updated.RecentScanTargets = New List(Of String)()
            updated.LastSuccessfulScanTarget = String.Empty
            _settingsStore.Save(updated)
            LoadScanSettings(updated)
            LoadStudioSettingsControls()
            StudioSettingsStatusText.Text = "Scan target history cleared."
        End Sub

        Private Sub SettingsResetLayoutButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
            ResetLayoutButton_Click(sender, e)
            StudioSettingsStatusText.Text = "Layout reset to defaults."
        End Sub

        ''' <summary>
        ''' Clipboard access can throw when another process holds the clipboard, so the failure is
        ''' reported in the status text instead of escaping the click handler.
        ''' </summary>
        Private Sub StudioCopySettingsPathButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
            Try
                System.Windows.Clipboard.SetText(_settingsStore.SettingsPath)
                StudioSettingsStatusText.Text = "Studio settings path copied."
            Catch ex As Exception
                StudioSettingsStatusText.Text = $"Unable to copy settings path. {ex.Message}"
            End Try
        End Sub

    End Class

End Namespace
