' Builds a modal rename dialog entirely in code. It takes a new device name and two reboot
' options. The constructor lays out a six-row grid, wires handlers, and on Loaded focuses and
' selects the name box and validates it silently. Every text change and every Rename click run
' ComputerNameValidator.Validate, and only a valid result lets OkButton_Click set DialogResult to
' True. The public properties read the controls' current state, and Force Reboot is usable only
' while Reboot is checked.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Markup
Imports System.Xml.Linq
Imports Alverix.Protocol
Imports Alverix.Studio.Services

Namespace Shell
    Friend NotInheritable Class DeviceRenameDialog
        Inherits Window

        ''' <summary>
        ''' Starts with the current name and is the only input the validator sees; NewName reads it
        ''' again on each access rather than caching a result.
        ''' </summary>
        Private ReadOnly _newNameBox As TextBox
        Private ReadOnly _rebootCheckBox As CheckBox
        ''' <summary>
        ''' Kept disabled and cleared whenever Reboot is unchecked, so its checked state only
        ''' matters together with Reboot.
        ''' </summary>
        Private ReadOnly _forceRebootCheckBox As CheckBox
        Private ReadOnly _errorText As TextBlock

        Public Sub New(currentName As String)
            NativeWindowChromeThemeService.Attach(Me)
            Title = "Rename Device"
            Width = 430
            Height = 275
            MinWidth = 390
            MinHeight = 260
            WindowStartupLocation = WindowStartupLocation.CenterOwner
            ResizeMode = ResizeMode.NoResize
            ' A resource reference looks the brush up by key at runtime, so the background follows
            ' any later change to the PanelBackgroundBrush resource.
            SetResourceReference(Control.BackgroundProperty, "PanelBackgroundBrush")

            Dim root As New Grid() With {
                .Margin = New Thickness(16, 16, 16, 22)
            }
            ' The six Auto rows match the row indexes 0 through 5 used by Grid.SetRow below; WPF
            ' clamps a larger index to the last row, so a new control needs its own RowDefinition
            ' or it will overlap the buttons.
            root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
            root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
            root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
            root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
            root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
            root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
            Content = root

            Dim currentLabel As New TextBlock() With {
                .Text = "Current name",
                .Margin = New Thickness(0, 0, 0, 4)
            }
            Grid.SetRow(currentLabel, 0)
            root.Children.Add(currentLabel)

            ' A Nothing current name shows as empty text here and in the new-name box.
            Dim currentNameBox As New TextBox() With {
                .Text = If(currentName, String.Empty),
                .IsReadOnly = True,
                .Margin = New Thickness(0, 0, 0, 10)
            }
            Grid.SetRow(currentNameBox, 1)
            root.Children.Add(currentNameBox)

            Dim newLabel As New TextBlock() With {
                .Text = "New name",
                .Margin = New Thickness(0, 0, 0, 4)
            }
            Grid.SetRow(newLabel, 2)
            root.Children.Add(newLabel)

            ' MaxLength only limits what the user types or pastes; the initial Text assignment is
            ' not truncated, so a longer current name stays as is and is left to the validator.
            _newNameBox = New TextBox() With {
                .Text = If(currentName, String.Empty),
                .Margin = New Thickness(0, 0, 0, 8),
                .MaxLength = 15
            }
            Grid.SetRow(_newNameBox, 3)
            root.Children.Add(_newNameBox)

            Dim checkBoxStyle = CreateCheckBoxStyle()
            Dim actionPanel As New StackPanel() With {
                .Margin = New Thickness(0, 0, 0, 12)
            }
            Dim checkBoxesPanel As New StackPanel() With {
                .Orientation = Orientation.Horizontal
            }
            _rebootCheckBox = New CheckBox() With {
                .Content = "Reboot",
                .Margin = New Thickness(0, 0, 18, 0),
                .Style = checkBoxStyle
            }
            ' Starts disabled because Reboot starts unchecked; RebootCheckBox_Changed keeps the
            ' two in step afterwards.
            _forceRebootCheckBox = New CheckBox() With {
                .Content = "Force Reboot",
                .IsEnabled = False,
                .Style = checkBoxStyle
            }
            checkBoxesPanel.Children.Add(_rebootCheckBox)
            checkBoxesPanel.Children.Add(_forceRebootCheckBox)
            actionPanel.Children.Add(checkBoxesPanel)

            ' Stays collapsed until a validation fails with showError True, and collapses again on
            ' the next valid result.
            _errorText = New TextBlock() With {
                .Text = String.Empty,
                .Foreground = Brushes.IndianRed,
                .TextWrapping = TextWrapping.Wrap,
                .Visibility = Visibility.Collapsed,
                .Margin = New Thickness(0, 8, 0, 0)
            }
            actionPanel.Children.Add(_errorText)
            Grid.SetRow(actionPanel, 4)
            root.Children.Add(actionPanel)

            Dim buttonPanel As New StackPanel() With {
                .Orientation = Orientation.Horizontal,
                .HorizontalAlignment = HorizontalAlignment.Right,
                .Margin = New Thickness(0, 6, 0, 0)
            }
            ' IsDefault makes Enter trigger Rename. The Cancel button's IsCancel makes Esc or a
            ' click close a modally shown window with DialogResult False.
            Dim okButton As New Button() With {
                .Content = "Rename",
                .MinWidth = 88,
                .Margin = New Thickness(0, 0, 8, 0),
                .IsDefault = True
            }
            AddHandler okButton.Click, AddressOf OkButton_Click
            buttonPanel.Children.Add(okButton)
            buttonPanel.Children.Add(New Button() With {
                .Content = "Cancel",
                .MinWidth = 88,
                .IsCancel = True
            })
            Grid.SetRow(buttonPanel, 5)
            root.Children.Add(buttonPanel)

            ' These handlers are attached after the initial Text assignments, so building the
            ' dialog does not trigger a validation or show an error.
            AddHandler _newNameBox.TextChanged, AddressOf NewNameBox_TextChanged
            AddHandler _rebootCheckBox.Checked, AddressOf RebootCheckBox_Changed
            AddHandler _rebootCheckBox.Unchecked, AddressOf RebootCheckBox_Changed
            ' Validates with showError False so an invalid starting name does not greet the user
            ' with an error. The error appears on the first edit or Rename click.
            AddHandler Loaded, Sub()
                                   _newNameBox.Focus()
                                   _newNameBox.SelectAll()
                                   ValidateCurrentText(False)
                               End Sub
        End Sub

        Public ReadOnly Property NewName As String
            Get
                ' Runs the validator again on the current text and returns its normalized form, so
                ' the caller gets the same normalization that validation applied.
                Return ComputerNameValidator.Validate(_newNameBox.Text).NormalizedName
            End Get
        End Property

        Public ReadOnly Property RebootRequested As Boolean
            Get
                ' IsChecked is a nullable Boolean; GetValueOrDefault maps Nothing to False.
                Return _rebootCheckBox.IsChecked.GetValueOrDefault()
            End Get
        End Property

        Public ReadOnly Property ForceReboot As Boolean
            Get
                ' The Reboot requirement is checked here as well, so a Force Reboot box that is
                ' still checked cannot yield True on its own.
                Return RebootRequested AndAlso _forceRebootCheckBox.IsChecked.GetValueOrDefault()
            End Get
        End Property

        Private Sub NewNameBox_TextChanged(sender As Object, e As TextChangedEventArgs)
            ValidateCurrentText(True)
        End Sub

        ''' <summary>
        ''' One handler serves both Checked and Unchecked. Unchecking Reboot disables and clears
        ''' Force Reboot, and checking it only enables Force Reboot without checking it.
        ''' </summary>
        Private Sub RebootCheckBox_Changed(sender As Object, e As RoutedEventArgs)
            Dim rebootEnabled = _rebootCheckBox.IsChecked.GetValueOrDefault()
            _forceRebootCheckBox.IsEnabled = rebootEnabled
            If Not rebootEnabled Then
                _forceRebootCheckBox.IsChecked = False
            End If
        End Sub

        Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs)
            ' On failure the error is shown, focus goes back to the name box and the dialog stays
            ' open, so an invalid name never produces DialogResult True.
            If Not ValidateCurrentText(True) Then
                _newNameBox.Focus()
                Return
            End If

            DialogResult = True
            Close()
        End Sub

        ''' <summary>
        ''' Returns the validator's IsValid. A valid result always clears and hides the error. An
        ''' invalid result with showError False leaves the error text exactly as it was, visible or
        ''' not.
        ''' </summary>
        Private Function ValidateCurrentText(showError As Boolean) As Boolean
            Dim result = ComputerNameValidator.Validate(_newNameBox.Text)
            If result.IsValid Then
                _errorText.Text = String.Empty
                _errorText.Visibility = Visibility.Collapsed
                Return True
            End If

            If showError Then
                _errorText.Text = result.ErrorMessage
                _errorText.Visibility = Visibility.Visible
            End If

            Return False
        End Function

        ''' <summary>
        ''' Writes the style as XAML in an XML tree and parses it, so the DynamicResource lookups,
        ''' x:Name targets and template triggers are resolved by the XAML reader. The resource keys
        ''' resolve at runtime from the checkbox's resource chain.
        ''' </summary>
        Private Shared Function CreateCheckBoxStyle() As Style
            Const xamlNamespace As String = "http://schemas.microsoft.com/winfx/2006/xaml/presentation"
            Dim ns = XNamespace.Get(xamlNamespace)
            Dim xNs = XNamespace.Get("http://schemas.microsoft.com/winfx/2006/xaml")

            ' The default xmlns plus the x prefix declaration are both needed for XamlReader to
            ' resolve element names, {x:Type CheckBox} and x:Name.
            Dim styleElement As New XElement(ns + "Style",
                New XAttribute("xmlns", xamlNamespace),
                New XAttribute(XNamespace.Xmlns + "x", xNs),
                New XAttribute("TargetType", "{x:Type CheckBox}"))

            styleElement.Add(New XElement(ns + "Setter",
                New XAttribute("Property", "Foreground"),
                New XAttribute("Value", "{DynamicResource PrimaryTextBrush}")))
            styleElement.Add(New XElement(ns + "Setter",
                New XAttribute("Property", "Cursor"),
                New XAttribute("Value", "Hand")))

            ' Replacing Template drops the standard checkbox visuals. The marker and
            ' ContentPresenter below are the whole appearance, and the triggers below give the
            ' only state feedback.
            Dim template As XElement = New XElement(ns + "Setter",
                New XAttribute("Property", "Template"))
            Dim templateValue As XElement = New XElement(ns + "Setter.Value")
            Dim controlTemplate As XElement = New XElement(ns + "ControlTemplate",
                New XAttribute("TargetType", "{x:Type CheckBox}"))
            Dim contentHost As XElement = New XElement(ns + "StackPanel",
                New XAttribute("Orientation", "Horizontal"))
            ' The names Box and Check are what the triggers' TargetName setters refer to; renaming
            ' either breaks those setters.
            Dim markerBorder As XElement = New XElement(ns + "Border",
                New XAttribute(xNs + "Name", "Box"),
                New XAttribute("Width", "16"),
                New XAttribute("Height", "16"),
                New XAttribute("Margin", "0,0,7,0"),
                New XAttribute("VerticalAlignment", "Center"),
                New XAttribute("Background", "{DynamicResource InputBackgroundBrush}"),
                New XAttribute("BorderBrush", "{DynamicResource BorderBrush}"),
                New XAttribute("BorderThickness", "1.4"),
                New XAttribute("CornerRadius", "2"))
            ' Draws a check mark stroked in the accent brush, collapsed until the IsChecked
            ' trigger makes it visible.
            markerBorder.Add(New XElement(ns + "Path",
                New XAttribute(xNs + "Name", "Check"),
                New XAttribute("Width", "10"),
                New XAttribute("Height", "8"),
                New XAttribute("Stretch", "Uniform"),
                New XAttribute("Stroke", "{DynamicResource AccentBrush}"),
                New XAttribute("StrokeThickness", "2"),
                New XAttribute("StrokeEndLineCap", "Round"),
                New XAttribute("StrokeStartLineCap", "Round"),
                New XAttribute("Data", "M 1 4 L 4 7 L 9 1"),
                New XAttribute("Visibility", "Collapsed")))
            contentHost.Add(markerBorder)
            ' RecognizesAccessKey lets an underscore in the checkbox content act as an access key.
            contentHost.Add(New XElement(ns + "ContentPresenter",
                New XAttribute("VerticalAlignment", "Center"),
                New XAttribute("RecognizesAccessKey", "True")))
            controlTemplate.Add(contentHost)

            ' The checked trigger shows the mark and accents the border, and mouse-over accents
            ' the border too. The disabled trigger dims the whole control to 0.55 opacity and
            ' restores the arrow cursor over the style's Hand.
            Dim triggers As New XElement(ns + "ControlTemplate.Triggers")
            Dim checkedTrigger As New XElement(ns + "Trigger",
                New XAttribute("Property", "IsChecked"),
                New XAttribute("Value", "True"))
            checkedTrigger.Add(New XElement(ns + "Setter",
                New XAttribute("TargetName", "Check"),
                New XAttribute("Property", "Visibility"),
                New XAttribute("Value", "Visible")))
            checkedTrigger.Add(New XElement(ns + "Setter",
                New XAttribute("TargetName", "Box"),
                New XAttribute("Property", "BorderBrush"),
                New XAttribute("Value", "{DynamicResource AccentBrush}")))
            triggers.Add(checkedTrigger)

            Dim mouseOverTrigger As New XElement(ns + "Trigger",
                New XAttribute("Property", "IsMouseOver"),
                New XAttribute("Value", "True"))
            mouseOverTrigger.Add(New XElement(ns + "Setter",
                New XAttribute("TargetName", "Box"),
                New XAttribute("Property", "BorderBrush"),
                New XAttribute("Value", "{DynamicResource AccentBrush}")))
            triggers.Add(mouseOverTrigger)

            Dim disabledTrigger As New XElement(ns + "Trigger",
                New XAttribute("Property", "IsEnabled"),
                New XAttribute("Value", "False"))
            disabledTrigger.Add(New XElement(ns + "Setter",
                New XAttribute("Property", "Opacity"),
                New XAttribute("Value", "0.55")))
            disabledTrigger.Add(New XElement(ns + "Setter",
                New XAttribute("Property", "Cursor"),
                New XAttribute("Value", "Arrow")))
            triggers.Add(disabledTrigger)
            controlTemplate.Add(triggers)
            templateValue.Add(controlTemplate)
            template.Add(templateValue)
            styleElement.Add(template)

            ' Parsing happens on each call, so the one Style created in the constructor is shared
            ' by both checkboxes. Malformed markup here throws when the dialog is constructed.
            Return DirectCast(XamlReader.Parse(styleElement.ToString()), Style)
        End Function
    End Class
End Namespace
