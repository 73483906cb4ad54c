' Modal dialog that collects a message text, title, icon tag and on-top flag for a named target
' and exposes them through read-only properties. Input_Changed clears any shown error and
' re-checks whether Send is enabled. Send checks both fields again and sets DialogResult only when
' both are non-blank.
Imports System.Windows
Imports System.Windows.Controls

Namespace Shell
Public Class SendMessageDialog

    Public Sub New(targetDisplayName As String)
        InitializeComponent()
        Studio.Services.NativeWindowChromeThemeService.Attach(Me)
        Me.TargetText.Text = If(String.IsNullOrWhiteSpace(targetDisplayName), "(selected device)", targetDisplayName)
        Me.MessageBox.Focus()
        UpdateSendButton()
    End Sub

    Public ReadOnly Property MessageText As String
        Get
            ' Trimmed, so the whitespace check in SendButton_Click and callers see the same value.
            Return Me.MessageBox.Text.Trim()
        End Get
    End Property

    Public ReadOnly Property MessageTitle As String
        Get
            Return Me.TitleBox.Text.Trim()
        End Get
    End Property

    Public ReadOnly Property MessageIcon As String
        Get
            Dim item = TryCast(Me.IconBox.SelectedItem, ComboBoxItem)
            ' Falls back to "information" when nothing is selected, the selection is not a
            ' ComboBoxItem, or its Tag is not a string.
            Return If(TryCast(item?.Tag, String), "information")
        End Get
    End Property

    Public ReadOnly Property OnTop As Boolean
        Get
            ' An unset (null) check state counts as not on top.
            Return Me.OnTopCheckBox.IsChecked.GetValueOrDefault(False)
        End Get
    End Property

    Private Sub SendButton_Click(sender As Object, e As RoutedEventArgs)
        If String.IsNullOrWhiteSpace(Me.MessageText) Then
            ShowError("Enter message text.")
            Return
        End If

        If String.IsNullOrWhiteSpace(Me.MessageTitle) Then
            ShowError("Enter a message title.")
            Return
        End If

        ' Setting DialogResult closes a modal window with a true result.
        Me.DialogResult = True
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
    End Sub

    Private Sub Input_Changed(sender As Object, e As TextChangedEventArgs)
        HideError()
        UpdateSendButton()
    End Sub

    Private Sub UpdateSendButton()
        ' Returns while any of these controls is still Nothing, which can happen if a change event
        ' fires during InitializeComponent.
        If Me.SendButton Is Nothing OrElse Me.MessageBox Is Nothing OrElse Me.TitleBox Is Nothing Then Return
        Me.SendButton.IsEnabled = Not String.IsNullOrWhiteSpace(Me.MessageBox.Text) AndAlso
                                  Not String.IsNullOrWhiteSpace(Me.TitleBox.Text)
    End Sub

    Private Sub ShowError(message As String)
        If Me.ErrorText Is Nothing Then Return
        Me.ErrorText.Text = message
        Me.ErrorText.Visibility = Visibility.Visible
    End Sub

    Private Sub HideError()
        If Me.ErrorText Is Nothing Then Return
        Me.ErrorText.Text = String.Empty
        Me.ErrorText.Visibility = Visibility.Collapsed
    End Sub

End Class
End Namespace
