' Collects a remote-execution request for a named target, either as a free command line or as a
' script picked from a repository tree, and hands it back to the caller through Request once Run
' passes validation. The permission flags given to the constructor decide which modes appear in
' ModeSelector. Switching modes toggles the two panels, and the first switch into script mode
' calls LoadScriptRepositoryAsync once. Command mode builds its request through
' BuildRequestFromForm and ValidateRequest, and the saved-command buttons reuse the same builder
' to create, update and delete templates on the server through the admin connection. Script mode
' combines the selected ScriptRepositoryNode with timeout, exit-code and condition fields, which
' ValidateScriptTimeoutForm and ValidateScriptRequest check. Several update helpers return early
' while their controls are still Nothing, so the constructor and change events can call them in
' any order.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Globalization
Imports System.Threading
Imports NLog
Imports System.Collections.ObjectModel
Imports Alverix.Protocol.Admin

Namespace Shell

    Partial Public Class RemoteExecuteDialog
        Inherits Window

        Private Shared ReadOnly Logger As Logger = LogManager.GetCurrentClassLogger()
        ''' <summary>
        ''' Used by the three template handlers, and every server call there passes
        ''' _cancellationToken with it.
        ''' </summary>
        Private ReadOnly _adminConnection As Studio.Services.StudioAdminConnection
        Private ReadOnly _cancellationToken As CancellationToken
        ''' <summary>
        ''' Bound as SavedCommandsBox.ItemsSource in the constructor, so adding, replacing or
        ''' removing entries here updates the list directly.
        ''' </summary>
        Private ReadOnly _templates As New ObservableCollection(Of RemoteExecuteTemplateDto)()
        ''' <summary>
        ''' Bound to ScriptTree. SortScriptRepositoryTree reorders node children in place, so the
        ''' bound tree reflects the new order.
        ''' </summary>
        Private ReadOnly _scriptRepositoryNodes As New ObservableCollection(Of ScriptRepositoryNode)()
        Private ReadOnly _canUseCommandLine As Boolean
        Private ReadOnly _canUseScript As Boolean
        Private ReadOnly _canViewScriptRepository As Boolean
        ''' <summary>
        ''' Set by EnsureScriptRepositoryLoaded before anything else happens there and never reset,
        ''' so the repository is requested at most once per dialog.
        ''' </summary>
        Private _scriptRepositoryLoadStarted As Boolean
        ''' <summary>
        ''' Holds only script nodes: a folder selection is turned into Nothing, and in script mode
        ''' Run is enabled only while this is set.
        ''' </summary>
        Private _selectedScriptNode As ScriptRepositoryNode


        ''' <summary>
        ''' Defaults to command-line mode only, with script mode off and repository viewing allowed.
        ''' </summary>
        Public Sub New(targetName As String, targetKind As String, adminConnection As Studio.Services.StudioAdminConnection,
                       cancellationToken As CancellationToken)
            Me.New(targetName, targetKind, adminConnection, cancellationToken, True, False)
        End Sub

        ''' <summary>
        ''' Adds the mode permissions but still allows viewing the repository; every overload ends
        ''' in the seven-argument constructor.
        ''' </summary>
        Public Sub New(targetName As String, targetKind As String, adminConnection As Studio.Services.StudioAdminConnection,
                       cancellationToken As CancellationToken, canUseCommandLine As Boolean, canUseScript As Boolean)
            Me.New(targetName, targetKind, adminConnection, cancellationToken, canUseCommandLine, canUseScript, True)
        End Sub

        ''' <summary>
        ''' InitializeComponent must run first so that the named controls exist. The collections are
        ''' bound before any loading, so later additions show up in the lists. LoadTemplatesAsync is
        ''' called only when command-line mode is permitted.
        ''' </summary>
        Public Sub New(targetName As String, targetKind As String, adminConnection As Studio.Services.StudioAdminConnection,
                       cancellationToken As CancellationToken, canUseCommandLine As Boolean, canUseScript As Boolean,
                       canViewScriptRepository As Boolean)
            InitializeComponent()
            Studio.Services.NativeWindowChromeThemeService.Attach(Me)
            _adminConnection = adminConnection
            _cancellationToken = cancellationToken
            _canUseCommandLine = canUseCommandLine
            _canUseScript = canUseScript
            _canViewScriptRepository = canViewScriptRepository

            TargetText.Text = targetName
            TargetKindText.Text = targetKind
            SavedCommandsBox.ItemsSource = _templates
            ScriptTree.ItemsSource = _scriptRepositoryNodes
            ClearSelectedScriptDetails()
            UpdateScriptTimeoutState()
            UpdateScriptConditionState()
            ' Selects the default mode and, through UpdateSelectedMode, may already start the
            ' repository load when script is the only permitted mode.
            ConfigureModes()
            UpdateAdvancedState()
            UpdateTemplateButtons()
            If _canUseCommandLine Then
                LoadTemplatesAsync()
            End If
        End Sub

        ''' <summary>
        ''' Stays Nothing unless Run passes validation; the caller reads it after the dialog closes
        ''' with DialogResult True.
        ''' </summary>
        Public Property Request As RemoteExecuteStartRequestDto

        ''' <summary>
        ''' Nothing while no script node is selected.
        ''' </summary>
        Public ReadOnly Property SelectedScript As ScriptSummaryDto
            Get
                Return _selectedScriptNode?.Script
            End Get
        End Property

        Public ReadOnly Property SelectedScriptPath As String
            Get
                ' Path joins names up the Parent chain with backslashes: a chain of root, folder
                ' Deploy and script Install gives Scripts\Deploy\Install. The result is empty when
                ' nothing is selected.
                Return If(_selectedScriptNode?.Path, String.Empty)
            End Get
        End Property

        Public ReadOnly Property SelectedMode As String
            Get
                ' The Tag of the selected mode item, "Command" or "Script", or an empty string
                ' when no mode exists.
                Return GetSelectedMode()
            End Get
        End Property

        Private Sub RunContext_Changed(sender As Object, e As RoutedEventArgs)
            UpdateAdvancedState()
        End Sub

        Private Sub WaitCheckBox_Changed(sender As Object, e As RoutedEventArgs)
            UpdateAdvancedState()
        End Sub

        Private Sub ScriptTimeoutCheckBox_Changed(sender As Object, e As RoutedEventArgs)
            UpdateScriptTimeoutState()
        End Sub

        Private Sub ScriptConditionCheckBox_Changed(sender As Object, e As RoutedEventArgs)
            UpdateScriptConditionState()
        End Sub

        ''' <summary>
        ''' Picking a saved command overwrites the command-line fields. Clearing the selection
        ''' leaves the form as it is and only refreshes the buttons.
        ''' </summary>
        Private Sub SavedCommandsBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            Dim savedTemplate = TryCast(SavedCommandsBox.SelectedItem, RemoteExecuteTemplateDto)
            If savedTemplate IsNot Nothing Then
                ApplySavedTemplate(savedTemplate)
            End If

            UpdateTemplateButtons()
        End Sub

        Private Sub ModeSelector_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            UpdateSelectedMode()
        End Sub

        Private Sub ScriptTree_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
            ' Folders and the root can be selected in the tree but do not count as a selection, so
            ' Run stays disabled until a script is chosen.
            _selectedScriptNode = TryCast(ScriptTree.SelectedItem, ScriptRepositoryNode)
            If _selectedScriptNode IsNot Nothing AndAlso Not _selectedScriptNode.IsScript Then
                _selectedScriptNode = Nothing
            End If

            UpdateSelectedScriptDetails()
            ' Runs again so that the Run button's enabled state and tooltip follow the new
            ' selection.
            UpdateSelectedMode()
        End Sub

        ''' <summary>
        ''' Validates the form for the active mode. On success it stores the request and sets
        ''' DialogResult, which closes the modal dialog; every failure shows a message and leaves
        ''' the dialog open.
        ''' </summary>
        Private Sub Run_Click(sender As Object, e As RoutedEventArgs)
            If String.Equals(GetSelectedMode(), "Script", StringComparison.OrdinalIgnoreCase) Then
                If _selectedScriptNode Is Nothing OrElse _selectedScriptNode.Script Is Nothing Then
                    Studio.Services.AlverixDialogService.ShowInfo(Me, "Remote Execute", "Select a script first.")
                    Return
                End If

                ' The raw timeout text is checked before the request is built, so a non-numeric
                ' value gets its own message instead of quietly becoming no timeout.
                Dim timeoutError = ValidateScriptTimeoutForm()
                If Not String.IsNullOrWhiteSpace(timeoutError) Then
                    Studio.Services.AlverixDialogService.ShowInfo(Me, "Remote Execute", timeoutError)
                    Return
                End If

                ' Script cannot be Nothing here, because the guard above returned when the script
                ' was missing.
                Dim scriptRequest = BuildScriptRequestFromForm(_selectedScriptNode.Script.ScriptId)
                Dim scriptError = ValidateScriptRequest(scriptRequest)
                If Not String.IsNullOrWhiteSpace(scriptError) Then
                    Studio.Services.AlverixDialogService.ShowInfo(Me, "Remote Execute", scriptError)
                    Return
                End If

                Request = scriptRequest
                DialogResult = True
                Return
            End If

            ' Any mode other than Command and Script, including the empty mode, is refused here.
            If Not String.Equals(GetSelectedMode(), "Command", StringComparison.OrdinalIgnoreCase) Then
                Studio.Services.AlverixDialogService.ShowInfo(Me, "Remote Execute", "Script execution is not implemented in this slice.")
                Return
            End If

            Dim commandRequest = BuildRequestFromForm()
            Dim validationMessage = ValidateRequest(commandRequest)
            If Not String.IsNullOrWhiteSpace(validationMessage) Then
                Studio.Services.AlverixDialogService.ShowInfo(Me, "Remote Execute", validationMessage)
                Return
            End If

            Request = commandRequest
            DialogResult = True
        End Sub

        ''' <summary>
        ''' Only permitted modes are added. Tag holds the key that GetSelectedMode compares, and
        ''' Content holds the caption shown.
        ''' </summary>
        Private Sub ConfigureModes()
            ModeSelector.Items.Clear()
            If _canUseCommandLine Then
                ModeSelector.Items.Add(New ListBoxItem() With {.Content = "Command line", .Tag = "Command"})
            End If

            If _canUseScript Then
                ModeSelector.Items.Add(New ListBoxItem() With {.Content = "Script", .Tag = "Script"})
            End If

            ' With neither permission there is nothing to run, so both panels are hidden and Run
            ' is disabled for the life of the dialog.
            If ModeSelector.Items.Count = 0 Then
                CommandLinePanel.Visibility = Visibility.Collapsed
                ScriptPanel.Visibility = Visibility.Collapsed
                RunButton.IsEnabled = False
                Return
            End If

            ' Command line is preferred when it is allowed; otherwise the first item, which is
            ' then Script, becomes the default.
            Dim defaultItem = If(_canUseCommandLine,
                ModeSelector.Items.OfType(Of ListBoxItem)().FirstOrDefault(Function(item) String.Equals(TryCast(item.Tag, String), "Command", StringComparison.OrdinalIgnoreCase)),
                Nothing)
            defaultItem = If(defaultItem, ModeSelector.Items.OfType(Of ListBoxItem)().FirstOrDefault())
            ModeSelector.SelectedItem = defaultItem
            UpdateSelectedMode()
        End Sub

        Private Function GetSelectedMode() As String
            Dim item = TryCast(ModeSelector.SelectedItem, ListBoxItem)
            Return If(TryCast(item?.Tag, String), String.Empty)
        End Function

        ''' <summary>
        ''' Any mode other than Command shows the script panel, so the empty mode also falls through
        ''' to the script layout.
        ''' </summary>
        Private Sub UpdateSelectedMode()
            Dim isCommand = String.Equals(GetSelectedMode(), "Command", StringComparison.OrdinalIgnoreCase)
            CommandLinePanel.Visibility = If(isCommand, Visibility.Visible, Visibility.Collapsed)
            ScriptPanel.Visibility = If(isCommand, Visibility.Collapsed, Visibility.Visible)
            If isCommand Then
                RunButton.IsEnabled = True
                RunButton.ToolTip = Nothing
                Return
            End If

            ' In script mode Run needs a selected script node, and the tooltip tells the user why
            ' the button is disabled.
            RunButton.IsEnabled = _selectedScriptNode IsNot Nothing
            RunButton.ToolTip = If(_selectedScriptNode Is Nothing, "Select a script first.", Nothing)
            ' The repository is requested lazily, only once script mode is actually shown.
            EnsureScriptRepositoryLoaded()
        End Sub

        Private Sub EnsureScriptRepositoryLoaded()
            ' Does nothing once a load has started, or when script mode is not permitted.
            If _scriptRepositoryLoadStarted OrElse Not _canUseScript Then
                Return
            End If

            ' Set before the view-permission check, so a user without view permission gets the
            ' message once and later mode switches return at the top.
            _scriptRepositoryLoadStarted = True
            If Not _canViewScriptRepository Then
                ScriptRepositoryContent.Visibility = Visibility.Collapsed
                ScriptStatusText.Text = "You have permission to use script mode, but do not have permission to view the script repository."
                Return
            End If

            LoadScriptRepositoryAsync()
        End Sub

        ''' <summary>
        ''' Orders each level with folders first, then scripts, each group by SortOrder and then by
        ''' name ignoring case, and recurses into every child. For example, a script with SortOrder
        ''' 0 still follows a folder with SortOrder 5.
        ''' </summary>
        Private Shared Sub SortScriptRepositoryTree(node As ScriptRepositoryNode)
            If node Is Nothing Then
                Return
            End If

            Dim sortedChildren = node.Children.OrderBy(Function(item) If(item.IsScript, 1, 0)).ThenBy(Function(item) item.SortOrder).ThenBy(Function(item) item.Name, StringComparer.OrdinalIgnoreCase).ToList()
            ' The same ObservableCollection is cleared and refilled rather than replaced, because
            ' Children is read-only and the tree is bound to it.
            node.Children.Clear()
            For Each child In sortedChildren
                node.Children.Add(child)
                SortScriptRepositoryTree(child)
            Next
        End Sub

        ''' <summary>
        ''' Also drops the selected node, which is how UpdateSelectedScriptDetails turns a node
        ''' without a script into no selection.
        ''' </summary>
        Private Sub ClearSelectedScriptDetails()
            _selectedScriptNode = Nothing
            ' Only the name block is checked; the other detail blocks are assumed to exist
            ' alongside it.
            If SelectedScriptNameText Is Nothing Then
                Return
            End If

            SelectedScriptNameText.Text = "No script selected"
            SelectedScriptPathText.Text = "Folders are for browsing only."
            SelectedScriptTypeText.Text = "-"
            SelectedScriptUpdatedText.Text = "-"
            SelectedScriptDescriptionText.Text = "Select a script to view details."
        End Sub

        Private Sub UpdateSelectedScriptDetails()
            If _selectedScriptNode Is Nothing OrElse _selectedScriptNode.Script Is Nothing Then
                ClearSelectedScriptDetails()
                Return
            End If

            Dim script = _selectedScriptNode.Script
            ' Null names and blank descriptions are shown as empty and "-", so no text block keeps
            ' a previous script's values.
            SelectedScriptNameText.Text = If(script.Name, String.Empty)
            SelectedScriptPathText.Text = _selectedScriptNode.Path
            SelectedScriptTypeText.Text = FormatScriptType(script.ScriptType)
            SelectedScriptUpdatedText.Text = FormatScriptUpdated(script)
            SelectedScriptDescriptionText.Text = If(String.IsNullOrWhiteSpace(script.Description), "-", script.Description.Trim())
        End Sub

        ''' <summary>
        ''' Maps the known script-type keys, in any letter case, to display captions. Unknown keys
        ''' pass through unchanged and blank ones show as "-". ScriptRepositoryNode.NodeKindLabel
        ''' uses this too.
        ''' </summary>
        Private Shared Function FormatScriptType(scriptType As String) As String
            If String.Equals(scriptType, "Batch", StringComparison.OrdinalIgnoreCase) Then
                Return "Batch"
            End If

            If String.Equals(scriptType, "PowerShell7", StringComparison.OrdinalIgnoreCase) Then
                Return "PowerShell 7"
            End If

            If String.Equals(scriptType, "PowerShell5", StringComparison.OrdinalIgnoreCase) Then
                Return "PowerShell 5"
            End If

            Return If(String.IsNullOrWhiteSpace(scriptType), "-", scriptType)
        End Function

        Private Shared Function FormatScriptUpdated(script As ScriptSummaryDto) As String
            If script Is Nothing Then
                Return "-"
            End If

            ' Text supplied with the script takes precedence over the timestamp.
            If Not String.IsNullOrWhiteSpace(script.ModifiedDateText) Then
                Return script.ModifiedDateText
            End If

            ' DateTimeOffset.MinValue is treated as an unset time.
            If script.ModifiedUtc = DateTimeOffset.MinValue Then
                Return "-"
            End If

            ' The "g" pattern gives the current culture's short date and short time, after
            ' conversion to local time.
            Return script.ModifiedUtc.LocalDateTime.ToString("g", CultureInfo.CurrentCulture)
        End Function

        ''' <summary>
        ''' Copies a saved command into the form. Any RunContext other than User, in any case and
        ''' including Nothing, selects System, and a missing timeout is shown as 60.
        ''' </summary>
        Private Sub ApplySavedTemplate(savedTemplate As RemoteExecuteTemplateDto)
            CommandLineBox.Text = If(savedTemplate.CommandLine, String.Empty)
            SystemRadio.IsChecked = Not String.Equals(savedTemplate.RunContext, "User", StringComparison.OrdinalIgnoreCase)
            UserRadio.IsChecked = String.Equals(savedTemplate.RunContext, "User", StringComparison.OrdinalIgnoreCase)
            WaitCheckBox.IsChecked = savedTemplate.WaitForCompletion
            TimeoutBox.Text = If(savedTemplate.TimeoutSeconds, 60).ToString(CultureInfo.InvariantCulture)
            WorkingDirectoryBox.Text = If(savedTemplate.WorkingDirectory, String.Empty)
            HiddenCheckBox.IsChecked = savedTemplate.Hidden
            ' Refreshes which timeout, working-directory and hidden controls are visible for the
            ' new values.
            UpdateAdvancedState()
        End Sub

        ''' <summary>
        ''' Reuses BuildRequestFromForm so that saved commands are trimmed and filtered the same way
        ''' as a run. ExecutionMode and TemplateId are not copied; the callers set Name, and
        ''' TemplateId where it is needed.
        ''' </summary>
        Private Function BuildTemplateFromForm() As RemoteExecuteTemplateDto
            Dim formRequest = BuildRequestFromForm()
            Return New RemoteExecuteTemplateDto() With {
                                                           .CommandLine = formRequest.CommandLine,
                                                           .RunContext = formRequest.RunContext,
                                                           .WaitForCompletion = formRequest.WaitForCompletion,
                                                           .TimeoutSeconds = formRequest.TimeoutSeconds,
                                                           .WorkingDirectory = formRequest.WorkingDirectory,
                                                           .Hidden = formRequest.Hidden
                                                       }
        End Function

        ''' <summary>
        ''' Builds a Command-mode request from the form. The timeout is read only when waiting for
        ''' completion, and text that does not parse gives no timeout rather than an error: "abc"
        ''' becomes Nothing and passes ValidateRequest.
        ''' </summary>
        Private Function BuildRequestFromForm() As RemoteExecuteStartRequestDto
            Dim waitForCompletion = WaitCheckBox.IsChecked.GetValueOrDefault(False)
            Dim timeoutSeconds As Integer? = Nothing
            If waitForCompletion Then
                Dim parsedTimeout As Integer
                If Integer.TryParse(If(TimeoutBox.Text, String.Empty).Trim(), parsedTimeout) Then
                    timeoutSeconds = parsedTimeout
                End If
            End If

            ' The working directory is kept only for the System context and Hidden only for the
            ' User context, matching what UpdateAdvancedState shows. TemplateId links the run to
            ' the selected saved command, or is Nothing when none is selected.
            Return New RemoteExecuteStartRequestDto() With {
                                                               .ExecutionMode = "Command",
                                                               .CommandLine = If(CommandLineBox.Text, String.Empty).Trim(),
                                                               .RunContext = If(UserRadio.IsChecked.GetValueOrDefault(False), "User", "System"),
                                                               .WaitForCompletion = waitForCompletion,
                                                               .TimeoutSeconds = timeoutSeconds,
                                                               .WorkingDirectory = If(SystemRadio.IsChecked.GetValueOrDefault(True), If(WorkingDirectoryBox.Text, String.Empty).Trim(), String.Empty),
                                                               .Hidden = UserRadio.IsChecked.GetValueOrDefault(False) AndAlso HiddenCheckBox.IsChecked.GetValueOrDefault(False),
                                                               .TemplateId = TryCast(SavedCommandsBox.SelectedItem, RemoteExecuteTemplateDto)?.TemplateId
                                                           }
        End Function

        ''' <summary>
        ''' Returns an empty string when valid, otherwise the message to show. Only a present
        ''' timeout of zero or less is rejected, so 0 fails but a missing timeout passes.
        ''' </summary>
        Private Shared Function ValidateRequest(startRequest As RemoteExecuteStartRequestDto) As String
            If startRequest Is Nothing OrElse String.IsNullOrWhiteSpace(startRequest.CommandLine) Then
                Return "Enter a command line."
            End If

            If startRequest.WaitForCompletion AndAlso startRequest.TimeoutSeconds.HasValue AndAlso startRequest.TimeoutSeconds.Value <= 0 Then
                Return "Timeout seconds must be positive."
            End If

            Return String.Empty
        End Function

        ''' <summary>
        ''' Script requests always run in the System context and always wait for completion, and a
        ''' timeout is included only when its check box is ticked. Success exit codes fall back to
        ''' "0" only when the box itself is Nothing; an emptied box gives an empty string.
        ''' </summary>
        Private Function BuildScriptRequestFromForm(scriptId As Guid) As RemoteExecuteStartRequestDto
            Dim scriptTimeoutSeconds As Integer? = Nothing
            If ScriptTimeoutCheckBox IsNot Nothing AndAlso ScriptTimeoutCheckBox.IsChecked.GetValueOrDefault(False) Then
                scriptTimeoutSeconds = ComputeScriptTimeoutSeconds()
            End If

            Return New RemoteExecuteStartRequestDto() With {
                                                               .ExecutionMode = "Script",
                                                               .ScriptId = scriptId,
                                                               .SuccessExitCodes = If(ScriptSuccessExitCodesBox?.Text, "0").Trim(),
                                                               .FailureExitCodes = If(ScriptFailureExitCodesBox?.Text, String.Empty).Trim(),
                                                               .ConditionEnabled = If(ScriptConditionCheckBox IsNot Nothing, ScriptConditionCheckBox.IsChecked.GetValueOrDefault(False), False),
                                                               .ConditionField = GetSelectedComboBoxTag(ScriptConditionFieldBox),
                                                               .ConditionOperator = GetSelectedComboBoxTag(ScriptConditionOperatorBox),
                                                               .ConditionValue = If(ScriptConditionValueBox?.Text, String.Empty),
                                                               .RunContext = "System",
                                                               .WaitForCompletion = True,
                                                               .TimeoutSeconds = scriptTimeoutSeconds
                                                           }
        End Function

        ''' <summary>
        ''' Turns the value and unit into seconds, multiplying in Long so large inputs cannot
        ''' overflow, then clamps to the Integer range. For example, 90 minutes gives 5400, while
        ''' 1000000 hours gives 3600000000, which is clamped to Integer.MaxValue and later rejected
        ''' by the 24-hour limit. Unparsable text gives Nothing.
        ''' </summary>
        Private Function ComputeScriptTimeoutSeconds() As Integer?
            Dim value As Integer
            If Not Integer.TryParse(If(ScriptTimeoutValueBox?.Text, String.Empty).Trim(), value) Then
                Return Nothing
            End If

            Dim unit = GetSelectedScriptTimeoutUnit()
            ' Any unit other than minutes or hours, including the seconds default, keeps a
            ' multiplier of 1.
            Dim multiplier As Integer = 1
            If String.Equals(unit, "minutes", StringComparison.OrdinalIgnoreCase) Then
                multiplier = 60
            ElseIf String.Equals(unit, "hours", StringComparison.OrdinalIgnoreCase) Then
                multiplier = 3600
            End If

            Dim seconds = CLng(value) * CLng(multiplier)
            If seconds > Integer.MaxValue Then
                Return Integer.MaxValue
            End If

            If seconds < Integer.MinValue Then
                Return Integer.MinValue
            End If

            Return CInt(seconds)
        End Function

        ''' <summary>
        ''' Falls back to "seconds" when no unit item is selected or its Tag is not a string.
        ''' </summary>
        Private Function GetSelectedScriptTimeoutUnit() As String
            Dim item = TryCast(ScriptTimeoutUnitBox?.SelectedItem, ComboBoxItem)
            Return If(TryCast(item?.Tag, String), "seconds")
        End Function

        ''' <summary>
        ''' Checks the script timeout fields before a request is built; an unticked box means no
        ''' limit and is always valid. The allowed range is 5 to 86400 seconds inclusive, so 2
        ''' minutes (120) passes and 25 hours (90000) fails.
        ''' </summary>
        Private Function ValidateScriptTimeoutForm() As String
            If ScriptTimeoutCheckBox Is Nothing OrElse Not ScriptTimeoutCheckBox.IsChecked.GetValueOrDefault(False) Then
                Return String.Empty
            End If

            Dim value As Integer
            If Not Integer.TryParse(If(ScriptTimeoutValueBox?.Text, String.Empty).Trim(), value) Then
                Return "Enter a whole-number script timeout value."
            End If

            Dim seconds = ComputeScriptTimeoutSeconds()
            If Not seconds.HasValue Then
                Return "Enter a script timeout value."
            End If

            If seconds.Value < 5 Then
                Return "Script timeout must be at least 5 seconds."
            End If

            If seconds.Value > 86400 Then
                Return "Script timeout cannot exceed 24 hours."
            End If

            Return String.Empty
        End Function

        ''' <summary>
        ''' Checks a built script request in order: a non-empty ScriptId, both exit-code lists, no
        ''' code in both lists, the timeout range, and then the condition fields only when the
        ''' condition is enabled. It returns the first failure's message, and an empty string means
        ''' valid.
        ''' </summary>
        Private Shared Function ValidateScriptRequest(startRequest As RemoteExecuteStartRequestDto) As String
            If startRequest Is Nothing OrElse Not startRequest.ScriptId.HasValue OrElse startRequest.ScriptId.Value = Guid.Empty Then
                Return "Select a script first."
            End If

            Dim successCodes As List(Of Integer) = Nothing
            Dim failureCodes As List(Of Integer) = Nothing
            Dim exitCodeError = ParseExitCodeList(startRequest.SuccessExitCodes, "success exit codes", successCodes)
            If Not String.IsNullOrWhiteSpace(exitCodeError) Then
                Return exitCodeError
            End If

            exitCodeError = ParseExitCodeList(startRequest.FailureExitCodes, "failure exit codes", failureCodes)
            If Not String.IsNullOrWhiteSpace(exitCodeError) Then
                Return exitCodeError
            End If

            ' Both lists are non-Nothing here, because ParseExitCodeList assigns them even when it
            ' fails. For example, success "0,1" with failure "1" is rejected for code 1.
            For Each code In successCodes
                If failureCodes.Contains(code) Then
                    Return String.Format("Exit code {0} cannot be listed as both success and failure.", code)
                End If
            Next

            ' Repeats the form's 5 to 86400 range on the request itself.
            If startRequest.TimeoutSeconds.HasValue Then
                If startRequest.TimeoutSeconds.Value < 5 Then
                    Return "Script timeout must be at least 5 seconds."
                End If

                If startRequest.TimeoutSeconds.Value > 86400 Then
                    Return "Script timeout cannot exceed 24 hours."
                End If
            End If

            If startRequest.ConditionEnabled Then
                If Not IsValidUserDefField(startRequest.ConditionField) Then
                    Return "Select a UserDef field for the condition."
                End If

                ' Only the two operator keys are accepted, in any letter case; the empty tag from
                ' an unselected box fails here.
                If Not String.Equals(startRequest.ConditionOperator, "Equals", StringComparison.OrdinalIgnoreCase) AndAlso
                   Not String.Equals(startRequest.ConditionOperator, "DoesNotEqual", StringComparison.OrdinalIgnoreCase) Then
                    Return "Select a valid condition operator."
                End If

                ' A Nothing value counts as zero length.
                If If(startRequest.ConditionValue, String.Empty).Length > 1024 Then
                    Return "Condition value cannot exceed 1024 characters."
                End If
            End If

            Return String.Empty
        End Function

        ''' <summary>
        ''' Accepts exactly "UserDef" in any case followed by two digits forming 1 to 15.
        ''' "UserDef07" and "userdef15" pass, while "UserDef7" fails the length test and "UserDef16"
        ''' or "UserDef00" fail the range.
        ''' </summary>
        Private Shared Function IsValidUserDefField(value As String) As Boolean
            Dim field = If(value, String.Empty)
            If field.Length <> 9 OrElse Not field.StartsWith("UserDef", StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If

            Dim index As Integer
            ' NumberStyles.None rejects signs and whitespace, so "UserDef+1" fails.
            Return Integer.TryParse(field.Substring(7), NumberStyles.None, CultureInfo.InvariantCulture, index) AndAlso
                   index >= 1 AndAlso index <= 15
        End Function

        ''' <summary>
        ''' Splits a comma-separated list of integer exit codes into codes and returns an error
        ''' message, or an empty string when the list is valid. Blank input is valid and yields an
        ''' empty list. For example, " 0, 3010 " gives 0 and 3010, while "0,,1" or a trailing comma
        ''' reports an empty entry.
        ''' </summary>
        Private Shared Function ParseExitCodeList(value As String, label As String, ByRef codes As List(Of Integer)) As String
            ' Assigned first so that the caller always receives a list, even when parsing stops
            ' early.
            codes = New List(Of Integer)()
            Dim text = If(value, String.Empty).Trim()
            If String.IsNullOrWhiteSpace(text) Then
                Return String.Empty
            End If

            Dim parsed As New HashSet(Of Integer)()
            Dim parts = text.Split(","c)
            For Each part In parts
                Dim item = If(part, String.Empty).Trim()
                If String.IsNullOrWhiteSpace(item) Then
                    Return String.Format("The {0} list contains an empty entry.", label)
                End If

                Dim code As Integer
                ' NumberStyles.Integer allows a leading sign and surrounding spaces, so negative
                ' codes such as -1 are accepted.
                If Not Integer.TryParse(item, NumberStyles.Integer, CultureInfo.InvariantCulture, code) Then
                    Return String.Format("The {0} list can contain only integer exit codes.", label)
                End If

                ' The HashSet catches repeats: "0,0" reports duplicate exit code 0.
                If Not parsed.Add(code) Then
                    Return String.Format("The {0} list contains duplicate exit code {1}.", label, code)
                End If

                codes.Add(code)
            Next

            Return String.Empty
        End Function

        ''' <summary>
        ''' Enables the timeout value and unit only while the timeout box is ticked, and returns
        ''' early while any of the three controls is still Nothing.
        ''' </summary>
        Private Sub UpdateScriptTimeoutState()
            If ScriptTimeoutValueBox Is Nothing OrElse ScriptTimeoutUnitBox Is Nothing OrElse ScriptTimeoutCheckBox Is Nothing Then
                Return
            End If

            Dim enabled = ScriptTimeoutCheckBox.IsChecked.GetValueOrDefault(False)
            ScriptTimeoutValueBox.IsEnabled = enabled
            ScriptTimeoutUnitBox.IsEnabled = enabled
        End Sub

        Private Sub UpdateScriptConditionState()
            If ScriptConditionCheckBox Is Nothing OrElse ScriptConditionPanel Is Nothing Then
                Return
            End If

            ' While the condition is off, its panel is hidden and its inputs disabled. The values
            ' they hold are still copied into the request, but validation ignores them.
            Dim enabled = ScriptConditionCheckBox.IsChecked.GetValueOrDefault(False)
            ScriptConditionPanel.Visibility = If(enabled, Visibility.Visible, Visibility.Collapsed)
            If ScriptConditionFieldBox IsNot Nothing Then
                ScriptConditionFieldBox.IsEnabled = enabled
            End If

            If ScriptConditionOperatorBox IsNot Nothing Then
                ScriptConditionOperatorBox.IsEnabled = enabled
            End If

            If ScriptConditionValueBox IsNot Nothing Then
                ScriptConditionValueBox.IsEnabled = enabled
            End If
        End Sub

        ''' <summary>
        ''' Returns the Tag of the selected ComboBoxItem, or an empty string when the box is
        ''' Nothing, nothing is selected or the Tag is not a string.
        ''' </summary>
        Private Shared Function GetSelectedComboBoxTag(comboBox As ComboBox) As String
            Dim item = TryCast(comboBox?.SelectedItem, ComboBoxItem)
            Return If(TryCast(item?.Tag, String), String.Empty)
        End Function

        ''' <summary>
        ''' Shows the timeout only while waiting for completion, the working directory only for the
        ''' System context, and the Hidden option only for the User context. When SystemRadio is
        ''' Nothing or indeterminate, the System layout is used.
        ''' </summary>
        Private Sub UpdateAdvancedState()
            If TimeoutBox Is Nothing OrElse TimeoutLabel Is Nothing OrElse WaitCheckBox Is Nothing OrElse
               WorkingDirectoryLabel Is Nothing OrElse WorkingDirectoryBox Is Nothing OrElse HiddenCheckBox Is Nothing Then
                Return
            End If

            Dim system = SystemRadio Is Nothing OrElse SystemRadio.IsChecked.GetValueOrDefault(True)
            Dim waitForCompletion = WaitCheckBox.IsChecked.GetValueOrDefault(False)
            TimeoutLabel.Visibility = If(waitForCompletion, Visibility.Visible, Visibility.Collapsed)
            TimeoutBox.Visibility = If(waitForCompletion, Visibility.Visible, Visibility.Collapsed)
            TimeoutBox.IsEnabled = waitForCompletion
            WorkingDirectoryLabel.Visibility = If(system, Visibility.Visible, Visibility.Collapsed)
            WorkingDirectoryBox.Visibility = If(system, Visibility.Visible, Visibility.Collapsed)
            HiddenCheckBox.Visibility = If(system, Visibility.Collapsed, Visibility.Visible)
        End Sub

        ''' <summary>
        ''' Update and Delete act on the selected saved command, so both are enabled only while one
        ''' is selected.
        ''' </summary>
        Private Sub UpdateTemplateButtons()
            Dim hasSelection = Me.SavedCommandsBox IsNot Nothing AndAlso Me.SavedCommandsBox.SelectedItem IsNot Nothing
            UpdateSelectedButton.IsEnabled = hasSelection
            DeleteSelectedButton.IsEnabled = hasSelection
        End Sub

        ''' <summary>
        ''' Saves the current command-line form as a new template under a prompted name; a cancelled
        ''' or blank name does nothing. Any exception from the server call, including cancellation
        ''' through _cancellationToken, is caught and shown, since nothing awaits this Async Sub.
        ''' </summary>
        Private Async Sub SaveCurrentAs_Click(sender As Object, e As RoutedEventArgs)
            Dim templateName = If(Studio.Services.AlverixDialogService.PromptText(Me, "Save Current As", "Name for this saved command:", String.Empty), String.Empty).Trim()
            If String.IsNullOrWhiteSpace(templateName) Then
                Return
            End If

            Dim template = BuildTemplateFromForm()
            template.Name = templateName
            Try
                Dim response = Await _adminConnection.CreateRemoteExecuteTemplateAsync(template, _cancellationToken)
                If response?.Template IsNot Nothing Then
                    _templates.Add(response.Template)
                    ' Selecting the new entry raises SavedCommandsBox_SelectionChanged, which
                    ' writes the template back into the form and enables the Update and Delete
                    ' buttons.
                    SavedCommandsBox.SelectedItem = response.Template
                End If
            Catch ex As Exception
                Studio.Services.AlverixDialogService.ShowError(Me, "Save Current As", ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Overwrites the selected template with the current form while keeping its TemplateId and
        ''' Name.
        ''' </summary>
        Private Async Sub UpdateSelected_Click(sender As Object, e As RoutedEventArgs)
            Dim selectedTemplate = TryCast(SavedCommandsBox.SelectedItem, RemoteExecuteTemplateDto)
            If selectedTemplate Is Nothing Then
                Return
            End If

            Dim template = BuildTemplateFromForm()
            template.TemplateId = selectedTemplate.TemplateId
            template.Name = selectedTemplate.Name
            Try
                Dim response = Await _adminConnection.UpdateRemoteExecuteTemplateAsync(template, _cancellationToken)
                If response?.Template IsNot Nothing Then
                    ' The server's copy replaces the old entry at the same position, so the list
                    ' keeps its order; if the old entry is no longer in the list, nothing is
                    ' replaced.
                    Dim index = _templates.IndexOf(selectedTemplate)
                    If index >= 0 Then
                        _templates(index) = response.Template
                    End If

                    SavedCommandsBox.SelectedItem = response.Template
                End If
            Catch ex As Exception
                Studio.Services.AlverixDialogService.ShowError(Me, "Update Selected", ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Asks for confirmation first, and removes the entry from the list only after the server
        ''' delete completes without an exception.
        ''' </summary>
        Private Async Sub DeleteSelected_Click(sender As Object, e As RoutedEventArgs)
            Dim selectedTemplate = TryCast(SavedCommandsBox.SelectedItem, RemoteExecuteTemplateDto)
            If selectedTemplate Is Nothing OrElse
               Not Studio.Services.AlverixDialogService.ConfirmDanger(Me, "Delete Selected", String.Format("Delete saved command '{0}'?", selectedTemplate.Name)) Then
                Return
            End If

            Try
                Await _adminConnection.DeleteRemoteExecuteTemplateAsync(selectedTemplate.TemplateId, _cancellationToken)
                _templates.Remove(selectedTemplate)
                ' Clearing the selection leaves the form fields as they are.
                SavedCommandsBox.SelectedItem = Nothing
                UpdateTemplateButtons()
            Catch ex As Exception
                Studio.Services.AlverixDialogService.ShowError(Me, "Delete Selected", ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' One node of the script tree: the root, a folder or a script. Folder nodes carry their
        ''' own FolderId and their parent's, while script nodes carry the ScriptSummaryDto and the
        ''' id of the folder holding it. Parent links are set by AddChild or, for scripts, by the
        ''' constructor, and Path walks them upward.
        ''' </summary>
        Private NotInheritable Class ScriptRepositoryNode
            ''' <summary>
            ''' Private, so the root can only be made through CreateRoot; it starts expanded and has
            ''' no Parent.
            ''' </summary>
            Private Sub New(rootName As String)
                _Name = rootName
                _IsRoot = True
                IsExpanded = True
            End Sub

            ''' <summary>
            ''' Leaves Parent unset; it is assigned when the node is passed to AddChild.
            ''' </summary>
            Public Sub New(folder As ScriptFolderDto)
                _FolderId = folder.FolderId
                _ParentFolderId = folder.ParentFolderId
                _Name = folder.Name
                _SortOrder = folder.SortOrder
            End Sub

            ''' <summary>
            ''' FolderId stays Nothing for scripts, and ParentFolderId is the folder the script
            ''' lives in.
            ''' </summary>
            Public Sub New(scriptSummary As ScriptSummaryDto, parentNode As ScriptRepositoryNode)
                _Script = scriptSummary
                Parent = parentNode
                _FolderId = Nothing
                _ParentFolderId = scriptSummary.FolderId
                _Name = scriptSummary.Name
                _SortOrder = scriptSummary.SortOrder
            End Sub

            Public Shared Function CreateRoot() As ScriptRepositoryNode
                Return New ScriptRepositoryNode("Scripts")
            End Function

            Public ReadOnly Property Children As New ObservableCollection(Of ScriptRepositoryNode)()
            Public Property Parent As ScriptRepositoryNode
            Public Property IsExpanded As Boolean
            Public ReadOnly Property IsRoot As Boolean
            Public ReadOnly Property FolderId As Guid?
            Public ReadOnly Property ParentFolderId As Guid?
            Public ReadOnly Property Name As String
            Public ReadOnly Property SortOrder As Integer
            Public ReadOnly Property Script As ScriptSummaryDto

            ''' <summary>
            ''' Script is the only thing that distinguishes scripts from folders and the root.
            ''' </summary>
            Public ReadOnly Property IsScript As Boolean
                Get
                    Return Script IsNot Nothing
                End Get
            End Property

            Public ReadOnly Property NodeKindLabel As String
                Get
                    If IsScript Then
                        Return FormatScriptType(Script.ScriptType)
                    End If

                    Return "Folder"
                End Get
            End Property

            ''' <summary>
            ''' Rebuilt on every read by walking Parent links up to a node with no Parent, joining
            ''' names with a backslash.
            ''' </summary>
            Public ReadOnly Property Path As String
                Get
                    If Parent Is Nothing Then
                        Return Name
                    End If

                    Return Parent.Path & "\" & Name
                End Get
            End Property

            ''' <summary>
            ''' Sets the child's Parent before adding it, so Path is correct from the moment the
            ''' node appears; a Nothing child is ignored.
            ''' </summary>
            Public Sub AddChild(child As ScriptRepositoryNode)
                If child Is Nothing Then
                    Return
                End If

                child.Parent = Me
                Children.Add(child)
            End Sub
        End Class

    End Class

End Namespace
