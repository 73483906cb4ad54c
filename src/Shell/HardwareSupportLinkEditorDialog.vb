' Shows a modal WPF editor for one hardware support link rule and hands back the edited copy
' through the Rule property. The constructor clones the incoming rule, builds the whole control
' tree in code, and then copies the clone's values into the controls. Save copies the controls
' back into the clone, validates it, and sets DialogResult to True only when every check passes.
' Each of the three URL sections owns a FormattingControls instance that reads from, and later
' rebuilds, its own formatting DTO. The dialog never writes to the rule object it was given.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services

Namespace Shell
''' <summary>
''' Callers should read Rule only after ShowDialog returns True, because a failed Save has already
''' copied partial edits into it.
''' </summary>
Public NotInheritable Class HardwareSupportLinkEditorDialog
    Inherits Window

    Private ReadOnly _adminConnection As StudioAdminConnection
    Private ReadOnly _cancellationToken As System.Threading.CancellationToken

    Private ReadOnly _nameBox As New TextBox()
    Private ReadOnly _enabledBox As New CheckBox() With {.Content = "Enabled"}
    Private ReadOnly _manufacturerMatchBox As New TextBox()
    Private ReadOnly _matchModeBox As New ComboBox()
    Private ReadOnly _manufacturerUrlBox As New TextBox()
    Private ReadOnly _modelUrlBox As New TextBox()
    Private ReadOnly _serialUrlBox As New TextBox()
    Private ReadOnly _manufacturerFormatting As FormattingControls
    Private ReadOnly _modelFormatting As FormattingControls
    Private ReadOnly _serialFormatting As FormattingControls
    Private ReadOnly _statusText As New TextBlock() With {.TextWrapping = TextWrapping.Wrap}

    ''' <summary>
    ''' Field applies this height to every labelled control, so the text boxes and combo boxes in
    ''' all sections share one height.
    ''' </summary>
    Private Const StandardInputHeight As Double = 36

    ''' <summary>
    ''' Order matters here. Rule must be assigned before the FormattingControls are built, because
    ''' they read its formatting DTOs. BuildContent must run before LoadRule, because LoadRule
    ''' selects a match mode by value, and that only works once the three items exist in the combo
    ''' box.
    ''' </summary>
    Public Sub New(rule As HardwareSupportLinkRuleDto, adminConnection As StudioAdminConnection, cancellationToken As System.Threading.CancellationToken)
        NativeWindowChromeThemeService.Attach(Me)
        _adminConnection = adminConnection
        _cancellationToken = cancellationToken
        ' Editing a copy means Cancel or closing the window leaves the caller's rule untouched. A
        ' null argument yields a blank rule whose MatchMode is "Contains".
        Me.Rule = CloneRule(rule)
        _manufacturerFormatting = New FormattingControls(Me.Rule.ManufacturerFormatting)
        _modelFormatting = New FormattingControls(Me.Rule.ModelFormatting)
        _serialFormatting = New FormattingControls(Me.Rule.SerialFormatting)

        Me.Title = "Hardware Support Link"
        Me.Width = 760
        Me.Height = 650
        Me.MinWidth = 660
        Me.MinHeight = 520
        Me.WindowStartupLocation = WindowStartupLocation.CenterOwner
        Me.SetResourceReference(Control.BackgroundProperty, "WindowBackgroundBrush")
        Me.SetResourceReference(Control.ForegroundProperty, "PrimaryTextBrush")

        Content = BuildContent()
        LoadRule()
    End Sub

    ''' <summary>
    ''' Holds the working clone. ApplyToRule overwrites it on every Save click, before validation
    ''' runs.
    ''' </summary>
    Public Property Rule As HardwareSupportLinkRuleDto

    ''' <summary>
    ''' The bottom-docked action row and status text are added before the scroll viewer. As the last
    ''' child, the scroll viewer therefore fills the remaining space, with the status line sitting
    ''' just above the buttons.
    ''' </summary>
    Private Function BuildContent() As UIElement
        Dim root As New DockPanel() With {.Margin = New Thickness(18)}

        Dim actionRow As New Grid() With {.Margin = New Thickness(0, 14, 0, 0)}
        actionRow.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        actionRow.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})
        actionRow.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})

        Dim variablesGuide = BuildVariablesGuide()
        Grid.SetColumn(variablesGuide, 1)
        actionRow.Children.Add(variablesGuide)

        Dim buttons As New StackPanel() With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        Dim saveButton As New Button() With {.Content = "Save", .MinWidth = 96, .Margin = New Thickness(0, 0, 8, 0)}
        AddHandler saveButton.Click, AddressOf SaveButton_Click
        Dim cancelButton As New Button() With {.Content = "Cancel", .MinWidth = 96}
        ' Setting DialogResult closes the modal window. Cancel returns False without calling
        ' ApplyToRule, so Rule keeps its loaded values.
        AddHandler cancelButton.Click, Sub() DialogResult = False
        buttons.Children.Add(saveButton)
        buttons.Children.Add(cancelButton)
        Grid.SetColumn(buttons, 2)
        actionRow.Children.Add(buttons)
        DockPanel.SetDock(actionRow, Dock.Bottom)
        root.Children.Add(actionRow)

        DockPanel.SetDock(_statusText, Dock.Bottom)
        _statusText.Margin = New Thickness(0, 10, 0, 0)
        root.Children.Add(_statusText)

        Dim scroll As New ScrollViewer() With {
            .VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
            .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled
        }
        Dim content As New StackPanel() With {.Margin = New Thickness(0, 0, 18, 0)}

        Dim identity As New Grid() With {.Margin = New Thickness(0, 0, 0, 8)}
        identity.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        identity.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(170)})
        identity.Children.Add(Field("Name", _nameBox))
        Dim enabledPanel As New StackPanel() With {.Margin = New Thickness(14, 24, 0, 0), .VerticalAlignment = VerticalAlignment.Top}
        enabledPanel.Children.Add(_enabledBox)
        Grid.SetColumn(enabledPanel, 1)
        identity.Children.Add(enabledPanel)
        content.Children.Add(identity)

        Dim match As New Grid() With {.Margin = New Thickness(0, 0, 0, 8)}
        match.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        match.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(210)})
        match.Children.Add(Field("Manufacturer match", _manufacturerMatchBox))
        Dim modePanel = Field("Match mode", _matchModeBox)
        modePanel.Margin = New Thickness(14, 0, 0, 0)
        Grid.SetColumn(modePanel, 1)
        match.Children.Add(modePanel)
        content.Children.Add(match)

        ' These strings are saved verbatim as Rule.MatchMode, and LoadRule selects them by exact
        ' string equality. For example, a stored value of "contains" in lower case matches no
        ' item, so nothing is selected, and saving then writes an empty string.
        _matchModeBox.Items.Add("Contains")
        _matchModeBox.Items.Add("Equals")
        _matchModeBox.Items.Add("StartsWith")

        content.Children.Add(LinkSection("Manufacturer", _manufacturerUrlBox, _manufacturerFormatting))
        content.Children.Add(LinkSection("Model", _modelUrlBox, _modelFormatting))
        content.Children.Add(LinkSection("Serial", _serialUrlBox, _serialFormatting))

        scroll.Content = content
        root.Children.Add(scroll)
        Return root
    End Function

    ''' <summary>
    ''' The tooltip only documents the placeholders. Nothing in this class substitutes them into a
    ''' URL.
    ''' </summary>
    Private Shared Function BuildVariablesGuide() As TextBlock
        Dim textBlock As New TextBlock() With {
            .Text = "Variables Guide",
            .VerticalAlignment = VerticalAlignment.Center,
            .Margin = New Thickness(0, 0, 18, 0),
            .Cursor = System.Windows.Input.Cursors.Help,
            .TextDecorations = TextDecorations.Underline
        }
        textBlock.SetResourceReference(TextBlock.ForegroundProperty, "SecondaryTextBrush")
        textBlock.ToolTip = "Available URL template variables:" & Environment.NewLine &
            "{manufacturer} - device manufacturer" & Environment.NewLine &
            "{model} - device model" & Environment.NewLine &
            "{serial} - device serial number" & Environment.NewLine & Environment.NewLine &
            "Formatting options are applied to the matching value before the URL is opened."
        Return textBlock
    End Function

    ''' <summary>
    ''' Stacks a label above the control and forces the control to the standard height. It returns
    ''' the panel so callers can still set its margin or grid column.
    ''' </summary>
    Private Shared Function Field(label As String, control As Control) As StackPanel
        Dim panel As New StackPanel() With {.Margin = New Thickness(0, 0, 0, 8)}
        panel.Children.Add(New TextBlock() With {.Text = label, .Margin = New Thickness(0, 0, 0, 3)})
        control.Height = StandardInputHeight
        panel.Children.Add(control)
        Return panel
    End Function

    ''' <summary>
    ''' Builds a bordered section that starts expanded. Clicking the header switches the details
    ''' panel between Visible and Collapsed and swaps the arrow glyph. Collapsed removes the panel
    ''' from layout, so the scroll height shrinks, but its values are still read on Save.
    ''' </summary>
    Private Function LinkSection(title As String, urlBox As TextBox, formatting As FormattingControls) As Border
        Dim border As New Border() With {.Margin = New Thickness(0, 14, 0, 0), .Padding = New Thickness(12, 10, 12, 12), .BorderThickness = New Thickness(1), .CornerRadius = New CornerRadius(4)}
        border.SetResourceReference(Border.BorderBrushProperty, "BorderBrush")
        border.SetResourceReference(Border.BackgroundProperty, "PanelAltBackgroundBrush")
        Dim stack As New StackPanel()

        Dim details As New StackPanel() With {.Margin = New Thickness(0, 8, 0, 0)}
        details.Children.Add(Field(title & " URL template", urlBox))
        details.Children.Add(formatting.Panel)

        Dim arrow As New TextBlock() With {
            .Text = ChrW(&HE70D),
            .FontFamily = New System.Windows.Media.FontFamily("Segoe MDL2 Assets"),
            .FontSize = 12,
            .VerticalAlignment = VerticalAlignment.Center,
            .Margin = New Thickness(0, 0, 8, 0)
        }
        arrow.SetResourceReference(TextBlock.ForegroundProperty, "PrimaryTextBrush")
        Dim text As New TextBlock() With {
            .Text = title,
            .FontWeight = FontWeights.SemiBold,
            .VerticalAlignment = VerticalAlignment.Center
        }
        text.SetResourceReference(TextBlock.ForegroundProperty, "PrimaryTextBrush")
        ' A transparent background, unlike a null one, makes the whole header rectangle
        ' hit-testable, so a click in the gap between glyph and title also toggles the section.
        Dim toggle As New Border() With {
            .Background = Brushes.Transparent,
            .Padding = New Thickness(0),
            .Cursor = Cursors.Hand
        }
        Dim toggleContent As New StackPanel() With {.Orientation = Orientation.Horizontal}
        toggleContent.Children.Add(arrow)
        toggleContent.Children.Add(text)
        toggle.Child = toggleContent
        ' The lambda captures this call's details panel and arrow, so each of the three sections
        ' toggles independently.
        AddHandler toggle.MouseLeftButtonUp, Sub()
            If details.Visibility = Visibility.Visible Then
                details.Visibility = Visibility.Collapsed
                arrow.Text = ChrW(&HE76C)
            Else
                details.Visibility = Visibility.Visible
                arrow.Text = ChrW(&HE70D)
            End If
        End Sub
        stack.Children.Add(toggle)
        stack.Children.Add(details)
        border.Child = stack
        Return border
    End Function

    ''' <summary>
    ''' Only the plain fields are loaded here, because the FormattingControls constructors have
    ''' already loaded their own DTOs. A blank or whitespace MatchMode falls back to "Contains",
    ''' which covers values that CloneRule's null check lets through.
    ''' </summary>
    Private Sub LoadRule()
        _nameBox.Text = Rule.Name
        _enabledBox.IsChecked = Rule.Enabled
        _manufacturerMatchBox.Text = Rule.ManufacturerMatch
        _matchModeBox.SelectedItem = If(String.IsNullOrWhiteSpace(Rule.MatchMode), "Contains", Rule.MatchMode)
        _manufacturerUrlBox.Text = Rule.ManufacturerUrlTemplate
        _modelUrlBox.Text = Rule.ModelUrlTemplate
        _serialUrlBox.Text = Rule.SerialUrlTemplate
    End Sub

    ''' <summary>
    ''' The controls are copied into Rule first, so the checks see exactly what the user typed.
    ''' Checks run in order and stop at the first failure, showing its message while the dialog
    ''' stays open. For example, name "Dell support" and match "Dell" with all three URL boxes blank
    ''' stops at the third check. Whitespace-only text counts as empty, but accepted values are not
    ''' trimmed.
    ''' </summary>
    Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs)
        ApplyToRule()
        If String.IsNullOrWhiteSpace(Rule.Name) Then
            _statusText.Text = "Name is required."
            Return
        End If

        If String.IsNullOrWhiteSpace(Rule.ManufacturerMatch) Then
            _statusText.Text = "Manufacturer match is required."
            Return
        End If

        If String.IsNullOrWhiteSpace(Rule.ManufacturerUrlTemplate) AndAlso String.IsNullOrWhiteSpace(Rule.ModelUrlTemplate) AndAlso String.IsNullOrWhiteSpace(Rule.SerialUrlTemplate) Then
            _statusText.Text = "At least one URL template is required."
            Return
        End If

        DialogResult = True
    End Sub

    Private Sub ApplyToRule()
        Rule.Name = _nameBox.Text
        ' IsChecked is nullable. These check boxes are not three-state, and a null value would be
        ' saved as False.
        Rule.Enabled = _enabledBox.IsChecked.GetValueOrDefault(False)
        Rule.ManufacturerMatch = _manufacturerMatchBox.Text
        ' If no item is selected, Convert.ToString of Nothing yields an empty string, not Nothing.
        Rule.MatchMode = Convert.ToString(_matchModeBox.SelectedItem, CultureInfo.InvariantCulture)
        Rule.ManufacturerUrlTemplate = _manufacturerUrlBox.Text
        Rule.ModelUrlTemplate = _modelUrlBox.Text
        Rule.SerialUrlTemplate = _serialUrlBox.Text
        Rule.ManufacturerFormatting = _manufacturerFormatting.ToDto()
        Rule.ModelFormatting = _modelFormatting.ToDto()
        Rule.SerialFormatting = _serialFormatting.ToDto()
    End Sub

    ''' <summary>
    ''' Copies the rule field by field and builds fresh formatting DTOs, so the dialog never shares
    ''' objects with the caller. Id, CreatedUtc and UpdatedUtc are carried over even though no
    ''' control shows them. Any DTO property not listed here is dropped from the working copy.
    ''' </summary>
    Private Shared Function CloneRule(rule As HardwareSupportLinkRuleDto) As HardwareSupportLinkRuleDto
        Dim source = If(rule, New HardwareSupportLinkRuleDto())
        Return New HardwareSupportLinkRuleDto() With {
            .Id = source.Id,
            .Name = source.Name,
            .Enabled = source.Enabled,
            .ManufacturerMatch = source.ManufacturerMatch,
            .MatchMode = If(source.MatchMode, "Contains"),
            .ManufacturerUrlTemplate = source.ManufacturerUrlTemplate,
            .ModelUrlTemplate = source.ModelUrlTemplate,
            .SerialUrlTemplate = source.SerialUrlTemplate,
            .ManufacturerFormatting = CloneFormatting(source.ManufacturerFormatting),
            .ModelFormatting = CloneFormatting(source.ModelFormatting),
            .SerialFormatting = CloneFormatting(source.SerialFormatting),
            .CreatedUtc = source.CreatedUtc,
            .UpdatedUtc = source.UpdatedUtc
        }
    End Function

    ''' <summary>
    ''' A null formatting DTO becomes default values. SpaceHandling is normalized so it always names
    ''' one of the combo box items.
    ''' </summary>
    Private Shared Function CloneFormatting(formatting As HardwareSupportLinkFormattingDto) As HardwareSupportLinkFormattingDto
        Dim source = If(formatting, New HardwareSupportLinkFormattingDto())
        Return New HardwareSupportLinkFormattingDto() With {
            .Lowercase = source.Lowercase,
            .RemovePunctuation = source.RemovePunctuation,
            .SpaceHandling = NormalizeSpaceHandling(source.SpaceHandling)
        }
    End Function

    ''' <summary>
    ''' Compares case-insensitively and maps the value to one of the four strings the space-handling
    ''' combo box holds, so SelectedItem always finds a match. For example, "hyphen" becomes
    ''' "Hyphen", and "UrlEncodeSpaces" becomes "UrlEncode". Null or any unrecognized value becomes
    ''' "Raw".
    ''' </summary>
    Private Shared Function NormalizeSpaceHandling(value As String) As String
        If String.Equals(value, "UrlEncodeSpaces", StringComparison.OrdinalIgnoreCase) Then Return "UrlEncode"
        If String.Equals(value, "UrlEncode", StringComparison.OrdinalIgnoreCase) Then Return "UrlEncode"
        If String.Equals(value, "Hyphen", StringComparison.OrdinalIgnoreCase) Then Return "Hyphen"
        If String.Equals(value, "Underscore", StringComparison.OrdinalIgnoreCase) Then Return "Underscore"
        Return "Raw"
    End Function

    ''' <summary>
    ''' Owns the check boxes and combo box for one formatting DTO. LinkSection places Panel inside a
    ''' section, and ToDto reads the current state back when the rule is saved.
    ''' </summary>
    Private NotInheritable Class FormattingControls
        Public ReadOnly Property Panel As Grid

        Private ReadOnly _lowercase As New CheckBox() With {.Content = "Lowercase"}
        Private ReadOnly _removePunctuation As New CheckBox() With {.Content = "Remove punctuation"}
        Private ReadOnly _spaceHandling As New ComboBox()

        Public Sub New(formatting As HardwareSupportLinkFormattingDto)
            Panel = New Grid() With {.Margin = New Thickness(0, 4, 0, 0)}
            ' Two fixed 220-unit columns: the toggles on the left and the space-handling field on
            ' the right.
            Panel.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(220)})
            Panel.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(220)})

            Dim toggles As New StackPanel()
            toggles.Children.Add(New TextBlock() With {.Text = "Formatting", .FontWeight = FontWeights.SemiBold, .Margin = New Thickness(0, 0, 0, 6)})
            toggles.Children.Add(_lowercase)
            toggles.Children.Add(_removePunctuation)
            Panel.Children.Add(toggles)

            _spaceHandling.Items.Add("Raw")
            _spaceHandling.Items.Add("UrlEncode")
            _spaceHandling.Items.Add("Hyphen")
            _spaceHandling.Items.Add("Underscore")
            Dim spacePanel = Field("Space handling", _spaceHandling)
            spacePanel.Margin = New Thickness(16, 0, 0, 0)
            Grid.SetColumn(spacePanel, 1)
            Panel.Children.Add(spacePanel)

            ' Normalizing again lets this class accept a null or un-normalized DTO directly. The
            ' dialog's own clones pass through unchanged.
            Dim source = HardwareSupportLinkEditorDialog.CloneFormatting(formatting)
            _lowercase.IsChecked = source.Lowercase
            _removePunctuation.IsChecked = source.RemovePunctuation
            _spaceHandling.SelectedItem = source.SpaceHandling
        End Sub

        ''' <summary>
        ''' Returns a new DTO on each call instead of mutating the one loaded in the constructor. As
        ''' with match mode, a missing selection would produce an empty SpaceHandling.
        ''' </summary>
        Public Function ToDto() As HardwareSupportLinkFormattingDto
            Return New HardwareSupportLinkFormattingDto() With {
                .Lowercase = _lowercase.IsChecked.GetValueOrDefault(False),
                .RemovePunctuation = _removePunctuation.IsChecked.GetValueOrDefault(False),
                .SpaceHandling = Convert.ToString(_spaceHandling.SelectedItem, CultureInfo.InvariantCulture)
            }
        End Function
    End Class
End Class
End Namespace
