' Builds the rows shown in the settings diagnostics panels from server metadata and path data,
' collects and checks the server configuration values edited on the settings page, and runs the
' scope (groups) pane: collapsing, splitter resizing, context menus and group expand/collapse
' clicks. Every diagnostic row passes through CreateDiagnosticRow, which turns null labels and
' details into empty strings and blank values into "-". BuildServerSettingsUpdateItems and
' ValidateServerConfigSettingsControls use the same two permission checks, so for a given user
' they cover the same groups of controls. The splitter handlers, a restore timer and
' SetScopeExpanded share _scopeSplitterDragInProgress, _isScopeExpanded and _previousScopeWidth.
' The device grid's horizontal scroll bar is hidden while a drag runs and comes back only when the
' timer ticks with no drag in progress.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.RegularExpressions
Imports System.Text.Json
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.Windows.Shell
Imports System.Windows.Interop
Imports AlverixDiscoveryRelay
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services
Imports Microsoft.Win32
Imports NLog

Namespace Shell
Partial Public Class MainWindow
    Inherits Window


    ''' <summary>
    ''' Makes one row per non-null setting in the metadata group whose key matches groupKey,
    ''' ignoring case, and keeps the order the server sent. A missing group, a null settings list or
    ''' an empty one gives a single "Status / Not available" row, so the panel never shows an empty
    ''' list.
    ''' </summary>
    Private Shared Function BuildServerSettingRows(
        response As Alverix.Protocol.Admin.ServerSettingsMetadataResponseDto,
        groupKey As String
    ) As List(Of SettingsDiagnosticRow)
        ' A null Groups collection is treated as empty, so FirstOrDefault returns Nothing instead
        ' of throwing.
        Dim group = If(response.Groups, New List(Of Alverix.Protocol.Admin.ServerSettingsMetadataGroupDto)()).
            FirstOrDefault(Function(item) String.Equals(item.Key, groupKey, StringComparison.OrdinalIgnoreCase))

        If group Is Nothing OrElse group.Settings Is Nothing OrElse group.Settings.Count = 0 Then
            Return New List(Of SettingsDiagnosticRow) From {
                CreateDiagnosticRow("Status", "Not available", "")
            }
        End If

        Return group.Settings.
            Where(Function(setting) setting IsNot Nothing).
            Select(Function(setting) CreateDiagnosticRow(
                setting.DisplayName,
                EmptyMarker(setting.CurrentValue),
                BuildServerSettingDetail(setting))).
            ToList()
    End Function

    ''' <summary>
    ''' The detail column shows only the description; a null setting or a null description gives an
    ''' empty string.
    ''' </summary>
    Private Shared Function BuildServerSettingDetail(setting As Alverix.Protocol.Admin.ServerSettingMetadataDto) As String
        Return If(setting?.Description, String.Empty)
    End Function

    ''' <summary>
    ''' Used when diagnostics cannot be loaded. One list instance is assigned to all six panels, so
    ''' changing this list would show in every panel, while giving one panel a new ItemsSource later
    ''' leaves the others alone. A blank message falls back to "Not available".
    ''' </summary>
    Private Sub ApplySettingsDiagnosticsUnavailable(message As String)
        Dim rows = New List(Of SettingsDiagnosticRow) From {
            CreateDiagnosticRow("Status", If(String.IsNullOrWhiteSpace(message), "Not available", message), "")
        }
        SettingsNetworkDiagnosticsItems.ItemsSource = rows
        SettingsStartupDiagnosticsItems.ItemsSource = rows
        SettingsAuditDiagnosticsItems.ItemsSource = rows
        SettingsStorageDiagnosticsItems.ItemsSource = rows
        SettingsServerPathDiagnosticsItems.ItemsSource = rows
        SettingsCertificateDiagnosticsItems.ItemsSource = rows
    End Sub

    ''' <summary>
    ''' Makes one row per non-null path entry, joining its detail parts with " | ". For example, a
    ''' path of C:\Data with a size of 2048 gives the detail "C:\Data | Size: 2.0 KB". The warning
    ''' is handled after the loop: with no rows it becomes the detail of a single "Not available"
    ''' row, otherwise it is added as a separate last row.
    ''' </summary>
    Private Shared Function BuildPathRows(items As IEnumerable(Of Alverix.Protocol.Admin.SettingsDiagnosticPathDto), warning As String) As List(Of SettingsDiagnosticRow)
        Dim rows As New List(Of SettingsDiagnosticRow)
        For Each item In If(items, Enumerable.Empty(Of Alverix.Protocol.Admin.SettingsDiagnosticPathDto)())
            If item Is Nothing Then Continue For
            ' A non-blank Status from the server wins; only without one is the value taken from
            ' Exists as "OK" or "Missing".
            Dim value = If(String.IsNullOrWhiteSpace(item.Status), If(item.Exists, "OK", "Missing"), item.Status)
            Dim detailParts As New List(Of String)()
            If Not String.IsNullOrWhiteSpace(item.Path) Then
                detailParts.Add(item.Path)
            End If
            If item.LastWriteTimeUtc.HasValue Then
                detailParts.Add($"Last write: {FormatSettingsDateTime(item.LastWriteTimeUtc)}")
            End If
            If item.SizeBytes.HasValue Then
                detailParts.Add($"Size: {FormatSettingsBytes(item.SizeBytes)}")
            End If
            If Not String.IsNullOrWhiteSpace(item.Warning) Then
                detailParts.Add(item.Warning)
            End If
            rows.Add(CreateDiagnosticRow(EmptyMarker(item.DisplayName), value, String.Join(" | ", detailParts)))
        Next
        If rows.Count = 0 Then
            rows.Add(CreateDiagnosticRow("Status", "Not available", warning))
        ElseIf Not String.IsNullOrWhiteSpace(warning) Then
            rows.Add(CreateDiagnosticRow("Warning", warning, ""))
        End If
        Return rows
    End Function

    ''' <summary>
    ''' Whitespace-only values become "-", so the Value column is never blank; null labels and
    ''' details become empty strings, but whitespace-only labels and details are kept as they are.
    ''' </summary>
    Private Shared Function CreateDiagnosticRow(label As String, value As String, Optional detail As String = "") As SettingsDiagnosticRow
        Dim result As New SettingsDiagnosticRow()
        result.Label = If(label, String.Empty)
        result.Value = If(String.IsNullOrWhiteSpace(value), "-", value)
        result.Detail = If(detail, String.Empty)
        Return result
    End Function

    Private Shared Function FormatYesNo(value As Boolean) As String
        Dim result As String
        If value Then
            result = "Yes"
        Else
            result = "No"
        End If

        Return result
    End Function

    ''' <summary>
    ''' A missing value shows "-", the same placeholder CreateDiagnosticRow uses for blank values.
    ''' </summary>
    Private Shared Function FormatNullableInteger(value As Integer?) As String
        Return If(value.HasValue, value.Value.ToString(CultureInfo.InvariantCulture), "-")
    End Function

    Private Shared Function FormatSettingsDateTime(value As DateTimeOffset?) As String
        ' Converts to this machine's time zone and prints the offset ("zzz"), so the zone of the
        ' shown time is explicit.
        Return If(value.HasValue, value.Value.ToLocalTime().ToString("yyyy-MM-dd HH:mm:ss zzz", CultureInfo.CurrentCulture), "-")
    End Function

    ''' <summary>
    ''' Uses 1024-based steps with one decimal place. For example, 1023 gives "1023 B", 1536 gives
    ''' "1.5 KB" and 5,242,880 gives "5.0 MB". The decimal separator follows the current culture,
    ''' because the interpolation does not pass a culture.
    ''' </summary>
    Private Shared Function FormatSettingsBytes(value As Long?) As String
        Dim result As String
        If Not value.HasValue Then
            result = "-"
        Else
            Dim bytes = value.Value
            If bytes < 1024 Then
                result = $"{bytes} B"
            ElseIf bytes < 1024 * 1024 Then
                result = $"{bytes / 1024.0:0.0} KB"
            ElseIf bytes < 1024L * 1024L * 1024L Then
                result = $"{bytes / 1024.0 / 1024.0:0.0} MB"
            Else
                result = $"{bytes / 1024.0 / 1024.0 / 1024.0:0.0} GB"
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Needs view permission for the Server area. The three loads are started one after another
    ''' without being awaited, so they run at the same time and can finish in any order.
    ''' </summary>
    Private Sub SettingsReloadButton_Click(sender As Object, e As RoutedEventArgs)
        If Not CanViewSettingsArea("Server") Then
            Return
        End If

        LoadServerStartupConfigAsync()
        LoadSettingsDiagnosticsAsync()
        LoadNotificationSettingsAsync()
    End Sub

    Private Sub ServerStartupCopyPathButton_Click(sender As Object, e As RoutedEventArgs)
        ' The path comes from the last startup config load; until that load sets it, the copy is
        ' refused.
        If String.IsNullOrWhiteSpace(_loadedServerStartupConfigPath) Then
            ServerStartupConfigEditorStatusText.Text = "Startup.lvb path is not available."
            Return
        End If

        Clipboard.SetText(_loadedServerStartupConfigPath)
        ServerStartupConfigEditorStatusText.Text = "Startup.lvb path copied."
    End Sub

    ''' <summary>
    ''' Only the length is checked, so text made only of whitespace is still copied. A null text box
    ''' counts as empty.
    ''' </summary>
    Private Sub ServerStartupCopyAllButton_Click(sender As Object, e As RoutedEventArgs)
        Dim text = If(ServerStartupConfigTextBox?.Text, String.Empty)
        If text.Length = 0 Then
            ServerStartupConfigEditorStatusText.Text = "There is no Startup.lvb text to copy."
            Return
        End If

        Clipboard.SetText(text)
        ServerStartupConfigEditorStatusText.Text = "Startup.lvb text copied."
    End Sub

    ''' <summary>
    ''' Turns the editor controls into key/value update items. Text boxes are sent as typed, without
    ''' trimming, while validation trims them. Check boxes send "True" or "False", and an
    ''' indeterminate (null) state counts as False. Keys for a section are left out entirely when
    ''' the user may not manage it.
    ''' </summary>
    Private Function BuildServerSettingsUpdateItems() As List(Of Alverix.Protocol.Admin.ServerSettingsUpdateItemDto)
        ' The double TryCast gives Nothing when no item is selected, the item is not a
        ' ComboBoxItem, or its Tag is not a string; the items below then send an empty string.
        Dim auditMode = TryCast(TryCast(ServerAuditModeComboBox.SelectedItem, ComboBoxItem)?.Tag, String)
        Dim twoFactorMode = TryCast(TryCast(ServerTwoFactorModeComboBox.SelectedItem, ComboBoxItem)?.Tag, String)
        Dim result As New List(Of Alverix.Protocol.Admin.ServerSettingsUpdateItemDto)()
        If CanManageSettingsArea("Server") Then
            result.Add(New Alverix.Protocol.Admin.ServerSettingsUpdateItemDto() With {
                .Key = "config.statusmonitorintervalseconds",
                .Value = ServerStatusMonitorIntervalTextBox.Text
            })
            result.Add(New Alverix.Protocol.Admin.ServerSettingsUpdateItemDto() With {
                .Key = "config.timedoutafterseconds",
                .Value = ServerTimedOutAfterTextBox.Text
            })
            result.Add(New Alverix.Protocol.Admin.ServerSettingsUpdateItemDto() With {
                .Key = "config.lostafterseconds",
                .Value = ServerLostAfterTextBox.Text
            })
            result.Add(New Alverix.Protocol.Admin.ServerSettingsUpdateItemDto() With {
                .Key = "config.wakeonlanbroadcastaddress",
                .Value = ServerWakeBroadcastAddressTextBox.Text
            })
            result.Add(New Alverix.Protocol.Admin.ServerSettingsUpdateItemDto() With {
                .Key = "config.wakeonlanport",
                .Value = ServerWakePortTextBox.Text
            })
            result.Add(New Alverix.Protocol.Admin.ServerSettingsUpdateItemDto() With {
                .Key = "config.wakefollowupseconds",
                .Value = ServerWakeFollowUpTextBox.Text
            })
            result.Add(New Alverix.Protocol.Admin.ServerSettingsUpdateItemDto() With {
                .Key = "config.audit.mode",
                .Value = If(auditMode, String.Empty)
            })
            result.Add(New Alverix.Protocol.Admin.ServerSettingsUpdateItemDto() With {
                .Key = "config.auth.twoFactor.mode",
                .Value = If(twoFactorMode, String.Empty)
            })
            result.Add(New Alverix.Protocol.Admin.ServerSettingsUpdateItemDto() With {
                .Key = "config.audit.retentionDays",
                .Value = ServerAuditRetentionDaysTextBox.Text
            })
            result.Add(New Alverix.Protocol.Admin.ServerSettingsUpdateItemDto() With {
                .Key = "config.audit.requireReasonForSensitiveActions",
                .Value = If(ServerAuditRequireReasonCheckBox.IsChecked, False).ToString()
            })
            result.Add(New Alverix.Protocol.Admin.ServerSettingsUpdateItemDto() With {
                .Key = "config.audit.minimumReasonLength",
                .Value = ServerAuditMinimumReasonLengthTextBox.Text
            })
        End If

        ' Package policy enforcement has its own permission check, so these keys can be sent even
        ' when the general Server keys are not.
        If CanManagePackagePolicyAutomaticEnforcement() Then
            result.Add(New Alverix.Protocol.Admin.ServerSettingsUpdateItemDto() With {
                .Key = "config.packagepolicyautomaticenforcementenabled",
                .Value = If(ServerPackagePolicyAutoEnforcementEnabledCheckBox.IsChecked, False).ToString()
            })
            result.Add(New Alverix.Protocol.Admin.ServerSettingsUpdateItemDto() With {
                .Key = "config.packagepolicyautomaticenforcementintervalminutes",
                .Value = ServerPackagePolicyAutoEnforcementIntervalTextBox.Text
            })
            result.Add(New Alverix.Protocol.Admin.ServerSettingsUpdateItemDto() With {
                .Key = "config.packagepolicyautomaticenforcementondeviceonline",
                .Value = If(ServerPackagePolicyAutoEnforcementOnlineCheckBox.IsChecked, False).ToString()
            })
            result.Add(New Alverix.Protocol.Admin.ServerSettingsUpdateItemDto() With {
                .Key = "config.packagepolicyautomaticenforcementmaxtasksperrun",
                .Value = ServerPackagePolicyAutoEnforcementMaxTasksTextBox.Text
            })
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns user-facing messages, and an empty list means valid. Each field is checked on its
    ''' own, so all problems are reported together. Integer.TryParse fails on blank, non-numeric or
    ''' out-of-range text, which gives the same message as a non-positive number.
    ''' </summary>
    Private Function ValidateServerConfigSettingsControls() As List(Of String)
        Dim result As New List(Of String)()

        If CanManageSettingsArea("Server") Then
            Dim statusMonitorIntervalSeconds As Integer
            If Not Integer.TryParse(ServerStatusMonitorIntervalTextBox.Text.Trim(), statusMonitorIntervalSeconds) OrElse statusMonitorIntervalSeconds <= 0 Then
                result.Add("Status monitor interval must be a positive integer.")
            End If

            Dim timedOutAfterSeconds As Integer
            If Not Integer.TryParse(ServerTimedOutAfterTextBox.Text.Trim(), timedOutAfterSeconds) OrElse timedOutAfterSeconds <= 0 Then
                result.Add("Timed-out threshold must be a positive integer.")
            End If

            Dim lostAfterSeconds As Integer
            If Not Integer.TryParse(ServerLostAfterTextBox.Text.Trim(), lostAfterSeconds) OrElse lostAfterSeconds <= 0 Then
                result.Add("Lost/offline threshold must be a positive integer.")
            End If
            ' This cross-field check runs only when both values parsed as positive, so an invalid
            ' field does not also cause this message. Timed-out 120 with lost 90 fails, and 60
            ' with 60 also fails because the timed-out value must be strictly smaller.
            If timedOutAfterSeconds > 0 AndAlso lostAfterSeconds > 0 AndAlso timedOutAfterSeconds >= lostAfterSeconds Then
                result.Add("Timed-out threshold must be less than lost/offline threshold.")
            End If

            Dim broadcastAddress As IPAddress = Nothing
            ' Only IPv4 is accepted. "::1" parses but belongs to the InterNetworkV6 family, so it
            ' is rejected.
            If Not IPAddress.TryParse(ServerWakeBroadcastAddressTextBox.Text.Trim(), broadcastAddress) OrElse broadcastAddress.AddressFamily <> System.Net.Sockets.AddressFamily.InterNetwork Then
                result.Add("Wake-on-LAN broadcast address must be a valid IPv4 address.")
            End If

            Dim wakeonlanPort As Integer
            ' The port range is inclusive, so 1 and 65535 pass and 0 fails.
            If Not Integer.TryParse(ServerWakePortTextBox.Text.Trim(), wakeonlanPort) OrElse wakeonlanPort < 1 OrElse wakeonlanPort > 65535 Then
                result.Add("Wake-on-LAN port must be between 1 and 65535.")
            End If

            Dim wakeFollowUpSeconds As Integer
            If Not Integer.TryParse(ServerWakeFollowUpTextBox.Text.Trim(), wakeFollowUpSeconds) OrElse wakeFollowUpSeconds <= 0 Then
                result.Add("Wake follow-up delay must be a positive integer.")
            End If

            Dim auditMode = TryCast(TryCast(ServerAuditModeComboBox.SelectedItem, ComboBoxItem)?.Tag, String)
            ' The Tag is compared without regard to case; with nothing selected auditMode is
            ' Nothing, which matches neither value and so is reported.
            If Not String.Equals(auditMode, "minimum", StringComparison.OrdinalIgnoreCase) AndAlso
               Not String.Equals(auditMode, "full", StringComparison.OrdinalIgnoreCase) Then
                result.Add("Audit mode must be minimum or full.")
            End If

            Dim twoFactorMode = TryCast(TryCast(ServerTwoFactorModeComboBox.SelectedItem, ComboBoxItem)?.Tag, String)
            ' Same rule as the audit mode: one of three tags, case-insensitive, and no selection
            ' fails.
            If Not String.Equals(twoFactorMode, "off", StringComparison.OrdinalIgnoreCase) AndAlso
               Not String.Equals(twoFactorMode, "optional", StringComparison.OrdinalIgnoreCase) AndAlso
               Not String.Equals(twoFactorMode, "required", StringComparison.OrdinalIgnoreCase) Then
                result.Add("Two-factor mode must be Off, Optional, or Required.")
            End If

            Dim auditRetentionDays As Integer
            If Not Integer.TryParse(ServerAuditRetentionDaysTextBox.Text.Trim(), auditRetentionDays) OrElse auditRetentionDays < DashboardAutoRefreshIntervalSeconds Then
                result.Add("Audit retention must be at least 30 days.")
            End If

            Dim minimumReasonLength As Integer
            If Not Integer.TryParse(ServerAuditMinimumReasonLengthTextBox.Text.Trim(), minimumReasonLength) OrElse minimumReasonLength <= 0 Then
                result.Add("Minimum reason length must be a positive integer.")
            End If
        End If

        ' Checked only under the same permission that decides whether
        ' BuildServerSettingsUpdateItems sends these keys.
        If CanManagePackagePolicyAutomaticEnforcement() Then
            Dim enforcementIntervalMinutes As Integer
            If Not Integer.TryParse(ServerPackagePolicyAutoEnforcementIntervalTextBox.Text.Trim(), enforcementIntervalMinutes) OrElse enforcementIntervalMinutes < DashboardAutoRefreshIntervalSeconds Then
                result.Add("Package policy automatic enforcement interval must be at least 30 minutes.")
            End If

            Dim maxTasks As Integer
            If Not Integer.TryParse(ServerPackagePolicyAutoEnforcementMaxTasksTextBox.Text.Trim(), maxTasks) OrElse maxTasks <= 0 Then
                result.Add("Maximum package tasks per automatic enforcement run must be a positive integer.")
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Gives help text for built-in views only. A null scope, a non-system scope or an unknown key
    ''' gives an empty string. "Online" and "Offline" are matched as literal strings, while the
    ''' other keys use constants.
    ''' </summary>
    Private Function GetSystemViewDescription(scope As ScopeItem) As String
        If scope Is Nothing OrElse Not scope.IsSystemView Then
            Return String.Empty
        End If

        Select Case scope.SystemViewKey
            Case SystemViewAllDevices
                Return "Approved devices currently known to Alverix Server."
            Case "Online"
                Return "Approved devices currently online."
            Case "Offline"
                Return "Approved devices currently offline."
            Case SystemViewWatched
                Return "Watched devices and users."
            Case SystemViewPendingApproval
                Return "Devices waiting for administrator approval."
            Case SystemViewUngrouped
                Return "Approved devices not currently assigned to a group."
            Case Else
                Return String.Empty
        End Select
    End Function

    Private Sub ToggleScopePaneButton_Click(sender As Object, e As RoutedEventArgs)
        SetScopeExpanded(Not _isScopeExpanded)
    End Sub

    ''' <summary>
    ''' Widths of 42 px or less count as collapsed and are never remembered. The pending restore is
    ''' cancelled and the scroll bar hidden, so it stays hidden while the columns resize during the
    ''' drag.
    ''' </summary>
    Private Sub ScopeSplitter_DragStarted(sender As Object, e As Primitives.DragStartedEventArgs)
        _scopeSplitterDragInProgress = True
        If ScopePaneColumn.ActualWidth > 42 Then
            _previousScopeWidth = ScopePaneColumn.ActualWidth
        End If
        _deviceGridScrollbarRestoreTimer?.Stop()
        HideDeviceGridHorizontalScrollBar()
    End Sub

    Private Sub ScopeSplitter_DragCompleted(sender As Object, e As Primitives.DragCompletedEventArgs)
        _scopeSplitterDragInProgress = False
        ' Dragging a collapsed pane wider than 42 px makes that width the remembered one and
        ' expands the pane.
        If Not _isScopeExpanded AndAlso ScopePaneColumn.ActualWidth > 42 Then
            _previousScopeWidth = ScopePaneColumn.ActualWidth
            SetScopeExpanded(True)
        End If
        ScheduleDeviceGridHorizontalScrollBarRestore()
    End Sub

    Private Sub ScopeSplitter_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        SetScopeExpanded(Not _isScopeExpanded)
    End Sub

    Private Sub HideDeviceGridHorizontalScrollBar()
        If DeviceGrid IsNot Nothing Then
            ScrollViewer.SetHorizontalScrollBarVisibility(DeviceGrid, ScrollBarVisibility.Hidden)
        End If
    End Sub

    ''' <summary>
    ''' With no timer the scroll bar is restored at once. Otherwise Stop followed by Start restarts
    ''' the interval, so calls in quick succession lead to a single tick.
    ''' </summary>
    Private Sub ScheduleDeviceGridHorizontalScrollBarRestore()
        If _deviceGridScrollbarRestoreTimer Is Nothing Then
            RestoreDeviceGridHorizontalScrollBar()
            Return
        End If

        _deviceGridScrollbarRestoreTimer.Stop()
        _deviceGridScrollbarRestoreTimer.Start()
    End Sub

    Private Sub DeviceGridScrollbarRestoreTimer_Tick(sender As Object, e As EventArgs)
        ' Stopping makes the timer fire once. If a new drag has started, the restore is skipped,
        ' and that drag's DragCompleted schedules another one.
        _deviceGridScrollbarRestoreTimer.Stop()
        If Not _scopeSplitterDragInProgress Then
            RestoreDeviceGridHorizontalScrollBar()
        End If
    End Sub

    Private Sub RestoreDeviceGridHorizontalScrollBar()
        If DeviceGrid IsNot Nothing Then
            ScrollViewer.SetHorizontalScrollBarVisibility(DeviceGrid, ScrollBarVisibility.Auto)
        End If
    End Sub

    ''' <summary>
    ''' When expanding, the remembered width is used if it is over 42 px, otherwise
    ''' DefaultScopeWidth. When collapsing, the pane column goes to 0 but the splitter stays visible
    ''' at full width, so it can still be double-clicked or dragged to bring the pane back.
    ''' </summary>
    Private Sub SetScopeExpanded(isExpanded As Boolean)
        _isScopeExpanded = isExpanded

        If isExpanded Then
            Dim scopeWidth = If(_previousScopeWidth > 42, _previousScopeWidth, DefaultScopeWidth)
            ScopePaneColumn.Width = New GridLength(scopeWidth)
            ScopeSplitterColumn.Width = New GridLength(ScopeSplitterWidth)
            ScopePane.Visibility = Visibility.Visible
            ScopeSplitter.Visibility = Visibility.Visible
            CollapsedScopeStrip.Visibility = Visibility.Collapsed
            ScopeSplitter.ToolTip = "Drag to resize groups. Double-click to collapse."
        Else
            ' The current width is captured before the column is set to 0, so there is a width to
            ' restore later.
            If ScopePaneColumn.ActualWidth > 42 Then
                _previousScopeWidth = ScopePaneColumn.ActualWidth
            End If
            ScopePaneColumn.Width = New GridLength(0)
            ScopeSplitterColumn.Width = New GridLength(ScopeSplitterWidth)
            ScopePane.Visibility = Visibility.Collapsed
            ScopeSplitter.Visibility = Visibility.Visible
            CollapsedScopeStrip.Visibility = Visibility.Collapsed
            ScopeSplitter.ToolTip = "Double-click to restore groups."
        End If
    End Sub

    ''' <summary>
    ''' Setting Handled stops the menu from opening. That happens when the sender gives no scope or
    ''' has no menu, or when, after ConfigureScopeContextMenu, none of its items is visible, so an
    ''' empty menu is never shown.
    ''' </summary>
    Private Sub ScopeItem_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs)
        Dim scope = GetScopeItemFromContext(sender)
        Dim scopeTextBlock = TryCast(sender, TextBlock)
        Dim scopeContextMenu = scopeTextBlock?.ContextMenu

        If scope Is Nothing OrElse scopeContextMenu Is Nothing Then
            e.Handled = True
            Return
        End If

        ConfigureScopeContextMenu(scopeContextMenu, scope)

        If Not scopeContextMenu.Items.OfType(Of Object)().Any(AddressOf IsContextMenuObjectVisible) Then
            e.Handled = True
        End If
    End Sub

    Private Sub ScopeItem_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        Dim scope = GetScopeItemFromContext(sender)
        ' A double click on a group opens its details and takes priority over expand/collapse. Its
        ' first click, with ClickCount 1, is handled by the code below.
        If scope IsNot Nothing AndAlso scope.IsGroup AndAlso e.ClickCount >= 2 Then
            OpenGroupDetailsWindow(scope, "")
            e.Handled = True
            Return
        End If

        If scope IsNot Nothing AndAlso scope.IsGroup AndAlso scope.HasChildren Then
            Dim element = TryCast(sender, FrameworkElement)
            If element IsNot Nothing Then
                ' Only clicks left of the expander edge toggle the group. That edge moves with
                ' depth: level 0 is at 28 px and level 2 at 28 + 72 = 100 px, so a click at x =
                ' 120 on a level-2 row returns without toggling. If the sender is not a
                ' FrameworkElement, this check is skipped and any click toggles.
                Dim expanderX = 28 + scope.Level * 36
                If e.GetPosition(element).X > expanderX Then
                    Return
                End If
            End If

            ' Membership in _collapsedGroupIds is the collapse state. Toggling it and then calling
            ' RebuildScopeList with the clicked scope redraws the tree.
            If _collapsedGroupIds.Contains(scope.GroupId) Then
                _collapsedGroupIds.Remove(scope.GroupId)
            Else
                _collapsedGroupIds.Add(scope.GroupId)
            End If

            RebuildScopeList(scope)
            e.Handled = True
        End If
    End Sub

End Class
End Namespace
