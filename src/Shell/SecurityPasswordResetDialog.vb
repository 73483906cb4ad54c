' Shows a modal WPF dialog, built entirely in code, in which a temporary password is set for a
' named user. Every change in either password box re-runs the shared validation, which enables or
' disables Reset and shows the message. Reset validates once more before it accepts anything. On
' success the password is copied into a field exposed through Password and DialogResult is set.
' Closing then empties both boxes, so callers read Password after ShowDialog returns.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports Alverix.Studio.Services

Namespace Shell

    Friend NotInheritable Class SecurityPasswordResetDialog
        Inherits Window

        Private ReadOnly _passwordBox As PasswordBox
        Private ReadOnly _confirmPasswordBox As PasswordBox
        Private ReadOnly _errorText As TextBlock
        Private ReadOnly _resetButton As Button
        Private ReadOnly _username As String
        ''' <summary>
        ''' Stays empty unless Reset succeeds, so a cancelled dialog reports an empty Password; the
        ''' close handler does not clear it.
        ''' </summary>
        Private _acceptedPassword As String = String.Empty

        Public Sub New(username As String)
            MyBase.New()
            NativeWindowChromeThemeService.Attach(Me)
            _username = If(username, String.Empty)

            Title = "Reset Password"
            Width = 520
            Height = 340
            MinWidth = 440
            MinHeight = 320
            WindowStartupLocation = WindowStartupLocation.CenterOwner
            ResizeMode = ResizeMode.NoResize
            SetResourceReference(Control.BackgroundProperty, "WindowBackgroundBrush")

            Dim root As New Grid() With {.Margin = New Thickness(18)}
            With root.RowDefinitions
                .Add(New RowDefinition() With {.Height = GridLength.Auto})
                .Add(New RowDefinition() With {.Height = GridLength.Auto})
                .Add(New RowDefinition() With {.Height = GridLength.Auto})
                .Add(New RowDefinition() With {.Height = GridLength.Auto})
                .Add(New RowDefinition() With {.Height = GridLength.Auto})
                ' Row 5 holds nothing; its star height absorbs spare space so the footer in row 6
                ' sits at the bottom.
                .Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})
                .Add(New RowDefinition() With {.Height = GridLength.Auto})
            End With

            Dim titleText As New TextBlock() With {
                .Text = "Reset Password",
                .FontSize = 20,
                .FontWeight = FontWeights.SemiBold,
                .Margin = New Thickness(0, 0, 0, 8)
            }
            root.Children.Add(titleText)

            Dim subtitle As New TextBlock() With {
                .Text = $"Set a temporary password for {username}. The user must change it when they next log in.",
                .TextWrapping = TextWrapping.Wrap,
                .Margin = New Thickness(0, 0, 0, 14)
            }
            subtitle.SetResourceReference(TextElement.ForegroundProperty, "SecondaryTextBrush")

            Grid.SetRow(subtitle, 1)
            root.Children.Add(subtitle)

            Dim passwordLabel As New TextBlock() With {
                .Text = "Temporary password",
                .Margin = New Thickness(0, 0, 0, 4)
            }
            Grid.SetRow(passwordLabel, 2)
            root.Children.Add(passwordLabel)

            _passwordBox = New PasswordBox() With {
                .Margin = New Thickness(0, 0, 0, 12)
            }
            ' Both boxes share one handler, so editing either one re-checks the pair.
            AddHandler _passwordBox.PasswordChanged, AddressOf PasswordBox_PasswordChanged
            Grid.SetRow(_passwordBox, 3)
            root.Children.Add(_passwordBox)

            Dim confirmPanel As New StackPanel()
            Dim confirmLabel As New TextBlock() With {
                .Text = "Confirm password",
                .Margin = New Thickness(0, 0, 0, 4)
            }
            confirmPanel.Children.Add(confirmLabel)

            _confirmPasswordBox = New PasswordBox()
            AddHandler _confirmPasswordBox.PasswordChanged, AddressOf PasswordBox_PasswordChanged
            confirmPanel.Children.Add(_confirmPasswordBox)
            Grid.SetRow(confirmPanel, 4)
            root.Children.Add(confirmPanel)

            Dim footer As New Grid() With {.Margin = New Thickness(0, 14, 0, 0)}
            footer.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
            footer.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})
            footer.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})

            _errorText = New TextBlock() With {
                .VerticalAlignment = VerticalAlignment.Center,
                .TextWrapping = TextWrapping.Wrap
            }
            ' Column 0 is star-sized, so the message wraps within whatever width the two buttons
            ' leave.
            _errorText.Foreground = Media.Brushes.IndianRed
            footer.Children.Add(_errorText)

            ' IsDefault lets Enter raise this click, which still re-validates. IsCancel on the
            ' other button lets Escape close the dialog with no accepted password.
            _resetButton = New Button() With {
                .Content = "Reset",
                .MinWidth = 86,
                .Margin = New Thickness(8, 0, 0, 0),
                .IsDefault = True
            }
            AddHandler _resetButton.Click, AddressOf ResetButton_Click
            Grid.SetColumn(_resetButton, 1)
            footer.Children.Add(_resetButton)

            Dim cancelButton As New Button() With {
                .Content = "Cancel",
                .MinWidth = 86,
                .Margin = New Thickness(8, 0, 0, 0),
                .IsCancel = True
            }
            Grid.SetColumn(cancelButton, 2)
            footer.Children.Add(cancelButton)

            Grid.SetRow(footer, 6)
            root.Children.Add(footer)

            Content = root
            ' Wipes the password boxes once the window closes, whichever button or action closed
            ' it.
            AddHandler Closed, AddressOf Dialog_Closed

            ' Runs validation with the error hidden, so Reset starts disabled if the empty form
            ' fails validation, without a message appearing before the user types.
            UpdateValidationState(False)
        End Sub

        Public ReadOnly Property Password As String
            Get
                Return _acceptedPassword
            End Get
        End Property

        Private Sub ResetButton_Click(sender As Object, e As RoutedEventArgs)
            ' Validates again at click time instead of relying on the button's enabled state,
            ' since the result depends on both boxes as they are now.
            Dim errorMessage = ValidateForm()
            If Not String.IsNullOrWhiteSpace(errorMessage) Then
                _errorText.Text = errorMessage
                ' Focus moves to the confirmation box only when the message matches this exact
                ' text under an ordinal comparison; any other message, including a reworded
                ' mismatch message, focuses the first box.
                If String.Equals(errorMessage, "Passwords do not match.", StringComparison.Ordinal) Then
                    _confirmPasswordBox.Focus()
                Else
                    _passwordBox.Focus()
                End If
                Return
            End If

            _acceptedPassword = If(_passwordBox.Password, String.Empty)
            ' Setting DialogResult on a window shown with ShowDialog closes it and makes
            ' ShowDialog return True.
            DialogResult = True
        End Sub

        Private Sub PasswordBox_PasswordChanged(sender As Object, e As RoutedEventArgs)
            UpdateValidationState(True)
        End Sub

        Private Sub UpdateValidationState(showError As Boolean)
            Dim validationError = ValidateForm()
            ' Covers a PasswordChanged event that runs before the constructor has created the
            ' button.
            If _resetButton IsNot Nothing Then
                ' A null, empty or whitespace-only result counts as valid.
                _resetButton.IsEnabled = String.IsNullOrWhiteSpace(validationError)
            End If
            If showError Then
                ' When shown, the text is replaced even by an empty result, which clears a stale
                ' error once the form becomes valid.
                _errorText.Text = validationError
            End If
        End Sub

        Private Function ValidateForm() As String
            Return SecurityPasswordValidation.Validate(_username, _passwordBox.Password, _confirmPasswordBox.Password)
        End Function

        Private Sub Dialog_Closed(sender As Object, e As EventArgs)
            ' Clearing raises PasswordChanged, which re-validates the now-empty boxes after close;
            ' the copied _acceptedPassword is left intact.
            _passwordBox.Password = String.Empty
            _confirmPasswordBox.Password = String.Empty
        End Sub
    End Class

End Namespace
