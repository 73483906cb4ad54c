' Modal WPF dialog, built in code, that collects a user's current password and a new password
' entered twice. Every PasswordChanged event reruns ValidateForm, which enables Change only when
' the form passes and shows the message. Change validates once more, copies both passwords into
' fields read through CurrentPassword and NewPassword, and sets DialogResult True. On close the
' boxes are cleared but the copies remain, so a caller reads the properties after ShowDialog
' returns True; after Cancel they are empty.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports Alverix.Studio.Services

Namespace Shell
Friend NotInheritable Class CurrentUserPasswordDialog
    Inherits Window

    Private ReadOnly _currentPasswordBox As PasswordBox
    Private ReadOnly _newPasswordBox As PasswordBox
    Private ReadOnly _confirmPasswordBox As PasswordBox
    Private ReadOnly _errorText As TextBlock
    Private ReadOnly _changeButton As Button
    Private ReadOnly _username As String
    ''' <summary>
    ''' These stay empty unless Change succeeds, so a cancelled dialog never exposes what was typed.
    ''' </summary>
    Private _acceptedCurrentPassword As String = String.Empty
    Private _acceptedNewPassword As String = String.Empty

    Public Sub New(username As String)
        NativeWindowChromeThemeService.Attach(Me)

        ' Null becomes empty, so the description and the validation call always receive a string.
        _username = If(username, String.Empty)
        Title = "Change Password"
        Width = 520
        Height = 390
        MinWidth = 440
        MinHeight = 360
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ResizeMode = ResizeMode.NoResize
        ' A resource reference rather than a fixed brush lets the background follow the theme
        ' resource if it is replaced at runtime.
        SetResourceReference(BackgroundProperty, "WindowBackgroundBrush")

        Dim root As New Grid() With {.Margin = New Thickness(18)}
        ' Rows 0-6 hold the title, the description and the three label/box pairs. Row 7 is a star
        ' spacer that absorbs spare height, and row 8 keeps the buttons at the bottom.
        For i = 0 To 6
            root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        Next
        root.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})
        root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})

        Dim titleText As New TextBlock() With {
            .Text = "Change Password",
            .FontSize = 20,
            .FontWeight = FontWeights.SemiBold,
            .Margin = New Thickness(0, 0, 0, 8)}
        root.Children.Add(titleText)

        Dim description As New TextBlock() With {
            .Text = $"Change the password for {_username}.",
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(0, 0, 0, 14)}
        description.SetResourceReference(TextElement.ForegroundProperty, "SecondaryTextBrush")
        Grid.SetRow(description, 1)
        root.Children.Add(description)

        AddLabel(root, "Current password", 2)
        _currentPasswordBox = AddPasswordBox(root, 3)
        AddHandler _currentPasswordBox.PasswordChanged, AddressOf PasswordBox_PasswordChanged

        AddLabel(root, "New password", 4)
        _newPasswordBox = AddPasswordBox(root, 5)
        AddHandler _newPasswordBox.PasswordChanged, AddressOf PasswordBox_PasswordChanged

        ' This is built inline, so the confirm box lacks AddPasswordBox's 12-pixel bottom margin;
        ' the action grid's top margin supplies that spacing.
        Dim confirmPanel As New StackPanel()
        confirmPanel.Children.Add(New TextBlock() With {
            .Text = "Confirm new password",
            .Margin = New Thickness(0, 0, 0, 4)})
        _confirmPasswordBox = New PasswordBox()
        AddHandler _confirmPasswordBox.PasswordChanged, AddressOf PasswordBox_PasswordChanged
        confirmPanel.Children.Add(_confirmPasswordBox)
        Grid.SetRow(confirmPanel, 6)
        root.Children.Add(confirmPanel)

        Dim actions As New Grid() With {.Margin = New Thickness(0, 14, 0, 0)}
        actions.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        actions.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})
        actions.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})

        ' It sits in the star column left of the buttons and wraps, so long messages don't squeeze
        ' the buttons.
        _errorText = New TextBlock() With {
            .VerticalAlignment = VerticalAlignment.Center,
            .TextWrapping = TextWrapping.Wrap,
            .Foreground = Brushes.IndianRed}
        actions.Children.Add(_errorText)

        _changeButton = New Button() With {
            .Content = "Change",
            .MinWidth = 86,
            .Margin = New Thickness(8, 0, 0, 0),
            .IsDefault = True}
        AddHandler _changeButton.Click, AddressOf ChangeButton_Click
        Grid.SetColumn(_changeButton, 1)
        actions.Children.Add(_changeButton)

        Dim cancelButton As New Button() With {
            .Content = "Cancel",
            .MinWidth = 86,
            .Margin = New Thickness(8, 0, 0, 0),
            .IsCancel = True}
        Grid.SetColumn(cancelButton, 2)
        actions.Children.Add(cancelButton)
        Grid.SetRow(actions, 8)
        root.Children.Add(actions)

        Content = root
        AddHandler Closed, AddressOf Dialog_Closed
        ' This runs after every box exists, so Change starts disabled (current password is empty)
        ' without an error showing before any typing.
        UpdateValidationState(showError:=False)
    End Sub

    Public ReadOnly Property CurrentPassword As String
        Get
            Return _acceptedCurrentPassword
        End Get
    End Property

    Public ReadOnly Property NewPassword As String
        Get
            Return _acceptedNewPassword
        End Get
    End Property

    Private Shared Sub AddLabel(root As Grid, text As String, row As Integer)
        Dim label As New TextBlock() With {
            .Text = text,
            .Margin = New Thickness(0, 0, 0, 4)}
        Grid.SetRow(label, row)
        root.Children.Add(label)
    End Sub

    Private Shared Function AddPasswordBox(root As Grid, row As Integer) As PasswordBox
        Dim box As New PasswordBox() With {.Margin = New Thickness(0, 0, 0, 12)}
        Grid.SetRow(box, row)
        root.Children.Add(box)
        Return box
    End Function

    ''' <summary>
    ''' The form is validated again rather than relying on the button state. Setting DialogResult
    ''' closes the dialog, and Closed clears the boxes only after the values are copied.
    ''' </summary>
    Private Sub ChangeButton_Click(sender As Object, e As RoutedEventArgs)
        Dim errorMessage = ValidateForm()
        If Not String.IsNullOrWhiteSpace(errorMessage) Then
            _errorText.Text = errorMessage
            Return
        End If

        _acceptedCurrentPassword = If(_currentPasswordBox.Password, String.Empty)
        _acceptedNewPassword = If(_newPasswordBox.Password, String.Empty)
        DialogResult = True
    End Sub

    ''' <summary>
    ''' All three boxes share this handler, so any edit revalidates the whole form and an empty
    ''' result clears the shown message.
    ''' </summary>
    Private Sub PasswordBox_PasswordChanged(sender As Object, e As RoutedEventArgs)
        UpdateValidationState(showError:=True)
    End Sub

    Private Sub UpdateValidationState(showError As Boolean)
        Dim errorMessage = ValidateForm()
        _changeButton.IsEnabled = String.IsNullOrWhiteSpace(errorMessage)
        If showError Then
            _errorText.Text = errorMessage
        End If
    End Sub

    ''' <summary>
    ''' A null or whitespace result means valid. The current-password check runs first so its
    ''' message wins, and all other rules come from SecurityPasswordValidation.Validate.
    ''' </summary>
    Private Function ValidateForm() As String
        If String.IsNullOrWhiteSpace(_currentPasswordBox.Password) Then
            Return "Current password is required."
        End If

        Return SecurityPasswordValidation.Validate(_username, _newPasswordBox.Password, _confirmPasswordBox.Password)
    End Function

    ''' <summary>
    ''' This runs on every close, Cancel included, so typed passwords don't remain in the controls.
    ''' </summary>
    Private Sub Dialog_Closed(sender As Object, e As EventArgs)
        _currentPasswordBox.Password = String.Empty
        _newPasswordBox.Password = String.Empty
        _confirmPasswordBox.Password = String.Empty
    End Sub
End Class
End Namespace
