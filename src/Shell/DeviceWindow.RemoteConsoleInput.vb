Namespace Shell
Partial Public Class DeviceWindow
    Inherits Window

#Region "Remote console input"

    ''' <summary>
    ''' The console is one text box: everything before _remoteConsoleInputStartIndex is output and
    ''' prompt, the rest is the command being typed. Enter runs it, Up and Down walk the history,
    ''' Ctrl+C cancels a running command, and the keys that would edit the prompt are held back.
    ''' </summary>
    Private Async Sub RemoteConsoleOutputBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If RemoteConsoleOutputBox Is Nothing Then
            Return
        End If

        Dim controlPressed = (Keyboard.Modifiers And ModifierKeys.Control) = ModifierKeys.Control
        If e.Key = Key.C AndAlso controlPressed AndAlso _remoteConsoleRunning Then
            e.Handled = True
            Await RequestRemoteConsoleCancelAsync()
            Return
        End If

        If RemoteConsoleOutputBox.IsReadOnly Then
            Return
        End If

        Select Case e.Key
            Case Key.Enter
                e.Handled = True
                Await SubmitRemoteConsoleCommandAsync()
            Case Key.Up
                e.Handled = True
                ShowRemoteConsoleHistoryPrevious()
            Case Key.Down
                e.Handled = True
                ShowRemoteConsoleHistoryNext()
            Case Key.Back, Key.Left
                ' The caret may not step back into the prompt, and Backspace may not delete a
                ' selection that reaches into the output.
                If (RemoteConsoleOutputBox.SelectionLength = 0 AndAlso RemoteConsoleOutputBox.CaretIndex <= _remoteConsoleInputStartIndex) OrElse
                   (e.Key = Key.Back AndAlso RemoteConsoleOutputBox.SelectionStart < _remoteConsoleInputStartIndex) Then
                    e.Handled = True
                End If
            Case Key.Home
                e.Handled = True
                RemoteConsoleOutputBox.CaretIndex = Math.Min(_remoteConsoleInputStartIndex, RemoteConsoleOutputBox.Text.Length)
            Case Else
                ' Typing, pasting or cutting with the caret or a selection in the output goes to the
                ' end of the input instead; copying still works on the output.
                Dim editsText = Not controlPressed OrElse e.Key = Key.V OrElse e.Key = Key.X
                If editsText AndAlso RemoteConsoleOutputBox.SelectionStart < _remoteConsoleInputStartIndex Then
                    MoveRemoteConsoleCaretToEnd()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Runs the typed command on the device in the selected shell and prints its result, then a
    ''' fresh prompt in the directory the device reports.
    ''' </summary>
    Private Async Function SubmitRemoteConsoleCommandAsync() As Task
        If _remoteConsoleRunning Then
            Return
        End If

        Dim commandText = GetRemoteConsoleCurrentInput().Trim()
        AppendRemoteConsoleText(Environment.NewLine)
        If String.IsNullOrWhiteSpace(commandText) Then
            AppendRemoteConsolePrompt()
            Return
        End If

        AddRemoteConsoleHistory(commandText)
        If Not HasRemoteConsoleReason() OrElse Not IsLiveState(_currentDeviceState) OrElse Not CanUseRemoteConsoleShell(_remoteConsoleShellKind) Then
            AppendRemoteConsoleLine(If(CanUseRemoteConsoleShell(_remoteConsoleShellKind), "Remote console unavailable.", "Permission denied."))
            AppendRemoteConsoleLine(String.Empty)
            AppendRemoteConsolePrompt()
            UpdateRemoteConsoleState()
            Return
        End If

        _remoteConsoleRunning = True
        _remoteConsoleCancelRequested = False
        _remoteConsoleDisconnectedDuringCommand = False
        _currentRemoteConsoleCommandId = Guid.NewGuid()
        UpdateRemoteConsoleState()
        Try
            Dim result = Await _adminConnection.ExecuteRemoteConsoleCommandAsync(_deviceId, _currentRemoteConsoleCommandId, _remoteConsoleShellKind, commandText, _remoteConsoleCurrentDirectory, _cancellation.Token, _remoteConsoleReason)
            AppendRemoteConsoleResult(result)
        Catch ex As OperationCanceledException
            Return
        Catch ex As Exception
            AppendRemoteConsoleLine($"Error: {ex.Message}")
            AppendRemoteConsoleLine(String.Empty)
        Finally
            _remoteConsoleRunning = False
            _remoteConsoleCancelRequested = False
            _currentRemoteConsoleCommandId = Guid.Empty
        End Try

        UpdateRemoteConsoleState()
        AppendRemoteConsolePrompt()
    End Function

#End Region

End Class
End Namespace
