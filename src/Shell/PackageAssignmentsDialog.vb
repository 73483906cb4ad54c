' Builds parts of a WPF dialog for package policies. Shared formatters turn protocol codes from
' admin DTOs into display labels. Three private row classes wrap those DTOs so grids can bind to
' ready-made text. A nested modal editor creates or edits one package assignment. The editor runs
' in this order: the constructor builds the form, LoadInitialValues fills the lists and sets the
' first selections, selection changes then flow through RefreshProductChoices and
' RefreshVersionChoices, and Save_Click checks the input and writes it into Assignment.
Imports System.Windows
Imports System.Windows.Controls
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services

Namespace Shell
    Partial Public NotInheritable Class PackageAssignmentsDialog
        Inherits Window

        ''' <summary>
        ''' Section list that SelectPolicyTab searches by each item's Tag.
        ''' </summary>
        Private ReadOnly _sectionSelector As ListBox

        ''' <summary>
        ''' Walks the section items in order and selects the first ListBoxItem whose Tag is the
        ''' string "Policy", ignoring case. Entries that are not ListBoxItems, or whose Tag is not a
        ''' string, are skipped. If nothing matches, the current selection stays as it is.
        ''' </summary>
        Private Sub SelectPolicyTab()
            For Each entry As Object In _sectionSelector.Items
                Dim item = TryCast(entry, ListBoxItem)
                If item IsNot Nothing AndAlso
                   System.String.Equals(TryCast(item.Tag, String), "Policy", System.StringComparison.OrdinalIgnoreCase) Then
                    _sectionSelector.SelectedItem = item
                    Return
                End If
            Next
        End Sub

        ''' <summary>
        ''' Public entry point that lets callers switch the dialog to the policy section; the search
        ''' itself is in SelectPolicyTab.
        ''' </summary>
        Public Sub SelectPolicySection()
            SelectPolicyTab()
        End Sub

        ''' <summary>
        ''' A null value is treated as empty. A non-empty value with no whitespace and no double
        ''' quote is returned unchanged. Anything else has its double quotes removed and is then
        ''' wrapped in quotes. For example, my file becomes "my file", a"b becomes "ab", and null
        ''' becomes "".
        ''' </summary>
        Private Shared Function QuoteConsoleArgument(value As String) As String
            Dim s = If(value, String.Empty)
            If s.Length > 0 AndAlso Not System.Linq.Enumerable.Any(s, Function(ch) System.Char.IsWhiteSpace(ch) OrElse ch = """"c) Then
                Return s
            End If
            Return """" & s.Replace("""", String.Empty) & """"
        End Function

        ''' <summary>
        ''' Builds a wrapping TextBlock. The foreground is bound through SetResourceReference to the
        ''' named brush, so it follows later changes to that resource instead of copying the brush
        ''' once.
        ''' </summary>
        Private Shared Function MakeText(text As String, size As Double, weight As System.Windows.FontWeight, brushKey As String) As TextBlock
            Dim tb = New TextBlock() With {.Text = text, .FontSize = size, .FontWeight = weight, .TextWrapping = TextWrapping.Wrap}
            tb.SetResourceReference(TextBlock.ForegroundProperty, brushKey)
            Return tb
        End Function

        ''' <summary>
        ''' Shared button style for both dialogs: at least 30 units tall, with 12 units of
        ''' horizontal padding.
        ''' </summary>
        Private Shared Function MakeButton(text As String) As Button
            Return New Button() With {.Content = text, .MinHeight = 30, .Padding = New System.Windows.Thickness(12, 0, 12, 0)}
        End Function

        ''' <summary>
        ''' Returns first unless it is null, empty or whitespace. Otherwise it returns second, with
        ''' null turned into an empty string, so the result is never null.
        ''' </summary>
        Private Shared Function FirstNonEmpty(first As String, second As String) As String
            If Not System.String.IsNullOrWhiteSpace(first) Then Return first
            Return If(second, String.Empty)
        End Function

        ''' <summary>
        ''' Maps intent codes to editor labels, ignoring case. The first three labels must match the
        ''' entries LoadInitialValues puts in the intent list, because the editor selects by display
        ''' text. An unknown non-blank code is shown as-is, and a blank or null code shows "-".
        ''' </summary>
        Friend Shared Function FormatPolicyIntent(intent As String) As String
            If System.String.Equals(intent, "Install", System.StringComparison.OrdinalIgnoreCase) Then
                Return "Keep installed"
            End If
            If System.String.Equals(intent, "Uninstall", System.StringComparison.OrdinalIgnoreCase) Then
                Return "Keep uninstalled"
            End If
            If System.String.Equals(intent, "Exclude", System.StringComparison.OrdinalIgnoreCase) Then
                Return "Exclude inherited policy"
            End If
            If System.String.Equals(intent, "NoOpinion", System.StringComparison.OrdinalIgnoreCase) Then
                Return "No policy"
            End If
            Return If(System.String.IsNullOrWhiteSpace(intent), "-", intent)
        End Function

        ''' <summary>
        ''' Ignores case and gives canonical spelling. For example, "notinstalled" becomes "Not
        ''' installed", and unrecognised states pass through unchanged.
        ''' </summary>
        Friend Shared Function FormatPackageState(state As String) As String
            If System.String.Equals(state, "Installed", System.StringComparison.OrdinalIgnoreCase) Then
                Return "Installed"
            End If
            If System.String.Equals(state, "NotInstalled", System.StringComparison.OrdinalIgnoreCase) Then
                Return "Not installed"
            End If
            If System.String.Equals(state, "Unknown", System.StringComparison.OrdinalIgnoreCase) Then
                Return "Unknown"
            End If
            Return If(System.String.IsNullOrWhiteSpace(state), "-", state)
        End Function

        Friend Shared Function FormatVersionMode(versionMode As String) As String
            If System.String.Equals(versionMode, "LatestApproved", System.StringComparison.OrdinalIgnoreCase) Then
                Return "Latest approved version"
            End If
            If System.String.Equals(versionMode, "FixedVersion", System.StringComparison.OrdinalIgnoreCase) Then
                Return "Specific version"
            End If
            Return If(System.String.IsNullOrWhiteSpace(versionMode), "-", versionMode)
        End Function

        ''' <summary>
        ''' Maps a reconciliation decision code to a status phrase, ignoring case; for example,
        ''' "UpgradePlanned" becomes "Update required". An unlisted decision is shown verbatim, and
        ''' blank shows "-".
        ''' </summary>
        Friend Shared Function FormatPolicyStatus(decision As String) As String
            If System.String.Equals(decision, "AlreadyCompliant", System.StringComparison.OrdinalIgnoreCase) Then
                Return "Compliant"
            End If
            If System.String.Equals(decision, "InstallPlanned", System.StringComparison.OrdinalIgnoreCase) Then
                Return "Install required"
            End If
            If System.String.Equals(decision, "UpgradePlanned", System.StringComparison.OrdinalIgnoreCase) Then
                Return "Update required"
            End If
            If System.String.Equals(decision, "UninstallPlanned", System.StringComparison.OrdinalIgnoreCase) Then
                Return "Uninstall required"
            End If
            If System.String.Equals(decision, "NoAction", System.StringComparison.OrdinalIgnoreCase) Then
                Return "No action needed"
            End If
            If System.String.Equals(decision, "AlreadyPending", System.StringComparison.OrdinalIgnoreCase) Then
                Return "Task already pending"
            End If
            If System.String.Equals(decision, "RetryDeferred", System.StringComparison.OrdinalIgnoreCase) Then
                Return "Retry deferred"
            End If
            If System.String.Equals(decision, "FailedBlocked", System.StringComparison.OrdinalIgnoreCase) Then
                Return "Failed, needs attention"
            End If
            If System.String.Equals(decision, "InvalidDesiredState", System.StringComparison.OrdinalIgnoreCase) Then
                Return "Invalid policy"
            End If
            If System.String.Equals(decision, "Excluded", System.StringComparison.OrdinalIgnoreCase) Then
                Return "Excluded"
            End If
            Return If(System.String.IsNullOrWhiteSpace(decision), "-", decision)
        End Function

        ''' <summary>
        ''' The input is trimmed first. The "Kind:Name" prefixes are tested before the bare kind
        ''' names, and any name after the prefix is trimmed. For example, " InheritedGroup: Lab "
        ''' gives "Inherited from: Lab". A "DirectDevice:" name is dropped, so it shows only "This
        ''' device".
        ''' </summary>
        Friend Shared Function FormatPolicySource(sourceDescription As String) As String
            Dim s = If(sourceDescription, String.Empty).Trim()
            If s.StartsWith("DirectDevice:", System.StringComparison.OrdinalIgnoreCase) Then Return "This device"
            If s.StartsWith("InheritedGroup:", System.StringComparison.OrdinalIgnoreCase) Then Return "Inherited from: " & s.Substring("InheritedGroup:".Length).Trim()
            If s.StartsWith("DirectGroup:", System.StringComparison.OrdinalIgnoreCase) Then Return "Group: " & s.Substring("DirectGroup:".Length).Trim()
            If System.String.Equals(s, "DirectDevice", System.StringComparison.OrdinalIgnoreCase) Then Return "This device"
            If System.String.Equals(s, "DirectGroup", System.StringComparison.OrdinalIgnoreCase) Then Return "Direct group"
            If System.String.Equals(s, "InheritedGroup", System.StringComparison.OrdinalIgnoreCase) Then Return "Inherited group"
            Return If(System.String.IsNullOrWhiteSpace(s), "-", s)
        End Function

        ''' <summary>
        ''' Display row for one package in a group. It exposes counts both as text for columns and
        ''' as nullable numbers for calculations.
        ''' </summary>
        Private NotInheritable Class GroupPackageRow
            Private ReadOnly _dto As GroupPackageRowDto

            Public Sub New(dto As GroupPackageRowDto)
                ' A null DTO is replaced by an empty one, so every getter can read _dto without a
                ' null check.
                _dto = If(dto, New GroupPackageRowDto())
                ' Both summaries are computed once, here. Later changes through the Product or
                ' LatestApprovedVersion setters do not recompute StatusSummary.
                StatusSummary = NormalizeStatus(_dto.Status, _dto.LatestApprovedVersion)
                LastActionResult = If(System.String.IsNullOrWhiteSpace(_dto.LastActionResult), "No recent action", _dto.LastActionResult)
            End Sub

            Public Property Product As String
                Get
                    Return _dto.Product
                End Get
                Set(value As String)
                    ' Null is stored as an empty string, so the DTO field stays non-null once set
                    ' through this row.
                    _dto.Product = If(value, String.Empty)
                End Set
            End Property

            Public Property LatestApprovedVersion As String
                Get
                    Return _dto.LatestApprovedVersion
                End Get
                Set(value As String)
                    _dto.LatestApprovedVersion = If(value, String.Empty)
                End Set
            End Property

            ''' <summary>
            ''' This is true only when PackageType equals "alverixClientUpgrade", ignoring case.
            ''' </summary>
            Public ReadOnly Property IsAlverixClientUpgradePackage As Boolean
                Get
                    Return String.Equals(_dto.PackageType, "alverixClientUpgrade", StringComparison.OrdinalIgnoreCase)
                End Get
            End Property

            ''' <summary>
            ''' Each count property is text for display; a missing count shows "-". The matching
            ''' ...Value properties expose the raw nullable number.
            ''' </summary>
            Public ReadOnly Property DeviceCount As String
                Get
                    Return FormatCount(_dto.DeviceCount)
                End Get
            End Property

            Public ReadOnly Property InstalledCount As String
                Get
                    Return FormatCount(_dto.InstalledCount)
                End Get
            End Property

            Public ReadOnly Property MissingCount As String
                Get
                    Return FormatCount(_dto.MissingCount)
                End Get
            End Property

            Public ReadOnly Property UpdateAvailableCount As String
                Get
                    Return FormatCount(_dto.UpdateAvailableCount)
                End Get
            End Property

            Public ReadOnly Property PendingCount As String
                Get
                    Return FormatCount(_dto.PendingCount)
                End Get
            End Property

            Public ReadOnly Property FailedCount As String
                Get
                    Return FormatCount(_dto.FailedCount)
                End Get
            End Property

            Public ReadOnly Property DeviceCountValue As Integer?
                Get
                    Return _dto.DeviceCount
                End Get
            End Property

            Public ReadOnly Property InstalledCountValue As Integer?
                Get
                    Return _dto.InstalledCount
                End Get
            End Property

            ''' <summary>
            ''' The only count that can be written. It writes straight into the DTO, so
            ''' PendingCount's text shows the new value on its next read.
            ''' </summary>
            Public Property PendingCountValue As Integer?
                Get
                    Return _dto.PendingCount
                End Get
                Set(value As Integer?)
                    _dto.PendingCount = value
                End Set
            End Property

            ''' <summary>
            ''' These defaults are overwritten by the constructor, because property initializers run
            ''' before the constructor body.
            ''' </summary>
            Public Property StatusSummary As String = "Ready"

            Public Property LastActionResult As String = "No recent action"

            Public ReadOnly Property RequiredByPolicy As Boolean
                Get
                    Return _dto.RequiredByPolicy
                End Get
            End Property

            ''' <summary>
            ''' Formats with the invariant culture, so the digits do not depend on the user's
            ''' regional settings.
            ''' </summary>
            Private Shared Function FormatCount(value As Integer?) As String
                If Not value.HasValue Then Return "-"
                Return value.Value.ToString(Globalization.CultureInfo.InvariantCulture)
            End Function

            ''' <summary>
            ''' The checks run in a fixed order and the first match wins. A blank approved version
            ''' beats any status. Next, blank status gives "Ready". Then "pending" anywhere is
            ''' tested before "failed", so "UninstallPending" gives "Uninstall pending" and
            ''' "FailedPending" gives "Install pending".
            ''' </summary>
            Private Shared Function NormalizeStatus(status As String, latestApprovedVersion As String) As String
                If System.String.IsNullOrWhiteSpace(latestApprovedVersion) Then
                    Return "No approved version"
                End If

                Dim value = If(status, String.Empty).Trim()
                If value.Length = 0 Then
                    Return "Ready"
                End If

                If value.IndexOf("pending", System.StringComparison.OrdinalIgnoreCase) >= 0 Then
                    If value.IndexOf("uninstall", System.StringComparison.OrdinalIgnoreCase) >= 0 Then
                        Return "Uninstall pending"
                    End If
                    Return "Install pending"
                End If

                If value.IndexOf("failed", System.StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Return "Failed"
                End If

                ' Statuses containing "created" are returned trimmed but otherwise unchanged,
                ' keeping their full wording.
                If value.IndexOf("created", System.StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Return value
                End If

                If System.String.Equals(value, "Unknown", System.StringComparison.OrdinalIgnoreCase) Then
                    Return "Unknown"
                End If

                ' Any other status, such as "Installed", is reported as "Ready".
                Return "Ready"
            End Function
        End Class

        ''' <summary>
        ''' Display row for one package policy assignment. Blank text fields show "-", and codes are
        ''' turned into labels through the shared formatters.
        ''' </summary>
        Private NotInheritable Class PackagePolicyAssignmentRow
            Public Sub New(assignment As PackageAssignmentDto)
                ' A null DTO becomes an empty one, so the getters never see null. Assignment keeps
                ' the original DTO so callers can get back to the raw values.
                Me.Assignment = If(assignment, New PackageAssignmentDto())
            End Sub

            Public ReadOnly Property PackageId As String
                Get
                    Return Assignment.PackageId
                End Get
            End Property

            Public ReadOnly Property Policy As String
                Get
                    Return FormatPolicyIntent(Assignment.Intent)
                End Get
            End Property

            Public ReadOnly Property VersionMode As String
                Get
                    Return FormatVersionMode(Assignment.VersionMode)
                End Get
            End Property

            Public ReadOnly Property PackageVersion As String
                Get
                    If Not System.String.IsNullOrWhiteSpace(Assignment.PackageVersion) Then
                        Return Assignment.PackageVersion
                    End If
                    Return "-"
                End Get
            End Property

            ''' <summary>
            ''' Normalises the casing of the three known assignment types. Any other non-blank value
            ''' passes through, and blank shows "-".
            ''' </summary>
            Public ReadOnly Property AssignmentType As String
                Get
                    If System.String.Equals(Assignment.AssignmentType, "Excluded", System.StringComparison.OrdinalIgnoreCase) Then
                        Return "Excluded"
                    End If
                    If System.String.Equals(Assignment.AssignmentType, "Inherited", System.StringComparison.OrdinalIgnoreCase) Then
                        Return "Inherited"
                    End If
                    If System.String.Equals(Assignment.AssignmentType, "Direct", System.StringComparison.OrdinalIgnoreCase) Then
                        Return "Direct"
                    End If
                    Return If(System.String.IsNullOrWhiteSpace(Assignment.AssignmentType), "-", Assignment.AssignmentType)
                End Get
            End Property

            Public ReadOnly Property SourceGroup As String
                Get
                    If Not System.String.IsNullOrWhiteSpace(Assignment.SourceGroup) Then
                        Return Assignment.SourceGroup
                    End If
                    Return "-"
                End Get
            End Property

            Public ReadOnly Property TargetName As String
                Get
                    If Not System.String.IsNullOrWhiteSpace(Assignment.TargetName) Then
                        Return Assignment.TargetName
                    End If
                    Return "-"
                End Get
            End Property

            ''' <summary>
            ''' Based only on the Enabled flag of the DTO.
            ''' </summary>
            Public ReadOnly Property State As String
                Get
                    If Not Assignment.Enabled Then
                        Return "Disabled"
                    End If
                    Return "Enabled"
                End Get
            End Property

            Public ReadOnly Property Explanation As String
                Get
                    If Not System.String.IsNullOrWhiteSpace(Assignment.Explanation) Then
                        Return Assignment.Explanation
                    End If
                    Return "-"
                End Get
            End Property

            Public ReadOnly Property Assignment As PackageAssignmentDto
        End Class

        ''' <summary>
        ''' Display row that compares the desired policy state of one package with the state
        ''' actually found. Each column goes through the dialog's formatters or shows "-" when
        ''' blank.
        ''' </summary>
        Private NotInheritable Class PackagePolicyReconciliationRow
            Public Sub New(row As PackageReconciliationRowDto)
                ' A null DTO becomes an empty one, so Row is never null.
                Me.Row = If(row, New PackageReconciliationRowDto())
            End Sub

            Public ReadOnly Property Product As String
                Get
                    Return Row.Product
                End Get
            End Property

            Public ReadOnly Property Policy As String
                Get
                    Return PackageAssignmentsDialog.FormatPolicyIntent(Row.DesiredIntent)
                End Get
            End Property

            Public ReadOnly Property PolicyVersion As String
                Get
                    If Not System.String.IsNullOrWhiteSpace(Row.DesiredVersion) Then
                        Return Row.DesiredVersion
                    End If
                    Return "-"
                End Get
            End Property

            Public ReadOnly Property InstalledState As String
                Get
                    Return PackageAssignmentsDialog.FormatPackageState(Row.ActualState)
                End Get
            End Property

            Public ReadOnly Property InstalledVersion As String
                Get
                    If Not System.String.IsNullOrWhiteSpace(Row.ActualVersion) Then
                        Return Row.ActualVersion
                    End If
                    Return "-"
                End Get
            End Property

            Public ReadOnly Property Status As String
                Get
                    Return PackageAssignmentsDialog.FormatPolicyStatus(Row.Decision)
                End Get
            End Property

            Public ReadOnly Property Reason As String
                Get
                    If Not System.String.IsNullOrWhiteSpace(Row.Reason) Then
                        Return Row.Reason
                    End If
                    Return "-"
                End Get
            End Property

            Public ReadOnly Property Source As String
                Get
                    Return PackageAssignmentsDialog.FormatPolicySource(Row.SourceDescription)
                End Get
            End Property

            ''' <summary>
            ''' No task gives "-". Otherwise the id is formatted with the "D" format specifier.
            ''' </summary>
            Public ReadOnly Property Task As String
                Get
                    If Not Row.TaskId.HasValue Then
                        Return "-"
                    End If
                    Return Row.TaskId.Value.ToString("D")
                End Get
            End Property

            Public ReadOnly Property Row As PackageReconciliationRowDto
        End Class

        Partial Friend NotInheritable Class PackageAssignmentEditorDialog
            Inherits Window

            ''' <summary>
            ''' Product names offered when the chosen policy is not "keep installed".
            ''' </summary>
            Private ReadOnly _allProducts As System.Collections.Generic.List(Of String)
            ''' <summary>
            ''' Product name mapped to its approved versions. The keys are the only products offered
            ''' under the Install intent, and the lists fill the version box.
            ''' </summary>
            Private ReadOnly _approvedVersionsByProduct As System.Collections.Generic.Dictionary(Of String, System.Collections.Generic.List(Of String))
            Private ReadOnly _productBox As ComboBox = New ComboBox()
            Private ReadOnly _intentBox As ComboBox = New ComboBox()
            Private ReadOnly _versionModeBox As ComboBox = New ComboBox()
            Private ReadOnly _versionBox As ComboBox = New ComboBox()
            Private ReadOnly _versionModeLabel As TextBlock = New TextBlock()
            Private ReadOnly _versionLabel As TextBlock = New TextBlock()
            Private ReadOnly _messageText As TextBlock = New TextBlock()
            ''' <summary>
            ''' Nothing means the dialog is adding a new policy; otherwise it is editing. Save_Click
            ''' uses this to decide how to set Enabled.
            ''' </summary>
            Private ReadOnly _initial As PackageAssignmentDto

            Public Sub New(allProducts As System.Collections.Generic.List(Of String),
                           approvedVersionsByProduct As System.Collections.Generic.Dictionary(Of String, System.Collections.Generic.List(Of String)),
                           initial As PackageAssignmentDto)
                ' Null inputs become empty collections, so later lookups and list bindings need no
                ' null checks.
                _allProducts = If(allProducts, New System.Collections.Generic.List(Of String)())
                _approvedVersionsByProduct = If(approvedVersionsByProduct, New System.Collections.Generic.Dictionary(Of String, System.Collections.Generic.List(Of String))(System.StringComparer.OrdinalIgnoreCase))
                _initial = initial

                ' When editing, Assignment is the caller's own DTO, so a successful Save changes
                ' that object in place. A new assignment starts enabled, with intent Install and
                ' the latest approved version.
                Assignment = If(initial, New PackageAssignmentDto() With {.Enabled = True, .Intent = "Install", .VersionMode = "LatestApproved"})
                Title = If(initial Is Nothing, "Add Package Policy", "Edit Package Policy")
                Width = 460
                Height = 300
                MinWidth = 420
                WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
                SetResourceReference(System.Windows.Controls.Control.BackgroundProperty, "WindowBackgroundBrush")
                NativeWindowChromeThemeService.Attach(Me)
                ' The form is built before LoadInitialValues, because LoadInitialValues selects
                ' items in the combo boxes and shows or hides the version rows that BuildEditor
                ' placed.
                Content = BuildEditor()
                LoadInitialValues()
            End Sub

            Public ReadOnly Property Assignment As PackageAssignmentDto

            ''' <summary>
            ''' The root grid has a star-sized form row and an auto-sized button row. The form has a
            ''' fixed 120-unit label column and a star-sized input column, with five auto-sized
            ''' rows. The version labels are passed as TextBlock fields, not text, so
            ''' RefreshVersionChoices can collapse them later.
            ''' </summary>
            Private Function BuildEditor() As System.Windows.UIElement
                Dim root = New Grid() With {.Margin = New System.Windows.Thickness(16)}
                With root
                    .RowDefinitions.Add(New RowDefinition() With {.Height = New System.Windows.GridLength(1, System.Windows.GridUnitType.Star)})
                    .RowDefinitions.Add(New RowDefinition() With {.Height = System.Windows.GridLength.Auto})

                    Dim form = New Grid()
                    form.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New System.Windows.GridLength(120)})
                    form.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New System.Windows.GridLength(1, System.Windows.GridUnitType.Star)})
                    For rowIndex = 0 To 4
                        form.RowDefinitions.Add(New RowDefinition() With {.Height = System.Windows.GridLength.Auto})
                    Next

                    AddLabel(form, "Product", 0)
                    AddInput(form, _productBox, 0)
                    AddLabel(form, "Policy", 1)
                    AddInput(form, _intentBox, 1)
                    _versionModeLabel.Text = "Version"
                    AddLabel(form, _versionModeLabel, 2)
                    AddInput(form, _versionModeBox, 2)
                    _versionLabel.Text = "Specific version"
                    AddLabel(form, _versionLabel, 3)
                    AddInput(form, _versionBox, 3)

                    _messageText.TextWrapping = TextWrapping.Wrap
                    _messageText.SetResourceReference(TextBlock.ForegroundProperty, "SecondaryTextBrush")
                    ' The message line sits in row 4 and spans both columns. Save_Click writes its
                    ' validation text here.
                    Grid.SetRow(_messageText, 4)
                    Grid.SetColumnSpan(_messageText, 2)
                    form.Children.Add(_messageText)

                    .Children.Add(form)

                    Dim buttons = New StackPanel() With {
                        .Orientation = Orientation.Horizontal,
                        .HorizontalAlignment = System.Windows.HorizontalAlignment.Right,
                        .Margin = New System.Windows.Thickness(0, 14, 0, 0)
                    }
                    Dim saveButton = PackageAssignmentsDialog.MakeButton("Save")
                    ' Save closes the dialog only when its checks pass. Otherwise it leaves a
                    ' message and the dialog stays open.
                    AddHandler saveButton.Click, AddressOf Save_Click
                    buttons.Children.Add(saveButton)
                    Dim cancelButton = PackageAssignmentsDialog.MakeButton("Cancel")
                    cancelButton.Margin = New System.Windows.Thickness(8, 0, 0, 0)
                    ' Setting DialogResult to False closes the modal dialog without touching
                    ' Assignment.
                    AddHandler cancelButton.Click, Sub() DialogResult = False
                    buttons.Children.Add(cancelButton)
                    Grid.SetRow(buttons, 1)
                    .Children.Add(buttons)
                End With

                Return root
            End Function

            Private Sub LoadInitialValues()
                ' Offers only three intents. Their text must match FormatPolicyIntent's output,
                ' because the stored intent is selected by its display label below.
                _intentBox.ItemsSource = New System.Collections.Generic.List(Of String) From {
                    "Keep installed",
                    "Keep uninstalled",
                    "Exclude inherited policy"
                }
                _versionModeBox.ItemsSource = New System.Collections.Generic.List(Of String) From {
                    "Latest approved version",
                    "Specific version"
                }
                ' A blank stored intent is treated as Install. A value whose label is not one of
                ' the three list entries, such as NoOpinion ("No policy"), finds no entry to
                ' select.
                _intentBox.SelectedItem = PackageAssignmentsDialog.FormatPolicyIntent(If(System.String.IsNullOrWhiteSpace(Assignment.Intent), "Install", Assignment.Intent))
                _versionModeBox.SelectedItem = PackageAssignmentsDialog.FormatVersionMode(If(System.String.IsNullOrWhiteSpace(Assignment.VersionMode), "LatestApproved", Assignment.VersionMode))

                RefreshProductChoices()
                ' Looks up the stored PackageId without regard to case, so the list's own spelling
                ' is selected. If there is no match, the raw PackageId is used.
                _productBox.SelectedItem = If(_productBox.Items.OfType(Of String)().FirstOrDefault(Function(item) StringComparer.OrdinalIgnoreCase.Equals(item, Assignment.PackageId)), Assignment.PackageId)
                RefreshVersionChoices()
                ' Runs after RefreshVersionChoices has filled the version list, so the stored
                ' version can replace the default first-entry choice.
                _versionBox.SelectedItem = Assignment.PackageVersion
                ' The handlers are attached only after the first selections are set, so loading
                ' does not start the refresh chain; the refreshes above are called directly
                ' instead.
                AddHandler _intentBox.SelectionChanged, Sub() RefreshProductChoices()
                AddHandler _productBox.SelectionChanged, Sub() RefreshVersionChoices()
                AddHandler _versionModeBox.SelectionChanged, Sub() RefreshVersionChoices()
            End Sub

            ''' <summary>
            ''' Under Install, the product list holds only products with approved versions, sorted
            ''' without regard to case; other intents offer every product. The current product is
            ''' kept when it is still offered; otherwise the first product is chosen, and an empty
            ''' list leaves no selection.
            ''' </summary>
            Private Sub RefreshProductChoices()
                Dim intent = ParsePolicyIntent(TryCast(_intentBox.SelectedItem, String))
                Dim current = TryCast(_productBox.SelectedItem, String)
                Dim choices = If(System.String.Equals(intent, "Install", StringComparison.OrdinalIgnoreCase),
                                 _approvedVersionsByProduct.Keys.OrderBy(Function(item) item, System.StringComparer.OrdinalIgnoreCase).ToList(),
                                 _allProducts)
                _productBox.ItemsSource = choices
                If choices.Contains(current, StringComparer.OrdinalIgnoreCase) Then
                    _productBox.SelectedItem = choices.First(Function(item) StringComparer.OrdinalIgnoreCase.Equals(item, current))
                ElseIf choices.Count > 0 Then
                    _productBox.SelectedIndex = 0
                End If
                ' Called directly so the version controls match the new intent even when the
                ' product selection itself did not change.
                RefreshVersionChoices()
            End Sub

            ''' <summary>
            ''' The display texts are turned back into codes before comparing. The version mode row
            ''' shows only for Install. The specific-version row shows only for Install with
            ''' FixedVersion. For example, "Keep uninstalled" collapses both rows.
            ''' </summary>
            Private Sub RefreshVersionChoices()
                Dim intent = ParsePolicyIntent(TryCast(_intentBox.SelectedItem, String))
                Dim fixedVersion = System.String.Equals(ParseVersionMode(TryCast(_versionModeBox.SelectedItem, String)), "FixedVersion", StringComparison.OrdinalIgnoreCase)
                Dim installIntent = System.String.Equals(intent, "Install", StringComparison.OrdinalIgnoreCase)
                _versionModeBox.IsEnabled = installIntent
                _versionBox.IsEnabled = installIntent AndAlso fixedVersion
                _versionModeLabel.Visibility = If(installIntent, System.Windows.Visibility.Visible, System.Windows.Visibility.Collapsed)
                _versionModeBox.Visibility = If(installIntent, System.Windows.Visibility.Visible, System.Windows.Visibility.Collapsed)
                _versionLabel.Visibility = If(installIntent AndAlso fixedVersion, System.Windows.Visibility.Visible, System.Windows.Visibility.Collapsed)
                _versionBox.Visibility = If(installIntent AndAlso fixedVersion, System.Windows.Visibility.Visible, System.Windows.Visibility.Collapsed)

                Dim product = TryCast(_productBox.SelectedItem, String)
                Dim versions As System.Collections.Generic.List(Of String) = Nothing
                ' The approved versions of the selected product fill the version box. A product
                ' with no entry gets an empty list, so versions of the previous product are never
                ' offered.
                If Not System.String.IsNullOrWhiteSpace(product) AndAlso _approvedVersionsByProduct.TryGetValue(product, versions) Then
                    _versionBox.ItemsSource = versions
                    ' The first version is picked only when nothing is selected, so an existing
                    ' selection is left alone.
                    If versions.Count > 0 AndAlso _versionBox.SelectedIndex < 0 Then
                        _versionBox.SelectedIndex = 0
                    End If
                Else
                    _versionBox.ItemsSource = New System.Collections.Generic.List(Of String)()
                End If
            End Sub

            ''' <summary>
            ''' Reads all four selections first, then checks them in order: product first, then a
            ''' version when Install with FixedVersion is chosen. Assignment is written only after
            ''' both checks pass, so a failed Save leaves it unchanged.
            ''' </summary>
            Private Sub Save_Click(sender As Object, e As System.Windows.RoutedEventArgs)
                Dim product = TryCast(_productBox.SelectedItem, String)
                Dim intent = ParsePolicyIntent(TryCast(_intentBox.SelectedItem, String))
                Dim versionMode = ParseVersionMode(TryCast(_versionModeBox.SelectedItem, String))
                Dim version = TryCast(_versionBox.SelectedItem, String)

                If System.String.IsNullOrWhiteSpace(product) Then
                    _messageText.Text = "Select a product."
                    Return
                End If

                If System.String.Equals(intent, "Install", StringComparison.OrdinalIgnoreCase) AndAlso
                   System.String.Equals(versionMode, "FixedVersion", StringComparison.OrdinalIgnoreCase) AndAlso
                   System.String.IsNullOrWhiteSpace(version) Then
                    _messageText.Text = "Select an approved version."
                    Return
                End If

                Assignment.PackageId = product
                Assignment.Intent = intent
                ' The mode and version are normalised for intents other than Install. For example,
                ' Uninstall saved while "Specific version" was selected stores VersionMode
                ' "LatestApproved" and an empty PackageVersion.
                Assignment.VersionMode = If(System.String.Equals(intent, "Install", StringComparison.OrdinalIgnoreCase), versionMode, "LatestApproved")
                Assignment.PackageVersion = If(System.String.Equals(intent, "Install", StringComparison.OrdinalIgnoreCase) AndAlso System.String.Equals(versionMode, "FixedVersion", StringComparison.OrdinalIgnoreCase), version, String.Empty)
                ' A new assignment is always enabled. An edited one keeps its existing Enabled
                ' value, because this editor has no control for it.
                Assignment.Enabled = _initial Is Nothing OrElse Assignment.Enabled
                ' Setting DialogResult to True closes the modal dialog and tells the caller to
                ' read Assignment.
                DialogResult = True
            End Sub
        End Class
    End Class
End Namespace
