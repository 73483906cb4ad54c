' Builds a modal window that walks the current user through enabling two-factor sign-in: it shows
' the manual key and, when the renderer succeeds, a QR image made from the setup response, then
' collects a code. The caller supplies VerifyHandler before showing the dialog; the Verify button
' trims the code and awaits that handler. On a successful result the returned recovery codes are
' copied into RecoveryCodes and DialogResult becomes True, which the caller checks before reading
' them. Failures keep the window open, clear the code box and show a message in the footer.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Alverix.Protocol.Admin

Namespace Shell
Friend NotInheritable Class CurrentUserTwoFactorSetupDialog
    Inherits Window

    Private ReadOnly _codeBox As TextBox
    Private ReadOnly _verifyButton As Button
    Private ReadOnly _errorText As TextBlock
    Private ReadOnly _qrImage As Image
    Private ReadOnly _qrPanel As StackPanel
    Private ReadOnly _qrFallbackText As TextBlock
    ''' <summary>
    ''' Never Nothing after construction, so ManualKey and OtpAuthUri can be read without further
    ''' null checks.
    ''' </summary>
    Private ReadOnly _setup As AdminTwoFactorSetupBeginResponseDto

    ''' <summary>
    ''' Must be assigned by the owner before the user clicks Verify; if it is Nothing the click only
    ''' shows an error and nothing is sent.
    ''' </summary>
    Public Property VerifyHandler As Func(Of String, Task(Of AdminTwoFactorRecoveryCodesRegenerateResponseDto))
    ''' <summary>
    ''' Filled only on a successful verification, replacing any earlier contents; stays empty when
    ''' the dialog is cancelled or fails.
    ''' </summary>
    Public ReadOnly Property RecoveryCodes As New List(Of String)

    Public Sub New(setup As AdminTwoFactorSetupBeginResponseDto)
        Services.NativeWindowChromeThemeService.Attach(Me)
        ' A missing response becomes an empty DTO so the constructor and RenderQrCode can still
        ' read its properties.
        _setup = If(setup, New AdminTwoFactorSetupBeginResponseDto())

        Title = "Enable 2FA"
        Width = 600
        Height = 450
        MinWidth = 560
        MinHeight = 430
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ResizeMode = ResizeMode.NoResize
        SetResourceReference(BackgroundProperty, "WindowBackgroundBrush")

        Dim root As New Grid With {.Margin = New Thickness(18)}
        root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        ' The star row takes whatever height the title, subtitle and footer leave, so the key and
        ' QR area absorbs any spare space.
        root.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})
        root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})

        Dim titleText As New TextBlock() With {
            .Text = "Set up two-factor authentication",
            .FontSize = 20,
            .FontWeight = FontWeights.SemiBold,
            .Margin = New Thickness(0, 0, 0, 8)
        }
        root.Children.Add(titleText)

        Dim subtitle As New TextBlock() With {
            .Text = "Add this manual key to your authenticator app, then enter the generated code.",
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(0, 0, 0, 14)
        }
        subtitle.SetResourceReference(TextElement.ForegroundProperty, "SecondaryTextBrush")
        Grid.SetRow(subtitle, 1)
        root.Children.Add(subtitle)

        Dim setupGrid As New Grid()
        ' Three columns: a flexible key column of at least 250, a fixed 28 gap, and a fixed 180
        ' column that fits the 176-wide QR border.
        setupGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star), .MinWidth = 250})
        setupGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(28)})
        setupGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(180)})

        Dim leftPanel As New StackPanel()
        leftPanel.Children.Add(New TextBlock() With {.Text = "Manual key", .Margin = New Thickness(0, 0, 0, 4)})
        leftPanel.Children.Add(New TextBox() With {
                               .Text = If(_setup.ManualKey, String.Empty),
                               .IsReadOnly = True,
                               .TextWrapping = TextWrapping.Wrap,
                               .Margin = New Thickness(0, 0, 0, 8)
                               })


        leftPanel.Children.Add(New TextBlock() With {.Text = "Authenticator code", .Margin = New Thickness(0, 0, 0, 4)})
        ' Capped at 16 characters; the code is sent as typed apart from trimming, with no digit
        ' check here.
        _codeBox = New TextBox() With {.MaxLength = 16, .Margin = New Thickness(0, 0, 0, 8)}
        AddHandler _codeBox.TextChanged, AddressOf CodeBox_TextChanged
        leftPanel.Children.Add(_codeBox)
        Grid.SetColumn(leftPanel, 0)
        setupGrid.Children.Add(leftPanel)

        _qrPanel = New StackPanel() With {
            .HorizontalAlignment = HorizontalAlignment.Center,
            .Visibility = Visibility.Collapsed
        }
        ' The white background sits behind the image whatever theme brush the window uses.
        Dim qrBorder As New Border() With {
            .Width = 176,
            .Height = 176,
            .Background = Brushes.White,
            .BorderThickness = New Thickness(1),
            .Padding = New Thickness(8),
            .Margin = New Thickness(0, 0, 0, 8)
        }
        qrBorder.SetResourceReference(Border.BorderBrushProperty, "BorderBrush")
        _qrImage = New Image() With {
            .Width = 160,
            .Height = 160,
            .Stretch = Stretch.Uniform
        }
        qrBorder.Child = _qrImage
        _qrPanel.Children.Add(qrBorder)

        Dim qrHint As New TextBlock() With {
            .Text = "Scan this QR code with your authenticator app.",
            .TextAlignment = TextAlignment.Center,
            .TextWrapping = TextWrapping.Wrap,
            .Width = 176,
            .MinHeight = 42
        }
        qrHint.SetResourceReference(TextElement.ForegroundProperty, "SecondaryTextBrush")
        _qrPanel.Children.Add(qrHint)
        Grid.SetColumn(_qrPanel, 2)
        setupGrid.Children.Add(_qrPanel)

        ' Shares column 2 with the QR panel; RenderQrCode makes exactly one of the two visible.
        _qrFallbackText = New TextBlock() With {
            .Text = "QR code could not be generated. Use the manual key instead.",
            .TextWrapping = TextWrapping.Wrap,
            .TextAlignment = TextAlignment.Center,
            .VerticalAlignment = VerticalAlignment.Center,
            .Visibility = Visibility.Collapsed
        }
        _qrFallbackText.SetResourceReference(TextElement.ForegroundProperty, "SecondaryTextBrush")
        Grid.SetColumn(_qrFallbackText, 2)
        setupGrid.Children.Add(_qrFallbackText)
        Grid.SetRow(setupGrid, 2)
        root.Children.Add(setupGrid)

        Dim footer As New Grid() With {.Margin = New Thickness(0, 14, 0, 0)}
        footer.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        footer.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})
        footer.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})

        _errorText = New TextBlock() With {
            .VerticalAlignment = VerticalAlignment.Center,
            .TextWrapping = TextWrapping.Wrap,
            .MaxWidth = 320
        }
        _errorText.Foreground = Brushes.IndianRed
        footer.Children.Add(_errorText)

        _verifyButton = New Button() With {
            .Content = "Verify setup",
            .MinWidth = 96,
            .Margin = New Thickness(8, 0, 0, 0),
            .IsDefault = True,
            .IsEnabled = False
        }
        AddHandler _verifyButton.Click, AddressOf VerifyButton_Click
        Grid.SetColumn(_verifyButton, 1)
        footer.Children.Add(_verifyButton)

        Dim cancelButton As New Button() With {
            .Content = "Cancel",
            .MinWidth = 86,
            .Margin = New Thickness(8, 0, 0, 0),
            .IsCancel = True
        }
        Grid.SetColumn(cancelButton, 2)
        footer.Children.Add(cancelButton)
        Grid.SetRow(footer, 3)
        root.Children.Add(footer)

        Content = root
        ' Runs only after every control exists because it sets the image and both panels'
        ' visibility.
        RenderQrCode()
        ' Focus is requested on Loaded, once the window is shown, rather than during construction.
        AddHandler Loaded, Sub() _codeBox.Focus()
    End Sub

    Private Sub RenderQrCode()
        Dim qrImageSource As BitmapSource = Nothing
        ' On success the bitmap is shown and the fallback text is hidden; any False return falls
        ' through to the fallback branch.
        If Services.StudioQrCodeRenderer.TryCreateImage(_setup.OtpAuthUri, qrImageSource) Then
            _qrImage.Source = qrImageSource
            _qrPanel.Visibility = Visibility.Visible
            _qrFallbackText.Visibility = Visibility.Collapsed
            Return
        End If

        _qrImage.Source = Nothing
        _qrPanel.Visibility = Visibility.Collapsed
        _qrFallbackText.Visibility = Visibility.Visible
    End Sub

    ''' <summary>
    ''' Keeps the Verify button in step with the box and clears a previous error as soon as the user
    ''' edits the code.
    ''' </summary>
    Private Sub CodeBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        _verifyButton.IsEnabled = Not String.IsNullOrWhiteSpace(_codeBox.Text)
        If Not String.IsNullOrWhiteSpace(_errorText.Text) Then
            _errorText.Text = String.Empty
        End If
    End Sub

    Private Async Sub VerifyButton_Click(sender As Object, e As RoutedEventArgs)
        ' Leading and trailing spaces are dropped, so the box text "  123456 " is sent as
        ' "123456".
        Dim code = (If(_codeBox.Text, String.Empty)).Trim()
        If String.IsNullOrWhiteSpace(code) Then
            _errorText.Text = "Authenticator code is required."
            Return
        End If
        If VerifyHandler Is Nothing Then
            _errorText.Text = "Two-factor setup is not available."
            Return
        End If

        ' Disabling the button during the await stops a second click or Enter from starting a
        ' parallel verification.
        _verifyButton.IsEnabled = False
        _verifyButton.Content = "Verifying..."
        Try
            Dim result = Await VerifyHandler(code)
            If result Is Nothing OrElse Not result.Success Then
                ' Clearing the box fires TextChanged, which would wipe any error text; setting the
                ' message on the next line keeps the new error visible.
                _codeBox.Text = String.Empty
                _errorText.Text = "Two-factor setup could not be completed. Check the code and try again."
                Return
            End If

            RecoveryCodes.Clear()
            ' A successful result with no recovery codes leaves the list empty rather than
            ' failing.
            RecoveryCodes.AddRange(If(result.RecoveryCodes, Enumerable.Empty(Of String)()))
            ' Setting DialogResult closes the modal window and returns True to the caller.
            DialogResult = True
        Catch ex As OperationCanceledException
            DialogResult = False
        Catch ex As Exception
            _codeBox.Text = String.Empty
            _errorText.Text = "Two-factor setup could not be completed. Check the code and try again."
        Finally
            _verifyButton.Content = "Verify setup"
            _verifyButton.IsEnabled = Not String.IsNullOrWhiteSpace(_codeBox.Text)
        End Try
    End Sub
End Class

End Namespace
