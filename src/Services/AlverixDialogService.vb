' Shows modal message and text-input dialogs from one set of shared entry points. The info,
' warning and error calls each pass a fixed icon with an OK button. The confirm calls pass Yes/No
' buttons and return True only for a Yes result. Every dialog is owned by and centred on the given
' window, or centred on the screen when no owner is given. PromptText returns the typed text only
' when the dialog reports acceptance.
Imports System.Windows
Imports Alverix.Studio.Dialogs

Namespace Services
Public NotInheritable Class AlverixDialogService
    ''' <summary>
    ''' The private constructor stops instances from being created; every member is shared.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Sub ShowInfo(owner As Window, title As String, message As String)
        ShowMessage(owner, title, message, AlverixDialogIcon.Info, AlverixDialogButtons.OK)
    End Sub

    Public Shared Sub ShowWarning(owner As Window, title As String, message As String)
        ShowMessage(owner, title, message, AlverixDialogIcon.Warning, AlverixDialogButtons.OK)
    End Sub

    Public Shared Sub ShowError(owner As Window, title As String, message As String)
        ShowMessage(owner, title, message, AlverixDialogIcon.[Error], AlverixDialogButtons.OK)
    End Sub

    ''' <summary>
    ''' Any result other than Yes counts as False, so callers only need to handle the confirmed
    ''' case.
    ''' </summary>
    Public Shared Function Confirm(owner As Window, title As String, message As String) As Boolean
        Return ShowMessage(owner, title, message, AlverixDialogIcon.Question, AlverixDialogButtons.YesNo) = AlverixDialogResult.Yes
    End Function

    Public Shared Function ConfirmDanger(owner As Window, title As String, message As String) As Boolean
        Return ShowMessage(owner, title, message, AlverixDialogIcon.Danger, AlverixDialogButtons.YesNo) = AlverixDialogResult.Yes
    End Function

    ''' <summary>
    ''' Passes custom captions for the two buttons, but still returns True only for a Yes result.
    ''' </summary>
    Public Shared Function ConfirmDanger(owner As Window, title As String, message As String, primaryButtonText As String, secondaryButtonText As String) As Boolean
        Return ShowMessage(owner, title, message, AlverixDialogIcon.Danger, AlverixDialogButtons.YesNo, primaryButtonText, secondaryButtonText) = AlverixDialogResult.Yes
    End Function

    Public Shared Function ShowMessage(owner As Window, title As String, message As String, icon As AlverixDialogIcon, buttons As AlverixDialogButtons, Optional primaryButtonText As String = "", Optional secondaryButtonText As String = "") As AlverixDialogResult
        Dim dialog As New AlverixMessageDialog(title, message, icon, buttons, primaryButtonText, secondaryButtonText)

        ' Setting Owner lets CenterOwner position the dialog over that window; without an owner
        ' there is nothing to centre on, so the screen is used.
        If owner IsNot Nothing Then
            dialog.Owner = owner
            dialog.WindowStartupLocation = WindowStartupLocation.CenterOwner
        Else
            dialog.WindowStartupLocation = WindowStartupLocation.CenterScreen
        End If

        ' ShowDialog blocks until the dialog closes, so Result is read only after the user has
        ' chosen.
        dialog.ShowDialog()
        Return dialog.Result
    End Function

    Public Shared Function PromptText(owner As Window, title As String, message As String, defaultValue As String) As String
        Dim dialog As New AlverixInputDialog(title, message, defaultValue)

        If owner IsNot Nothing Then
            dialog.Owner = owner
            dialog.WindowStartupLocation = WindowStartupLocation.CenterOwner
        Else
            dialog.WindowStartupLocation = WindowStartupLocation.CenterScreen
        End If

        ' ShowDialog returns a nullable Boolean, and only an explicit True counts as accepted.
        ' False or no value returns Nothing, which lets callers tell a cancel apart from empty
        ' input.
        Dim accepted = dialog.ShowDialog()

        If accepted.HasValue AndAlso accepted.Value Then
            Return dialog.InputText
        End If

        Return Nothing
    End Function
End Class
End Namespace
