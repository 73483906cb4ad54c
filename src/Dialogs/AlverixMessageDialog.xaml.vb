' Shows a message window with a title, message, severity badge and a row of buttons chosen from a
' button set. The constructor fills in the text, styles the badge, then creates buttons whose Tag
' holds the result each one reports. Clicking a button stores that result and closes the window.
' Any other close has OnClosing fill in the button set's escape result, so callers read Result
' once the window is gone. Colours come from application-level brush resources and fall back to
' transparent when a key is missing.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports Alverix.Studio.Services

Namespace Dialogs

	Partial Public Class AlverixMessageDialog

		Private ReadOnly _buttons As AlverixDialogButtons
		''' <summary>
		''' AddDialogButton reads this again to give the primary button error colours when the icon
		''' is Danger.
		''' </summary>
		Private ReadOnly _icon As AlverixDialogIcon
		''' <summary>
		''' Custom captions are used only by the OKCancel and YesNo sets. OK and YesNoCancel always
		''' show fixed captions.
		''' </summary>
		Private ReadOnly _primaryButtonText As String
		Private ReadOnly _secondaryButtonText As String

		Public Sub New(title As String, message As String, icon As AlverixDialogIcon, buttons As AlverixDialogButtons, Optional primaryButtonText As String = "", Optional secondaryButtonText As String = "")

			Me.InitializeComponent()
			NativeWindowChromeThemeService.Attach(Me)

			_buttons = buttons
			_icon = icon
			_primaryButtonText = If(primaryButtonText, String.Empty)
			_secondaryButtonText = If(secondaryButtonText, String.Empty)
			' Starting at None lets OnClosing tell a button click apart from any other way of
			' closing.
			Me.Result = AlverixDialogResult.None

			title = If(String.IsNullOrWhiteSpace(title), "Alverix", title)
			Me.TitleText.Text = title
			Me.MessageText.Text = If(message, String.Empty)
			Me.ApplyIcon(icon)
			' The fields must be set before this call, because BuildButtons and AddDialogButton
			' read them.
			Me.BuildButtons(buttons)

		End Sub

		Public Property Result As AlverixDialogResult

		''' <summary>
		''' None hides the badge. Info and Question change only the glyph and its colour, keeping
		''' the badge's markup border and background. Warning, Error and Danger also recolour the
		''' badge, and Danger looks the same as Error here.
		''' </summary>
		Private Sub ApplyIcon(icon As AlverixDialogIcon)

			Select Case icon

				Case AlverixDialogIcon.None
					Me.IconBadge.Visibility = Visibility.Collapsed

				Case AlverixDialogIcon.Info
					Me.IconText.Text = "i"
					Me.IconText.Foreground = GetBrush("AccentBrush")

				Case AlverixDialogIcon.Warning
					Me.IconText.Text = "!"
					Me.IconText.Foreground = GetBrush("EventSeverityWarningBrush")
					Me.IconBadge.BorderBrush = GetBrush("EventSeverityWarningBrush")
					Me.IconBadge.Background = GetBrush("EventSeverityWarningBackgroundBrush")

				Case AlverixDialogIcon.Error
					Me.IconText.Text = "!"
					Me.IconText.Foreground = GetBrush("EventSeverityErrorBrush")
					Me.IconBadge.BorderBrush = GetBrush("EventSeverityErrorBrush")
					Me.IconBadge.Background = GetBrush("EventSeverityErrorBackgroundBrush")

				Case AlverixDialogIcon.Question
					Me.IconText.Text = "?"
					Me.IconText.Foreground = GetBrush("AccentBrush")

				Case AlverixDialogIcon.Danger
					Me.IconText.Text = "!"
					Me.IconText.Foreground = GetBrush("EventSeverityErrorBrush")
					Me.IconBadge.BorderBrush = GetBrush("EventSeverityErrorBrush")
					Me.IconBadge.Background = GetBrush("EventSeverityErrorBackgroundBrush")

			End Select

		End Sub

		Private Sub BuildButtons(buttons As AlverixDialogButtons)

			Me.ButtonPanel.Children.Clear()

			Select Case buttons

				Case AlverixDialogButtons.OK
					' One button is both default and cancel, so Enter and Esc both choose OK.
					Me.AddDialogButton("OK", AlverixDialogResult.OK, isDefault:=True, isCancel:=True, isPrimary:=True)

				Case AlverixDialogButtons.OKCancel
					Me.AddDialogButton(GetButtonText(_primaryButtonText, "OK"), AlverixDialogResult.OK, isDefault:=True, isCancel:=False, isPrimary:=True)
					Me.AddDialogButton(GetButtonText(_secondaryButtonText, "Cancel"), AlverixDialogResult.Cancel, isDefault:=False, isCancel:=True, isPrimary:=False)

				Case AlverixDialogButtons.YesNo
					Me.AddDialogButton(GetButtonText(_primaryButtonText, "Yes"), AlverixDialogResult.Yes, isDefault:=True, isCancel:=False, isPrimary:=True)
					Me.AddDialogButton(GetButtonText(_secondaryButtonText, "No"), AlverixDialogResult.No, isDefault:=False, isCancel:=True, isPrimary:=False)

				Case AlverixDialogButtons.YesNoCancel
					' Only Cancel is the cancel button here, so Esc never yields No.
					Me.AddDialogButton("Yes", AlverixDialogResult.Yes, isDefault:=True, isCancel:=False, isPrimary:=True)
					Me.AddDialogButton("No", AlverixDialogResult.No, isDefault:=False, isCancel:=False, isPrimary:=False)
					Me.AddDialogButton("Cancel", AlverixDialogResult.Cancel, isDefault:=False, isCancel:=True, isPrimary:=False)

			End Select

		End Sub

		Private Shared Function GetButtonText(value As String, fallback As String) As String

			' For example, "  Save  " becomes "Save", while Nothing or "   " gives the fallback.
			Return If(String.IsNullOrWhiteSpace(value), fallback, value.Trim())

		End Function

		Private Sub AddDialogButton(caption As String, result As AlverixDialogResult, isDefault As Boolean, isCancel As Boolean, isPrimary As Boolean)

			Dim button As New System.Windows.Controls.Button() With {
				.Content = caption,
				.IsDefault = isDefault,
				.IsCancel = isCancel,
				.Tag = result
			}

			button.Style = TryCast(FindResource("AlverixDialogButtonStyle"), Style)
			If isPrimary Then
				' Only the primary button is accented. A Danger dialog swaps the accent for the
				' error brush and also fills the button's background.
				Dim accentBrush As Brush = If(_icon = AlverixDialogIcon.Danger, GetBrush("EventSeverityErrorBrush"), GetBrush("AccentBrush"))
				button.Foreground = accentBrush
				button.BorderBrush = accentBrush
				If _icon = AlverixDialogIcon.Danger Then
					button.Background = GetBrush("EventSeverityErrorBackgroundBrush")
				End If
			End If
			AddHandler button.Click, AddressOf Me.DialogButton_Click
			Me.ButtonPanel.Children.Add(button)

		End Sub

		Private Sub DialogButton_Click(sender As Object, e As RoutedEventArgs)

			Dim button As System.Windows.Controls.Button = TryCast(sender, System.Windows.Controls.Button)
			If button IsNot Nothing AndAlso button.Tag IsNot Nothing Then
				' Tag holds the result boxed by AddDialogButton. A missing Tag leaves Result as
				' None, so OnClosing supplies the escape result.
				Me.Result = CType(button.Tag, AlverixDialogResult)
			End If

			' DialogResult is True for every button, including Cancel and No, so the actual choice
			' is carried only by Result.
			Me.DialogResult = True
			Me.Close()

		End Sub

		Protected Overrides Sub OnClosing(e As CancelEventArgs)

			' For example, closing a YesNo dialog from the title bar leaves Result at None, and
			' this sets it to No.
			If Me.Result = AlverixDialogResult.None Then
				Me.Result = GetEscapeResult(_buttons)
			End If
			MyBase.OnClosing(e)

		End Sub

		Private Shared Function GetEscapeResult(buttons As AlverixDialogButtons) As AlverixDialogResult

			Select Case buttons
				Case AlverixDialogButtons.OK
					Return AlverixDialogResult.OK
				Case AlverixDialogButtons.OKCancel, AlverixDialogButtons.YesNoCancel
					Return AlverixDialogResult.Cancel
				Case AlverixDialogButtons.YesNo
					Return AlverixDialogResult.No
				' A button set not listed above leaves Result as None.
				Case Else
					Return AlverixDialogResult.None
			End Select

		End Function

		Private Shared Function GetBrush(resourceKey As String) As Brush

			' The lookup uses application resources, not this window's own resources, and any key
			' that is not a Brush gives Transparent.
			Dim brush As Brush = TryCast(Application.Current.TryFindResource(resourceKey), Brush)
			If brush IsNot Nothing Then
				Return brush
			End If
			Return Brushes.Transparent

		End Function

	End Class

End Namespace
