' Implements an embedded command console made of a rich-text transcript and an input box, with
' command history, debounced intellisense, inline ghost-text completion and a command help bubble.
' Keys typed, pasted or pressed anywhere on the control are redirected into the input box. Enter
' trims the input and records it in history, then either clears the transcript locally or echoes
' it and raises CommandSubmitted. Each real edit restarts one shared DispatcherTimer, and on its
' tick the text and caret are sent to CommandIntellisenseProvider. The reply is applied only if a
' version counter and the live input still match that request. Output arrives as structured lines
' of coloured segments, which become paragraphs and runs in the transcript document.
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports Alverix.Protocol.Admin

Namespace Controls.Console

    ''' <summary>
    ''' Embedded Alverix terminal control hosted inside the Studio shell.
    ''' </summary>
    Partial Public Class AlverixConsoleControl

        ''' <summary>
        ''' Written to only when an intellisense request throws something other than cancellation;
        ''' the failure is logged at debug level and both overlays are hidden.
        ''' </summary>
        Private Shared ReadOnly Logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

        ''' <summary>
        ''' Prompt prefix rendered before every command line.
        ''' </summary>
        Private Const PromptText As String = "LV> "

        ''' <summary>
        ''' Default idle delay before command help is requested.
        ''' </summary>
        Private Const DefaultCommandHelpHintDelayMs As Integer = 150

        ''' <summary>
        ''' Maximum number of command-history entries retained in memory.
        ''' </summary>
        Private Const MaxCommandHistoryEntries As Integer = 100

        ''' <summary>
        ''' Maximum number of characters captured for a single history entry.
        ''' </summary>
        Private Const MaxCommandHistoryTextLength As Integer = 4096

        ''' <summary>
        ''' Default debounce interval before an autocomplete request is sent.
        ''' </summary>
        Private Shared ReadOnly DefaultIntellisenseDebounceInterval As TimeSpan = TimeSpan.FromMilliseconds(150)

        ''' <summary>
        ''' Raised when the operator submits a command.
        ''' </summary>
        Public Event CommandSubmitted As EventHandler(Of String)

        ''' <summary>
        ''' Delegate used to request autocomplete suggestions for the visible console input.
        ''' </summary>
        Public Property CommandIntellisenseProvider As Func(Of String, Integer, CancellationToken, Task(Of ConsoleIntellisenseGetResponseDto))

        ''' <summary>
        ''' Gets or sets whether inline command autocomplete suggestions are displayed.
        ''' </summary>
        Public Property CommandAutocompleteEnabled As Boolean = True

        ''' <summary>
        ''' In-memory command history for the current console session.
        ''' </summary>
        Private ReadOnly _commandHistory As New List(Of String)

        ''' <summary>
        ''' Timer used to debounce intellisense requests while the operator types.
        ''' </summary>
        Private ReadOnly _autocompleteTimer As DispatcherTimer

        ''' <summary>
        ''' Current history navigation index. Equal to Count when at the live input position.
        ''' </summary>
        Private _historyIndex As Integer = -1

        ''' <summary>
        ''' Active autocomplete request cancellation source, when one is pending.
        ''' </summary>
        Private _autocompleteCancellation As CancellationTokenSource

        ''' <summary>
        ''' Monotonic request version used to discard stale autocomplete responses.
        ''' </summary>
        Private _autocompleteRequestVersion As Integer

        ''' <summary>
        ''' Indicates whether visible suggestions must remain hidden until the next edit.
        ''' </summary>
        Private _intellisenseSuppressedUntilEdit As Boolean

        ''' <summary>
        ''' Prevents recursive TextChanged handling while input is changed programmatically.
        ''' </summary>
        Private _suppressInputChange As Boolean

        ''' <summary>
        ''' Input snapshot used by the currently visible autocomplete suggestion.
        ''' </summary>
        Private _visibleSuggestionInputText As String = String.Empty

        ''' <summary>
        ''' Caret snapshot used by the currently visible autocomplete suggestion.
        ''' </summary>
        Private _visibleSuggestionCaretIndex As Integer

        ''' <summary>
        ''' Completion suffix currently displayed in the ghost text overlay.
        ''' </summary>
        Private _visibleSuggestionSuffix As String = String.Empty

        ''' <summary>
        ''' Syntax currently rendered in the command help pane.
        ''' </summary>
        Private _visibleCommandHelpSyntax As String = String.Empty

        ''' <summary>
        ''' Gets or sets whether command help hints are displayed.
        ''' </summary>
        Public Property CommandHelpHintsEnabled As Boolean
            Get
                Return _commandHelpHintsEnabled
            End Get
            Set(value As Boolean)
                _commandHelpHintsEnabled = value
                ' Turning hints off also clears any bubble already on screen; turning them back on
                ' shows nothing until the next scheduled refresh.
                If Not value Then
                    HideCommandHelpBubble()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the idle delay before the command help bubble is shown.
        ''' </summary>
        Public Property CommandHelpHintDelayMs As Integer
            Get
                Return _commandHelpHintDelayMs
            End Get
            Set(value As Integer)
                ' Clamped to 50–2000 ms, so 10 becomes 50 and 5000 becomes 2000. The same timer
                ' debounces autocomplete as well as help, so this also changes how soon ghost-text
                ' completions are requested.
                _commandHelpHintDelayMs = Math.Max(50, Math.Min(2000, value))
                _autocompleteTimer.Interval = TimeSpan.FromMilliseconds(_commandHelpHintDelayMs)
            End Set
        End Property

        Private _commandHelpHintsEnabled As Boolean = True
        ''' <summary>
        ''' Flipped by F1. When False the help bubble is kept hidden, and requests are sent only
        ''' when autocomplete alone qualifies, whatever CommandHelpHintsEnabled says.
        ''' </summary>
        Private _commandHelpPanelShortcutEnabled As Boolean = True
        Private _commandHelpHintDelayMs As Integer = DefaultCommandHelpHintDelayMs

        ''' <summary>
        ''' Creates the embedded console control.
        ''' </summary>
        Public Sub New()
            InitializeComponent()
            ' Background priority puts ticks below input and rendering work in the dispatcher
            ' queue. The interval starts at the debounce default and is replaced whenever
            ' CommandHelpHintDelayMs is set.
            _autocompleteTimer = New DispatcherTimer(DispatcherPriority.Background) With {
                .Interval = DefaultIntellisenseDebounceInterval
            }
            ' The tick handler stops the timer straight away, so each restart produces at most one
            ' request.
            AddHandler _autocompleteTimer.Tick, AddressOf AutocompleteTimer_Tick
            LoadWallpaper()
        End Sub

        ''' <summary>
        ''' Hides the inline autocomplete suggestion and command hint.
        ''' </summary>
        Public Sub HideCommandAutocomplete()
            ' Cancelling also bumps the version counter, so a reply that arrives late is discarded
            ' even if the provider ignores the token.
            HideAutocompleteSuggestion()
            HideCommandHelpBubble()
            CancelPendingAutocompleteRequest()
        End Sub

        ''' <summary>
        ''' Appends a normal output line to the transcript.
        ''' </summary>
        Public Sub AppendOutput(text As String)
            AppendPlainLine(text, "Default")
        End Sub

        ''' <summary>
        ''' Appends an error line to the transcript.
        ''' </summary>
        Public Sub AppendError(text As String)
            AppendPlainLine(text, "Red")
        End Sub

        ''' <summary>
        ''' Appends structured console output to the transcript.
        ''' </summary>
        ''' <param name="output">The structured output payload to render.</param>
        Public Sub AppendConsoleOutput(output As ConsoleOutputDto)
            ' A null payload, null Lines or an empty list adds nothing and leaves the scroll
            ' position unchanged.
            If output Is Nothing OrElse output.Lines Is Nothing OrElse output.Lines.Count = 0 Then
                Return
            End If

            For Each line In output.Lines
                AppendStructuredLine(line)
            Next

            ' Scrolls once after the whole batch rather than once per line.
            ScrollTranscriptToEnd()
        End Sub

        ''' <summary>
        ''' Clears the transcript and resets the prompt.
        ''' </summary>
        Public Sub ClearTranscript()
            ' Only the transcript blocks are removed; command history and the current input text
            ' are kept.
            TranscriptBox.Document.Blocks.Clear()
            ConsoleScrollViewer.ScrollToTop()
            FocusPrompt()
        End Sub

        ''' <summary>
        ''' Appends a transcript entry using the current display style set.
        ''' </summary>
        Public Sub AppendEntry(entry As ConsoleEntry)
            ' Kind is compared case-insensitively; any other value, null included, is rendered as
            ' normal output.
            If String.Equals(entry.Kind, "Error", StringComparison.OrdinalIgnoreCase) Then
                AppendError(entry.Text)
                Return
            End If

            AppendOutput(entry.Text)
        End Sub

        ''' <summary>
        ''' Appends a transient status line to the transcript.
        ''' </summary>
        Public Sub AppendStatus(text As String)
            AppendPlainLine(text, "Yellow")
        End Sub

        ''' <summary>
        ''' Appends the Console startup banner to the transcript.
        ''' </summary>
        ''' <param name="serverVersion">The connected server version reported during session initialize, when available.</param>
        Public Sub AppendServerBanner(serverVersion As String)
            ' A blank or whitespace version gives a title with no version; otherwise the trimmed
            ' version is prefixed with v, so " 1.2 " becomes v1.2.
            Dim displayVersion = If(String.IsNullOrWhiteSpace(serverVersion), "Alverix Server", $"Alverix Server v{serverVersion.Trim()}")

            ' Builds a two-line structured payload and sends it through AppendConsoleOutput, so
            ' the banner is rendered and scrolled the same way as server output.
            Dim output As New ConsoleOutputDto()
            Dim titleLine As New ConsoleOutputLineDto()
            titleLine.Segments.Add(New ConsoleOutputSegmentDto() With {
                .Text = displayVersion,
                .ForegroundColor = "Green",
                .BackgroundColor = "Default"
            })
            output.Lines.Add(titleLine)

            Dim copyrightLine As New ConsoleOutputLineDto()
            copyrightLine.Segments.Add(New ConsoleOutputSegmentDto() With {
                .Text = "(c) Copyright 2026 Dorretix Ltd",
                .ForegroundColor = "Default",
                .BackgroundColor = "Default"
            })
            output.Lines.Add(copyrightLine)

            AppendConsoleOutput(output)
        End Sub

        Private Sub AlverixConsoleControl_Loaded(sender As Object, e As RoutedEventArgs)
            FocusPrompt()
        End Sub

        Private Sub AlverixConsoleControl_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
            ' A mouse-up with no transcript selection returns focus to the prompt; a non-empty
            ' selection is left alone so it can still be copied.
            If TranscriptBox Is Nothing OrElse TranscriptBox.Selection.IsEmpty Then
                FocusPrompt()
            End If
        End Sub

        ''' <summary>
        ''' Redirects characters typed while focus is elsewhere in the control, for example in the
        ''' transcript, into the prompt. Text composed inside the input box is left to the TextBox
        ''' itself.
        ''' </summary>
        Private Sub AlverixConsoleControl_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)
            If IsInputTextBoxEvent(e.OriginalSource) OrElse String.IsNullOrEmpty(e.Text) Then
                Return
            End If

            FocusPrompt()
            ' FocusPrompt has just moved the caret to the end, so the text is appended there.
            ' Input "abc" plus key "d" gives "abcd" with the caret at 4.
            InputTextBox.SelectedText = e.Text
            InputTextBox.CaretIndex = InputTextBox.SelectionStart + e.Text.Length
            InputTextBox.SelectionLength = 0
            ' Marking the event handled keeps the original target from also receiving the
            ' character.
            e.Handled = True
        End Sub

        ''' <summary>
        ''' Handles keys pressed while focus is outside the input box. F1 always toggles the help
        ''' panel, and editing and navigation keys are replayed against the prompt.
        ''' </summary>
        Private Sub AlverixConsoleControl_PreviewKeyDown(sender As Object, e As KeyEventArgs)
            If e.Key = Key.F1 Then
                e.Handled = True
                ToggleCommandHelpPanel()
                Return
            End If

            ' Events from the input box are left to InputTextBox_PreviewKeyDown, which runs after
            ' this tunnelling handler. Ctrl+C and Ctrl+A pass through so transcript text can still
            ' be selected and copied.
            If IsInputTextBoxEvent(e.OriginalSource) OrElse IsCopyShortcut(e) OrElse IsSelectAllShortcut(e) Then
                Return
            End If

            ' Ctrl+V is handled here so that clipboard text lands in the prompt rather than in the
            ' transcript.
            If IsPasteShortcut(e) Then
                e.Handled = True
                FocusPrompt()
                PasteTextIntoInput()
                Return
            End If

            Select Case e.Key
                ' These keys only move focus; the event is left unhandled.
                Case Key.End, Key.Home, Key.Left, Key.Right
                    FocusPrompt()

                Case Key.Enter
                    ' Shift+Enter is not treated as submission here.
                    If Keyboard.Modifiers.HasFlag(ModifierKeys.Shift) Then
                        Return
                    End If

                    e.Handled = True
                    FocusPrompt()
                    SubmitInput()

                Case Key.Up
                    e.Handled = True
                    FocusPrompt()
                    RecallPreviousCommand()

                Case Key.Down
                    e.Handled = True
                    FocusPrompt()
                    RecallNextCommand()

                ' Backspace and Delete are emulated against the prompt text, because the input box
                ' was not the target when the key was pressed.
                Case Key.Back
                    e.Handled = True
                    FocusPrompt()
                    DeleteInputCharacterBeforeCaret()

                Case Key.Delete
                    e.Handled = True
                    FocusPrompt()
                    DeleteSelectedInputTextOrCharacterAtCaret()
            End Select
        End Sub

        Private Sub ConsoleSurface_MouseDown(sender As Object, e As MouseButtonEventArgs)
            ' Clicks inside the transcript are ignored so that text selection there keeps working.
            If IsTranscriptEvent(e.OriginalSource) Then
                Return
            End If

            ' Only a single left click focuses the prompt; double clicks and other buttons do
            ' nothing here.
            If e.ChangedButton = MouseButton.Left AndAlso e.ClickCount = 1 Then
                FocusPrompt()
            End If
        End Sub

        ''' <summary>
        ''' Resolves the background image from the application's own resources by pack URI.
        ''' </summary>
        Private Sub LoadWallpaper()
            WallpaperImage.Source = New BitmapImage(New Uri("pack://application:,,,/Assets/Console.Background.jpg", UriKind.Absolute))
        End Sub

        ''' <summary>
        ''' Keys pressed while the input box has focus. Escape is checked first, then suggestion
        ''' acceptance, then submission and history. When no suggestion can be accepted, Tab and
        ''' Right fall through to normal TextBox behaviour.
        ''' </summary>
        Private Sub InputTextBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
            If e.Key = Key.F1 Then
                e.Handled = True
                ToggleCommandHelpPanel()
                Return
            End If

            If e.Key = Key.Escape Then
                e.Handled = True
                HideAutocompleteSuggestion()
                HideCommandHelpBubble()
                ' Escape keeps the overlays hidden until the next real edit, because
                ' InputTextBox_TextChanged clears this flag.
                _intellisenseSuppressedUntilEdit = True
                Return
            End If

            If e.Key = Key.Tab AndAlso TryAcceptAutocompleteSuggestion() Then
                e.Handled = True
                Return
            End If

            ' Right arrow accepts a suggestion only while the caret ends a single token, so caret
            ' movement in any other situation is unaffected.
            If e.Key = Key.Right AndAlso IsCaretAtEndOfFirstToken() AndAlso TryAcceptAutocompleteSuggestion() Then
                e.Handled = True
                Return
            End If

            If e.Key = Key.Enter AndAlso Not Keyboard.Modifiers.HasFlag(ModifierKeys.Shift) Then
                e.Handled = True
                SubmitInput()
                Return
            End If

            If e.Key = Key.Up Then
                e.Handled = True
                RecallPreviousCommand()
                Return
            End If

            If e.Key = Key.Down Then
                e.Handled = True
                RecallNextCommand()
            End If
        End Sub

        ''' <summary>
        ''' Programmatic changes made under _suppressInputChange, such as history recall and
        ''' accepted suggestions, skip this handler. A real edit lifts Escape suppression,
        ''' re-highlights the visible syntax at once, and restarts the debounce.
        ''' </summary>
        Private Sub InputTextBox_TextChanged(sender As Object, e As TextChangedEventArgs)
            If _suppressInputChange Then
                Return
            End If

            _intellisenseSuppressedUntilEdit = False
            RefreshVisibleCommandHelpHighlight()
            ScheduleIntellisenseRefresh()
        End Sub

        ''' <summary>
        ''' Moving the caret off the end or making a selection hides overlays that no longer fit.
        ''' Nothing is requested here, so they come back only after the next edit or F1.
        ''' </summary>
        Private Sub InputTextBox_SelectionChanged(sender As Object, e As RoutedEventArgs)
            If Not CanShowAutocompleteForCurrentInput() Then
                HideAutocompleteSuggestion()
            End If

            If Not CanShowCommandHelpForCurrentInput() Then
                HideCommandHelpBubble()
            End If
        End Sub

        ''' <summary>
        ''' Reads the live keyboard modifiers rather than the event's own, and uses HasFlag, so
        ''' combinations with extra modifiers such as Ctrl+Shift+C also match.
        ''' </summary>
        Private Shared Function IsCopyShortcut(e As KeyEventArgs) As Boolean
            Return Keyboard.Modifiers.HasFlag(ModifierKeys.Control) AndAlso e.Key = Key.C
        End Function

        Private Shared Function IsSelectAllShortcut(e As KeyEventArgs) As Boolean
            Return Keyboard.Modifiers.HasFlag(ModifierKeys.Control) AndAlso e.Key = Key.A
        End Function

        Private Shared Function IsPasteShortcut(e As KeyEventArgs) As Boolean
            Return Keyboard.Modifiers.HasFlag(ModifierKeys.Control) AndAlso e.Key = Key.V
        End Function

        Private Function IsInputTextBoxEvent(originalSource As Object) As Boolean
            Return IsEventFromElement(originalSource, InputTextBox)
        End Function

        Private Function IsTranscriptEvent(originalSource As Object) As Boolean
            Return IsEventFromElement(originalSource, TranscriptBox)
        End Function

        ''' <summary>
        ''' Walks up from the event source until it reaches the target, preferring the visual parent
        ''' and falling back to the logical parent. Content elements such as Run are not Visuals, so
        ''' VisualTreeHelper.GetParent throws InvalidOperationException for them; that exception is
        ''' caught and the logical tree is used instead.
        ''' </summary>
        Private Shared Function IsEventFromElement(originalSource As Object, target As DependencyObject) As Boolean
            Dim source = TryCast(originalSource, DependencyObject)
            While source IsNot Nothing
                If ReferenceEquals(source, target) Then
                    Return True
                End If

                Dim parent As DependencyObject = Nothing
                Try
                    parent = VisualTreeHelper.GetParent(source)
                Catch ex As InvalidOperationException
                    parent = Nothing
                End Try

                If parent Is Nothing Then
                    parent = LogicalTreeHelper.GetParent(source)
                End If

                source = parent
            End While

            ' Reaching a root with no parent in either tree means the source lies outside the
            ' target.
            Return False
        End Function

        ''' <summary>
        ''' Emulates Backspace: a selection is deleted as a whole, otherwise the character before
        ''' the caret is removed. For example "abc" with the caret at 2 becomes "ac" with the caret
        ''' at 1. A caret at 0 or an empty input does nothing.
        ''' </summary>
        Private Sub DeleteInputCharacterBeforeCaret()
            If InputTextBox.SelectionLength > 0 Then
                DeleteSelectedInputTextOrCharacterAtCaret()
                Return
            End If

            If InputTextBox.CaretIndex <= 0 OrElse InputTextBox.Text.Length = 0 Then
                Return
            End If

            Dim caretIndex = InputTextBox.CaretIndex
            ' Assigning Text moves the caret, so the index is captured first and then restored one
            ' position earlier.
            InputTextBox.Text = InputTextBox.Text.Remove(caretIndex - 1, 1)
            InputTextBox.CaretIndex = caretIndex - 1
        End Sub

        ''' <summary>
        ''' Emulates Delete: removes the selection, or else the character at the caret. "abc" with
        ''' the caret at 1 becomes "ac" with the caret still at 1, and a caret at the end does
        ''' nothing.
        ''' </summary>
        Private Sub DeleteSelectedInputTextOrCharacterAtCaret()
            If InputTextBox.SelectionLength > 0 Then
                Dim selectionStart = InputTextBox.SelectionStart
                InputTextBox.Text = InputTextBox.Text.Remove(selectionStart, InputTextBox.SelectionLength)
                InputTextBox.CaretIndex = selectionStart
                Return
            End If

            If InputTextBox.CaretIndex >= InputTextBox.Text.Length Then
                Return
            End If

            Dim deleteIndex = InputTextBox.CaretIndex
            InputTextBox.Text = InputTextBox.Text.Remove(deleteIndex, 1)
            InputTextBox.CaretIndex = deleteIndex
        End Sub

        ''' <summary>
        ''' Only text content on the clipboard is pasted. It replaces the current selection and
        ''' leaves the caret just after the pasted text.
        ''' </summary>
        Private Sub PasteTextIntoInput()
            If Not Clipboard.ContainsText() Then
                Return
            End If

            Dim pasteText = Clipboard.GetText()
            If String.IsNullOrEmpty(pasteText) Then
                Return
            End If

            InputTextBox.SelectedText = pasteText
            InputTextBox.CaretIndex = InputTextBox.SelectionStart + pasteText.Length
            InputTextBox.SelectionLength = 0
        End Sub

        ''' <summary>
        ''' Overlays and pending requests are cleared before the text is read. The box is cleared
        ''' before the empty check, so whitespace-only input is wiped as well. Clear raises
        ''' TextChanged, but an empty box fails CanRequestIntellisenseForCurrentInput, so no request
        ''' follows.
        ''' </summary>
        Private Sub SubmitInput()
            HideCommandAutocomplete()

            Dim commandText = If(InputTextBox.Text, String.Empty).Trim()
            InputTextBox.Clear()

            If commandText.Length = 0 Then
                Return
            End If

            ' Clear commands are recorded as well, so cls can be recalled with Up.
            AddCommandToHistory(commandText)

            ' cls and clear are handled locally; the host never receives them.
            If IsClearCommand(commandText) Then
                ClearTranscript()
                Return
            End If

            ' Echoed before the event is raised, so the command appears above any output a handler
            ' appends synchronously.
            AppendCommand(commandText)
            RaiseEvent CommandSubmitted(Me, commandText)
        End Sub

        ''' <summary>
        ''' Matches cls or clear regardless of case and surrounding spaces. Anything with arguments,
        ''' such as "clear all", is passed to the host.
        ''' </summary>
        Private Shared Function IsClearCommand(commandText As String) As Boolean
            Dim normalizedCommand = commandText.Trim().ToLowerInvariant()
            Return normalizedCommand = "cls" OrElse normalizedCommand = "clear"
        End Function

        ''' <summary>
        ''' Stores at most 4096 characters per entry and skips an entry that equals the last one
        ''' (ordinal, case-sensitive), so repeating a command does not fill the list. After an add,
        ''' the oldest entries are removed until 100 remain.
        ''' </summary>
        Private Sub AddCommandToHistory(commandText As String)
            If String.IsNullOrWhiteSpace(commandText) Then
                Return
            End If

            Dim trimmedCommand = commandText
            If trimmedCommand.Length > MaxCommandHistoryTextLength Then
                trimmedCommand = trimmedCommand.Substring(0, MaxCommandHistoryTextLength)
            End If

            If _commandHistory.Count = 0 OrElse Not String.Equals(_commandHistory(_commandHistory.Count - 1), trimmedCommand, StringComparison.Ordinal) Then
                _commandHistory.Add(trimmedCommand)
                If _commandHistory.Count > MaxCommandHistoryEntries Then
                    _commandHistory.RemoveRange(0, _commandHistory.Count - MaxCommandHistoryEntries)
                End If
            End If

            ' Even when a duplicate is skipped, navigation returns to the live position, one past
            ' the newest entry.
            _historyIndex = _commandHistory.Count
        End Sub

        ''' <summary>
        ''' Up arrow: steps back one entry and shows it, stopping at the oldest. With three entries
        ''' from the live position, the index goes 3 to 2 to 1 to 0, then stays at 0. An
        ''' out-of-range index, including the initial -1, is first reset to Count.
        ''' </summary>
        Private Sub RecallPreviousCommand()
            If _commandHistory.Count = 0 Then
                Return
            End If

            If _historyIndex < 0 OrElse _historyIndex > _commandHistory.Count Then
                _historyIndex = _commandHistory.Count
            End If

            If _historyIndex > 0 Then
                _historyIndex -= 1
            End If

            SetInputText(_commandHistory(_historyIndex))
        End Sub

        ''' <summary>
        ''' Down arrow: steps forward; moving past the newest entry returns to the live position and
        ''' empties the input. With three entries at index 1, Down shows entry 2, then clears the
        ''' box and sets the index to 3.
        ''' </summary>
        Private Sub RecallNextCommand()
            If _commandHistory.Count = 0 Then
                Return
            End If

            If _historyIndex < 0 Then
                _historyIndex = _commandHistory.Count
            End If

            If _historyIndex < _commandHistory.Count - 1 Then
                _historyIndex += 1
                SetInputText(_commandHistory(_historyIndex))
                Return
            End If

            _historyIndex = _commandHistory.Count
            SetInputText(String.Empty)
        End Sub

        ''' <summary>
        ''' Replaces the input without running the TextChanged handler, and leaves intellisense
        ''' suppressed so a recalled command shows no suggestions until it is edited. The flag is
        ''' reset in Finally so an exception cannot leave later edits ignored.
        ''' </summary>
        Private Sub SetInputText(text As String)
            HideCommandAutocomplete()
            _intellisenseSuppressedUntilEdit = True
            _suppressInputChange = True
            Try
                InputTextBox.Text = If(text, String.Empty)
                InputTextBox.CaretIndex = InputTextBox.Text.Length
            Finally
                _suppressInputChange = False
            End Try
        End Sub

        ''' <summary>
        ''' Runs on every real edit. It hides the ghost text and cancels any in-flight request at
        ''' once, so a reply for older text cannot be shown. If the input does not qualify, the help
        ''' bubble is hidden too. Otherwise Stop then Start restarts the debounce, so only the last
        ''' edit in a burst sends a request.
        ''' </summary>
        Private Sub ScheduleIntellisenseRefresh()
            HideAutocompleteSuggestion()
            CancelPendingAutocompleteRequest()

            If Not CanRequestIntellisenseForCurrentInput() Then
                HideCommandHelpBubble()
                Return
            End If

            _autocompleteTimer.Stop()
            _autocompleteTimer.Start()
        End Sub

        ''' <summary>
        ''' Sends the debounced intellisense request and applies the response when it is still current.
        ''' </summary>
        Private Async Sub AutocompleteTimer_Tick(sender As Object, e As EventArgs)
            ' Stopped first so one edit gives one request even though a DispatcherTimer would keep
            ' ticking.
            _autocompleteTimer.Stop()
            ' Checked again because the caret, the selection or the settings may have changed
            ' during the delay.
            If Not CanRequestIntellisenseForCurrentInput() Then
                Return
            End If

            ' With no provider assigned, the tick does nothing.
            Dim provider = CommandIntellisenseProvider
            If provider Is Nothing Then
                Return
            End If

            ' Text and caret are snapshotted so the reply can be compared with the input as it
            ' stands when the reply arrives.
            Dim requestInput = If(InputTextBox.Text, String.Empty)
            Dim requestCaret = InputTextBox.CaretIndex
            ' Each request takes a fresh version; any later schedule or cancel bumps the counter
            ' and marks this request stale.
            _autocompleteRequestVersion += 1
            Dim requestVersion = _autocompleteRequestVersion
            ' The timer is only started from ScheduleIntellisenseRefresh, which cancels and clears
            ' any earlier source first, so this assignment never overwrites a live one.
            _autocompleteCancellation = New CancellationTokenSource()
            Dim cancellationToken = _autocompleteCancellation.Token

            Try
                Dim response = Await provider(requestInput, requestCaret, cancellationToken)
                ' The token catches explicit cancellation; the version check catches any newer
                ' schedule even if the provider ignored the token.
                If cancellationToken.IsCancellationRequested OrElse requestVersion <> _autocompleteRequestVersion Then
                    Return
                End If

                ApplyIntellisenseResponse(requestInput, requestCaret, response)
            Catch ex As OperationCanceledException
            Catch ex As Exception
                Logger.Debug(ex, "Console intellisense request failed.")
                HideAutocompleteSuggestion()
                HideCommandHelpBubble()
            Finally
                ' Only the request that still owns the current version disposes the source. A
                ' stale request must leave alone the source a newer request now holds, and
                ' CancelPendingAutocompleteRequest has already disposed the stale one.
                If requestVersion = _autocompleteRequestVersion Then
                    _autocompleteCancellation?.Dispose()
                    _autocompleteCancellation = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' A reply is applied only if it succeeded and the text and caret still equal the request
        ''' snapshot. Otherwise both overlays are hidden rather than showing help for different
        ''' input.
        ''' </summary>
        Private Sub ApplyIntellisenseResponse(requestInput As String, requestCaret As Integer, response As ConsoleIntellisenseGetResponseDto)
            If response Is Nothing OrElse Not response.Success OrElse
               Not String.Equals(InputTextBox.Text, requestInput, StringComparison.Ordinal) OrElse
               InputTextBox.CaretIndex <> requestCaret Then

                HideAutocompleteSuggestion()
                HideCommandHelpBubble()
                Return
            End If

            ApplyAutocompleteResponse(requestInput, requestCaret, response)
            ApplyCommandHelpResponse(requestInput, response)
        End Sub

        ''' <summary>
        ''' Ghost text needs a single token, the caret at the end and a non-blank completion. The
        ''' prefix run repeats the typed text so the suffix lines up after it. The snapshot fields
        ''' let Tab or Right check that the input has not changed before inserting the suffix.
        ''' </summary>
        Private Sub ApplyAutocompleteResponse(requestInput As String, requestCaret As Integer, response As ConsoleIntellisenseGetResponseDto)
            If Not CanShowAutocompleteForCurrentInput() OrElse String.IsNullOrWhiteSpace(response.SuggestedCompletion) Then
                HideAutocompleteSuggestion()
                Return
            End If

            _visibleSuggestionInputText = requestInput
            _visibleSuggestionCaretIndex = requestCaret
            _visibleSuggestionSuffix = response.SuggestedCompletion

            AutocompleteGhostPrefixRun.Text = requestInput
            AutocompleteGhostSuffixRun.Text = response.SuggestedCompletion
            AutocompleteGhostTextBlock.Visibility = Visibility.Visible
        End Sub

        ''' <summary>
        ''' Chooses one of two layouts. An unknown command with candidates gets a list of matching
        ''' commands; anything else gets one command's title, summary, usage syntax and optional
        ''' message.
        ''' </summary>
        Private Sub ApplyCommandHelpResponse(requestInput As String, response As ConsoleIntellisenseGetResponseDto)
            If Not CanShowCommandHelpForCurrentInput() OrElse Not HasCommandHelpContent(response) Then
                HideCommandHelpBubble()
                Return
            End If

            If Not response.IsKnownCommand AndAlso response.Suggestions IsNot Nothing AndAlso response.Suggestions.Count > 0 Then
                ApplyCommandSuggestionList(response)
                CommandHelpBubble.Visibility = Visibility.Visible
                Return
            End If

            ' Each field falls back to a second property, trimmed. For example, a blank
            ' MatchedCommand shows CommandSuggestion as the title, and also as the syntax when
            ' SyntaxHint is blank.
            Dim commandNameText = FirstNonEmpty(response.MatchedCommand, response.CommandSuggestion)
            Dim helpSummaryText = FirstNonEmpty(response.HelpSummary, response.Message)
            Dim syntaxText = FirstNonEmpty(response.SyntaxHint, response.CommandSuggestion)

            CommandHelpTitleText.Text = commandNameText
            CommandSuggestionScroll.Visibility = Visibility.Collapsed
            CommandSuggestionPanel.Children.Clear()
            CommandHelpSummaryText.Text = helpSummaryText
            CommandHelpSummaryText.Visibility = If(String.IsNullOrWhiteSpace(helpSummaryText), Visibility.Collapsed, Visibility.Visible)
            CommandHelpUsageLabel.Visibility = Visibility.Visible
            CommandHelpSyntaxText.Visibility = Visibility.Visible
            ' Saved so RefreshVisibleCommandHelpHighlight can re-highlight on every keystroke
            ' without a new request.
            _visibleCommandHelpSyntax = syntaxText
            ApplyCommandHelpSyntaxText(requestInput, syntaxText)

            ' The message gets its own line only when it adds something. If it was already used as
            ' the summary fallback, it is identical and stays hidden.
            If Not String.IsNullOrWhiteSpace(response.Message) AndAlso
               Not String.Equals(response.Message, helpSummaryText, StringComparison.Ordinal) Then
                CommandHelpMessageText.Text = response.Message
                CommandHelpMessageText.Visibility = Visibility.Visible
            Else
                CommandHelpMessageText.Text = String.Empty
                CommandHelpMessageText.Visibility = Visibility.Collapsed
            End If

            CommandHelpBubble.Visibility = Visibility.Visible
        End Sub

        ''' <summary>
        ''' Switches the bubble to list mode: hides the single-command parts and clears the saved
        ''' syntax, so RefreshVisibleCommandHelpHighlight does nothing while the list is shown.
        ''' </summary>
        Private Sub ApplyCommandSuggestionList(response As ConsoleIntellisenseGetResponseDto)
            CommandHelpTitleText.Text = "Matching commands"
            CommandHelpSummaryText.Visibility = Visibility.Collapsed
            CommandHelpUsageLabel.Visibility = Visibility.Collapsed
            CommandHelpSyntaxText.Visibility = Visibility.Collapsed
            CommandHelpMessageText.Visibility = Visibility.Collapsed
            CommandHelpMessageText.Text = String.Empty
            CommandHelpSyntaxTypedRun.Text = String.Empty
            CommandHelpSyntaxRemainingRun.Text = String.Empty
            _visibleCommandHelpSyntax = String.Empty

            CommandSuggestionPanel.Children.Clear()
            For Each suggestion In response.Suggestions
                CommandSuggestionPanel.Children.Add(CreateCommandSuggestionRow(suggestion))
            Next

            CommandSuggestionScroll.Visibility = If(CommandSuggestionPanel.Children.Count > 0, Visibility.Visible, Visibility.Collapsed)
        End Sub

        ''' <summary>
        ''' Builds one row per suggestion: a monospace command name and, when present, a trimmed
        ''' summary, both cut with an ellipsis when too long. A null suggestion gives a row with an
        ''' empty name.
        ''' </summary>
        Private Shared Function CreateCommandSuggestionRow(suggestion As ConsoleCommandSuggestionDto) As UIElement
            Dim rowPanel As New StackPanel() With {
                .Margin = New Thickness(0, 2, 0, 6)
            }

            Dim commandText As New TextBlock() With {
                .Text = If(suggestion?.CommandName, String.Empty),
                .FontFamily = New FontFamily("Cascadia Mono, Consolas"),
                .FontSize = 12,
                .FontWeight = FontWeights.SemiBold,
                .Foreground = New SolidColorBrush(Color.FromRgb(242, 247, 255)),
                .TextTrimming = TextTrimming.CharacterEllipsis
            }
            rowPanel.Children.Add(commandText)

            If suggestion IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(suggestion.HelpSummary) Then
                Dim summaryText As New TextBlock() With {
                    .Text = suggestion.HelpSummary.Trim(),
                    .FontSize = 11,
                    .Foreground = New SolidColorBrush(Color.FromRgb(184, 196, 210)),
                    .MaxWidth = 430,
                    .TextTrimming = TextTrimming.CharacterEllipsis
                }
                rowPanel.Children.Add(summaryText)
            End If

            Return rowPanel
        End Function

        ''' <summary>
        ''' Rebuilds the syntax line as runs and highlights the part the operator should fill next.
        ''' When command-specific guidance text exists, every token containing it is highlighted;
        ''' otherwise a positional index counts placeholder tokens. A token equal to the typed
        ''' command name gets a separate dimmed brush.
        ''' </summary>
        Private Sub ApplyCommandHelpSyntaxText(requestInput As String, syntax As String)
            Dim normalizedSyntax = If(syntax, String.Empty).Trim()
            CommandHelpSyntaxText.Inlines.Clear()
            If String.IsNullOrWhiteSpace(normalizedSyntax) Then
                Return
            End If

            Dim highlightText = GetCurrentSyntaxGuidanceText(requestInput)
            ' -1 switches positional matching off whenever guidance text is in use, so the two
            ' ways of highlighting never combine.
            Dim currentTokenIndex = If(String.IsNullOrWhiteSpace(highlightText), GetCurrentSyntaxGuidanceIndex(requestInput), -1)
            Dim commandToken = GetFirstInputToken(requestInput)
            Dim guidanceTokenIndex = 0
            ' Whitespace chunks are tokens too and become their own runs, which keeps the original
            ' spacing of the syntax.
            For Each token In SplitSyntaxForDisplay(normalizedSyntax)
                Dim isGuidanceToken = IsSyntaxGuidanceToken(token)
                Dim tokenRun As New Run(token)
                If TokenMatchesHighlight(token, highlightText) OrElse
                   (isGuidanceToken AndAlso guidanceTokenIndex = currentTokenIndex) Then
                    tokenRun.Foreground = New SolidColorBrush(Color.FromRgb(255, 209, 102))
                    tokenRun.FontWeight = FontWeights.SemiBold
                ElseIf String.Equals(token.Trim(), commandToken, StringComparison.OrdinalIgnoreCase) Then
                    tokenRun.Foreground = New SolidColorBrush(Color.FromRgb(143, 160, 179))
                Else
                    tokenRun.Foreground = New SolidColorBrush(Color.FromRgb(242, 247, 255))
                End If

                CommandHelpSyntaxText.Inlines.Add(tokenRun)

                ' Only tokens starting with <, [, ( or / advance the counter, so literal words
                ' such as "to" are not counted.
                If isGuidanceToken Then
                    guidanceTokenIndex += 1
                End If
            Next
        End Sub

        ''' <summary>
        ''' Runs on every real edit so the highlight follows typing before the debounced reply
        ''' returns. It does nothing when the bubble, the syntax line or the saved syntax is
        ''' missing, which includes the suggestion-list layout.
        ''' </summary>
        Private Sub RefreshVisibleCommandHelpHighlight()
            If CommandHelpBubble Is Nothing OrElse CommandHelpBubble.Visibility <> Visibility.Visible OrElse
               CommandHelpSyntaxText Is Nothing OrElse CommandHelpSyntaxText.Visibility <> Visibility.Visible OrElse
               String.IsNullOrWhiteSpace(_visibleCommandHelpSyntax) Then
                Return
            End If

            ApplyCommandHelpSyntaxText(If(InputTextBox.Text, String.Empty), _visibleCommandHelpSyntax)
        End Sub

        ''' <summary>
        ''' Produces command-specific guidance for a few commands, matched case-insensitively on the
        ''' first token. Any other command returns empty, so ApplyCommandHelpSyntaxText falls back
        ''' to positional highlighting.
        ''' </summary>
        Private Shared Function GetCurrentSyntaxGuidanceText(inputText As String) As String
            Dim tokens = TokenizeCommandInput(inputText)
            If tokens.Count = 0 Then
                Return String.Empty
            End If

            Dim commandName = tokens(0).Trim()
            If String.Equals(commandName, "package.deploy", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(commandName, "package.install", StringComparison.OrdinalIgnoreCase) Then
                Return GetPackageDeployGuidanceText(tokens, inputText)
            End If

            If String.Equals(commandName, "package.uninstall", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(commandName, "package.undeploy", StringComparison.OrdinalIgnoreCase) Then
                Return GetPackageUninstallGuidanceText(tokens, inputText)
            End If

            If String.Equals(commandName, "inventory.refresh", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(commandName, "inventory.get", StringComparison.OrdinalIgnoreCase) Then
                Return GetInventoryGuidanceText(tokens, inputText)
            End If

            Return String.Empty
        End Function

        ''' <summary>
        ''' Guidance follows the order product, optional /v version, then "to" and a target.
        ''' "package.deploy app" gives "to", "package.deploy app /v" gives "&lt;version&gt;",
        ''' "package.deploy app to" gives "device", and "package.deploy app to group" gives
        ''' "&lt;groupId|groupName&gt;".
        ''' </summary>
        Private Shared Function GetPackageDeployGuidanceText(tokens As List(Of String), inputText As String) As String
            If tokens.Count <= 1 Then
                Return "<product>"
            End If

            Dim toIndex = IndexOfToken(tokens, "to")
            If toIndex >= 0 Then
                If tokens.Count <= toIndex + 1 Then
                    Return "device"
                End If

                ' Once a target kind is typed, its identifier placeholder is highlighted; any
                ' other word after "to" keeps pointing at "device".
                Dim targetToken = tokens(toIndex + 1)
                If String.Equals(targetToken, "device", StringComparison.OrdinalIgnoreCase) Then
                    Return "<deviceId|machineName>"
                End If

                If String.Equals(targetToken, "group", StringComparison.OrdinalIgnoreCase) Then
                    Return "<groupId|groupName>"
                End If

                Return "device"
            End If

            If IsMissingSwitchValue(tokens, "/v", "/version") Then
                Return "<version>"
            End If

            Return "to"
        End Function

        ''' <summary>
        ''' Same as deploy but keyed on "from", and it asks for "&lt;version&gt;" until /v or
        ''' /version has a value. "package.uninstall app" gives "&lt;version&gt;", while
        ''' "package.uninstall app /v 2" gives "from".
        ''' </summary>
        Private Shared Function GetPackageUninstallGuidanceText(tokens As List(Of String), inputText As String) As String
            If tokens.Count <= 1 Then
                Return "<product>"
            End If

            Dim fromIndex = IndexOfToken(tokens, "from")
            If fromIndex >= 0 Then
                If tokens.Count <= fromIndex + 1 Then
                    Return "device"
                End If

                Dim targetToken = tokens(fromIndex + 1)
                If String.Equals(targetToken, "device", StringComparison.OrdinalIgnoreCase) Then
                    Return "<deviceId|machineName>"
                End If

                If String.Equals(targetToken, "group", StringComparison.OrdinalIgnoreCase) Then
                    Return "<groupId|groupName>"
                End If

                Return "device"
            End If

            If Not HasSwitchValue(tokens, "/v", "/version") OrElse IsMissingSwitchValue(tokens, "/v", "/version") Then
                Return "<version>"
            End If

            Return "from"
        End Function

        ''' <summary>
        ''' "inventory.get" alone gives the device placeholder, "inventory.get pc1 " with a trailing
        ''' space gives "/type", and "inventory.get pc1 /type" gives "mini|full|software".
        ''' "inventory.get pc1" without the space returns empty, which falls back to positional
        ''' highlighting.
        ''' </summary>
        Private Shared Function GetInventoryGuidanceText(tokens As List(Of String), inputText As String) As String
            If tokens.Count <= 1 Then
                Return "<deviceId|machineName>"
            End If

            If IsMissingSwitchValue(tokens, "/type") Then
                Return "mini|full|software"
            End If

            If tokens.Count = 2 AndAlso EndsWithWhitespace(inputText) Then
                Return "/type"
            End If

            Return String.Empty
        End Function

        ''' <summary>
        ''' Case-insensitive substring test against the trimmed syntax token, so guidance
        ''' "&lt;version&gt;" highlights a grouped token such as "[/v &lt;version&gt;]".
        ''' </summary>
        Private Shared Function TokenMatchesHighlight(syntaxToken As String, highlightText As String) As Boolean
            If String.IsNullOrWhiteSpace(highlightText) Then
                Return False
            End If

            Dim normalizedToken = If(syntaxToken, String.Empty).Trim()
            If normalizedToken.Length = 0 Then
                Return False
            End If

            Return normalizedToken.IndexOf(highlightText, StringComparison.OrdinalIgnoreCase) >= 0
        End Function

        ''' <summary>
        ''' Returns the first token equal to the value, ignoring case, or -1 when there is none.
        ''' </summary>
        Private Shared Function IndexOfToken(tokens As List(Of String), value As String) As Integer
            For tokenIndex = 0 To tokens.Count - 1
                If String.Equals(tokens(tokenIndex), value, StringComparison.OrdinalIgnoreCase) Then
                    Return tokenIndex
                End If
            Next

            Return -1
        End Function

        ''' <summary>
        ''' Looks only at the first token that is one of the switches. It is true when the value is
        ''' attached, as in /v2, or when a next token exists and does not start with /.
        ''' </summary>
        Private Shared Function HasSwitchValue(tokens As List(Of String), ParamArray switchNames() As String) As Boolean
            For tokenIndex = 0 To tokens.Count - 1
                If IsSwitchToken(tokens(tokenIndex), switchNames) Then
                    If HasAttachedSwitchValue(tokens(tokenIndex), switchNames) Then
                        Return True
                    End If

                    Return tokenIndex + 1 < tokens.Count AndAlso Not tokens(tokenIndex + 1).StartsWith("/", StringComparison.Ordinal)
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Only the last token matters: true when the input ends with a bare switch such as /v or
        ''' /type that still awaits its value. An attached value like /v2 counts as supplied.
        ''' </summary>
        Private Shared Function IsMissingSwitchValue(tokens As List(Of String), ParamArray switchNames() As String) As Boolean
            If tokens.Count = 0 Then
                Return False
            End If

            Dim switchToken = tokens(tokens.Count - 1)
            Return IsSwitchToken(switchToken, switchNames) AndAlso Not HasAttachedSwitchValue(switchToken, switchNames)
        End Function

        ''' <summary>
        ''' A token counts as a switch if it equals a name or starts with one and is longer, so /v,
        ''' /v2 and /version all match the name /v.
        ''' </summary>
        Private Shared Function IsSwitchToken(token As String, switchNames() As String) As Boolean
            Dim normalizedToken = If(token, String.Empty).Trim()
            For Each switchName In switchNames
                If String.Equals(normalizedToken, switchName, StringComparison.OrdinalIgnoreCase) OrElse
                   (normalizedToken.StartsWith(switchName, StringComparison.OrdinalIgnoreCase) AndAlso normalizedToken.Length > switchName.Length) Then
                    Return True
                End If
            Next

            Return False
        End Function

        Private Shared Function HasAttachedSwitchValue(token As String, switchNames() As String) As Boolean
            Dim normalizedToken = If(token, String.Empty).Trim()
            ' A token that is exactly one of the switch names carries no attached value, even when
            ' a shorter name is its prefix.
            For Each switchName In switchNames
                If String.Equals(normalizedToken, switchName, StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If
            Next

            For Each switchName In switchNames
                If normalizedToken.StartsWith(switchName, StringComparison.OrdinalIgnoreCase) AndAlso normalizedToken.Length > switchName.Length Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' A trailing space signals that the last token is finished and the next argument has
        ''' begun.
        ''' </summary>
        Private Shared Function EndsWithWhitespace(inputText As String) As Boolean
            Dim value = If(inputText, String.Empty)
            Return value.Length > 0 AndAlso Char.IsWhiteSpace(value(value.Length - 1))
        End Function

        ''' <summary>
        ''' Positional fallback. With one token or none, the first placeholder is highlighted. After
        ''' a trailing space the index is the token count minus one, otherwise minus two: "cmd a b"
        ''' gives 1, and "cmd a b " gives 2.
        ''' </summary>
        Private Shared Function GetCurrentSyntaxGuidanceIndex(inputText As String) As Integer
            Dim value = If(inputText, String.Empty)
            Dim tokens = TokenizeCommandInput(value)
            If tokens.Count <= 1 Then
                Return 0
            End If

            Dim lastTokenIndex = Math.Max(0, tokens.Count - 1)
            If value.Length > 0 AndAlso Char.IsWhiteSpace(value(value.Length - 1)) Then
                Return lastTokenIndex
            End If

            Return Math.Max(0, lastTokenIndex - 1)
        End Function

        ''' <summary>
        ''' Splits syntax into alternating word and whitespace chunks, but never inside &lt;&gt;, []
        ''' or () groups. "[/v &lt;version&gt;] to device" gives "[/v &lt;version&gt;]", " ", "to",
        ''' " ", "device". Closers with no opener are ignored, so the depth never goes negative.
        ''' </summary>
        Private Shared Function SplitSyntaxForDisplay(syntax As String) As List(Of String)
            Dim tokens As New List(Of String)()
            Dim current As New StringBuilder()
            Dim groupDepth = 0
            Dim currentIsWhitespace = False

            For Each character In If(syntax, String.Empty)
                Dim isWhitespace = Char.IsWhiteSpace(character)
                ' A chunk ends only where whitespace and non-whitespace meet outside every group.
                If current.Length > 0 AndAlso groupDepth = 0 AndAlso isWhitespace <> currentIsWhitespace Then
                    tokens.Add(current.ToString())
                    current.Clear()
                End If

                current.Append(character)
                currentIsWhitespace = isWhitespace

                If Not isWhitespace Then
                    Select Case character
                        Case "("c, "<"c, "["c
                            groupDepth += 1
                        Case ")"c, ">"c, "]"c
                            If groupDepth > 0 Then
                                groupDepth -= 1
                            End If
                    End Select
                End If
            Next

            If current.Length > 0 Then
                tokens.Add(current.ToString())
            End If

            Return tokens
        End Function

        Private Shared Function IsSyntaxGuidanceToken(token As String) As Boolean
            Dim normalizedToken = If(token, String.Empty).Trim()
            Return normalizedToken.StartsWith("<", StringComparison.Ordinal) OrElse
                   normalizedToken.StartsWith("[", StringComparison.Ordinal) OrElse
                   normalizedToken.StartsWith("(", StringComparison.Ordinal) OrElse
                   normalizedToken.StartsWith("/", StringComparison.Ordinal)
        End Function

        Private Shared Function GetFirstInputToken(inputText As String) As String
            Dim tokens = TokenizeCommandInput(inputText)
            If tokens.Count = 0 Then
                Return String.Empty
            End If

            Return tokens(0)
        End Function

        ''' <summary>
        ''' Splits on whitespace outside double quotes and drops the quote characters, so deploy "My
        ''' App" to gives deploy, My App, to. An unclosed quote keeps the rest as one token, and an
        ''' empty pair of quotes adds no token.
        ''' </summary>
        Private Shared Function TokenizeCommandInput(inputText As String) As List(Of String)
            Dim tokens As New List(Of String)()
            Dim current As New StringBuilder()
            Dim inQuotes = False
            For Each character In If(inputText, String.Empty)
                If character = """"c Then
                    inQuotes = Not inQuotes
                ElseIf Char.IsWhiteSpace(character) AndAlso Not inQuotes Then
                    If current.Length > 0 Then
                        tokens.Add(current.ToString())
                        current.Clear()
                    End If
                Else
                    current.Append(character)
                End If
            Next

            If current.Length > 0 Then
                tokens.Add(current.ToString())
            End If

            Return tokens
        End Function

        ''' <summary>
        ''' Inserts the visible suffix only if the input and caret still equal the snapshot taken
        ''' when it was shown, so a stale suggestion is never applied. Input "pack" with suffix
        ''' "age.deploy" and the caret at 4 gives "package.deploy" with the caret at 14. Returning
        ''' False lets Tab or Right keep their usual behaviour.
        ''' </summary>
        Private Function TryAcceptAutocompleteSuggestion() As Boolean
            If String.IsNullOrEmpty(_visibleSuggestionSuffix) OrElse
               Not String.Equals(InputTextBox.Text, _visibleSuggestionInputText, StringComparison.Ordinal) OrElse
               InputTextBox.CaretIndex <> _visibleSuggestionCaretIndex OrElse
               Not CanShowAutocompleteForCurrentInput() Then

                Return False
            End If

            Dim updatedInput = InputTextBox.Text.Insert(InputTextBox.CaretIndex, _visibleSuggestionSuffix)
            Dim updatedCaret = InputTextBox.CaretIndex + _visibleSuggestionSuffix.Length

            ' Suppressed so the insertion does not reschedule by itself; the explicit
            ' ScheduleIntellisenseRefresh below does that once the text is final, fetching help
            ' for the completed command.
            _suppressInputChange = True
            Try
                InputTextBox.Text = updatedInput
                InputTextBox.CaretIndex = updatedCaret
                InputTextBox.SelectionLength = 0
            Finally
                _suppressInputChange = False
            End Try

            HideAutocompleteSuggestion()
            _intellisenseSuppressedUntilEdit = False
            ScheduleIntellisenseRefresh()
            Return True
        End Function

        ''' <summary>
        ''' Decides whether a request is worth sending: not while suppressed, not for blank input or
        ''' a selection, and not unless the caret is at the end. It then needs a consumer:
        ''' autocomplete for a single token, or the help bubble when both help switches are on.
        ''' </summary>
        Private Function CanRequestIntellisenseForCurrentInput() As Boolean
            If _intellisenseSuppressedUntilEdit Then
                Return False
            End If

            Dim inputText = If(InputTextBox.Text, String.Empty)
            If String.IsNullOrWhiteSpace(inputText) OrElse InputTextBox.SelectionLength > 0 Then
                Return False
            End If

            If InputTextBox.CaretIndex <= 0 OrElse InputTextBox.CaretIndex <> inputText.Length Then
                Return False
            End If

            Dim hasNoSpace = Not inputText.Any(Function(ch) Char.IsWhiteSpace(ch))
            Return (CommandAutocompleteEnabled AndAlso hasNoSpace) OrElse
                   (CommandHelpHintsEnabled AndAlso _commandHelpPanelShortcutEnabled)
        End Function

        ''' <summary>
        ''' Ghost text appears only while the command name is being typed: feature on, not
        ''' suppressed, nothing selected, the caret at the end and no whitespace in the input.
        ''' </summary>
        Private Function CanShowAutocompleteForCurrentInput() As Boolean
            If Not CommandAutocompleteEnabled OrElse _intellisenseSuppressedUntilEdit Then
                Return False
            End If

            Dim inputText = If(InputTextBox.Text, String.Empty)
            If String.IsNullOrWhiteSpace(inputText) OrElse InputTextBox.SelectionLength > 0 Then
                Return False
            End If

            Dim caretIndex = InputTextBox.CaretIndex
            If caretIndex <= 0 OrElse caretIndex <> inputText.Length Then
                Return False
            End If

            Return Not inputText.Any(Function(ch) Char.IsWhiteSpace(ch))
        End Function

        ''' <summary>
        ''' Help needs both the public setting and the F1 toggle on. Unlike autocomplete it still
        ''' applies after arguments have been typed.
        ''' </summary>
        Private Function CanShowCommandHelpForCurrentInput() As Boolean
            If Not CommandHelpHintsEnabled OrElse Not _commandHelpPanelShortcutEnabled OrElse _intellisenseSuppressedUntilEdit Then
                Return False
            End If

            Dim inputText = If(InputTextBox.Text, String.Empty)
            If String.IsNullOrWhiteSpace(inputText) OrElse InputTextBox.SelectionLength > 0 Then
                Return False
            End If

            Return InputTextBox.CaretIndex > 0 AndAlso InputTextBox.CaretIndex = inputText.Length
        End Function

        ''' <summary>
        ''' F1 flips the panel switch. Turning it off hides both overlays at once; turning it on
        ''' lifts Escape suppression and requests help for the current input without waiting for an
        ''' edit.
        ''' </summary>
        Private Sub ToggleCommandHelpPanel()
            _commandHelpPanelShortcutEnabled = Not _commandHelpPanelShortcutEnabled
            If Not _commandHelpPanelShortcutEnabled Then
                HideAutocompleteSuggestion()
                HideCommandHelpBubble()
                Return
            End If

            _intellisenseSuppressedUntilEdit = False
            ScheduleIntellisenseRefresh()
        End Sub

        ''' <summary>
        ''' True when the input is a single non-empty token and the caret sits at its end.
        ''' </summary>
        Private Function IsCaretAtEndOfFirstToken() As Boolean
            Dim inputText = If(InputTextBox.Text, String.Empty)
            If InputTextBox.CaretIndex <> inputText.Length Then
                Return False
            End If

            Return inputText.Length > 0 AndAlso Not inputText.Any(Function(ch) Char.IsWhiteSpace(ch))
        End Function

        ''' <summary>
        ''' Also stops the debounce timer, so hiding the ghost text drops any request not yet sent.
        ''' The snapshot fields are reset so Tab cannot accept an old suffix. The null check guards
        ''' against calls made before the named elements are available.
        ''' </summary>
        Private Sub HideAutocompleteSuggestion()
            _autocompleteTimer.Stop()
            _visibleSuggestionInputText = String.Empty
            _visibleSuggestionCaretIndex = 0
            _visibleSuggestionSuffix = String.Empty

            If AutocompleteGhostTextBlock Is Nothing Then
                Return
            End If

            AutocompleteGhostPrefixRun.Text = String.Empty
            AutocompleteGhostSuffixRun.Text = String.Empty
            AutocompleteGhostTextBlock.Visibility = Visibility.Collapsed
        End Sub

        ''' <summary>
        ''' Hides the bubble and resets it to the single-command layout, with summary, usage and
        ''' syntax visible and the list collapsed, so the next ApplyCommandHelpResponse starts from
        ''' a known state. Clearing the saved syntax turns off RefreshVisibleCommandHelpHighlight.
        ''' </summary>
        Private Sub HideCommandHelpBubble()
            If CommandHelpBubble Is Nothing Then
                Return
            End If

            CommandHelpBubble.Visibility = Visibility.Collapsed
            CommandHelpTitleText.Text = String.Empty
            CommandHelpSummaryText.Text = String.Empty
            _visibleCommandHelpSyntax = String.Empty
            CommandHelpSummaryText.Visibility = Visibility.Visible
            CommandHelpUsageLabel.Visibility = Visibility.Visible
            CommandHelpSyntaxText.Visibility = Visibility.Visible
            CommandSuggestionPanel.Children.Clear()
            CommandSuggestionScroll.Visibility = Visibility.Collapsed
            CommandHelpSyntaxTypedRun.Text = String.Empty
            CommandHelpSyntaxRemainingRun.Text = String.Empty
            CommandHelpMessageText.Text = String.Empty
            CommandHelpMessageText.Visibility = Visibility.Collapsed
        End Sub

        ''' <summary>
        ''' Bumps the version even when nothing is outstanding, so any reply still awaited is
        ''' treated as stale. The source is cancelled and disposed here, and the request's own
        ''' Finally skips disposal because its version no longer matches.
        ''' </summary>
        Private Sub CancelPendingAutocompleteRequest()
            _autocompleteRequestVersion += 1
            If _autocompleteCancellation IsNot Nothing Then
                _autocompleteCancellation.Cancel()
                _autocompleteCancellation.Dispose()
                _autocompleteCancellation = Nothing
            End If
        End Sub

        ''' <summary>
        ''' True when the reply names a command or offers candidates; a reply carrying only a
        ''' message or summary does not open the bubble.
        ''' </summary>
        Private Shared Function HasCommandHelpContent(response As ConsoleIntellisenseGetResponseDto) As Boolean
            If response Is Nothing Then
                Return False
            End If

            Return response.IsKnownCommand OrElse
                   Not String.IsNullOrWhiteSpace(response.MatchedCommand) OrElse
                   Not String.IsNullOrWhiteSpace(response.CommandSuggestion) OrElse
                   (response.Suggestions IsNot Nothing AndAlso response.Suggestions.Count > 0)
        End Function

        ''' <summary>
        ''' Returns the first argument with non-whitespace text, trimmed, or empty when there is
        ''' none.
        ''' </summary>
        Private Shared Function FirstNonEmpty(ParamArray values() As String) As String
            For Each value In values
                If Not String.IsNullOrWhiteSpace(value) Then
                    Return value.Trim()
                End If
            Next

            Return String.Empty
        End Function

        ''' <summary>
        ''' Echo line: a bold prompt segment followed by the command text, rendered through the same
        ''' path as server output.
        ''' </summary>
        Private Sub AppendCommand(commandText As String)
            Dim output As New ConsoleOutputLineDto()
            output.Segments.Add(New ConsoleOutputSegmentDto() With {
                .Text = PromptText,
                .ForegroundColor = "Cyan",
                .BackgroundColor = "Default",
                .IsBold = True
            })
            output.Segments.Add(New ConsoleOutputSegmentDto() With {
                .Text = commandText,
                .ForegroundColor = "White",
                .BackgroundColor = "Default"
            })
            AppendStructuredLine(output)
            ScrollTranscriptToEnd()
        End Sub

        Private Sub AppendBlank()
            TranscriptBox.Document.Blocks.Add(CreateParagraph())
        End Sub

        ''' <summary>
        ''' Wraps plain text as a one-segment line, where null text becomes an empty line. The
        ''' output, error and status helpers use it, each with its own colour name.
        ''' </summary>
        Private Sub AppendPlainLine(text As String, foregroundColor As String)
            Dim output As New ConsoleOutputLineDto()
            output.Segments.Add(New ConsoleOutputSegmentDto() With {
                .Text = If(text, String.Empty),
                .ForegroundColor = foregroundColor,
                .BackgroundColor = "Default"
            })
            AppendStructuredLine(output)
            ScrollTranscriptToEnd()
        End Sub

        ''' <summary>
        ''' Each line becomes one paragraph and each segment one run. A null line or null segment
        ''' list still adds an empty paragraph, so every input line takes a transcript line.
        ''' </summary>
        Private Sub AppendStructuredLine(line As ConsoleOutputLineDto)
            Dim lineParagraph As Paragraph = CreateParagraph()

            If line Is Nothing OrElse line.Segments Is Nothing Then
                TranscriptBox.Document.Blocks.Add(lineParagraph)
                Return
            End If

            For Each segment In line.Segments
                lineParagraph.Inlines.Add(CreateRun(segment))
            Next

            TranscriptBox.Document.Blocks.Add(lineParagraph)
        End Sub

        ''' <summary>
        ''' A null segment renders as empty text in the default colour. A background is applied only
        ''' for a named colour other than Default.
        ''' </summary>
        Private Function CreateRun(segment As ConsoleOutputSegmentDto) As Run
            Dim textRun As New Run(If(segment?.Text, String.Empty)) With {
                .Foreground = ResolveForegroundBrush(If(segment?.ForegroundColor, "Default"))
            }

            If segment IsNot Nothing AndAlso segment.IsBold Then
                textRun.FontWeight = FontWeights.SemiBold
            End If

            If segment IsNot Nothing AndAlso
               Not String.IsNullOrWhiteSpace(segment.BackgroundColor) AndAlso
               Not String.Equals(segment.BackgroundColor, "Default", StringComparison.OrdinalIgnoreCase) Then
                textRun.Background = ResolveBackgroundBrush(segment.BackgroundColor)
            End If

            Return textRun
        End Function

        ''' <summary>
        ''' Zero margin and a fixed line height keep consecutive output lines evenly spaced.
        ''' </summary>
        Private Shared Function CreateParagraph() As Paragraph
            Dim newParagraph As New Paragraph() With {
                .Margin = New Thickness(0)
            }
            newParagraph.LineHeight = 17
            Return newParagraph
        End Function

        ''' <summary>
        ''' Maps console colour names, trimmed and case-insensitive, to brushes. Default and any
        ''' unknown name use the ConsoleTextBrush resource when TryFindResource finds it, else
        ''' white, which is why this method is not Shared.
        ''' </summary>
        Private Function ResolveForegroundBrush(colorName As String) As Brush
            Dim normalizedName = If(colorName, String.Empty).Trim().ToLowerInvariant()

            Select Case normalizedName
                Case "black" : Return Brushes.Black
                Case "darkblue" : Return New SolidColorBrush(Color.FromRgb(91, 141, 255))
                Case "darkgreen" : Return New SolidColorBrush(Color.FromRgb(96, 185, 113))
                Case "darkcyan" : Return New SolidColorBrush(Color.FromRgb(78, 201, 176))
                Case "darkred" : Return New SolidColorBrush(Color.FromRgb(223, 107, 117))
                Case "darkmagenta" : Return New SolidColorBrush(Color.FromRgb(197, 134, 192))
                Case "darkyellow" : Return New SolidColorBrush(Color.FromRgb(215, 205, 145))
                Case "gray" : Return New SolidColorBrush(Color.FromRgb(217, 226, 236))
                Case "darkgray" : Return New SolidColorBrush(Color.FromRgb(140, 151, 163))
                Case "blue" : Return New SolidColorBrush(Color.FromRgb(122, 162, 255))
                Case "green" : Return New SolidColorBrush(Color.FromRgb(115, 209, 143))
                Case "cyan" : Return New SolidColorBrush(Color.FromRgb(86, 204, 242))
                Case "red" : Return New SolidColorBrush(Color.FromRgb(255, 123, 130))
                Case "magenta" : Return New SolidColorBrush(Color.FromRgb(218, 140, 255))
                Case "yellow" : Return New SolidColorBrush(Color.FromRgb(255, 216, 102))
                Case "white" : Return Brushes.White
                Case Else
                    Dim fallbackBrush = TryCast(TryFindResource("ConsoleTextBrush"), Brush)
                    Return If(fallbackBrush, Brushes.White)
            End Select
        End Function

        ''' <summary>
        ''' Only the red, yellow, blue and green families get a tint, with each dark variant sharing
        ''' its light variant's brush; every other name is transparent.
        ''' </summary>
        Private Shared Function ResolveBackgroundBrush(colorName As String) As Brush
            Dim normalizedName = If(colorName, String.Empty).Trim().ToLowerInvariant()

            Select Case normalizedName
                Case "red", "darkred" : Return New SolidColorBrush(Color.FromArgb(68, 140, 29, 36))
                Case "yellow", "darkyellow" : Return New SolidColorBrush(Color.FromArgb(51, 148, 120, 29))
                Case "blue", "darkblue" : Return New SolidColorBrush(Color.FromArgb(51, 42, 79, 143))
                Case "green", "darkgreen" : Return New SolidColorBrush(Color.FromArgb(51, 46, 117, 66))
                Case Else
                    Return Brushes.Transparent
            End Select
        End Function

        Private Sub ScrollTranscriptToEnd()
            ConsoleScrollViewer.ScrollToEnd()
        End Sub

        ''' <summary>
        ''' Setting CaretIndex to the text length also collapses any selection in the input, so
        ''' redirected keystrokes always act at the end.
        ''' </summary>
        Private Sub FocusPrompt()
            InputTextBox.Focus()
            InputTextBox.CaretIndex = InputTextBox.Text.Length
        End Sub

    End Class

End Namespace
