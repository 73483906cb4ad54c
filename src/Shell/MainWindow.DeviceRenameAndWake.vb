' The main window's device-grid and scope context-menu handlers turn clicks into admin server
' actions: waking offline devices, Windows Update scans and installs, renaming one device, and
' sending files, messages or lock commands to a scope's online devices. Each handler first narrows
' its targets, either the grid selection or the scope's members filtered by status, and returns
' early when none qualify. It then hands the remaining devices to shared helpers such as
' ExecuteSelectedDeviceActionAsync or the send dialogs. Rename alone builds its own console
' command over the shared _adminConnection and _connectionCancellation token, then refreshes admin
' data before reporting the outcome.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports Alverix.Protocol.Protocol
Imports WinForms = System.Windows.Forms
Imports Alverix.Studio.Commands
Imports Alverix.Studio.Configuration
Imports Alverix.Studio.Helpers
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services
Imports Alverix.Studio.Windows
Imports Alverix.Protocol.Admin
Imports Alverix.Protocol.Remote


Namespace Shell
    Partial Public Class MainWindow
        Inherits Window


        ' Wake Up omits already online selected devices, then asks only when offline devices remain.
        Private Async Sub WakeSelectedDevicesMenuItem_Click(sender As Object, e As RoutedEventArgs)

            Dim selectedDevices As List(Of StudioDevice) = GetSelectedDevicesForSend()
            Dim offlineDevices As List(Of StudioDevice) =
                selectedDevices.Where(Function(device) IsOfflineState(device.Status)).ToList()

            ' No message is shown here, so a selection made up only of online devices makes the
            ' click do nothing. For example, with three devices selected and two of them online,
            ' one offline device remains and the single-name prompt is used.
            If offlineDevices.Count = 0 Then
                Return
            End If

            Dim message As String =
                If(offlineDevices.Count = 1,
                   $"Send Wake Up to {offlineDevices(0).DeviceName}?",
                   $"Send Wake Up to {offlineDevices.Count} offline selected devices?")

            If Not AlverixDialogService.Confirm(Me, "Wake Up", message) Then
                Return
            End If

            ' Only the offline subset is passed on, not the full selection.
            Await ExecuteSelectedDeviceActionAsync(
                "Wake Up",
                AddressOf _adminConnection.WakeDevicesAsync,
                offlineDevices)
        End Sub

        ''' <summary>
        ''' The scan and install items share one helper and differ only in the dialog title and the
        ''' console verb.
        ''' </summary>
        Private Async Sub DeviceGridWindowsUpdateScanMenuItem_Click(sender As Object, e As RoutedEventArgs)
            Await ExecuteWindowsUpdateConsoleCommandsForSelectedDevicesAsync(
                "Check for Windows Updates",
                "device.windowsupdate.scan")
        End Sub

        Private Async Sub DeviceGridWindowsUpdateInstallMenuItem_Click(sender As Object, e As RoutedEventArgs)
            Await ExecuteWindowsUpdateConsoleCommandsForSelectedDevicesAsync(
                "Install Windows Updates",
                "device.windowsupdate.install")
        End Sub

        Private Async Sub RenameSelectedDeviceMenuItem_Click(sender As Object, e As RoutedEventArgs)
            Dim selectedDevices As List(Of StudioDevice) = GetSelectedOnlineDevicesForNormalAction("Rename Device")
            ' Zero devices and several devices both produce the same prompt, because renaming
            ' targets exactly one device.
            If selectedDevices.Count <> 1 Then
                AlverixDialogService.ShowInfo(Me, "Rename Device", "Select one online device before renaming.")
                Return
            End If

            ' Both the window's tracked state and the connection's own flag must report
            ' authentication.
            If _connectionState <> StudioAdminConnectionState.Authenticated OrElse Not _adminConnection.IsAuthenticated Then
                AlverixDialogService.ShowInfo(Me, "Rename Device", "Connect and sign in to Alverix Server before renaming devices.")
                Return
            End If

            Dim selectedDevice As StudioDevice = selectedDevices(0)
            Dim dialog As New DeviceRenameDialog(selectedDevice.DeviceName) With {
                .Owner = Me
            }

            ' ShowDialog returns a nullable Boolean, so closing the dialog without accepting
            ' counts as cancel.
            If Not dialog.ShowDialog().GetValueOrDefault(False) Then
                Return
            End If

            ' The reason is collected after the new name is chosen and is keyed by the
            ' "device.rename" verb and the current device name. If this prompt is cancelled, the
            ' handler stops before any command is sent.
            Dim reasonResult As StudioReasonPromptResult = Await StudioReasonPromptService.EnsureReasonAsync(
                Me,
                _adminConnection,
                "device.rename",
                "Rename Device",
                selectedDevice.DeviceName,
                _connectionCancellation.Token)

            If reasonResult.Cancelled Then
                StatusText.Text = "Rename Device cancelled."
                Return
            End If

            ' The command is the verb, then the device id in "D" (hyphenated) format, then the new
            ' name. The optional switches follow, with /force added independently of /reboot. The
            ' reason switch always comes last. For example, reboot without force gives
            ' "device.rename <id> NEWNAME /reboot" followed by the reason switch.
            Dim commandText As String =
                $"device.rename {selectedDevice.DeviceId:D} {dialog.NewName}" &
                $"{If(dialog.RebootRequested, " /reboot", String.Empty)}" &
                $"{If(dialog.ForceReboot, " /force", String.Empty)}" &
                $"{FormatReasonSwitch(reasonResult.Reason)}"

            Try
                StatusText.Text = $"Renaming {selectedDevice.DeviceName} to {dialog.NewName}..."
                Dim response As ConsoleExecuteResponseDto =
                    Await _adminConnection.ExecuteConsoleCommandAsync(
                        commandText,
                        _connectionCancellation.Token)
                ' The command's plain-text output is used first, then the status message, then a
                ' generic completion text.
                Dim responseText As String = If(response?.Output?.PlainText, String.Empty).Trim()

                If String.IsNullOrWhiteSpace(responseText) Then
                    responseText = If(String.IsNullOrWhiteSpace(response?.StatusMessage),
                                      "Rename command completed.",
                                      response.StatusMessage)
                End If

                ' Data is refreshed before the outcome is judged, so the grid reflects the
                ' server's state on both success and failure.
                Await RefreshAdminDataAsync(
                    Nothing,
                    String.Empty,
                    _connectionCancellation.Token,
                    False)

                ' Success requires a response, an exit code of 0 (a missing code counts as 1), and
                ' output that does not contain "Device rename failed". Anything else is shown as a
                ' warning carrying the response text.
                If response IsNot Nothing AndAlso response.ExitCode.GetValueOrDefault(1) = 0 AndAlso
                   responseText.IndexOf("Device rename failed", StringComparison.OrdinalIgnoreCase) < 0 Then
                    StatusText.Text = $"Rename requested for {selectedDevice.DeviceName}."
                Else
                    StatusText.Text = $"Rename device failed. {responseText}"
                    AlverixDialogService.ShowWarning(Me, "Rename Device", responseText)
                End If
            Catch ex As OperationCanceledException When dialog.RebootRequested
                Dim rebootMessage As String = "The rename request was sent, but the device rebooted before Studio received the final response. Refresh after the device comes back online to confirm the new name."
                StatusText.Text = $"Rename requested for {selectedDevice.DeviceName}; waiting for reconnect."
                AlverixDialogService.ShowInfo(Me, "Rename Device", rebootMessage)
            Catch ex As OperationCanceledException
                Throw
            Catch ex As Exception
                StatusText.Text = $"Rename device failed. {ex.Message}"
                AlverixDialogService.ShowError(Me, "Rename Device", ex.Message)
            End Try
        End Sub

        Private Async Sub ScopeSendFileMenuItem_Click(sender As Object, e As RoutedEventArgs)
            Dim targetScope As ScopeItem = GetScopeItemFromMenuSender(sender)
            ' Scopes still pending approval are ignored. The same guard opens each scope handler.
            If targetScope Is Nothing OrElse IsPendingApprovalScope(targetScope) Then
                Return
            End If

            ' Only scope devices that pass the "Online" filter are eligible, so an empty result
            ' produces an explanatory message instead of an empty dialog.
            Dim eligibleDevices As List(Of StudioDevice) = GetEligibleScopeDevices(targetScope, "Online")
            If eligibleDevices.Count = 0 Then
                ShowNoEligibleScopeDevicesMessage("Send File", targetScope, "approved online devices")
                Return
            End If

            Await ShowSendFileDialogForDevicesAsync(eligibleDevices)
        End Sub

        Private Async Sub ScopeSendMessageMenuItem_Click(sender As Object, e As RoutedEventArgs)
            Dim targetScope As ScopeItem = GetScopeItemFromMenuSender(sender)
            If targetScope Is Nothing OrElse IsPendingApprovalScope(targetScope) Then
                Return
            End If

            Dim eligibleDevices As List(Of StudioDevice) = GetEligibleScopeDevices(targetScope, "Online")
            If eligibleDevices.Count = 0 Then
                ShowNoEligibleScopeDevicesMessage("Send Message", targetScope, "approved online devices")
                Return
            End If

            Await ShowSendMessageDialogForDevicesAsync(eligibleDevices)
        End Sub

        Private Async Sub ScopeLockDeviceMenuItem_Click(sender As Object, e As RoutedEventArgs)
            Dim targetScope As ScopeItem = GetScopeItemFromMenuSender(sender)
            If targetScope Is Nothing OrElse IsPendingApprovalScope(targetScope) Then
                Return
            End If

            Dim eligibleDevices As List(Of StudioDevice) = GetEligibleScopeDevices(targetScope, "Online")
            If eligibleDevices.Count = 0 Then
                ShowNoEligibleScopeDevicesMessage("Lock Device", targetScope, "approved online devices")
                Return
            End If

            ' Lock uses the same action helper as Wake Up, but it targets the scope's eligible
            ' devices rather than the grid selection.
            Await ExecuteSelectedDeviceActionAsync(
                "Lock Device",
                AddressOf _adminConnection.LockDevicesAsync,
                eligibleDevices)
        End Sub

    End Class

End Namespace
