' Shows a modal window asking for a group name, built in code as a four-row grid: prompt, text
' box, a hidden error line, and OK/Cancel buttons. The caller reads GroupName, the trimmed box
' text, after the window closes. OK validates that name and only then sets DialogResult to True
' and closes. On failure it shows the message and refocuses the box. Cancel closes through
' IsCancel, so DialogResult is never True on that path.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Alverix.Studio.Services

Namespace Shell
Friend NotInheritable Class GroupNameDialog
	Inherits Window
	Private ReadOnly _nameBox As TextBox
	Private ReadOnly _errorText As TextBlock

	Public Sub New(titleText As String, promptText As String, initialName As String)
		NativeWindowChromeThemeService.Attach(Me)
		Title = If(titleText, "Group")
		Width = 360
		Height = 180
		MinWidth = 320
		MinHeight = 170
		WindowStartupLocation = WindowStartupLocation.CenterOwner
		ResizeMode = ResizeMode.NoResize
		' A resource reference rather than a one-time lookup, so the background follows the brush
		' if the resource is replaced later.
		SetResourceReference(BackgroundProperty, "WindowBackgroundBrush")

		Dim root As New Grid With {.Margin = New Thickness(14)}
		root.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
		root.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
		root.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
		root.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
		Content = root

		Dim label As New TextBlock With {
			.Text = If(promptText, "Group name"),
			.Margin = New Thickness(0, 0, 0, 6),
			.TextWrapping = TextWrapping.Wrap
		}
		Grid.SetRow(label, 0)
		root.Children.Add(label)

		_nameBox = New TextBox With {
			.Text = If(initialName, String.Empty),
			.Margin = New Thickness(0, 0, 0, 6)
		}
		Grid.SetRow(_nameBox, 1)
		root.Children.Add(_nameBox)

		' Collapsed at first, so its Auto row takes no height until a validation message appears.
		_errorText = New TextBlock With {
			.Text = String.Empty,
			.Margin = New Thickness(0, 0, 0, 10),
			.TextWrapping = TextWrapping.Wrap,
			.Visibility = Visibility.Collapsed,
			.Foreground = Brushes.IndianRed
		}
		Grid.SetRow(_errorText, 2)
		root.Children.Add(_errorText)

		Dim buttons As New StackPanel With {
			.Orientation = Orientation.Horizontal,
			.HorizontalAlignment = HorizontalAlignment.Right
		}
		' IsDefault lets Enter run the same validation; IsCancel on Cancel lets Escape close.
		Dim okButton As New Button With {
			.Content = "OK",
			.MinWidth = 80,
			.Margin = New Thickness(0, 0, 8, 0),
			.IsDefault = True
		}
		AddHandler okButton.Click, AddressOf OkButton_Click
		Dim cancelButton As New Button With {
			.Content = "Cancel",
			.MinWidth = 80,
			.IsCancel = True
		}
		buttons.Children.Add(okButton)
		buttons.Children.Add(cancelButton)
		Grid.SetRow(buttons, 3)
		root.Children.Add(buttons)

		' Deferred to Loaded because the box is not in a shown window during the constructor.
		' Selecting all lets typing replace the initial name.
		AddHandler Loaded, Sub()
							_nameBox.Focus()
							_nameBox.SelectAll()
						End Sub
	End Sub

	Public ReadOnly Property GroupName As String
		Get
			' Validation uses this trimmed value, so "  Team A " is accepted as "Team A" and
			' whitespace alone counts as blank.
			Return If(_nameBox.Text, String.Empty).Trim()
		End Get
	End Property

	Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs)
		Dim validationMessage = GetGroupNameValidationMessage(GroupName)
		If Not String.IsNullOrEmpty(validationMessage) Then
			_errorText.Text = validationMessage
			_errorText.Visibility = Visibility.Visible
			_nameBox.Focus()
			Return
		End If

		DialogResult = True
		Close()
	End Sub

	''' <summary>
	''' Returns an empty string when the name passes, otherwise the first failing rule's message:
	''' blank, then length, then each character in order.
	''' </summary>
	Private Shared Function GetGroupNameValidationMessage(candidateName As String) As String
		If String.IsNullOrWhiteSpace(candidateName) Then
			Return "Enter a group name."
		End If

		If candidateName.Length > 64 Then
			Return "Group names must be 64 characters or fewer."
		End If

		For Each character In candidateName
			If Char.IsControl(character) Then
				Return "Group names cannot contain control characters."
			End If

			Select Case character
				Case """"c, "*"c, "/"c, ":"c, "<"c, ">"c, "?"c, "\"c, "|"c
					Return "Group names cannot contain / \ : * ? "" < > |."
			End Select
		Next

		Return String.Empty
	End Function
End Class
End Namespace
