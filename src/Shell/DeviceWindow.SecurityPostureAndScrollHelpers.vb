' Supports the device window with scrolling helpers, connection-state handling, a responsive
' summary layout, security-posture display and Remote Desktop button handlers. The scroll helpers
' find the ScrollViewer inside each DataGrid's template by searching the visual tree depth-first,
' and the scroll handlers use the returned viewer. Connection changes update the shared
' _currentDeviceState field and the remote-console flags. They then refresh the status orb and the
' console state. ApplySecurityPosture turns a posture response into label text, a sorted findings
' grid and a trimmed warning list, and the small Format helpers turn missing values into
' "Unknown". The connect handler sets the _remoteDesktopConnecting and _remoteDesktopConnected
' flags before it connects and resets both if any setup step throws.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Alverix.Core.Services
Imports Alverix.Protocol
Imports Alverix.Studio.Infrastructure
Imports Alverix.Studio.Services
Imports Alverix.Studio.ViewModels
Imports Microsoft.Win32
Imports QRCoder

Namespace Shell
Partial Public Class DeviceWindow
    Inherits Window

    ''' <summary>
    ''' Clamps the new offset to the range 0 to ScrollableWidth. For example, with ScrollableWidth
    ''' 300 and offset 280, a delta of 50 gives 330, which becomes 300. From offset 20, a delta of
    ''' -50 gives -30, which becomes 0. Does nothing until the named viewer exists.
    ''' </summary>
    Private Sub ScrollHardwareHorizontally(delta As Double)
        If HardwareScrollViewer Is Nothing Then
            Return
        End If
        Dim target = Math.Max(0, Math.Min(HardwareScrollViewer.ScrollableWidth, HardwareScrollViewer.HorizontalOffset + delta))
        HardwareScrollViewer.ScrollToHorizontalOffset(target)
    End Sub

    ''' <summary>
    ''' Shifts right by 16 and masks with &amp;HFFFF to keep bits 16 to 31, then reads them as a
    ''' signed 16-bit number. For example, a value of &amp;HFF880000 gives the word &amp;HFF88,
    ''' which is 65416. That is at least &amp;H8000, so the result is 65416 - 65536 = -120. A value
    ''' of &amp;H00780000 gives +120.
    ''' </summary>
    Private Shared Function GetSignedHighWord(value As IntPtr) As Integer
        Dim word = value.ToInt64() >> 16 And &HFFFF
        Dim signed = CInt(word)
        Return If(signed >= &H8000, signed - &H10000, signed)
    End Function

    ''' <summary>
    ''' Each of these getters passes one named grid to GetDataGridScrollViewer, so each can return
    ''' Nothing when the grid is missing or has no templated visual tree yet.
    ''' </summary>
    Private Function GetTaskListScrollViewer() As ScrollViewer
        Return GetDataGridScrollViewer(TaskListGrid)
    End Function

    Private Function GetServicesScrollViewer() As ScrollViewer
        Return GetDataGridScrollViewer(ServicesGrid)
    End Function

    Private Function GetEventViewerScrollViewer() As ScrollViewer
        Return GetDataGridScrollViewer(EventViewerGrid)
    End Function

    Private Function GetAuditLogScrollViewer() As ScrollViewer
        Return GetDataGridScrollViewer(AuditLogGrid)
    End Function

    Private Function GetSecurityPostureFindingsScrollViewer() As ScrollViewer
        Return GetDataGridScrollViewer(SecurityPostureFindingsGrid)
    End Function

    ''' <summary>
    ''' Picks a package grid in priority order. A grid under the mouse wins, checking
    ''' DevicePackageGrid before PackagesStateGrid. Otherwise the policy view being visible selects
    ''' PackagesStateGrid. In every other case it falls back to DevicePackageGrid.
    ''' </summary>
    Private Function GetActivePackageScrollViewer() As ScrollViewer
        If DevicePackageGrid IsNot Nothing AndAlso DevicePackageGrid.IsMouseOver Then
            Return GetDataGridScrollViewer(DevicePackageGrid)
        End If

        If PackagesStateGrid IsNot Nothing AndAlso PackagesStateGrid.IsMouseOver Then
            Return GetDataGridScrollViewer(PackagesStateGrid)
        End If

        If DevicePackagePolicyView IsNot Nothing AndAlso DevicePackagePolicyView.Visibility = Visibility.Visible Then
            Return GetDataGridScrollViewer(PackagesStateGrid)
        End If

        Return GetDataGridScrollViewer(DevicePackageGrid)
    End Function

    ''' <summary>
    ''' Returns the first ScrollViewer that FindVisualChild meets inside the grid, or Nothing for a
    ''' null grid.
    ''' </summary>
    Private Shared Function GetDataGridScrollViewer(grid As DataGrid) As ScrollViewer

        Return If(grid Is Nothing, Nothing, FindVisualChild(Of ScrollViewer)(grid))
    End Function

    ''' <summary>
    ''' Searches depth-first in pre-order. Each direct child is tested, and if it does not match,
    ''' its whole subtree is searched before the next sibling is tried. So a match deep under the
    ''' first child wins over a direct match at the second child. The result is Nothing when parent
    ''' is Nothing or nothing matches.
    ''' </summary>
    Private Shared Function FindVisualChild(Of T As DependencyObject)(parent As DependencyObject) As T

        If parent Is Nothing Then
            Return Nothing
        End If

        For index = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
            Dim child = VisualTreeHelper.GetChild(parent, index)
            Dim match As T = TryCast(child, T)
            If match IsNot Nothing Then
                Return match
            End If
            Dim descendant = FindVisualChild(Of T)(child)
            If descendant IsNot Nothing Then
                Return descendant
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Checks the starting element itself before walking up through VisualTreeHelper.GetParent. It
    ''' returns Nothing after passing the visual root without a match.
    ''' </summary>
    Private Shared Function FindVisualParent(Of T As DependencyObject)(child As DependencyObject) As T

        Dim current As DependencyObject = child
        While current IsNot Nothing
            Dim match As T = TryCast(current, T)
            If match IsNot Nothing Then
                Return match
            End If
            current = VisualTreeHelper.GetParent(current)
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' Sets the state to "Offline" and disables refresh before UpdateRemoteConsoleState runs, so
    ''' that final call sees the disconnected state. A running console command gets one
    ''' disconnection notice.
    ''' </summary>
    Public Sub MarkDisconnected(message As String)
        StatusText.Text = message
        _currentDeviceState = "Offline"
        MarkRemoteConsoleDisconnectedDuringCommand()
        UpdateStatusOrb(False)
        RefreshButton.IsEnabled = False
        UpdateRemoteConsoleState()
    End Sub

    ''' <summary>
    ''' Runs the console-disconnect check against the incoming state before storing it. A Nothing
    ''' state is stored as an empty string, while the orb is driven by IsLiveState(state).
    ''' </summary>
    Public Sub UpdateKnownState(state As String)
        If _remoteConsoleRunning AndAlso Not IsLiveState(state) Then
            MarkRemoteConsoleDisconnectedDuringCommand()
        End If

        _currentDeviceState = If(state, String.Empty)
        UpdateStatusOrb(IsLiveState(state))
        UpdateRemoteConsoleState()
    End Sub

    ''' <summary>
    ''' Exits when no console command is running or the notice was already written. Once the flag is
    ''' set, repeated disconnect or non-live updates add no further lines.
    ''' </summary>
    Private Sub MarkRemoteConsoleDisconnectedDuringCommand()
        If Not _remoteConsoleRunning OrElse _remoteConsoleDisconnectedDuringCommand Then
            Return
        End If

        _remoteConsoleDisconnectedDuringCommand = True
        AppendRemoteConsoleLine("Device disconnected before the command completed.")
    End Sub

    Private Sub ReorderSummarySections()
        ApplySummaryLayout()
    End Sub

    ''' <summary>
    ''' Uses one column only when the panel has been measured and is narrower than 760. A width of
    ''' 700 gives one column, while 0 (not yet laid out) or 760 gives two columns. Both stacks are
    ''' cleared first because a section already in a panel cannot be added to another panel.
    ''' </summary>
    Private Sub ApplySummaryLayout()
        If SummaryColumn0Stack Is Nothing OrElse SummaryColumn1Stack Is Nothing OrElse SummaryPanel Is Nothing Then
            Return
        End If

        Dim oneColumn = SummaryPanel.ActualWidth > 0 AndAlso SummaryPanel.ActualWidth < 760
        SummaryColumn0Stack.Children.Clear()
        SummaryColumn1Stack.Children.Clear()

        ' In one column, every section goes into column 0 in the call order and the second grid
        ' column is collapsed to zero width.
        If oneColumn Then
            SummarySecondColumn.Width = New GridLength(0)
            SummaryColumn1Stack.Visibility = Visibility.Collapsed
            AddSummarySection(SummaryColumn0Stack, HardwareSection, True)
            AddSummarySection(SummaryColumn0Stack, DiskSummarySection, True)
            AddSummarySection(SummaryColumn0Stack, NetworkSection, True)
            AddSummarySection(SummaryColumn0Stack, UserSection, True)
            AddSummarySection(SummaryColumn0Stack, UptimeSection, True)
            AddSummarySection(SummaryColumn0Stack, OperatingSystemSection, True)
            AddSummarySection(SummaryColumn0Stack, SecuritySection, True)
            AddSummarySection(SummaryColumn0Stack, AlverixSection, True)
            AddSummarySection(SummaryColumn0Stack, GroupsSection, True)
            AddSummarySection(SummaryColumn0Stack, UserDefinedFieldsSection, True)
        Else
            SummarySecondColumn.Width = New GridLength(1, GridUnitType.Star)
            SummaryColumn1Stack.Visibility = Visibility.Visible
            AddSummarySection(SummaryColumn0Stack, HardwareSection, False)
            AddSummarySection(SummaryColumn1Stack, DiskSummarySection, False)
            AddSummarySection(SummaryColumn1Stack, NetworkSection, False)
            AddSummarySection(SummaryColumn0Stack, UserSection, False)
            AddSummarySection(SummaryColumn1Stack, UptimeSection, False)
            AddSummarySection(SummaryColumn0Stack, OperatingSystemSection, False)
            AddSummarySection(SummaryColumn1Stack, SecuritySection, False)
            AddSummarySection(SummaryColumn0Stack, AlverixSection, False)
            AddSummarySection(SummaryColumn1Stack, GroupsSection, False)
            AddSummarySection(SummaryColumn1Stack, UserDefinedFieldsSection, False)
        End If

        UpdateSummaryBrandingLayout()
    End Sub

    ''' <summary>
    ''' Only the right margin differs, 18 in one column and 24 in two, while the bottom gap stays
    ''' 22. Changing a margin here affects every summary section.
    ''' </summary>
    Private Shared Sub AddSummarySection(parent As StackPanel, section As Border, oneColumn As Boolean)
        section.Margin = If(oneColumn, New Thickness(0, 0, 18, 22), New Thickness(0, 0, 24, 22))
        parent.Children.Add(section)
    End Sub

    ''' <summary>
    ''' Returns True only when the current time exists and either no previous time exists or the
    ''' current time is strictly later. Equal times return False, and so does a missing current
    ''' time.
    ''' </summary>
    Private Shared Function IsInventoryReceivedAtNewer(currentReceivedAt As DateTimeOffset?, previousReceivedAt As DateTimeOffset?) As Boolean
        Return currentReceivedAt.HasValue AndAlso
               (Not previousReceivedAt.HasValue OrElse currentReceivedAt.Value > previousReceivedAt.Value)
    End Function

    Private Sub SetInventoryRefreshButtonsEnabled(isEnabled As Boolean)
        If HardwareInventoryRefreshButton IsNot Nothing Then
            HardwareInventoryRefreshButton.IsEnabled = isEnabled
        End If

        If SoftwareInventoryRefreshButton IsNot Nothing Then
            SoftwareInventoryRefreshButton.IsEnabled = isEnabled
        End If
    End Sub

    ''' <summary>
    ''' A missing response, a response without a snapshot or a null snapshot shows the empty state.
    ''' In that state both item sources are cleared and the empty text copies the status message.
    ''' When the response has no usable message, a default sentence is used.
    ''' </summary>
    Private Sub ApplySecurityPosture(response As Alverix.Protocol.Admin.DeviceSecurityPostureResponseDto)
        If response Is Nothing OrElse Not response.HasSnapshot OrElse response.Snapshot Is Nothing Then
            SecurityPostureContent.Visibility = Visibility.Collapsed
            SecurityPostureFindingsGrid.ItemsSource = Nothing
            SecurityPostureWarningsList.ItemsSource = Nothing
            SecurityPostureStatusText.Text = If(response Is Nothing OrElse String.IsNullOrWhiteSpace(response.StatusMessage),
                                                "No security posture snapshot is available for this device.",
                                                response.StatusMessage)
            SecurityPostureEmptyText.Text = SecurityPostureStatusText.Text
            SecurityPostureEmptyText.Visibility = Visibility.Visible
            Return
        End If

        Dim snapshot = response.Snapshot
        ' Keeps only non-null findings that are active and not suppressed. They are sorted by
        ' severity rank, then by category, then by title, with both text comparisons ignoring
        ' case. LastSeenSort keeps the raw timestamp next to the formatted LastSeen text.
        Dim findings = If(response.Findings, New List(Of SecurityPostureFindingDto)())
        Dim activeFindings = findings _
            .Where(Function(item) item IsNot Nothing AndAlso item.IsActive AndAlso Not item.IsSuppressed) _
            .Select(Function(item) New SecurityPostureFindingRow With {
                .Severity = FormatValue(item.Severity),
                .SeveritySort = GetSecurityPostureSeveritySort(item.Severity),
                .Category = FormatValue(item.Category),
                .Title = FormatValue(item.Title),
                .Evidence = FormatValue(item.Evidence),
                .Recommendation = FormatValue(item.Recommendation),
                .Source = FormatValue(item.Source),
                .LastSeen = FormatDateTime(item.LastSeenUtc, "-"),
                .LastSeenSort = item.LastSeenUtc
            }) _
            .OrderBy(Function(item) item.SeveritySort) _
            .ThenBy(Function(item) item.Category, StringComparer.OrdinalIgnoreCase) _
            .ThenBy(Function(item) item.Title, StringComparer.OrdinalIgnoreCase) _
            .ToList()

        SecurityPostureEmptyText.Visibility = Visibility.Collapsed
        SecurityPostureContent.Visibility = Visibility.Visible

        ' The active count comes from the local filter, but the per-severity totals come from the
        ' response counters. As a result, the two parts of the summary are not derived from the
        ' same data.
        SecurityPostureStatusText.Text = $"Security posture loaded. {FormatSecurityPostureFindingSummary(response, activeFindings.Count)}"
        SecurityPostureStatusValue.Text = FormatSummaryValue(response.Status)
        SecurityPostureCollectedValue.Text = FormatDateTime(snapshot.CollectedUtc, "-")
        SecurityPostureCollectorValue.Text = FormatSummaryValue(snapshot.CollectorVersion)
        SecurityPostureCollectionValue.Text = If(snapshot.CollectionSucceeded, "Succeeded", "Failed")
        SecurityPostureDeviceValue.Text = FormatSummaryValue(If(String.IsNullOrWhiteSpace(response.MachineName), snapshot.MachineName, response.MachineName))
        SecurityPostureFindingsValue.Text = FormatSecurityPostureFindingSummary(response, activeFindings.Count)
        SecurityPostureErrorValue.Text = FormatValue(snapshot.CollectionError)

        SecurityPostureAntivirusValue.Text = FormatSecurityPostureAntivirus(snapshot)
        SecurityPostureRealTimeValue.Text = FormatNullableBoolean(snapshot.RealTimeProtectionEnabled)
        SecurityPostureDefinitionsValue.Text = FormatSecurityPostureDefinitions(snapshot)
        SecurityPostureQuickScanValue.Text = FormatDateTime(snapshot.LastQuickScanUtc, "-")
        SecurityPostureFirewallDomainValue.Text = FormatSecurityPostureEnabled(snapshot.FirewallDomainEnabled)
        SecurityPostureFirewallPrivateValue.Text = FormatSecurityPostureEnabled(snapshot.FirewallPrivateEnabled)
        SecurityPostureFirewallPublicValue.Text = FormatSecurityPostureEnabled(snapshot.FirewallPublicEnabled)
        SecurityPostureBitLockerValue.Text = FormatValue(snapshot.BitLockerSystemDriveProtectionStatus)
        SecurityPostureSecureBootValue.Text = FormatNullableBoolean(snapshot.SecureBootEnabled)
        SecurityPostureTpmValue.Text = FormatSecurityPostureTpm(snapshot)
        SecurityPosturePendingRebootValue.Text = FormatNullableBoolean(snapshot.PendingReboot)
        SecurityPostureLastUpdateValue.Text = FormatDateTime(snapshot.LastInstalledUpdateUtc, "-")
        SecurityPostureRdpValue.Text = FormatSecurityPostureEnabled(snapshot.RdpEnabled)
        SecurityPostureSmb1Value.Text = FormatSecurityPostureEnabled(snapshot.Smb1Enabled)
        SecurityPostureLocalAdminsValue.Text = FormatSecurityPostureLocalAdministrators(snapshot)

        SecurityPostureFindingsGrid.ItemsSource = activeFindings
        SecurityPostureFindingsEmptyText.Visibility = If(activeFindings.Count = 0, Visibility.Visible, Visibility.Collapsed)

        ' Blank warnings are dropped and the rest are trimmed. The empty-text label is shown only
        ' when nothing remains.
        Dim warnings = (If(snapshot.CollectionWarnings, New List(Of String)())) _
            .Where(Function(item) Not String.IsNullOrWhiteSpace(item)) _
            .Select(Function(item) item.Trim()) _
            .ToList()
        SecurityPostureWarningsList.ItemsSource = warnings
        SecurityPostureWarningsEmptyText.Visibility = If(warnings.Count = 0, Visibility.Visible, Visibility.Collapsed)
    End Sub

    ''' <summary>
    ''' Lists only severities with a count above zero. For example, CriticalCount 1, HighCount 0,
    ''' WarningCount 2 and 3 active findings give "3 active: 1 critical, 2 warning". When all four
    ''' counters are zero, the result is "3 active finding(s)".
    ''' </summary>
    Private Shared Function FormatSecurityPostureFindingSummary(response As Alverix.Protocol.Admin.DeviceSecurityPostureResponseDto, activeFindingCount As Integer) As String
        If response Is Nothing Then
            Return "0 active finding(s)"
        End If

        Dim severityTotals As New List(Of String)()
        If response.CriticalCount > 0 Then
            severityTotals.Add($"{response.CriticalCount} critical")
        End If
        If response.HighCount > 0 Then
            severityTotals.Add($"{response.HighCount} high")
        End If
        If response.WarningCount > 0 Then
            severityTotals.Add($"{response.WarningCount} warning")
        End If
        If response.InfoCount > 0 Then
            severityTotals.Add($"{response.InfoCount} info")
        End If

        If severityTotals.Count = 0 Then
            Return $"{activeFindingCount} active finding(s)"
        End If

        Return $"{activeFindingCount} active: {String.Join(", ", severityTotals)}"
    End Function

    ''' <summary>
    ''' When the formatted product name equals "Unknown" (ignoring case), only the enabled text is
    ''' returned. Otherwise the result has the form "name (enabled text)".
    ''' </summary>
    Private Shared Function FormatSecurityPostureAntivirus(snapshot As Alverix.Protocol.SecurityPostureSnapshotMessage) As String
        If snapshot Is Nothing Then
            Return "Unknown"
        End If

        Dim product = FormatSummaryValue(snapshot.AntivirusProductName)
        Dim enabled = FormatNullableBoolean(snapshot.AntivirusEnabled)
        If String.Equals(product, "Unknown", StringComparison.OrdinalIgnoreCase) Then
            Return enabled
        End If

        Return $"{product} ({enabled})"
    End Function

    ''' <summary>
    ''' Adds the age in parentheses when the snapshot reports one, with singular "day" only for 1.
    ''' For example, an age of 1 gives "(1 day old)", while 0 or 3 give "(0 days old)" or "(3 days
    ''' old)". A missing update time becomes "Unknown".
    ''' </summary>
    Private Shared Function FormatSecurityPostureDefinitions(snapshot As Alverix.Protocol.SecurityPostureSnapshotMessage) As String
        If snapshot Is Nothing Then
            Return "Unknown"
        End If

        Dim updated = FormatDateTime(snapshot.AntimalwareDefinitionsLastUpdatedUtc, "Unknown")
        If snapshot.AntimalwareDefinitionsAgeDays.HasValue Then
            Return $"{updated} ({snapshot.AntimalwareDefinitionsAgeDays.Value} day{If(snapshot.AntimalwareDefinitionsAgeDays.Value = 1, String.Empty, "s")} old)"
        End If

        Return updated
    End Function

    Private Shared Function FormatSecurityPostureEnabled(value As Boolean?) As String
        If Not value.HasValue Then
            Return "Unknown"
        End If

        Return If(value.Value, "Enabled", "Disabled")
    End Function

    ''' <summary>
    ''' Returns "Unknown" only when both TPM values are missing. If either one is present, both are
    ''' shown through FormatNullableBoolean.
    ''' </summary>
    Private Shared Function FormatSecurityPostureTpm(snapshot As Alverix.Protocol.SecurityPostureSnapshotMessage) As String
        If snapshot Is Nothing Then
            Return "Unknown"
        End If

        If Not snapshot.TpmPresent.HasValue AndAlso Not snapshot.TpmReady.HasValue Then
            Return "Unknown"
        End If

        Return $"Present: {FormatNullableBoolean(snapshot.TpmPresent)}; Ready: {FormatNullableBoolean(snapshot.TpmReady)}"
    End Function

    ''' <summary>
    ''' A reported count takes precedence over the number of names. For example, a count of 5 with
    ''' the names " a ", "" and "b" gives "5: a, b". With no count and no usable names, the result
    ''' is "0 reported".
    ''' </summary>
    Private Shared Function FormatSecurityPostureLocalAdministrators(snapshot As Alverix.Protocol.SecurityPostureSnapshotMessage) As String
        If snapshot Is Nothing Then
            Return "Unknown"
        End If

        Dim members = (If(snapshot.LocalAdministrators, New List(Of String)())) _
            .Where(Function(item) Not String.IsNullOrWhiteSpace(item)) _
            .Select(Function(item) item.Trim()) _
            .ToList()

        Dim countText = If(snapshot.LocalAdministratorsCount.HasValue,
                           snapshot.LocalAdministratorsCount.Value.ToString(CultureInfo.InvariantCulture),
                           members.Count.ToString(CultureInfo.InvariantCulture))
        If members.Count = 0 Then
            Return $"{countText} reported"
        End If

        Return $"{countText}: {String.Join(", ", members)}"
    End Function

    ''' <summary>
    ''' Ranks severities for sorting, ignoring case and treating "Information" the same as "Info".
    ''' Nothing and any unrecognised value get rank 4, so those findings sort after all known
    ''' severities.
    ''' </summary>
    Private Shared Function GetSecurityPostureSeveritySort(severity As String) As Integer
        If String.Equals(severity, "Critical", StringComparison.OrdinalIgnoreCase) Then
            Return 0
        End If
        If String.Equals(severity, "High", StringComparison.OrdinalIgnoreCase) Then
            Return 1
        End If
        If String.Equals(severity, "Warning", StringComparison.OrdinalIgnoreCase) Then
            Return 2
        End If
        If String.Equals(severity, "Info", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(severity, "Information", StringComparison.OrdinalIgnoreCase) Then
            Return 3
        End If

        Return 4
    End Function

    ''' <summary>
    ''' Checks that a reason has been entered, then that a target exists, and only then starts a
    ''' connection. A missing reason moves focus to the reason box so it can be filled in.
    ''' </summary>
    Private Sub RemoteDesktopConnectButton_Click(sender As Object, e As RoutedEventArgs)

        Try
            If Not HasRemoteDesktopReason() Then
                RemoteDesktopStatusText.Text = "Enter a reason before using Remote Desktop."
                UpdateRemoteAccessReasonVisibility()
                If RemoteDesktopReasonBox IsNot Nothing Then
                    RemoteDesktopReasonBox.Focus()
                End If
                Return
            End If

            If String.IsNullOrWhiteSpace(_remoteDesktopTarget) Then
                RemoteDesktopStatusText.Text = "Remote Desktop target is unavailable."
                RemoteDesktopEmptyText.Text = "No usable device name or IP address was found for this device."
                Return
            End If

            ' The host is made visible and both layouts are updated before the host is created and
            ' sized. This way the sizing calls see current measurements rather than those of a
            ' hidden element.
            _remoteDesktopConnecting = True
            _remoteDesktopConnected = False

            RemoteDesktopWindowsFormsHost.Visibility = Visibility.Visible
            RemoteDesktopViewportGrid.UpdateLayout()
            RemoteDesktopWindowsFormsHost.UpdateLayout()
            RemoteDesktopEmptyText.Visibility = Visibility.Collapsed
            EnsureRemoteDesktopHost()
            ResizeRemoteDesktopHost()
            QueueRemoteDesktopResize()
            SetRemoteDesktopButtonsEnabled(False, True, False)
            RemoteDesktopStatusText.Text = $"Connecting to {_remoteDesktopTarget}:{_remoteDesktopPort}..."

            _remoteDesktopHost.Connect(_remoteDesktopTarget, _remoteDesktopPort)
        Catch ex As Exception
            _remoteDesktopConnecting = False
            _remoteDesktopConnected = False
            RemoteDesktopWindowsFormsHost.Visibility = Visibility.Hidden
            RemoteDesktopEmptyText.Visibility = Visibility.Visible
            RemoteDesktopEmptyText.Text = $"Remote Desktop could not start: {ex.Message}"
            RemoteDesktopStatusText.Text = "Remote Desktop is unavailable on this workstation."
            SetRemoteDesktopButtonsEnabled(Not String.IsNullOrWhiteSpace(_remoteDesktopTarget), False, False)
        End Try
    End Sub

    Private Sub RemoteDesktopDisconnectButton_Click(sender As Object, e As RoutedEventArgs)
        DisconnectRemoteDesktop()
    End Sub

    Private Sub RemoteDesktopFullscreenButton_Click(sender As Object, e As RoutedEventArgs)
        ShowRemoteDesktopFullscreen()
    End Sub

    ''' <summary>
    ''' Size changes of both the host and its viewport are routed to the same queued resize instead
    ''' of resizing immediately.
    ''' </summary>
    Private Sub RemoteDesktopWindowsFormsHost_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        QueueRemoteDesktopResize()
    End Sub

    Private Sub RemoteDesktopViewportGrid_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        QueueRemoteDesktopResize()
    End Sub

End Class
End Namespace
