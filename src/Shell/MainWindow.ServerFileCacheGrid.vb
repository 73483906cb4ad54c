' Backs the settings pages of the main window and the server file cache grid. The agent policy
' helpers map a property name to one nullable flag, so callers can read or write each override by
' name. The account and security handlers turn the sign-in state in _permissions and
' _adminConnection into text and enabled buttons. For the file cache, permission checks decide
' visibility and loading, the grid selection drives the details text and the button state, and
' wheel input is routed between the grid's own ScrollViewer and the Server page's host.
' UpdateServerFileCacheButtonState and SetServerFileCacheBusy apply the same enablement rules, so
' a change to one must be made in the other.
Imports Alverix.Common
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Namespace Shell

Partial Public Class MainWindow
    Inherits Window

    ' ===== Agent Policy =====

    Private Shared Function GetPolicyOverrideValue(policyOverride As AgentPolicyOverride, name As String) As Boolean?
        ' A missing override object gives Nothing, the same result as an unknown name, so callers
        ' cannot tell the two apart.
        If policyOverride Is Nothing Then Return Nothing
        ' Names are matched with NameOf, so renaming an AgentPolicyOverride property keeps each
        ' case in step with it.
        Select Case name
            Case NameOf(AgentPolicyOverride.ShowTrayIcon) : Return policyOverride.ShowTrayIcon
            Case NameOf(AgentPolicyOverride.AllowTrayExit) : Return policyOverride.AllowTrayExit
            Case NameOf(AgentPolicyOverride.AllowAgentOpen) : Return policyOverride.AllowAgentOpen
            Case NameOf(AgentPolicyOverride.AllowRemoteView) : Return policyOverride.AllowRemoteView
            Case NameOf(AgentPolicyOverride.AllowRemoteControl) : Return policyOverride.AllowRemoteControl
            Case NameOf(AgentPolicyOverride.ShowRemoteViewNotification) : Return policyOverride.ShowRemoteViewNotification
            Case NameOf(AgentPolicyOverride.ShowRemoteControlNotification) : Return policyOverride.ShowRemoteControlNotification
            Case NameOf(AgentPolicyOverride.AllowUserRemoteViewDecline) : Return policyOverride.AllowUserRemoteViewDecline
            Case NameOf(AgentPolicyOverride.AllowUserRemoteControlDecline) : Return policyOverride.AllowUserRemoteControlDecline
            Case Else : Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' There is no null check here, unlike the getter, so the override object must already exist. A
    ''' name that matches no case is ignored without error.
    ''' </summary>
    Private Shared Sub SetPolicyOverrideValue(policyOverride As AgentPolicyOverride, name As String, value As Boolean?)
        Select Case name
            Case NameOf(AgentPolicyOverride.ShowTrayIcon) : policyOverride.ShowTrayIcon = value
            Case NameOf(AgentPolicyOverride.AllowTrayExit) : policyOverride.AllowTrayExit = value
            Case NameOf(AgentPolicyOverride.AllowAgentOpen) : policyOverride.AllowAgentOpen = value
            Case NameOf(AgentPolicyOverride.AllowRemoteView) : policyOverride.AllowRemoteView = value
            Case NameOf(AgentPolicyOverride.AllowRemoteControl) : policyOverride.AllowRemoteControl = value
            Case NameOf(AgentPolicyOverride.ShowRemoteViewNotification) : policyOverride.ShowRemoteViewNotification = value
            Case NameOf(AgentPolicyOverride.ShowRemoteControlNotification) : policyOverride.ShowRemoteControlNotification = value
            Case NameOf(AgentPolicyOverride.AllowUserRemoteViewDecline) : policyOverride.AllowUserRemoteViewDecline = value
            Case NameOf(AgentPolicyOverride.AllowUserRemoteControlDecline) : policyOverride.AllowUserRemoteControlDecline = value
        End Select
    End Sub

    Private Shared Function FormatAgentPolicyEffectiveText(policy As AgentPolicy, source As String) As String
        ' A null policy is shown as the defaults from AgentPolicy.CreateDefault. Only five flags
        ' appear in the text; the notification and decline flags are left out.
        Dim effective = If(policy, AgentPolicy.CreateDefault())
        Return $"Effective {source}: Tray={OnOff(effective.ShowTrayIcon)}, Agent close={OnOff(effective.AllowTrayExit)}, Agent open={OnOff(effective.AllowAgentOpen)}, View={OnOff(effective.AllowRemoteView)}, Control={OnOff(effective.AllowRemoteControl)}."
    End Function

    Private Shared Function OnOff(value As Boolean) As String
        Return If(value, "On", "Off")
    End Function

    ' ===== Settings area =====

    Private Sub ShowSettingsSecurityAccess()
        ' The panel is built and attached, and its audit section reconciled, before any data load,
        ' so the async load below has controls to fill.
        EnsureSecurityPanel()
        AttachSecuritySectionLayoutToSettings()
        ReconcileSecurityAuditSection()
        StatusText.Text = "Settings > Security & Access selected."
        ' When not signed in, no load is started and only the hint text changes, if the status
        ' control exists.
        If IsAdminAuthenticated() Then
            LoadSecurityManagementAsync()
        ElseIf _securityStatusText IsNot Nothing Then
            _securityStatusText.Text = "Connect and sign in to manage Security & Access."
        End If
    End Sub

    Private Sub ShowSettingsLicensing()
        If SettingsLicensingContentHost Is Nothing Then Return
        ' The control is created once and reused. The SummaryChanged handler is attached inside
        ' this block, so it is never attached twice. The control keeps the cancellation token it
        ' was given when it was created.
        If _licensingSettingsControl Is Nothing Then
            _licensingSettingsControl = New LicensingSettingsControl(_adminConnection, Me, _connectionCancellation.Token)
            AddHandler _licensingSettingsControl.SummaryChanged, AddressOf LicensingSettingsControl_SummaryChanged
            SettingsLicensingContentHost.Content = _licensingSettingsControl
        End If
        StatusText.Text = "Settings > Licensing selected."
        ' Licensing is refreshed every time the page is shown, including the first time.
        _licensingSettingsControl.RefreshLicensing()
    End Sub

    Private Sub LicensingSettingsControl_SummaryChanged(sender As Object, e As LicensingSettingsControl.LicenceSummaryChangedEventArgs)
        ' A null event argument passes Nothing through to the compliance summary.
        ApplyLicenceComplianceSummary(e?.LicenceSummary)
    End Sub

    Private Sub UpdateMyAccountSettings()
        Dim isAuthenticated = IsAdminAuthenticated()
        ' A missing permissions object or a blank username gives the generic summary text instead
        ' of a "Signed in as" line.
        Dim username = If(_permissions?.Username, String.Empty)
        If MyAccountSummaryText IsNot Nothing Then
            MyAccountSummaryText.Text = If(String.IsNullOrWhiteSpace(username), "Manage your Alverix Studio account.", $"Signed in as {username}.")
        End If
        If MyAccountChangePasswordButton IsNot Nothing Then MyAccountChangePasswordButton.IsEnabled = isAuthenticated
        If MyAccountLogoutButton IsNot Nothing Then MyAccountLogoutButton.IsEnabled = isAuthenticated
        ' The two-factor buttons start disabled here even when signed in.
        ' ApplyMyAccountTwoFactorStatus enables them later from a loaded status.
        SetMyAccountTwoFactorControlsEnabled(isAuthenticated, False, False)
        If isAuthenticated Then
            LoadMyAccountTwoFactorStatusAsync()
        Else
            ' When signed out, a Nothing status resets every two-factor field to its "Unavailable"
            ' or "-" placeholder.
            ApplyMyAccountTwoFactorStatus(Nothing)
        End If
        If MyAccountStatusText IsNot Nothing Then
            MyAccountStatusText.Text = If(isAuthenticated, "Account actions are available.", "Sign in to manage your account.")
        End If
    End Sub

    Private Sub ApplyMyAccountTwoFactorStatus(status As Protocol.Admin.AdminTwoFactorStatusResponseDto)
        ' A response that reports failure is treated the same as no response at all.
        Dim isLoaded = status IsNot Nothing AndAlso status.Success
        If MyAccountTwoFactorStatusText IsNot Nothing Then
            MyAccountTwoFactorStatusText.Text = If(isLoaded,
                                                   If(status.TwoFactorEnabled, "Enabled", "Not enabled"),
                                                   "Unavailable")
        End If
        If MyAccountTwoFactorEnrolledText IsNot Nothing Then
            MyAccountTwoFactorEnrolledText.Text = If(isLoaded, FormatSecurityDate(status.EnrolledUtc), "-")
        End If
        If MyAccountTwoFactorLastVerifiedText IsNot Nothing Then
            MyAccountTwoFactorLastVerifiedText.Text = If(isLoaded, FormatSecurityDate(status.LastVerifiedUtc), "-")
        End If
        If MyAccountTwoFactorRecoveryCountText IsNot Nothing Then
            ' The recovery code count and the trusted device count are shown only while two-factor
            ' is enabled; otherwise "-" appears even after a successful load.
            MyAccountTwoFactorRecoveryCountText.Text = If(isLoaded AndAlso status.TwoFactorEnabled, status.RecoveryCodesRemaining.ToString(Globalization.CultureInfo.InvariantCulture), "-")
        End If
        If MyAccountTwoFactorTrustedDevicesText IsNot Nothing Then
            ' A null TrustedDevices list is counted as 0 rather than shown as "-".
            MyAccountTwoFactorTrustedDevicesText.Text = If(isLoaded AndAlso status.TwoFactorEnabled, If(status.TrustedDevices, New List(Of AdminTwoFactorTrustedDeviceDto)).Count.ToString(Globalization.CultureInfo.InvariantCulture), "-")
        End If
        ' Each permission flag from the server is combined with the current sign-in state, so a
        ' stale status cannot enable buttons after sign-out.
        SetMyAccountTwoFactorControlsEnabled(IsAdminAuthenticated(), isLoaded AndAlso status.CanEnable, isLoaded AndAlso status.CanRegenerateRecoveryCodes, isLoaded AndAlso status.CanRevokeTrustedDevices)
    End Sub

    ''' <summary>
    ''' canRevokeTrustedDevices defaults to False, so callers that leave it out keep the
    ''' forget-devices button disabled.
    ''' </summary>
    Private Sub SetMyAccountTwoFactorControlsEnabled(isAuthenticated As Boolean, canEnable As Boolean, canRegenerate As Boolean, Optional canRevokeTrustedDevices As Boolean = False)
        If MyAccountTwoFactorEnableButton IsNot Nothing Then MyAccountTwoFactorEnableButton.IsEnabled = isAuthenticated AndAlso canEnable
        If MyAccountTwoFactorRegenerateCodesButton IsNot Nothing Then MyAccountTwoFactorRegenerateCodesButton.IsEnabled = isAuthenticated AndAlso canRegenerate
        If MyAccountTwoFactorForgetTrustedDevicesButton IsNot Nothing Then MyAccountTwoFactorForgetTrustedDevicesButton.IsEnabled = isAuthenticated AndAlso canRevokeTrustedDevices
    End Sub

    Private Sub ShowMyAccountRecoveryCodes(recoveryCodes As IEnumerable(Of String))
        If MyAccountRecoveryCodesPanel IsNot Nothing Then MyAccountRecoveryCodesPanel.Visibility = Visibility.Visible
        ' A null sequence gives an empty box. Codes are written one per line.
        If MyAccountRecoveryCodesBox IsNot Nothing Then MyAccountRecoveryCodesBox.Text = String.Join(Environment.NewLine, If(recoveryCodes, Enumerable.Empty(Of String)()))
        ' The confirmation box is cleared for every new set of codes, so the user must confirm
        ' again before dismissing.
        If MyAccountRecoveryCodesSavedCheckBox IsNot Nothing Then MyAccountRecoveryCodesSavedCheckBox.IsChecked = False
    End Sub

    Private Sub MyAccountCopyRecoveryCodesButton_Click(sender As Object, e As RoutedEventArgs)
        If MyAccountRecoveryCodesBox IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(MyAccountRecoveryCodesBox.Text) Then
            ' A blank box is not copied, so the clipboard keeps its previous contents.
            Clipboard.SetText(MyAccountRecoveryCodesBox.Text)
        End If
    End Sub

    Private Sub MyAccountDismissRecoveryCodesButton_Click(sender As Object, e As RoutedEventArgs)
        ' Dismissing is blocked until the box is ticked. If the checkbox control is absent, the
        ' panel can be dismissed without confirmation.
        If MyAccountRecoveryCodesSavedCheckBox IsNot Nothing AndAlso Not MyAccountRecoveryCodesSavedCheckBox.IsChecked.GetValueOrDefault() Then
            AlverixDialogService.ShowInfo(Me, "Recovery Codes", "Confirm that you have saved these recovery codes before continuing.")
            Return
        End If
        ' The codes are cleared from the text box before the panel is hidden, so they are not left
        ' in a collapsed control.
        If MyAccountRecoveryCodesBox IsNot Nothing Then MyAccountRecoveryCodesBox.Text = String.Empty
        If MyAccountRecoveryCodesPanel IsNot Nothing Then MyAccountRecoveryCodesPanel.Visibility = Visibility.Collapsed
    End Sub

    Private Sub ApplySettingsReadOnlyStates()
        ' The Server page is gated only by its loading flag; the other pages use the per-area
        ' permission check.
        If SettingsServerPage IsNot Nothing Then SetServerStartupConfigControlsEnabled(Not _isLoadingServerStartupConfig)
        If SettingsStudioPage IsNot Nothing Then ApplySettingsInputReadOnly(SettingsStudioContentScrollViewer, CanManageSettingsArea("Studio"))
        If SettingsClientPage IsNot Nothing Then ApplySettingsInputReadOnly(SettingsClientContentScrollViewer, CanManageSettingsArea("Client"))
        If SettingsAgentPage IsNot Nothing Then ApplySettingsInputReadOnly(SettingsAgentContentScrollViewer, CanManageSettingsArea("Agent"))
    End Sub

    ''' <summary>
    ''' Walks the visual tree depth-first and sets IsEnabled on every TextBox, ComboBox, CheckBox
    ''' and Button it finds. Elements not yet in the visual tree are not reached.
    ''' </summary>
    Private Sub ApplySettingsInputReadOnly(root As DependencyObject, canManage As Boolean)
        If root Is Nothing Then Return
        For i = 0 To VisualTreeHelper.GetChildrenCount(root) - 1
            Dim child = VisualTreeHelper.GetChild(root, i)
            Dim textBox = TryCast(child, TextBox)
            If textBox IsNot Nothing Then textBox.IsEnabled = canManage
            Dim comboBox = TryCast(child, ComboBox)
            If comboBox IsNot Nothing Then comboBox.IsEnabled = canManage
            Dim checkBox = TryCast(child, CheckBox)
            If checkBox IsNot Nothing Then checkBox.IsEnabled = canManage
            Dim button = TryCast(child, Button)
            If button IsNot Nothing Then button.IsEnabled = canManage
            ' The walk also continues into the children of matched controls, so the inner parts of
            ' a ComboBox template are visited as well.
            ApplySettingsInputReadOnly(child, canManage)
        Next
    End Sub

    ' ===== Server file cache management =====

    Private Sub UpdateServerFileCacheManagementVisibility()
        ' The section is visible when permissions exist and either the user is not authenticated
        ' or holds the cache permission. Loading and buttons need the stricter
        ' CanManageServerFileCache.
        Dim canManage = _permissions IsNot Nothing AndAlso
            (Not _permissions.IsAuthenticated OrElse _permissions.HasPermission("server.manage_file_cache"))
        If ServerFileCacheManagementNavItem IsNot Nothing Then ServerFileCacheManagementNavItem.Visibility = If(canManage, Visibility.Visible, Visibility.Collapsed)
        If ServerFileCacheManagementSection IsNot Nothing Then ServerFileCacheManagementSection.Visibility = If(canManage, Visibility.Visible, Visibility.Collapsed)
        ' Loading starts only when the Server page is showing, so hidden pages do not fetch the
        ' cache list.
        If CanManageServerFileCache() AndAlso SettingsServerPage IsNot Nothing AndAlso SettingsServerPage.Visibility = Visibility.Visible Then
            EnsureServerFileCacheLoadedAsync()
        End If
        UpdateServerFileCacheButtonState()
    End Sub

    Private Function IsServerFileCacheManagementSelected() As Boolean
        Dim selectedItem = TryCast(SettingsServerSectionList?.SelectedItem, ListBoxItem)
        ' The Tag of the selected list item holds the section's element name, matched without
        ' regard to case.
        Return selectedItem IsNot Nothing AndAlso String.Equals(TryCast(selectedItem.Tag, String), "ServerFileCacheManagementSection", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function CanManageServerFileCache() As Boolean
        ' All four conditions must hold: a connection exists, it is authenticated, permissions are
        ' loaded, and the cache permission is granted.
        Return _adminConnection IsNot Nothing AndAlso _adminConnection.IsAuthenticated AndAlso
               _permissions IsNot Nothing AndAlso _permissions.HasPermission("server.manage_file_cache")
    End Function

    Private Function SelectedServerFileCacheRow() As ServerFileCacheRow
        ' With several rows selected, SelectedItem is one of them. Callers also check
        ' SelectedServerFileCacheRows for the count.
        Return TryCast(ServerFileCacheGrid?.SelectedItem, ServerFileCacheRow)
    End Function

    Private Function SelectedServerFileCacheRows() As List(Of ServerFileCacheRow)
        If ServerFileCacheGrid Is Nothing Then Return New List(Of ServerFileCacheRow)()
        ' OfType skips any selected item that is not a cache row, such as a placeholder row.
        Return ServerFileCacheGrid.SelectedItems.OfType(Of ServerFileCacheRow)().ToList()
    End Function

    Private Sub UpdateServerFileCacheButtonState()
        Dim canManage = CanManageServerFileCache()
        Dim selected = SelectedServerFileCacheRow()
        Dim selectedRows = SelectedServerFileCacheRows()
        If ServerFileCacheRefreshButton IsNot Nothing Then ServerFileCacheRefreshButton.IsEnabled = canManage
        If ServerFileCacheUploadButton IsNot Nothing Then ServerFileCacheUploadButton.IsEnabled = canManage
        ' Delete accepts any number of selected rows. Copy hash needs exactly one row with a
        ' non-blank hash, and it does not depend on permission.
        If ServerFileCacheDeleteButton IsNot Nothing Then ServerFileCacheDeleteButton.IsEnabled = canManage AndAlso selectedRows.Count > 0
        If ServerFileCacheCopyHashButton IsNot Nothing Then ServerFileCacheCopyHashButton.IsEnabled = selectedRows.Count = 1 AndAlso selected IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(selected.Sha256)
    End Sub

    Private Sub ServerFileCacheCopyHashButton_Click(sender As Object, e As RoutedEventArgs)
        Dim selected = SelectedServerFileCacheRow()
        ' Also checked here because a click can still arrive after the selection changes.
        If selected Is Nothing OrElse String.IsNullOrWhiteSpace(selected.Sha256) Then Return
        Clipboard.SetText(selected.Sha256)
        If ServerFileCacheStatusText IsNot Nothing Then ServerFileCacheStatusText.Text = "Hash copied."
    End Sub

    Private Sub ServerFileCacheGrid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim selected = SelectedServerFileCacheRow()
        Dim selectedRows = SelectedServerFileCacheRows()
        If ServerFileCacheDetailsTextBox Is Nothing Then Return
        ' Several selected rows show a count and a total size. One row shows its full details.
        If selectedRows.Count = 0 OrElse selected Is Nothing Then
            ServerFileCacheDetailsTextBox.Text = "Select a cached file to view details."
        ElseIf selectedRows.Count > 1 Then
            ' Negative sizes count as zero, so sizes 1024, -1 and 2048 give 3072 bytes.
            Dim totalBytes = selectedRows.Sum(Function(row) Math.Max(0L, row.SizeBytes))
            ServerFileCacheDetailsTextBox.Text = $"Selected files: {selectedRows.Count}{Environment.NewLine}Total size: {FormatByteSize(totalBytes)}"
        Else
            ' Format D writes the ID as 32 hex digits in hyphenated groups. A blank hash or
            ' reference detail is shown as "-".
            ServerFileCacheDetailsTextBox.Text =
                $"Cache ID: {selected.PayloadId:D}{Environment.NewLine}" &
                $"SHA256: {If(String.IsNullOrWhiteSpace(selected.Sha256), "-", selected.Sha256)}{Environment.NewLine}" &
                $"References: {selected.ActiveReferenceCount}{Environment.NewLine}" &
                $"Reference information: {If(String.IsNullOrWhiteSpace(selected.ReferenceDetail), "-", selected.ReferenceDetail)}"
        End If
        ' The buttons are refreshed even when the details box is missing; the early return above
        ' skips this.
        UpdateServerFileCacheButtonState()
    End Sub

    Private Sub ServerFileCacheGrid_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs)
        Dim grid = TryCast(sender, DataGrid)
        Dim scrollViewer = If(grid Is Nothing, Nothing, FindVisualChild(Of ScrollViewer)(grid))
        ' Shift+wheel scrolls the grid sideways. A positive delta, wheel up, moves left: offset 50
        ' with delta 120 gives -70, which is clamped to 0.
        If scrollViewer IsNot Nothing AndAlso (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift Then
            Dim targetOffset = scrollViewer.HorizontalOffset - e.Delta
            targetOffset = Math.Max(0, Math.Min(scrollViewer.ScrollableWidth, targetOffset))
            scrollViewer.ScrollToHorizontalOffset(targetOffset)
            e.Handled = True
        ElseIf SettingsServerContentScrollViewer IsNot Nothing Then
            ' When the inner ScrollViewer is missing, the wheel is passed to the page host as
            ' well.
            If scrollViewer IsNot Nothing AndAlso ((e.Delta > 0 AndAlso scrollViewer.VerticalOffset > 0) OrElse (e.Delta < 0 AndAlso scrollViewer.VerticalOffset < scrollViewer.ScrollableHeight)) Then
                ' Let the inner DataGrid scroll first; at its edge, escalate the wheel to the Server page host.
            Else
                ' The original event is marked handled so the DataGrid does not also act on it. A
                ' new MouseWheel event with the same device, timestamp and delta is raised on the
                ' page's ScrollViewer, which then scrolls the whole Server page.
                e.Handled = True
                Dim wheelEvent As New MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta) With {
                    .RoutedEvent = UIElement.MouseWheelEvent,
                    .Source = sender
                }
                SettingsServerContentScrollViewer.RaiseEvent(wheelEvent)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Matches the HwndSourceHook signature. It acts only on horizontal wheel messages over the
    ''' visible cache grid and always returns zero, claiming the message through handled only when
    ''' it scrolls.
    ''' </summary>
    Private Function MainWindow_WndProc(hwnd As IntPtr,
                                        msg As Integer,
                                        wParam As IntPtr,
                                        lParam As IntPtr,
                                        ByRef handled As Boolean) As IntPtr
        If msg <> WmMouseHorizontalWheel Then Return IntPtr.Zero
        If ServerFileCacheGrid Is Nothing OrElse Not ServerFileCacheGrid.IsVisible Then Return IntPtr.Zero

        ' For wheel messages, lParam carries signed screen coordinates, which PointFromScreen
        ' turns into grid-relative coordinates for the hit test below.
        Dim screenPoint = GetScreenPoint(lParam)
        Dim gridPoint = ServerFileCacheGrid.PointFromScreen(screenPoint)
        If gridPoint.X < 0 OrElse gridPoint.X > ServerFileCacheGrid.ActualWidth OrElse
           gridPoint.Y < 0 OrElse gridPoint.Y > ServerFileCacheGrid.ActualHeight Then
            Return IntPtr.Zero
        End If

        Dim scrollViewer = FindVisualChild(Of ScrollViewer)(ServerFileCacheGrid)
        ' A grid that cannot scroll sideways leaves the message unhandled, so other handlers still
        ' receive it.
        If scrollViewer Is Nothing OrElse scrollViewer.ScrollableWidth <= 0 Then Return IntPtr.Zero

        ' The high word of wParam holds the signed wheel delta.
        Dim delta = GetSignedHighWord(wParam)
        If delta <> 0 Then
            ' One standard wheel notch of 120 becomes 96 pixels, so a delta of 240 scrolls 192
            ' pixels. A positive delta moves right.
            ScrollHorizontally(scrollViewer, delta / 120.0 * 96.0)
            handled = True
        End If

        Return IntPtr.Zero
    End Function

    ''' <summary>
    ''' The low word is X and the high word is Y. Both are signed because screen coordinates can be
    ''' negative on monitors left of or above the primary one.
    ''' </summary>
    Private Shared Function GetScreenPoint(lParam As IntPtr) As Point
        Dim value = lParam.ToInt64()
        Return New Point(GetSignedLowWord(value), GetSignedHighWord(value))
    End Function

    Private Shared Function GetSignedLowWord(value As Long) As Integer
        Dim word = CInt(value And &HFFFFL)
        ' Turns a 16-bit two's-complement value into a signed integer: &HFFFF gives 65535, which
        ' minus &H10000 is -1.
        If word >= &H8000 Then word -= &H10000
        Return word
    End Function

    Private Shared Function GetSignedHighWord(value As Long) As Integer
        ' The shift moves bits 16 to 31 down, and the mask drops any higher bits of a 64-bit value
        ' before the sign fix.
        Dim word = CInt((value >> 16) And &HFFFFL)
        If word >= &H8000 Then word -= &H10000
        Return word
    End Function

    Private Shared Function GetSignedHighWord(value As IntPtr) As Integer
        Return GetSignedHighWord(value.ToInt64())
    End Function

    Private Shared Sub ScrollHorizontally(scrollViewer As ScrollViewer, delta As Double)
        ' Clamps the new offset to the range from 0 to ScrollableWidth, so overscrolling in either
        ' direction stops at an edge.
        Dim targetOffset = Math.Max(0, Math.Min(scrollViewer.ScrollableWidth, scrollViewer.HorizontalOffset + delta))
        scrollViewer.ScrollToHorizontalOffset(targetOffset)
    End Sub

    ''' <summary>
    ''' Uses the same rules as UpdateServerFileCacheButtonState, with every button also disabled
    ''' while busy. A blank message keeps the current status text.
    ''' </summary>
    Private Sub SetServerFileCacheBusy(isBusy As Boolean, Optional message As String = "")
        If ServerFileCacheRefreshButton IsNot Nothing Then ServerFileCacheRefreshButton.IsEnabled = Not isBusy AndAlso CanManageServerFileCache()
        If ServerFileCacheUploadButton IsNot Nothing Then ServerFileCacheUploadButton.IsEnabled = Not isBusy AndAlso CanManageServerFileCache()
        Dim selectedRows = SelectedServerFileCacheRows()
        Dim selected = SelectedServerFileCacheRow()
        If ServerFileCacheDeleteButton IsNot Nothing Then ServerFileCacheDeleteButton.IsEnabled = Not isBusy AndAlso CanManageServerFileCache() AndAlso selectedRows.Count > 0
        If ServerFileCacheCopyHashButton IsNot Nothing Then ServerFileCacheCopyHashButton.IsEnabled = Not isBusy AndAlso selectedRows.Count = 1 AndAlso selected IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(selected.Sha256)
        If Not String.IsNullOrWhiteSpace(message) AndAlso ServerFileCacheStatusText IsNot Nothing Then
            ServerFileCacheStatusText.Text = message
        End If
    End Sub

    Private Sub SelectServerFileCachePayload(payloadId As Guid)
        ' Guid.Empty is treated as no payload. If no row matches, the current selection is left
        ' unchanged.
        If payloadId = Guid.Empty OrElse ServerFileCacheGrid Is Nothing Then Return
        For Each row In _serverFileCacheRows
            If row.PayloadId = payloadId Then
                ' Setting SelectedItem replaces any multi-row selection with this single row. Only
                ' the first matching row is selected and scrolled into view.
                ServerFileCacheGrid.SelectedItem = row
                ServerFileCacheGrid.ScrollIntoView(row)
                Exit For
            End If
        Next
    End Sub

    Private Sub SettingsSectionList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim listBox = TryCast(sender, ListBox)
        Dim selectedItem = TryCast(listBox?.SelectedItem, ListBoxItem)
        ' Each list item's Tag names the element to show. FindName resolves that name in this
        ' window's namescope.
        Dim targetName = TryCast(selectedItem?.Tag, String)
        If String.IsNullOrWhiteSpace(targetName) Then Return
        Dim target = TryCast(FindName(targetName), FrameworkElement)
        If target Is Nothing Then Return
        ' BringIntoView asks the enclosing ScrollViewer to scroll the target section into view.
        target.BringIntoView()
        ' Choosing the file cache section also starts loading its list, the same as
        ' UpdateServerFileCacheManagementVisibility does when the Server page is shown.
        If String.Equals(targetName, "ServerFileCacheManagementSection", StringComparison.OrdinalIgnoreCase) Then
            EnsureServerFileCacheLoadedAsync()
        End If
    End Sub

End Class

End Namespace
