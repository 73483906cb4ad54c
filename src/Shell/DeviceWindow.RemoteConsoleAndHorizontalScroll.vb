' Drives the remote console and the remote-access reason gate of the device window, and routes
' horizontal mouse-wheel messages to the table under the pointer. When a reason is required, the
' console and desktop stay locked until a typed reason is accepted; accepting one stores it and
' refreshes the console and desktop state, which toggles panels, read-only flags and the shell
' selector. The console is a single text box holding output, prompts and the typed command, with
' two indices marking where the current prompt and the current input begin. Prompt rewrites,
' history recall and input reads all depend on those indices staying in step with appended text. A
' window message hook turns horizontal-wheel messages into clamped offset changes, and two helpers
' save and later restore a scroll viewer's offsets.
Imports System.Globalization
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Automation.Peers
Imports System.Windows.Automation.Provider
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Media.Effects
Imports System.Windows.Threading
Imports Alverix.Protocol
Imports Alverix.Api
Imports Alverix.Api.Security
Imports Alverix.Common
Imports Alverix.Studio.Helpers
Imports Alverix.Studio.Helpers.Models
Imports Alverix.Studio.ScriptManagement
Imports MessageBox = System.Windows.MessageBox


Namespace Shell
Partial Public Class DeviceWindow
    Inherits Window

    ''' <summary>
    ''' True when no reason is required or a non-blank console reason has already been accepted.
    ''' </summary>
    Private Function HasRemoteConsoleReason() As Boolean
        Return Not _remoteAccessReasonRequired OrElse Not String.IsNullOrWhiteSpace(_remoteConsoleReason)
    End Function

    ''' <summary>
    ''' Same rule as the console check, but against the separately stored remote-desktop reason, so
    ''' each feature is unlocked on its own.
    ''' </summary>
    Private Function HasRemoteDesktopReason() As Boolean
        Return Not _remoteAccessReasonRequired OrElse Not String.IsNullOrWhiteSpace(_remoteDesktopReason)
    End Function

    ''' <summary>
    ''' Validates a typed reason and, on success, stores it for console or desktop depending on the
    ''' flag. Validation errors go to the passed TextBlock, but on success the feature's own error
    ''' TextBlock is cleared. Returns False without changing any state when the reason is rejected.
    ''' </summary>
    Private Function TryAcceptRemoteAccessReason(value As String, errorText As TextBlock, appliesToRemoteConsole As Boolean) As Boolean
        ' Null becomes empty and the value is trimmed, so the stored reason and the length check
        ' both ignore surrounding spaces; for example "  ab  " is measured as 2 characters.
        Dim reason = (If(value, String.Empty)).Trim()
        If String.IsNullOrWhiteSpace(reason) Then
            If errorText IsNot Nothing Then
                errorText.Text = "Reason is required for remote access."
            End If

            Return False
        End If

        ' The minimum length applies to the trimmed text, so padding with spaces cannot reach the
        ' limit.
        If reason.Length < _remoteAccessReasonMinimumLength Then
            If errorText IsNot Nothing Then
                errorText.Text = $"Reason must be at least {_remoteAccessReasonMinimumLength} characters."
            End If

            Return False
        End If

        If appliesToRemoteConsole Then
            _remoteConsoleReason = reason
            If RemoteConsoleReasonErrorText IsNot Nothing Then
                RemoteConsoleReasonErrorText.Text = String.Empty
            End If
        Else
            _remoteDesktopReason = reason
            If RemoteDesktopReasonErrorText IsNot Nothing Then
                RemoteDesktopReasonErrorText.Text = String.Empty
            End If
        End If

        ' Refreshes in this order so panels swap from the reason prompt to the live view before
        ' the console and desktop recompute their enabled state. UpdateRemoteConsoleState calls
        ' the visibility update again at its end.
        UpdateRemoteAccessReasonVisibility()
        UpdateRemoteConsoleState()
        UpdateRemoteDesktopState()

        ' Focus moves only once the output box is visible, which the visibility update above has
        ' just decided. The caret is then put after the prompt, ready for typing.
        If appliesToRemoteConsole AndAlso RemoteConsoleOutputBox IsNot Nothing AndAlso RemoteConsoleOutputBox.Visibility = Visibility.Visible Then
            RemoteConsoleOutputBox.Focus()
            MoveRemoteConsoleCaretToEnd()
        End If

        Return True
    End Function

    ''' <summary>
    ''' A reason panel is shown only while a reason is required and still blank for that feature.
    ''' The console output box is shown exactly when its reason panel is hidden.
    ''' </summary>
    Private Sub UpdateRemoteAccessReasonVisibility()
        Dim showRemoteConsoleReason = _remoteAccessReasonRequired AndAlso String.IsNullOrWhiteSpace(_remoteConsoleReason)
        Dim showRemoteDesktopReason = _remoteAccessReasonRequired AndAlso String.IsNullOrWhiteSpace(_remoteDesktopReason)

        If RemoteConsoleReasonPanel IsNot Nothing Then
            RemoteConsoleReasonPanel.Visibility = If(showRemoteConsoleReason, Visibility.Visible, Visibility.Collapsed)
        End If

        If RemoteConsoleOutputBox IsNot Nothing Then
            RemoteConsoleOutputBox.Visibility = If(showRemoteConsoleReason, Visibility.Collapsed, Visibility.Visible)
        End If

        If RemoteConsoleShellSelector IsNot Nothing Then
            ' The shell cannot be changed while a console reason is still pending, the device is
            ' offline or a command runs.
            RemoteConsoleShellSelector.IsEnabled = Not showRemoteConsoleReason AndAlso IsLiveState(_currentDeviceState) AndAlso Not _remoteConsoleRunning
        End If

        If RemoteDesktopReasonPanel IsNot Nothing Then
            RemoteDesktopReasonPanel.Visibility = If(showRemoteDesktopReason, Visibility.Visible, Visibility.Collapsed)
        End If

        ' Only the pending-reason case is handled for the desktop. The host is set to Hidden
        ' rather than Collapsed, so it keeps its layout space, and all three desktop buttons are
        ' disabled. Nothing here makes the host visible again.
        If showRemoteDesktopReason Then
            If RemoteDesktopWindowsFormsHost IsNot Nothing Then
                RemoteDesktopWindowsFormsHost.Visibility = Visibility.Hidden
            End If

            If RemoteDesktopEmptyText IsNot Nothing Then
                RemoteDesktopEmptyText.Visibility = Visibility.Collapsed
            End If

            SetRemoteDesktopButtonsEnabled(False, False, False)
        End If
    End Sub

    Private Sub RemoteConsoleReasonContinueButton_Click(sender As Object, e As RoutedEventArgs)
        ' The null-conditional passes Nothing when the box is absent, and
        ' TryAcceptRemoteAccessReason turns that into an empty reason and reports it as required.
        TryAcceptRemoteAccessReason(RemoteConsoleReasonBox?.Text, RemoteConsoleReasonErrorText, True)
    End Sub

    Private Sub RemoteDesktopReasonContinueButton_Click(sender As Object, e As RoutedEventArgs)
        TryAcceptRemoteAccessReason(RemoteDesktopReasonBox?.Text, RemoteDesktopReasonErrorText, False)
    End Sub

    Private Sub RemoteConsoleReasonBox_KeyDown(sender As Object, e As KeyEventArgs)
        ' Plain Enter submits the reason. Shift+Enter and every other key are left to the text box
        ' unhandled.
        If e.Key <> Key.Enter OrElse (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift Then
            Return
        End If

        ' Marks the key handled before submitting so the Enter is not also processed by the box.
        e.Handled = True
        RemoteConsoleReasonContinueButton_Click(sender, New RoutedEventArgs())
    End Sub

    Private Sub RemoteDesktopReasonBox_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key <> Key.Enter OrElse (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift Then
            Return
        End If

        e.Handled = True
        RemoteDesktopReasonContinueButton_Click(sender, New RoutedEventArgs())
    End Sub

    ''' <summary>
    ''' The first click into an unfocused console focuses it and pins the caret to the end. The
    ''' click is marked handled so it cannot drop the caret inside earlier output. Once the box has
    ''' focus, clicks pass through normally, so text can still be selected.
    ''' </summary>
    Private Sub RemoteConsoleOutputBox_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs)
        If RemoteConsoleOutputBox Is Nothing OrElse RemoteConsoleOutputBox.IsKeyboardFocusWithin Then
            Return
        End If

        RemoteConsoleOutputBox.Focus()
        MoveRemoteConsoleCaretToEnd()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Any route into the box, such as Tab, also lands the caret after the prompt.
    ''' </summary>
    Private Sub RemoteConsoleOutputBox_GotKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
        MoveRemoteConsoleCaretToEnd()
    End Sub

    Private Sub RemoteConsoleShellSelector_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If RemoteConsoleShellSelector Is Nothing Then
            Return
        End If

        Dim selectedItem = TryCast(RemoteConsoleShellSelector.SelectedItem, ComboBoxItem)
        ' An item without a string Tag is treated as "Cmd".
        Dim shellKind = If(TryCast(selectedItem?.Tag, String), "Cmd")
        _remoteConsoleShellKind = NormalizeRemoteConsoleShellKind(shellKind)
        ' If the chosen shell is not permitted or not reported by the device, the first allowed
        ' shell is used instead. Setting SelectedItem raises this handler again with that item;
        ' the nested call finds no further change once the selection stops moving.
        If Not CanUseRemoteConsoleShell(_remoteConsoleShellKind) OrElse Not IsRemoteConsoleShellAvailable(_remoteConsoleShellKind) Then
            _remoteConsoleShellKind = GetFirstAllowedRemoteConsoleShell()
            SelectRemoteConsoleShellItem(_remoteConsoleShellKind)
        End If
        UpdateRemoteConsoleState()
        ' Runs after the state refresh so the rebuilt prompt shows the newly chosen shell's label.
        ReplaceRemoteConsolePromptForShellChange()
    End Sub

    ''' <summary>
    ''' Recomputes the console's labels and read-only state from device liveness, the reason gate
    ''' and the running flag. Later checks override earlier ones, so the status text priority is:
    ''' running, then reason required, then online or offline.
    ''' </summary>
    Private Sub UpdateRemoteConsoleState()
        If RemoteConsolePanel Is Nothing Then
            Return
        End If

        Dim deviceName = GetRemoteConsoleDeviceName()
        Dim canStart = IsLiveState(_currentDeviceState)
        If RemoteConsoleDeviceText IsNot Nothing Then
            RemoteConsoleDeviceText.Text = $"Device: {deviceName} ({If(canStart, "Online", "Offline")})"
        End If

        If RemoteConsoleStatusText IsNot Nothing Then
            RemoteConsoleStatusText.Text = If(
                canStart,
                $"Remote console ready for {deviceName}. Commands run as LocalSystem.",
                "Remote console unavailable. Device is offline."
            )
        End If

        If RemoteConsoleShellText IsNot Nothing Then
            ' Any shell kind other than the two PowerShell values is labelled as Command Prompt,
            ' which matches how NormalizeRemoteConsoleShellKind falls back to "Cmd".
            If String.Equals(_remoteConsoleShellKind, "PowerShell7", StringComparison.OrdinalIgnoreCase) Then
                RemoteConsoleShellText.Text = "Shell: PowerShell 7"
            ElseIf String.Equals(_remoteConsoleShellKind, "WindowsPowerShell", StringComparison.OrdinalIgnoreCase) Then
                RemoteConsoleShellText.Text = "Shell: Windows PowerShell"
            Else
                RemoteConsoleShellText.Text = "Shell: Command Prompt"
            End If
        End If

        UpdateRemoteConsoleShellSelectorAvailability(canStart)

        If RemoteConsoleOutputBox IsNot Nothing Then
            ' The box accepts typing only while the device is live and no command is running. The
            ' reason check below can force it read-only again.
            RemoteConsoleOutputBox.IsReadOnly = Not canStart OrElse _remoteConsoleRunning
        End If

        If _remoteAccessReasonRequired AndAlso String.IsNullOrWhiteSpace(_remoteConsoleReason) Then
            If RemoteConsoleStatusText IsNot Nothing Then
                RemoteConsoleStatusText.Text = $"Remote console reason required for {deviceName}."
            End If

            If RemoteConsoleOutputBox IsNot Nothing Then
                RemoteConsoleOutputBox.IsReadOnly = True
            End If
        End If

        If _remoteConsoleRunning AndAlso RemoteConsoleStatusText IsNot Nothing Then
            RemoteConsoleStatusText.Text = If(_remoteConsoleCancelRequested, $"Command cancellation requested for {deviceName}...", $"Running command on {deviceName}...")
        End If

        UpdateRemoteAccessReasonVisibility()
    End Sub

    ''' <summary>
    ''' Writes one command result into the console in a fixed order: directory error, stdout,
    ''' stderr, cancel or timeout notice, truncation notice, error message, exit code, then a blank
    ''' separator line. It also takes the current directory and shell kind from the response, so the
    ''' next prompt reflects the device's state.
    ''' </summary>
    Private Sub AppendRemoteConsoleResult(result As Alverix.Protocol.Admin.DeviceRemoteConsoleExecuteResponseDto)
        If result Is Nothing Then
            AppendRemoteConsoleLine("Remote console returned no result.")
            Return
        End If

        If Not String.IsNullOrWhiteSpace(result.UpdatedCurrentDirectory) Then
            ' A blank directory in the response keeps the previous one, so a failed "cd" leaves
            ' the prompt unchanged.
            _remoteConsoleCurrentDirectory = result.UpdatedCurrentDirectory
        End If

        ' The shell kind is overwritten by the response every time; a null or unknown value
        ' normalizes to "Cmd".
        _remoteConsoleShellKind = NormalizeRemoteConsoleShellKind(result.ShellKind)

        If Not String.IsNullOrWhiteSpace(result.DirectoryErrorMessage) Then
            AppendRemoteConsoleLine(result.DirectoryErrorMessage)
        End If

        If Not String.IsNullOrEmpty(result.StdOut) Then
            ' Trailing CR and LF characters are stripped and exactly one newline is added. For
            ' example, "abc\r\n\r\n" is written as "abc" followed by a single line break.
            AppendRemoteConsoleText(result.StdOut.TrimEnd(ChrW(13), ChrW(10)) & Environment.NewLine)
        End If

        If Not String.IsNullOrEmpty(result.StdErr) Then
            AppendRemoteConsoleText(result.StdErr.TrimEnd(ChrW(13), ChrW(10)) & Environment.NewLine)
        End If

        If result.Cancelled Then
            AppendRemoteConsoleLine("Command cancelled.")
        ElseIf result.TimedOut Then
            ' The reported timeout is shown as at least 1, so a value of 0 prints "1 seconds".
            Dim timeoutSeconds = Math.Max(1, result.TimeoutSeconds).ToString(CultureInfo.InvariantCulture)
            If result.ProcessStopped Then
                AppendRemoteConsoleLine($"Command timed out after {timeoutSeconds} seconds and was stopped.")
            Else
                AppendRemoteConsoleLine($"Command timed out after {timeoutSeconds} seconds. The process may still be running.")
            End If
        End If

        If result.Truncated Then
            AppendRemoteConsoleLine("Output truncated by Alverix.")
        End If

        ' The error message is printed only when there is no exit code and the run neither timed
        ' out nor was cancelled. With an exit code present, the exit-code line below reports the
        ' failure instead.
        If Not String.IsNullOrWhiteSpace(result.ErrorMessage) AndAlso Not result.TimedOut AndAlso Not result.Cancelled Then
            If Not result.ExitCode.HasValue Then
                AppendRemoteConsoleLine($"Error: {result.ErrorMessage}")
            End If
        End If

        ' A missing exit code counts as 0 here, so it is printed only on timeout, where it shows
        ' "n/a". For example, ExitCode 2 and not cancelled prints "Exit code: 2", while ExitCode 0
        ' prints nothing.
        If result.TimedOut OrElse (Not result.Cancelled AndAlso result.ExitCode.GetValueOrDefault() <> 0) Then
            AppendRemoteConsoleLine($"Exit code: {If(result.ExitCode.HasValue, result.ExitCode.Value.ToString(CultureInfo.InvariantCulture), "n/a")}")
        End If

        AppendRemoteConsoleLine(String.Empty)
    End Sub

    ''' <summary>
    ''' Maps any input to one of three canonical spellings, matched case-insensitively. For example,
    ''' "powershell7" returns "PowerShell7", and Nothing or "bash" returns "Cmd".
    ''' </summary>
    Private Shared Function NormalizeRemoteConsoleShellKind(shellKind As String) As String
        If String.Equals(shellKind, "PowerShell7", StringComparison.OrdinalIgnoreCase) Then
            Return "PowerShell7"
        End If

        If String.Equals(shellKind, "WindowsPowerShell", StringComparison.OrdinalIgnoreCase) Then
            Return "WindowsPowerShell"
        End If

        Return "Cmd"
    End Function

    Private Function IsRemoteConsoleShellAvailable(shellKind As String) As Boolean
        Dim normalizedShellKind = NormalizeRemoteConsoleShellKind(shellKind)
        ' The kind is normalized first, so an unknown name is checked as "Cmd". The device's shell
        ' list is compared case-insensitively.
        Return _remoteConsoleAvailableShells.Any(Function(shell) String.Equals(shell, normalizedShellKind, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Enables the selector for an online, idle device and shows the PowerShell 7 item only when it
    ''' is both permitted and present. If the current shell is no longer usable, it falls back to
    ''' another shell and rewrites the prompt.
    ''' </summary>
    Private Sub UpdateRemoteConsoleShellSelectorAvailability(isOnline As Boolean)
        If RemoteConsoleShellSelector Is Nothing Then
            Return
        End If

        UpdateRemoteConsoleShellPermissionVisibility()
        RemoteConsoleShellSelector.IsEnabled = isOnline AndAlso Not _remoteConsoleRunning
        If RemoteConsolePowerShell7Item IsNot Nothing Then
            Dim isPowerShell7Allowed = isOnline AndAlso CanUseRemoteConsoleShell("PowerShell7") AndAlso IsRemoteConsoleShellAvailable("PowerShell7")
            RemoteConsolePowerShell7Item.IsEnabled = isPowerShell7Allowed
            RemoteConsolePowerShell7Item.Visibility = If(isPowerShell7Allowed, Visibility.Visible, Visibility.Collapsed)
            ' The tooltip tells the two failure causes apart: permission is checked first, so a
            ' permitted but undetected shell gets the "not detected" text.
            RemoteConsolePowerShell7Item.ToolTip = If(isPowerShell7Allowed, Nothing, If(CanUseRemoteConsoleShell("PowerShell7"), "PowerShell 7 was not detected on this device.", "Permission denied."))
        End If

        ' Only the PowerShell 7 item is toggled above, but this check guards whichever shell is
        ' current, including Cmd and Windows PowerShell.
        If Not CanUseRemoteConsoleShell(_remoteConsoleShellKind) OrElse Not IsRemoteConsoleShellAvailable(_remoteConsoleShellKind) Then
            _remoteConsoleShellKind = GetFirstAllowedRemoteConsoleShell()
            SelectRemoteConsoleShellItem(_remoteConsoleShellKind)
            ReplaceRemoteConsolePromptForShellChange()
        End If
    End Sub

    ''' <summary>
    ''' Preference order is Cmd, then Windows PowerShell, then PowerShell 7. When none is both
    ''' permitted and available it still returns "Cmd", so callers always get a value even if that
    ''' shell is unusable.
    ''' </summary>
    Private Function GetFirstAllowedRemoteConsoleShell() As String
        If CanUseRemoteConsoleShell("Cmd") AndAlso IsRemoteConsoleShellAvailable("Cmd") Then Return "Cmd"
        If CanUseRemoteConsoleShell("WindowsPowerShell") AndAlso IsRemoteConsoleShellAvailable("WindowsPowerShell") Then Return "WindowsPowerShell"
        If CanUseRemoteConsoleShell("PowerShell7") AndAlso IsRemoteConsoleShellAvailable("PowerShell7") Then Return "PowerShell7"

        Return "Cmd"
    End Function

    Private Sub SelectRemoteConsoleShellItem(shellKind As String)
        If RemoteConsoleShellSelector Is Nothing Then
            Return
        End If

        Dim normalizedShellKind = NormalizeRemoteConsoleShellKind(shellKind)
        ' Item tags are normalized before comparing, so an item with no tag matches "Cmd". The
        ' first match wins, and if none matches the selection is left unchanged.
        For Each item As Object In RemoteConsoleShellSelector.Items
            Dim shellItem = TryCast(item, ComboBoxItem)
            If shellItem Is Nothing Then
                Continue For
            End If

            If String.Equals(NormalizeRemoteConsoleShellKind(TryCast(shellItem.Tag, String)), normalizedShellKind, StringComparison.OrdinalIgnoreCase) Then
                RemoteConsoleShellSelector.SelectedItem = shellItem
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Resets the text box to the starting content for the current state. Only the idle-and-online
    ''' branch goes through AppendRemoteConsolePrompt and so updates the prompt start index; the
    ''' other branches leave it as it was.
    ''' </summary>
    Private Sub ClearRemoteConsoleOutput()
        If RemoteConsoleOutputBox Is Nothing Then
            Return
        End If

        RemoteConsoleOutputBox.Clear()
        If _remoteConsoleRunning Then
            AppendRemoteConsoleLine($"Running command on {GetRemoteConsoleDeviceName()}...")
            AppendRemoteConsoleLine(String.Empty)
            ' While a command runs, the input start is moved to the end of the status lines so
            ' reading current input does not return them.
            _remoteConsoleInputStartIndex = RemoteConsoleOutputBox.Text.Length
        ElseIf IsLiveState(_currentDeviceState) Then
            AppendRemoteConsolePrompt()
        Else
            AppendRemoteConsoleLine("Remote console unavailable. Device is offline.")
            AppendRemoteConsoleLine(String.Empty)
        End If
    End Sub

    Private Sub AppendRemoteConsoleLine(text As String)
        ' Null is written as a bare newline, which is how callers emit blank separator lines.
        AppendRemoteConsoleText((If(text, String.Empty)) & Environment.NewLine)
    End Sub

    Private Sub AppendRemoteConsoleText(text As String)
        If RemoteConsoleOutputBox Is Nothing Then
            Return
        End If

        ' Every append scrolls to the bottom and re-pins the caret, so output written while the
        ' user is typing still leaves the caret after their input.
        RemoteConsoleOutputBox.AppendText(If(text, String.Empty))
        RemoteConsoleOutputBox.ScrollToEnd()
        MoveRemoteConsoleCaretToEnd()
    End Sub

    ''' <summary>
    ''' Prefers the stored device name and falls back to GetDisplayDeviceName when it is blank.
    ''' </summary>
    Private Function GetRemoteConsoleDeviceName() As String
        If Not String.IsNullOrWhiteSpace(_currentDeviceName) Then
            Return _currentDeviceName
        End If

        Return GetDisplayDeviceName()
    End Function

    ''' <summary>
    ''' Records where the prompt starts and where typed input begins; both indices are read by the
    ''' prompt-rewrite, history and input methods. For example, if the text is 50 characters long
    ''' and the prompt "PC C:\&gt; " is 8 characters, the prompt start becomes 50 and the input
    ''' start 58.
    ''' </summary>
    Private Sub AppendRemoteConsolePrompt()
        If RemoteConsoleOutputBox Is Nothing Then
            Return
        End If

        _remoteConsolePromptStartIndex = RemoteConsoleOutputBox.Text.Length
        AppendRemoteConsoleText(BuildRemoteConsolePrompt())
        _remoteConsoleInputStartIndex = RemoteConsoleOutputBox.Text.Length
        MoveRemoteConsoleCaretToEnd()
    End Sub

    ''' <summary>
    ''' Prompt shape is "&lt;device&gt; [PS7|PS] &lt;directory&gt;&gt; ", with no label for Cmd. An
    ''' empty current directory still yields a prompt such as "PC &gt; ".
    ''' </summary>
    Private Function BuildRemoteConsolePrompt() As String
        If String.Equals(_remoteConsoleShellKind, "PowerShell7", StringComparison.OrdinalIgnoreCase) Then
            Return $"{GetRemoteConsoleDeviceName()} PS7 {_remoteConsoleCurrentDirectory}> "
        End If

        If String.Equals(_remoteConsoleShellKind, "WindowsPowerShell", StringComparison.OrdinalIgnoreCase) Then
            Return $"{GetRemoteConsoleDeviceName()} PS {_remoteConsoleCurrentDirectory}> "
        End If

        Return $"{GetRemoteConsoleDeviceName()} {_remoteConsoleCurrentDirectory}> "
    End Function

    ''' <summary>
    ''' Swaps the last prompt for one built from the current shell while keeping whatever the user
    ''' has typed. It is skipped while a command runs, because the prompt is then no longer the tail
    ''' of the text.
    ''' </summary>
    Private Sub ReplaceRemoteConsolePromptForShellChange()
        If RemoteConsoleOutputBox Is Nothing OrElse _remoteConsoleRunning Then
            Return
        End If

        ' Bails out when the indices no longer fit the text, for example after the box was cleared
        ' without a new prompt, so that Substring cannot fail.
        If RemoteConsoleOutputBox.Text.Length < _remoteConsolePromptStartIndex OrElse _remoteConsoleInputStartIndex < _remoteConsolePromptStartIndex Then
            Return
        End If

        Dim currentInput = GetRemoteConsoleCurrentInput()
        Dim textBeforePrompt = RemoteConsoleOutputBox.Text.Substring(0, _remoteConsolePromptStartIndex)
        ' Assigning Text replaces the whole content. The input start must therefore be recomputed
        ' from the new prompt's length rather than reused.
        RemoteConsoleOutputBox.Text = textBeforePrompt & BuildRemoteConsolePrompt() & currentInput
        ' For example, with a prompt start of 50, the typed text "dir" and a new prompt "PC PS
        ' C:\> " of 11 characters, the input start becomes 61 and "dir" still follows the prompt.
        _remoteConsoleInputStartIndex = textBeforePrompt.Length + BuildRemoteConsolePrompt().Length
        MoveRemoteConsoleCaretToEnd()
    End Sub

    ''' <summary>
    ''' Everything after the input start index is treated as the pending command. It returns empty
    ''' when the text has shrunk below that index.
    ''' </summary>
    Private Function GetRemoteConsoleCurrentInput() As String
        If RemoteConsoleOutputBox Is Nothing OrElse RemoteConsoleOutputBox.Text.Length < _remoteConsoleInputStartIndex Then
            Return String.Empty
        End If

        Return RemoteConsoleOutputBox.Text.Substring(_remoteConsoleInputStartIndex)
    End Function

    Private Sub ReplaceRemoteConsoleCurrentInput(value As String)
        If RemoteConsoleOutputBox Is Nothing Then
            Return
        End If

        ' The input start is clamped to the text length so a stale index keeps all existing text
        ' instead of throwing.
        Dim outputBeforeInput = RemoteConsoleOutputBox.Text.Substring(0, Math.Min(_remoteConsoleInputStartIndex, RemoteConsoleOutputBox.Text.Length))
        RemoteConsoleOutputBox.Text = outputBeforeInput & If(value, String.Empty)
        MoveRemoteConsoleCaretToEnd()
    End Sub

    Private Sub MoveRemoteConsoleCaretToEnd()
        If RemoteConsoleOutputBox Is Nothing Then
            Return
        End If

        RemoteConsoleOutputBox.CaretIndex = RemoteConsoleOutputBox.Text.Length
        RemoteConsoleOutputBox.ScrollToEnd()
    End Sub

    ''' <summary>
    ''' Stores a trimmed command unless it is blank, longer than the maximum length, or identical
    ''' (case-sensitive) to the newest entry. In every case the browse index is reset to Count, one
    ''' past the last entry, meaning "new line".
    ''' </summary>
    Private Sub AddRemoteConsoleHistory(commandText As String)
        Dim normalizedCommand = (If(commandText, String.Empty)).Trim()
        If String.IsNullOrWhiteSpace(normalizedCommand) OrElse normalizedCommand.Length > RemoteConsoleMaxHistoryCommandLength Then
            Return
        End If

        If _remoteConsoleHistory.Count = 0 OrElse Not String.Equals(_remoteConsoleHistory(_remoteConsoleHistory.Count - 1), normalizedCommand, StringComparison.Ordinal) Then
            _remoteConsoleHistory.Add(normalizedCommand)
            PruneRemoteConsoleHistory()
        End If

        _remoteConsoleHistoryIndex = _remoteConsoleHistory.Count
    End Sub

    Private Sub PruneRemoteConsoleHistory()
        If _remoteConsoleHistory.Count <= RemoteConsoleMaxHistoryEntries Then
            Return
        End If

        ' Drops the oldest entries so only the newest maximum count remain. For example, 105
        ' entries with a maximum of 100 removes the first 5, and the browse index is clamped to
        ' the new count.
        _remoteConsoleHistory.RemoveRange(0, _remoteConsoleHistory.Count - RemoteConsoleMaxHistoryEntries)
        _remoteConsoleHistoryIndex = Math.Min(_remoteConsoleHistoryIndex, _remoteConsoleHistory.Count)
    End Sub

    Private Sub ClearRemoteConsoleHistory()
        _remoteConsoleHistory.Clear()
        ' Sets -1 as the "not browsing" marker; the previous and next methods both treat it as
        ' Count.
        _remoteConsoleHistoryIndex = -1
    End Sub

    ''' <summary>
    ''' Steps back one entry and stops at the oldest. With history [a, b, c] and index 3, successive
    ''' calls show c, b, a, then a again.
    ''' </summary>
    Private Sub ShowRemoteConsoleHistoryPrevious()
        If _remoteConsoleHistory.Count = 0 Then
            Return
        End If

        ' An out-of-range index, including -1 after clearing, restarts browsing from the newest
        ' entry.
        If _remoteConsoleHistoryIndex < 0 OrElse _remoteConsoleHistoryIndex > _remoteConsoleHistory.Count Then
            _remoteConsoleHistoryIndex = _remoteConsoleHistory.Count
        End If

        _remoteConsoleHistoryIndex = Math.Max(0, _remoteConsoleHistoryIndex - 1)
        ReplaceRemoteConsoleCurrentInput(_remoteConsoleHistory(_remoteConsoleHistoryIndex))
    End Sub

    ''' <summary>
    ''' Steps forward through history. Moving past the newest entry clears the input and parks the
    ''' index at Count. For example, with [a, b, c] and index 1 it shows c, and the next call clears
    ''' the line.
    ''' </summary>
    Private Sub ShowRemoteConsoleHistoryNext()
        If _remoteConsoleHistory.Count = 0 Then
            Return
        End If

        If _remoteConsoleHistoryIndex < 0 Then
            _remoteConsoleHistoryIndex = _remoteConsoleHistory.Count
        End If

        _remoteConsoleHistoryIndex += 1
        If _remoteConsoleHistoryIndex >= _remoteConsoleHistory.Count Then
            _remoteConsoleHistoryIndex = _remoteConsoleHistory.Count
            ReplaceRemoteConsoleCurrentInput(String.Empty)
        Else
            ReplaceRemoteConsoleCurrentInput(_remoteConsoleHistory(_remoteConsoleHistoryIndex))
        End If
    End Sub

    ''' <summary>
    ''' Window message hook that routes horizontal-wheel messages to the first panel, in this order,
    ''' that is visible, under the mouse and horizontally scrollable. It sets handled only when a
    ''' panel takes the message and the delta is non-zero; otherwise the message passes on. It
    ''' always returns IntPtr.Zero.
    ''' </summary>
    Private Function DeviceWindow_WndProc(hwnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr, ByRef handled As Boolean) As IntPtr
        If msg = WmMouseHWheel AndAlso ShouldHandleHardwareHorizontalMouseWheel() Then
            ' Each scroll is the raw delta divided by 120 (one standard wheel notch) and
            ' multiplied by 96. So one notch of 120 moves the offset 96 units, two notches of 240
            ' move it 192, and negative deltas move it left.
            Dim wheelDelta = GetSignedHighWord(wParam)
            If wheelDelta <> 0 Then
                ScrollHardwareHorizontally((wheelDelta / 120.0R) * 96.0R)
                handled = True
            End If
        ElseIf msg = WmMouseHWheel AndAlso ShouldHandleSoftwareHorizontalMouseWheel() Then
            Dim wheelDelta = GetSignedHighWord(wParam)
            If wheelDelta <> 0 Then
                ScrollSoftwareHorizontally((wheelDelta / 120.0R) * 96.0R)
                handled = True
            End If
        ElseIf msg = WmMouseHWheel AndAlso ShouldHandleTaskListHorizontalMouseWheel() Then
            Dim wheelDelta = GetSignedHighWord(wParam)
            If wheelDelta <> 0 Then
                ScrollTaskListHorizontally((wheelDelta / 120.0R) * 96.0R)
                handled = True
            End If
        ElseIf msg = WmMouseHWheel AndAlso ShouldHandleServicesHorizontalMouseWheel() Then
            Dim wheelDelta = GetSignedHighWord(wParam)
            If wheelDelta <> 0 Then
                ScrollServicesHorizontally((wheelDelta / 120.0R) * 96.0R)
                handled = True
            End If
        ElseIf msg = WmMouseHWheel AndAlso ShouldHandleEventViewerHorizontalMouseWheel() Then
            Dim wheelDelta = GetSignedHighWord(wParam)
            If wheelDelta <> 0 Then
                ScrollEventViewerHorizontally((wheelDelta / 120.0R) * 96.0R)
                handled = True
            End If
        ElseIf msg = WmMouseHWheel AndAlso ShouldHandleAuditLogHorizontalMouseWheel() Then
            Dim wheelDelta = GetSignedHighWord(wParam)
            If wheelDelta <> 0 Then
                ScrollAuditLogHorizontally((wheelDelta / 120.0R) * 96.0R)
                handled = True
            End If
        ElseIf msg = WmMouseHWheel AndAlso ShouldHandleSecurityPostureFindingsHorizontalMouseWheel() Then
            Dim wheelDelta = GetSignedHighWord(wParam)
            If wheelDelta <> 0 Then
                ScrollSecurityPostureFindingsHorizontally((wheelDelta / 120.0R) * 96.0R)
                handled = True
            End If
        ElseIf msg = WmMouseHWheel AndAlso ShouldHandlePackagesHorizontalMouseWheel() Then
            Dim wheelDelta = GetSignedHighWord(wParam)
            If wheelDelta <> 0 Then
                ScrollPackagesHorizontally((wheelDelta / 120.0R) * 96.0R)
                handled = True
            End If
        End If

        Return IntPtr.Zero
    End Function

    Private Function ShouldHandleHardwareHorizontalMouseWheel() As Boolean
        ' The 0.5 threshold keeps the hook from swallowing wheel input when content fits, or
        ' nearly fits, the viewport.
        Return HardwarePanel IsNot Nothing AndAlso HardwarePanel.Visibility = Visibility.Visible AndAlso
               HardwarePanel.IsMouseOver AndAlso
               HardwareScrollViewer IsNot Nothing AndAlso HardwareScrollViewer.ScrollableWidth > 0.5
    End Function

    Private Function ShouldHandleSoftwareHorizontalMouseWheel() As Boolean
        Return SoftwarePanel IsNot Nothing AndAlso SoftwarePanel.Visibility = Visibility.Visible AndAlso
               SoftwarePanel.IsMouseOver AndAlso
               SoftwareTableScrollViewer IsNot Nothing AndAlso SoftwareTableScrollViewer.ScrollableWidth > 0.5
    End Function

    Private Function ShouldHandleTaskListHorizontalMouseWheel() As Boolean
        Dim taskListScrollViewer = GetTaskListScrollViewer()
        Return TaskListPanel IsNot Nothing AndAlso TaskListPanel.Visibility = Visibility.Visible AndAlso
               TaskListPanel.IsMouseOver AndAlso
               taskListScrollViewer IsNot Nothing AndAlso taskListScrollViewer.ScrollableWidth > 0.5
    End Function

    Private Function ShouldHandleServicesHorizontalMouseWheel() As Boolean
        Dim serviceScrollViewer = GetServicesScrollViewer()
        Return ServicesPanel IsNot Nothing AndAlso ServicesPanel.Visibility = Visibility.Visible AndAlso
               ServicesPanel.IsMouseOver AndAlso
               serviceScrollViewer IsNot Nothing AndAlso serviceScrollViewer.ScrollableWidth > 0.5
    End Function

    Private Function ShouldHandleEventViewerHorizontalMouseWheel() As Boolean
        Dim eventViewerScrollViewer = GetEventViewerScrollViewer()
        Return EventViewerPanel IsNot Nothing AndAlso EventViewerPanel.Visibility = Visibility.Visible AndAlso
               EventViewerPanel.IsMouseOver AndAlso
               eventViewerScrollViewer IsNot Nothing AndAlso eventViewerScrollViewer.ScrollableWidth > 0.5
    End Function

    Private Function ShouldHandleAuditLogHorizontalMouseWheel() As Boolean
        Dim auditLogScrollViewer = GetAuditLogScrollViewer()
        Return AuditLogPanel IsNot Nothing AndAlso AuditLogPanel.Visibility = Visibility.Visible AndAlso
               AuditLogPanel.IsMouseOver AndAlso
               auditLogScrollViewer IsNot Nothing AndAlso auditLogScrollViewer.ScrollableWidth > 0.5
    End Function

    Private Function ShouldHandleSecurityPostureFindingsHorizontalMouseWheel() As Boolean
        Dim findingsScrollViewer = GetSecurityPostureFindingsScrollViewer()
        ' Unlike the other panels, this one requires the pointer over the findings grid itself,
        ' not just the panel.
        Return SecurityPosturePanel IsNot Nothing AndAlso SecurityPosturePanel.Visibility = Visibility.Visible AndAlso
               SecurityPostureFindingsGrid IsNot Nothing AndAlso SecurityPostureFindingsGrid.IsMouseOver AndAlso
               findingsScrollViewer IsNot Nothing AndAlso findingsScrollViewer.ScrollableWidth > 0.5
    End Function

    Private Function ShouldHandlePackagesHorizontalMouseWheel() As Boolean
        Dim packageScrollViewer = GetActivePackageScrollViewer()
        Return PackagesPanel IsNot Nothing AndAlso PackagesPanel.Visibility = Visibility.Visible AndAlso
               PackagesPanel.IsMouseOver AndAlso
               packageScrollViewer IsNot Nothing AndAlso packageScrollViewer.ScrollableWidth > 0.5
    End Function

    ''' <summary>
    ''' Clamps the new offset to the range 0 to ScrollableWidth. For example, with ScrollableWidth
    ''' 300, offset 250 and delta 96, the target is 300. This is the only scroll method here that
    ''' also refreshes a separate horizontal scroll bar afterwards.
    ''' </summary>
    Private Sub ScrollSoftwareHorizontally(delta As Double)
        If SoftwareTableScrollViewer Is Nothing Then
            Return
        End If

        Dim targetOffset = Math.Max(0.0R, Math.Min(SoftwareTableScrollViewer.ScrollableWidth, SoftwareTableScrollViewer.HorizontalOffset + delta))
        SoftwareTableScrollViewer.ScrollToHorizontalOffset(targetOffset)
        UpdateSoftwareHorizontalScrollBar()
    End Sub

    ''' <summary>
    ''' The scroll viewer is fetched again instead of reusing the one from the check, and a null
    ''' result is ignored. The same clamp to 0 to ScrollableWidth applies.
    ''' </summary>
    Private Sub ScrollTaskListHorizontally(delta As Double)
        Dim taskListScrollViewer = GetTaskListScrollViewer()
        If taskListScrollViewer Is Nothing Then
            Return
        End If

        Dim targetOffset = Math.Max(0.0R, Math.Min(taskListScrollViewer.ScrollableWidth, taskListScrollViewer.HorizontalOffset + delta))
        taskListScrollViewer.ScrollToHorizontalOffset(targetOffset)
    End Sub

    Private Sub ScrollServicesHorizontally(delta As Double)
        Dim serviceScrollViewer = GetServicesScrollViewer()
        If serviceScrollViewer Is Nothing Then
            Return
        End If

        Dim targetOffset = Math.Max(0.0R, Math.Min(serviceScrollViewer.ScrollableWidth, serviceScrollViewer.HorizontalOffset + delta))
        serviceScrollViewer.ScrollToHorizontalOffset(targetOffset)
    End Sub

    Private Sub ScrollEventViewerHorizontally(delta As Double)
        Dim eventViewerScrollViewer = GetEventViewerScrollViewer()
        If eventViewerScrollViewer Is Nothing Then
            Return
        End If

        Dim targetOffset = Math.Max(0.0R, Math.Min(eventViewerScrollViewer.ScrollableWidth, eventViewerScrollViewer.HorizontalOffset + delta))
        eventViewerScrollViewer.ScrollToHorizontalOffset(targetOffset)
    End Sub

    Private Sub ScrollAuditLogHorizontally(delta As Double)
        Dim auditLogScrollViewer = GetAuditLogScrollViewer()
        If auditLogScrollViewer Is Nothing Then
            Return
        End If

        Dim targetOffset = Math.Max(0.0R, Math.Min(auditLogScrollViewer.ScrollableWidth, auditLogScrollViewer.HorizontalOffset + delta))
        auditLogScrollViewer.ScrollToHorizontalOffset(targetOffset)
    End Sub

    Private Sub ScrollSecurityPostureFindingsHorizontally(delta As Double)
        Dim findingsScrollViewer = GetSecurityPostureFindingsScrollViewer()
        If findingsScrollViewer Is Nothing Then
            Return
        End If

        Dim targetOffset = Math.Max(0.0R, Math.Min(findingsScrollViewer.ScrollableWidth, findingsScrollViewer.HorizontalOffset + delta))
        findingsScrollViewer.ScrollToHorizontalOffset(targetOffset)
    End Sub

    Private Sub ScrollPackagesHorizontally(delta As Double)
        Dim packageScrollViewer = GetActivePackageScrollViewer()
        If packageScrollViewer Is Nothing Then
            Return
        End If

        Dim targetOffset = Math.Max(0.0R, Math.Min(packageScrollViewer.ScrollableWidth, packageScrollViewer.HorizontalOffset + delta))
        packageScrollViewer.ScrollToHorizontalOffset(targetOffset)
    End Sub

    ''' <summary>
    ''' Shared form of the same clamp for any scroll viewer passed in. A null viewer is ignored.
    ''' </summary>
    Private Shared Sub ScrollDataGridHorizontally(scrollViewer As ScrollViewer, delta As Double)
        If scrollViewer Is Nothing Then
            Return
        End If

        Dim targetOffset = Math.Max(0.0R, Math.Min(scrollViewer.ScrollableWidth, scrollViewer.HorizontalOffset + delta))
        scrollViewer.ScrollToHorizontalOffset(targetOffset)
    End Sub

    ''' <summary>
    ''' Returns Nothing for a missing viewer, so RestoreScrollPosition becomes a no-op for it.
    ''' </summary>
    Private Shared Function CaptureScrollPosition(scrollViewer As ScrollViewer) As ScrollPosition?
        If scrollViewer Is Nothing Then
            Return Nothing
        End If

        Return New ScrollPosition With {
            .VerticalOffset = scrollViewer.VerticalOffset,
            .HorizontalOffset = scrollViewer.HorizontalOffset
        }
    End Function

    ''' <summary>
    ''' Deferred to Loaded priority so the viewer's extent reflects refreshed content before offsets
    ''' are applied.
    ''' </summary>
    Private Sub RestoreScrollPosition(scrollViewer As ScrollViewer, position As ScrollPosition?)
        If scrollViewer Is Nothing OrElse Not position.HasValue Then
            Return
        End If

        Dim restorePosition = position.Value

        Dispatcher.BeginInvoke(DispatcherPriority.Loaded,
                              New Action(Sub()
                                             ' The vertical offset is clamped to the new content
                                             ' height. For example, with extent 1000, viewport 400
                                             ' and a saved offset of 800, the viewer scrolls to
                                             ' 600. The horizontal offset is passed through
                                             ' unclamped.
                                             Dim maxVerticalOffset = Math.Max(0.0R, scrollViewer.ExtentHeight - scrollViewer.ViewportHeight)
                                             Dim targetVerticalOffset = Math.Max(0.0R, Math.Min(maxVerticalOffset, restorePosition.VerticalOffset))

                                             scrollViewer.ScrollToVerticalOffset(targetVerticalOffset)
                                             scrollViewer.ScrollToHorizontalOffset(restorePosition.HorizontalOffset)
                                         End Sub))
    End Sub

End Class
End Namespace
