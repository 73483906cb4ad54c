' Collects a command, arguments, working directory and run-as mode for launching something on a
' remote device. The caller reads these through read-only properties once the dialog returns True.
' Each keystroke in an input box revalidates, which keeps Run disabled while the command is blank.
' Changing the run-as choice rewrites the explanatory help text.
Option Strict Off
Option Explicit On

Imports System.Windows

Namespace Shell
Public Class RunNewTaskDialog

    Public Const RunAsSystem As String = "SYSTEM"
    Public Const RunAsLoggedInUser As String = "LoggedInUser"
    ''' <summary>
    ''' Trimmed, and a null Text becomes an empty string, so callers never receive Nothing from this
    ''' or the two properties below.
    ''' </summary>
    Public ReadOnly Property CommandText As String
        Get
            Return If(CommandBox.Text, String.Empty).Trim()
        End Get
    End Property

    Public ReadOnly Property Arguments As String
        Get
            Return If(ArgumentsBox.Text, String.Empty).Trim()
        End Get
    End Property

    Public ReadOnly Property WorkingDirectory As String
        Get
            Return If(WorkingDirectoryBox.Text, String.Empty).Trim()
        End Get
    End Property

    Public ReadOnly Property RunAs As String
        Get
            Dim selectedItem = TryCast(RunAsBox.SelectedItem, System.Windows.Controls.ComboBoxItem)
            ' Only an item whose Tag equals LoggedInUser, ignoring case, selects that mode. For
            ' example, Tag "loggedinuser" gives RunAsLoggedInUser, while no selection, a
            ' non-ComboBoxItem or any other tag falls back to SYSTEM.
            If String.Equals(TryCast(selectedItem?.Tag, String), RunAsLoggedInUser, StringComparison.OrdinalIgnoreCase) Then
                Return RunAsLoggedInUser
            Else
                Return RunAsSystem
            End If
        End Get
    End Property

    Public Sub New(deviceName As String)
        InitializeComponent()
        Services.NativeWindowChromeThemeService.Attach(Me)

        ' A null or whitespace-only device name is shown as "selected device".
        TargetText.Text = $"Remote device: {If(String.IsNullOrWhiteSpace(deviceName), "selected device", deviceName)}"
        UpdateRunAsHelpText()
    End Sub

    Private Sub Input_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)
        UpdateValidation()
    End Sub

    Private Sub RunAsBox_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        UpdateRunAsHelpText()
    End Sub

    Private Sub RunButton_Click(sender As Object, e As RoutedEventArgs)
        ' Checking again on click means a blank command shows the error and keeps the dialog open
        ' instead of closing it.
        If UpdateValidation() Then
            DialogResult = True
        End If
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
    End Sub

    ''' <summary>
    ''' Returns whether the command is non-blank and syncs the Run button and error message to
    ''' match, so it serves both live typing and the final click.
    ''' </summary>
    Private Function UpdateValidation() As Boolean
        Dim hasCommand = Not String.IsNullOrWhiteSpace(CommandText)
        RunButton.IsEnabled = hasCommand
        ErrorText.Text = If(hasCommand, String.Empty, "Command is required.")
        ErrorText.Visibility = If(hasCommand, Visibility.Collapsed, Visibility.Visible)
        Return hasCommand
    End Function

    Private Sub UpdateRunAsHelpText()
        ' SelectionChanged can fire while InitializeComponent is still building the tree, before
        ' this element is assigned.
        If RunAsHelpText Is Nothing Then Return

        If String.Equals(RunAs, RunAsLoggedInUser, StringComparison.OrdinalIgnoreCase) Then
            RunAsHelpText.Text = "Runs on the selected remote device in the active logged-in user session using the Alverix Agent. The Agent must be running in that session."
        Else
            RunAsHelpText.Text = "Runs on the selected remote device from the Alverix Client service context. No interactive desktop window is launched in this mode."
        End If
    End Sub

End Class
End Namespace
