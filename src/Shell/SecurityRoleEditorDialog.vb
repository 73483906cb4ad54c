' Builds, entirely in code, a fixed-size modal window that collects a role name and an optional
' description. The constructor lays out a six-row grid whose star-sized fifth row gives the
' description box the leftover height, and wires the Create button to a handler that checks the
' trimmed name before closing. A caller shows the window with ShowDialog and, when that returns
' True, reads RoleName and Description, which always come back trimmed and never Nothing.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace Shell
Friend NotInheritable Class SecurityRoleEditorDialog
    Inherits Window

    Public Sub New()
        Services.NativeWindowChromeThemeService.Attach(Me)
        Title = "Create Role"
        Width = 420
        Height = 270
        MinWidth = 380
        MinHeight = 250
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ResizeMode = ResizeMode.NoResize
        ' A resource reference rather than a fixed brush, so the background follows whatever
        ' WindowBackgroundBrush resolves to, including later resource changes.
        SetResourceReference(BackgroundProperty, "WindowBackgroundBrush")

        Dim root As New Grid With {.Margin = New Thickness(18)}
        With root
            .RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
            .RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
            .RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
            .RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
            .RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})
            .RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})

            Dim titleText As New TextBlock() With {.Text = "Create Role", .FontSize = 20, .FontWeight = FontWeights.SemiBold, .Margin = New Thickness(0, 0, 0, 14)}
            .Children.Add(titleText)

            Dim nameLabel As New TextBlock() With {.Text = "Role name", .Margin = New Thickness(0, 0, 0, 4)}
            Grid.SetRow(nameLabel, 1)
            .Children.Add(nameLabel)

            _nameBox = New TextBox() With {.Margin = New Thickness(0, 0, 0, 12)}
            Grid.SetRow(_nameBox, 2)
            .Children.Add(_nameBox)

            Dim descriptionLabel As New TextBlock() With {.Text = "Description", .Margin = New Thickness(0, 0, 0, 4)}
            Grid.SetRow(descriptionLabel, 3)
            .Children.Add(descriptionLabel)

            ' AcceptsReturn lets Enter add line breaks here instead of triggering the default
            ' Create button, which still fires on Enter from the name box.
            _descriptionBox = New TextBox() With {.MinHeight = 58, .AcceptsReturn = True, .TextWrapping = TextWrapping.Wrap}
            Grid.SetRow(_descriptionBox, 4)
            .Children.Add(_descriptionBox)

            Dim buttons As New Grid With {.Margin = New Thickness(0, 14, 0, 0)}
            With buttons
                .ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
                .ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})
                .ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})

                ' Shares the star column left of the buttons and stays empty until validation
                ' fails.
                _errorText = New TextBlock() With {.VerticalAlignment = VerticalAlignment.Center}
                _errorText.Foreground = Media.Brushes.IndianRed
                .Children.Add(_errorText)

                ' IsCancel makes Escape or a click close the dialog with DialogResult False,
                ' skipping validation.
                Dim cancelButton As New Button() With {.Content = "Cancel", .MinWidth = 86, .Margin = New Thickness(8, 0, 0, 0), .IsCancel = True}
                Grid.SetColumn(cancelButton, 1)
                .Children.Add(cancelButton)

                Dim createButton As New Button() With {.Content = "Create", .MinWidth = 86, .Margin = New Thickness(8, 0, 0, 0), .IsDefault = True}
                AddHandler createButton.Click, AddressOf CreateButton_Click
                Grid.SetColumn(createButton, 2)
                .Children.Add(createButton)
                Grid.SetRow(buttons, 5)
            End With
            .Children.Add(buttons)
        End With

        Content = root
    End Sub

    Public ReadOnly Property RoleName As String
        Get
            ' Text is coalesced before trimming, so a name of only spaces reads as empty and fails
            ' the check in CreateButton_Click.
            Return If(_nameBox.Text, String.Empty).Trim()
        End Get
    End Property

    Public ReadOnly Property Description As String
        Get
            Return If(_descriptionBox.Text, String.Empty).Trim()
        End Get
    End Property

    Private Sub CreateButton_Click(sender As Object, e As RoutedEventArgs)
        ' On an empty trimmed name the dialog stays open, shows the message and returns focus to
        ' the name box.
        If String.IsNullOrWhiteSpace(RoleName) Then
            _errorText.Text = "Enter a role name."
            _nameBox.Focus()
            Return
        End If

        ' Setting DialogResult closes a window opened with ShowDialog and makes that call return
        ' True; WPF throws if the window was shown modelessly.
        DialogResult = True
    End Sub

    Private ReadOnly _nameBox As TextBox
    Private ReadOnly _descriptionBox As TextBox
    Private ReadOnly _errorText As TextBlock
End Class
End Namespace
