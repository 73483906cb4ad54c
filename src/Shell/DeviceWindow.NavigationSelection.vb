' Handles the device window's navigation list by turning the selected item's tag into a section
' name, showing the matching content panel and awaiting that section's loader. Tags may carry a
' subsection after a colon, which controls whether the Summary and Hardware groups expand and
' which block is scrolled into view. The partial class also loads the reason requirement for
' remote console actions once and cached, and sends cancel requests for a running console command,
' using the same admin connection and cancellation token as the other loaders.
Imports System.Net.Http
Imports System.Windows
Imports System.Windows.Controls
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin

Imports Alverix.Studio.Services
Imports Alverix.Studio.Shell
Namespace Shell
Partial Public Class DeviceWindow
    Private Async Sub NavigationList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Returns early while the heading or status text elements are still unassigned, and when
        ' the selection was set by scroll syncing, so the list can follow scrolling without
        ' navigating again.
        If ContentHeadingText Is Nothing OrElse StatusText Is Nothing OrElse _isSelectingNavigationFromScroll Then
            Return
        End If

        Dim selectedItem = TryCast(NavigationList.SelectedItem, ListBoxItem)
        If selectedItem Is Nothing Then
            Return
        End If

        ' An item with no tag is treated as the Summary page.
        Dim tag = If(selectedItem.Tag?.ToString(), "Summary")
        ' A disallowed page never shows; the selection is moved to the first allowed item instead.
        If Not CanUseDevicePage(tag) Then
            SelectFirstAllowedNavigationItem()
            Return
        End If

        ' The pending toggle applies to this selection only; it is cleared right away so a later
        ' selection cannot reuse it.
        Dim explicitNavigationToggle = String.Equals(_pendingNavigationExpansionToggle, tag, StringComparison.OrdinalIgnoreCase)
        _pendingNavigationExpansionToggle = String.Empty
        Dim rawSection = tag
        Dim selectedSubSection = String.Empty
        ' For example, "Hardware:Disks" splits into "Hardware" and "Disks", and the next check
        ' then maps the section to "Hardware Inventory".
        Dim subSectionSeparatorIndex = tag.IndexOf(":"c)
        If subSectionSeparatorIndex >= 0 Then
            rawSection = tag.Substring(0, subSectionSeparatorIndex)
            selectedSubSection = tag.Substring(subSectionSeparatorIndex + 1)
        End If

        If String.Equals(rawSection, "Hardware", StringComparison.OrdinalIgnoreCase) Then
            rawSection = "Hardware Inventory"
        End If

        ContentHeadingText.Text = rawSection
        _selectedSection = rawSection
        ' At most one refresh button is visible at a time, and each one is tied to its own
        ' section.
        RefreshButton.Visibility = If(String.Equals(rawSection, "Summary", StringComparison.OrdinalIgnoreCase), Visibility.Visible, Visibility.Collapsed)
        HardwareInventoryRefreshButton.Visibility = If(String.Equals(rawSection, "Hardware Inventory", StringComparison.OrdinalIgnoreCase), Visibility.Visible, Visibility.Collapsed)
        SoftwareInventoryRefreshButton.Visibility = If(String.Equals(rawSection, "Software Inventory", StringComparison.OrdinalIgnoreCase), Visibility.Visible, Visibility.Collapsed)
        UpdateSubNavigationVisibility()
        HideDeviceContentPanels()

        If String.Equals(rawSection, "Summary", StringComparison.OrdinalIgnoreCase) Then
            ' The group collapses or expands only when the user explicitly toggled the group item
            ' itself, meaning the tag has no subsection. Any other arrival forces it open, so
            ' "Summary:X" always leaves Summary expanded.
            _summaryNavigationExpanded = If(explicitNavigationToggle AndAlso String.IsNullOrWhiteSpace(selectedSubSection), Not _summaryNavigationExpanded, True)
            UpdateSubNavigationVisibility()
            SummaryPanel.Visibility = Visibility.Visible
            If Not String.IsNullOrWhiteSpace(selectedSubSection) Then
                ' The scroll is queued on the dispatcher so it runs after the panel just made
                ' visible has had a chance to lay out.
                Dispatcher.BeginInvoke(New Action(Sub() ScrollDeviceSectionIntoView(selectedSubSection)))
            End If
        ElseIf String.Equals(rawSection, "Hardware Inventory", StringComparison.OrdinalIgnoreCase) Then
            _hardwareNavigationExpanded = If(explicitNavigationToggle AndAlso String.IsNullOrWhiteSpace(selectedSubSection), Not _hardwareNavigationExpanded, True)
            UpdateSubNavigationVisibility()
            HardwarePanel.Visibility = Visibility.Visible
            ' The panel is shown before the await, so it is already visible while the inventory
            ' loads.
            Await LoadHardwareInventoryAsync(False)
            If Not String.IsNullOrWhiteSpace(selectedSubSection) Then
                Dispatcher.BeginInvoke(New Action(Sub() ScrollDeviceSectionIntoView(selectedSubSection)))
            End If
        ElseIf String.Equals(rawSection, "Software Inventory", StringComparison.OrdinalIgnoreCase) Then
            SoftwarePanel.Visibility = Visibility.Visible
            Await LoadSoftwareInventoryAsync(False)
        ElseIf String.Equals(rawSection, "Security Posture", StringComparison.OrdinalIgnoreCase) Then
            SecurityPosturePanel.Visibility = Visibility.Visible
            Await LoadSecurityPostureAsync()
        ElseIf String.Equals(rawSection, "Event Viewer", StringComparison.OrdinalIgnoreCase) Then
            EventViewerPanel.Visibility = Visibility.Visible
            Await LoadEventViewerAsync()
        ElseIf String.Equals(rawSection, "Audit Log", StringComparison.OrdinalIgnoreCase) Then
            AuditLogPanel.Visibility = Visibility.Visible
            Await LoadAuditLogAsync()
        ElseIf String.Equals(rawSection, "Task List", StringComparison.OrdinalIgnoreCase) Then
            TaskListPanel.Visibility = Visibility.Visible
            Await LoadTaskListAsync()
        ElseIf String.Equals(rawSection, "Services", StringComparison.OrdinalIgnoreCase) Then
            ServicesPanel.Visibility = Visibility.Visible
            Await LoadServicesAsync()
        ElseIf String.Equals(rawSection, "Packages", StringComparison.OrdinalIgnoreCase) Then
            PackagesPanel.Visibility = Visibility.Visible
            Await LoadPackagesAsync()
        ElseIf String.Equals(rawSection, "Settings", StringComparison.OrdinalIgnoreCase) Then
            SettingsPanel.Visibility = Visibility.Visible
            Await LoadDeviceSettingsAsync()
        ElseIf String.Equals(rawSection, "Remote Desktop", StringComparison.OrdinalIgnoreCase) Then
            RemoteDesktopPanel.Visibility = Visibility.Visible
            Await LoadRemoteDesktopAsync()
        ElseIf String.Equals(rawSection, "Remote View", StringComparison.OrdinalIgnoreCase) Then
            RemoteViewPanel.Visibility = Visibility.Visible
            Await LoadRemoteViewAsync()
        ElseIf String.Equals(rawSection, "Remote Console", StringComparison.OrdinalIgnoreCase) Then
            RemoteConsolePanel.Visibility = Visibility.Visible
            Await LoadRemoteConsoleAsync()
        Else
            ' Any section without a branch above falls through to the shared placeholder panel.
            PlaceholderPanel.Visibility = Visibility.Visible
            PlaceholderHeadingText.Text = rawSection
            PlaceholderBodyText.Text = "This tool is not implemented yet."
            UpdateInventoryFreshnessStatus()
        End If
    End Sub

    ''' <summary>
    ''' Queries the reason requirement once and caches it in fields; later calls return immediately
    ''' until the loaded flag is reset. The requirement is always looked up for the remote console
    ''' execute action.
    ''' </summary>
    Private Async Function EnsureRemoteAccessReasonStateAsync(Optional requireKnownConsoleAction As Boolean = True) As Task
        If _remoteAccessReasonStateLoaded Then
            Return
        End If

        Dim state = Await StudioReasonPromptService.GetRequirementAsync(_adminConnection, "device.remoteconsole.execute", _cancellation.Token, requireKnownConsoleAction)
        _remoteAccessReasonRequired = state.IsRequired
        ' Clamped so the minimum length is at least 1; a reported 0 becomes 1.
        _remoteAccessReasonMinimumLength = Math.Max(1, state.MinimumLength)
        _remoteAccessReasonStateLoaded = True
        UpdateRemoteAccessReasonVisibility()
    End Function

    Private Async Function RequestRemoteConsoleCancelAsync() As Task
        ' Does nothing unless a command is running and has a non-empty id.
        If Not _remoteConsoleRunning OrElse _currentRemoteConsoleCommandId = Guid.Empty Then
            Return
        End If

        ' Refuses to send the request without a reason and prompts for one in the status text
        ' instead.
        If Not HasRemoteConsoleReason() Then
            RemoteConsoleStatusText.Text = "Enter a reason before cancelling the remote console command."
            UpdateRemoteConsoleState()
            Return
        End If

        ' The flag is set before the request is awaited, so the rest of the window sees the cancel
        ' as pending while the call is in flight.
        _remoteConsoleCancelRequested = True
        RemoteConsoleStatusText.Text = $"Command cancellation requested for {GetRemoteConsoleDeviceName()}..."

        Try
            Dim result = Await _adminConnection.CancelRemoteConsoleCommandAsync(_deviceId, _currentRemoteConsoleCommandId, _cancellation.Token, _remoteConsoleReason)
            If result Is Nothing Then
                AppendRemoteConsoleLine("Unable to cancel command: no cancellation result was returned.")
                Return
            End If

            ' A successful cancel appends nothing here; only refusals are reported, with the state
            ' string picking the message.
            If Not result.Cancelled Then
                If String.Equals(result.State, "AlreadyCompleted", StringComparison.OrdinalIgnoreCase) Then
                    AppendRemoteConsoleLine("Command had already completed.")
                ElseIf String.Equals(result.State, "NotFound", StringComparison.OrdinalIgnoreCase) Then
                    AppendRemoteConsoleLine("Unable to cancel command: no running command was found.")
                Else
                    ' Prefers the error message and falls back to the status message when the
                    ' error is blank.
                    AppendRemoteConsoleLine($"Unable to cancel command: {If(String.IsNullOrWhiteSpace(result.ErrorMessage), result.StatusMessage, result.ErrorMessage)}")
                End If
            End If
        Catch ex As OperationCanceledException
        Catch ex As Exception
            ' Token cancellation is caught by the empty catch above and produces no output; any
            ' other failure is written to the console output.
            AppendRemoteConsoleLine($"Unable to cancel command: {ex.Message}")
        Finally
            ' Runs on every path, including the early return for a missing result, so the console
            ' controls always reflect the current state.
            UpdateRemoteConsoleState()
        End Try
    End Function


End Class
End Namespace
