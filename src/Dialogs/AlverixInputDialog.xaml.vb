' Shows a themed modal prompt with a pre-filled text box that is focused once loaded. The OK click
' handler copies the text into InputText and sets a True dialog result.
Imports System.Windows
Imports System.Windows.Media
Imports Alverix.Studio.Services

Namespace Dialogs
Public Class AlverixInputDialog

    Property InputText As String

    Public Sub New(title As String, message As String, defaultValue As String)
        InitializeComponent()
        NativeWindowChromeThemeService.Attach(Me)

        ' Configure title/message and default value
        title = If(String.IsNullOrWhiteSpace(title), "Alverix", title)
        TitleText.Text = title
        MessageText.Text = If(message, String.Empty)
        ValueBox.Text = If(defaultValue, String.Empty)
        ' Because it is reset to Nothing and only OK assigns it, a caller can tell a closed or
        ' cancelled dialog from an accepted empty entry.
        InputText = Nothing

        ' Brushes (XAML already uses DynamicResources, but keep default button color logic)
        Me.OkButton.Foreground = GetBrush("AccentBrush")
        Me.OkButton.BorderBrush = GetBrush("AccentBrush")

        AddHandler Me.Loaded, AddressOf AlverixInputDialog_Loaded
    End Sub

    Private Sub AlverixInputDialog_Loaded(sender As Object, e As RoutedEventArgs)
        ValueBox.Focus()
        ' Selecting a non-empty default lets the user replace it just by typing.
        If ValueBox.Text.Length > 0 Then
            ValueBox.SelectAll()
        End If
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs)
        InputText = ValueBox.Text
        DialogResult = True
        Close()
    End Sub

    Private Shared Function GetBrush(resourceKey As String) As Brush
        ' A missing key or a non-brush resource yields Transparent instead of throwing.
        Dim brush = TryCast(Application.Current.TryFindResource(resourceKey), Brush)
        If brush IsNot Nothing Then
            Return brush
        End If
        Return Brushes.Transparent
    End Function
End Class
End Namespace
