' Modal WPF dialog that asks for a new product name, prefilled with the current one and laid out
' in a five-row grid built in code. Pressing Rename or Enter runs ValidateProductName on the
' trimmed text. A failure shows an inline message and keeps the dialog open, while success sets
' DialogResult to True. Editing the text hides any shown message, and the caller reads NewProduct
' after the dialog closes.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls

Namespace Shell
Friend NotInheritable Class ProductRenameDialog
    Inherits Window

    Private ReadOnly _nameBox As TextBox
    Private ReadOnly _errorText As TextBlock

    Public Sub New(currentProduct As String, versionCount As Integer)
        Services.NativeWindowChromeThemeService.Attach(Me)
        Title = "Rename Product"
        Width = 460
        Height = 250
        MinWidth = 420
        MinHeight = 230
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ResizeMode = ResizeMode.NoResize
        ' Brushes are set by resource reference, so they follow the application's resources and
        ' update if those resources are replaced.
        SetResourceReference(BackgroundProperty, "PanelBackgroundBrush")

        Dim root As New Grid With {.Margin = New Thickness(18)}
        With root
            .SetResourceReference(BackgroundProperty, "PanelBackgroundBrush")
            .RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
            .RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
            .RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
            .RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
            .RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        End With
        Content = root

        Dim current As New TextBlock With {
            .Text = $"Current product: {If(currentProduct, String.Empty)}",
            .Margin = New Thickness(0, 0, 0, 10),
            .TextWrapping = TextWrapping.Wrap
        }
        current.SetResourceReference(ForegroundProperty, "PrimaryTextBrush")
        Grid.SetRow(current, 0)
        root.Children.Add(current)

        Dim label As New TextBlock With {
            .Text = "New product:",
            .Margin = New Thickness(0, 0, 0, 6)
        }
        label.SetResourceReference(ForegroundProperty, "PrimaryTextBrush")
        Grid.SetRow(label, 1)
        root.Children.Add(label)

        _nameBox = New TextBox With {
            .Text = If(currentProduct, String.Empty),
            .Margin = New Thickness(0, 0, 0, 8)
        }
        AddHandler _nameBox.TextChanged, AddressOf NameBox_TextChanged
        Grid.SetRow(_nameBox, 2)
        root.Children.Add(_nameBox)

        ' With versionCount 3 this reads "This will rename all 3 versions of this product."; 0 or
        ' 1 gives the generic sentence.
        Dim scope As New TextBlock With {
            .Text = If(versionCount > 1, $"This will rename all {versionCount} versions of this product.", "This renames the product for all versions under this product."),
            .Margin = New Thickness(0, 0, 0, 10),
            .TextWrapping = TextWrapping.Wrap
        }
        scope.SetResourceReference(ForegroundProperty, "SecondaryTextBrush")
        Grid.SetRow(scope, 3)
        ' Row 3 holds a StackPanel so the error text sits directly under the scope text without
        ' needing another grid row.
        Dim details As New StackPanel()
        Grid.SetRow(details, 3)
        details.Children.Add(scope)
        ' Starts collapsed so it takes no space until ShowError makes it visible.
        _errorText = New TextBlock With {
            .Text = String.Empty,
            .TextWrapping = TextWrapping.Wrap,
            .Visibility = Visibility.Collapsed
        }
        _errorText.SetResourceReference(ForegroundProperty, "EventSeverityErrorBrush")
        details.Children.Add(_errorText)
        root.Children.Add(details)

        Dim actions As New StackPanel With {
            .Orientation = Orientation.Horizontal,
            .HorizontalAlignment = HorizontalAlignment.Right
        }
        Grid.SetRow(actions, 4)
        root.Children.Add(actions)

        ' IsDefault routes Enter to this button, so keyboard confirmation goes through the same
        ' validation.
        Dim renameButton As New Button With {
            .Content = "Rename",
            .MinWidth = 92,
            .Margin = New Thickness(0, 0, 8, 0),
            .IsDefault = True
        }
        AddHandler renameButton.Click, AddressOf RenameButton_Click
        ' IsCancel makes Escape close the dialog with DialogResult False.
        Dim cancel As New Button With {
            .Content = "Cancel",
            .MinWidth = 92,
            .IsCancel = True
        }
        actions.Children.Add(renameButton)
        actions.Children.Add(cancel)

        ' Focus and selection wait for Loaded because the box cannot take focus before the window
        ' is shown; selecting all lets typing replace the old name.
        AddHandler Loaded, Sub()
                                _nameBox.Focus()
                                _nameBox.SelectAll()
                            End Sub
    End Sub

    Public ReadOnly Property NewProduct As String
        Get
            ' Trimmed the same way ValidateProductName trims, so the checked text and the returned
            ' text match.
            Return If(_nameBox.Text, String.Empty).Trim()
        End Get
    End Property

    Private Sub RenameButton_Click(sender As Object, e As RoutedEventArgs)
        Dim message = ValidateProductName(NewProduct)
        If Not String.IsNullOrWhiteSpace(message) Then
            ShowError(message)
            _nameBox.Focus()
            Return
        End If

        ' Reached only after validation passes. Setting DialogResult requires the window to have
        ' been opened with ShowDialog.
        DialogResult = True
        Close()
    End Sub

    Private Sub NameBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        ' Any edit clears the previous error, since it may no longer apply to the new text.
        _errorText.Visibility = Visibility.Collapsed
        _errorText.Text = String.Empty
    End Sub

    Private Sub ShowError(message As String)
        _errorText.Text = message
        _errorText.Visibility = Visibility.Visible
    End Sub

    ''' <summary>
    ''' Returns an empty string for an acceptable name and a user-facing message otherwise. The
    ''' checks run in order, so the first failure decides the message: "   " gives the enter-a-name
    ''' message, ".." the dot message, "a/b" the character message, and "My App" passes.
    ''' </summary>
    Public Shared Function ValidateProductName(product As String) As String
        Dim text = If(product, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(text) Then
            Return "Enter a product name."
        End If

        If String.Equals(text, ".", StringComparison.Ordinal) OrElse
           String.Equals(text, "..", StringComparison.Ordinal) Then
            Return "Product cannot be '.' or '..'."
        End If

        ' Rejects control characters, both separator characters, any character the platform
        ' forbids in a file name, and rooted text, so the name stays a single path segment.
        If text.Any(Function(ch) Char.IsControl(ch)) OrElse
           text.Contains(Path.DirectorySeparatorChar) OrElse
           text.Contains(Path.AltDirectorySeparatorChar) OrElse
           text.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 OrElse
           Path.IsPathRooted(text) Then
            Return "Product contains characters that cannot be used in a safe repository path."
        End If

        Return String.Empty
    End Function
End Class
End Namespace
