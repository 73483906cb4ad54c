' A modal WPF dialog that collects a typed reason for an action and reports it through
' DialogResult and the Reason property. The constructor builds the whole visual tree in code, with
' most colours bound to theme resources. OK runs ValidateReason, which checks the trimmed Reason
' against a blank test and then a minimum length, showing an error line and refocusing the box on
' failure. Escape and Cancel set DialogResult to False. Callers read Reason once ShowDialog
' returns True.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Namespace Shell
Friend NotInheritable Class ReasonRequiredDialog
    Inherits Window

    Private ReadOnly _minimumLength As Integer
    Private ReadOnly _reasonTextBox As TextBox
    Private ReadOnly _errorText As TextBlock

    Public Sub New(actionName As String, targetName As String, minimumLength As Integer)
        ' Clamped so a zero or negative minimum still demands one character, e.g. 0 becomes 1
        ' while 12 stays 12.
        _minimumLength = Math.Max(1, minimumLength)

        Services.NativeWindowChromeThemeService.Attach(Me)
        Title = "Reason required"
        Width = 460
        MinWidth = 420
        ' The width stays fixed while the height grows to fit the wrapped message and any error
        ' text.
        SizeToContent = SizeToContent.Height
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ResizeMode = ResizeMode.NoResize
        ' A resource reference is looked up dynamically, so the brush follows theme resource
        ' changes while the window is open.
        SetResourceReference(Control.BackgroundProperty, "WindowBackgroundBrush")

        Dim root = New Border() With {
            .Margin = New Thickness(18),
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(6)
        }
        root.SetResourceReference(Border.BackgroundProperty, "PanelBackgroundBrush")
        root.SetResourceReference(Border.BorderBrushProperty, "BorderBrush")
        Content = root

        Dim contentGrid = New Grid() With {
            .Margin = New Thickness(18)
        }
        ' Four auto-height rows, in order: title, message, reason panel and buttons. The title
        ' takes row 0 by default, and the others are placed with Grid.SetRow.
        contentGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        contentGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        contentGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        contentGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        root.Child = contentGrid

        Dim titleText = New TextBlock() With {
            .Text = "Reason required",
            .FontSize = 20,
            .FontWeight = FontWeights.SemiBold,
            .Margin = New Thickness(0, 0, 0, 10)
        }
        titleText.SetResourceReference(TextBlock.ForegroundProperty, "PrimaryTextBrush")
        contentGrid.Children.Add(titleText)

        ' Nothing or null names appear as empty text instead of failing the interpolation.
        Dim messageText = New TextBlock() With {
            .Text = $"Enter a reason for {If(actionName, String.Empty)} on {If(targetName, String.Empty)}.",
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(0, 0, 0, 14)
        }
        messageText.SetResourceReference(TextBlock.ForegroundProperty, "PrimaryTextBrush")
        Grid.SetRow(messageText, 1)
        contentGrid.Children.Add(messageText)

        Dim reasonPanel = New StackPanel() With {
            .Margin = New Thickness(0, 0, 0, 16)
        }
        Grid.SetRow(reasonPanel, 2)
        contentGrid.Children.Add(reasonPanel)

        Dim reasonLabel = New TextBlock() With {
            .Text = "Reason",
            .Margin = New Thickness(0, 0, 0, 4)
        }
        reasonLabel.SetResourceReference(TextBlock.ForegroundProperty, "PrimaryTextBrush")
        reasonPanel.Children.Add(reasonLabel)

        ' With AcceptsReturn, Enter inserts a line break while this box has focus, so it does not
        ' reach the default OK button.
        _reasonTextBox = New TextBox() With {
            .MinHeight = 72,
            .AcceptsReturn = True,
            .TextWrapping = TextWrapping.Wrap,
            .VerticalScrollBarVisibility = ScrollBarVisibility.Auto
        }
        reasonPanel.Children.Add(_reasonTextBox)

        Dim helpText = New TextBlock() With {
            .Text = "Examples: User requested support; Approved change CHG12345; Troubleshooting failed service",
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(0, 6, 0, 0)
        }
        helpText.SetResourceReference(TextBlock.ForegroundProperty, "SecondaryTextBrush")
        reasonPanel.Children.Add(helpText)

        ' Stays empty until validation fails. Its red brush is fixed and does not follow the theme
        ' resources.
        _errorText = New TextBlock() With {
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(0, 8, 0, 0),
            .Foreground = New SolidColorBrush(Color.FromRgb(220, 38, 38))
        }
        reasonPanel.Children.Add(_errorText)

        Dim buttonPanel = New StackPanel() With {
            .Orientation = Orientation.Horizontal,
            .HorizontalAlignment = HorizontalAlignment.Right
        }
        Grid.SetRow(buttonPanel, 3)
        contentGrid.Children.Add(buttonPanel)

        Dim okButton = New Button() With {
            .Content = "OK",
            .MinWidth = 88,
            .Margin = New Thickness(0, 0, 8, 0),
            .IsDefault = True
        }
        ' IsCancel closes the dialog with DialogResult False, so this button needs no Click
        ' handler.
        Dim cancelButton = New Button() With {
            .Content = "Cancel",
            .MinWidth = 88,
            .IsCancel = True
        }
        AddHandler okButton.Click, AddressOf OkButton_Click
        buttonPanel.Children.Add(okButton)
        buttonPanel.Children.Add(cancelButton)

        ' Focus is set once the window is loaded so the user can start typing straight away.
        AddHandler Loaded, Sub()
                               _reasonTextBox.Focus()
                           End Sub
        AddHandler PreviewKeyDown, AddressOf ReasonRequiredDialog_PreviewKeyDown
    End Sub

    Public ReadOnly Property Reason As String
        Get
            ' Trimming means surrounding spaces never count toward the minimum, e.g. "  fix  " has
            ' length 3.
            Return If(_reasonTextBox.Text, String.Empty).Trim()
        End Get
    End Property

    ''' <summary>
    ''' PreviewKeyDown tunnels from the window before the text box sees the key, so Escape closes
    ''' the dialog even while typing. Marking it handled stops further routing.
    ''' </summary>
    Private Sub ReasonRequiredDialog_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key <> Key.Escape Then
            Return
        End If

        DialogResult = False
        e.Handled = True
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs)
        If Not ValidateReason() Then
            Return
        End If

        DialogResult = True
    End Sub

    ''' <summary>
    ''' The blank check runs first. Because a non-blank trimmed text has at least one character, the
    ''' length test can only fail when the minimum is above 1, e.g. minimum 10 with "restart" (7)
    ''' fails. A pass clears any earlier error.
    ''' </summary>
    Private Function ValidateReason() As Boolean
        Dim reasonText = Me.Reason
        If String.IsNullOrWhiteSpace(reasonText) Then
            _errorText.Text = "Reason is required for this action."
            _reasonTextBox.Focus()
            Return False
        End If

        If reasonText.Length < _minimumLength Then
            _errorText.Text = $"Reason must be at least {_minimumLength} characters."
            _reasonTextBox.Focus()
            Return False
        End If

        _errorText.Text = String.Empty
        Return True
    End Function
End Class
End Namespace
