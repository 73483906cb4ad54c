Imports Alverix.Studio.Services
Imports Microsoft.Win32

Namespace Shell

''' <summary>
''' One file in the Server's file cache that the send dialog offers instead of a local file.
''' </summary>
Friend NotInheritable Class CachedFileChoice
	Public Property PayloadId As Guid
	Public Property FileName As String = String.Empty
	Public Property SizeBytes As Long

	Public Overrides Function ToString() As String
		Return String.Format("{0} ({1:N0} bytes)", FileName, SizeBytes)
	End Function
End Class

''' <summary>
''' Asks for what to send to the selected devices: a local file (uploaded first) or a file already
''' in the Server's cache, the destination path on the device and whether to overwrite. The caller
''' reads the choices after ShowDialog returns True and starts the send itself.
''' </summary>
Friend NotInheritable Class SendFileDialog
	Inherits Window
	Private ReadOnly _localFileRadio As RadioButton
	Private ReadOnly _cachedFileRadio As RadioButton
	Private ReadOnly _sourcePathBox As TextBox
	Private ReadOnly _cachedFileList As ComboBox
	Private ReadOnly _destinationBox As TextBox
	Private ReadOnly _overwriteCheckBox As CheckBox
	Private ReadOnly _errorText As TextBlock

	Public Sub New(targetDisplay As String, cachedFiles As IEnumerable(Of CachedFileChoice))
		NativeWindowChromeThemeService.Attach(Me)
		Title = "Send File"
		Width = 520
		SizeToContent = SizeToContent.Height
		WindowStartupLocation = WindowStartupLocation.CenterOwner
		ResizeMode = ResizeMode.NoResize
		SetResourceReference(BackgroundProperty, "WindowBackgroundBrush")

		Dim root As New StackPanel With {.Margin = New Thickness(14)}
		Content = root
		root.Children.Add(New TextBlock With {
			.Text = String.Format("Send a file to {0}.", If(targetDisplay, "the selected devices")),
			.Margin = New Thickness(0, 0, 0, 10),
			.TextWrapping = TextWrapping.Wrap
		})

		_localFileRadio = New RadioButton With {.Content = "Local file", .IsChecked = True, .Margin = New Thickness(0, 0, 0, 4)}
		root.Children.Add(_localFileRadio)
		Dim localRow As New DockPanel With {.Margin = New Thickness(18, 0, 0, 8)}
		Dim browseButton As New Button With {.Content = "Browse...", .MinWidth = 80, .Margin = New Thickness(6, 0, 0, 0)}
		AddHandler browseButton.Click, AddressOf BrowseButton_Click
		DockPanel.SetDock(browseButton, Dock.Right)
		localRow.Children.Add(browseButton)
		_sourcePathBox = New TextBox()
		localRow.Children.Add(_sourcePathBox)
		root.Children.Add(localRow)

		Dim choices = If(cachedFiles, Enumerable.Empty(Of CachedFileChoice)()).Where(Function(choice) choice IsNot Nothing AndAlso choice.PayloadId <> Guid.Empty).ToList()
		_cachedFileRadio = New RadioButton With {
			.Content = "File from the Server file cache",
			.IsEnabled = choices.Count > 0,
			.Margin = New Thickness(0, 0, 0, 4)
		}
		root.Children.Add(_cachedFileRadio)
		_cachedFileList = New ComboBox With {
			.ItemsSource = choices,
			.IsEnabled = False,
			.Margin = New Thickness(18, 0, 0, 8)
		}
		root.Children.Add(_cachedFileList)
		' Only the chosen source's input is enabled, so the values read later always match the mode.
		AddHandler _cachedFileRadio.Checked, Sub() UpdateSourceInputs()
		AddHandler _localFileRadio.Checked, Sub() UpdateSourceInputs()

		root.Children.Add(New TextBlock With {.Text = "Destination path on the device (optional)", .Margin = New Thickness(0, 4, 0, 4)})
		_destinationBox = New TextBox With {.Margin = New Thickness(0, 0, 0, 8)}
		root.Children.Add(_destinationBox)
		_overwriteCheckBox = New CheckBox With {.Content = "Overwrite an existing file", .Margin = New Thickness(0, 0, 0, 8)}
		root.Children.Add(_overwriteCheckBox)

		_errorText = New TextBlock With {
			.Margin = New Thickness(0, 0, 0, 8),
			.TextWrapping = TextWrapping.Wrap,
			.Visibility = Visibility.Collapsed,
			.Foreground = Brushes.IndianRed
		}
		root.Children.Add(_errorText)

		Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
		Dim sendButton As New Button With {.Content = "Send", .MinWidth = 80, .Margin = New Thickness(0, 0, 8, 0), .IsDefault = True}
		AddHandler sendButton.Click, AddressOf SendButton_Click
		buttons.Children.Add(sendButton)
		buttons.Children.Add(New Button With {.Content = "Cancel", .MinWidth = 80, .IsCancel = True})
		root.Children.Add(buttons)
	End Sub

	Public ReadOnly Property IsCachedFileMode As Boolean
		Get
			Return _cachedFileRadio.IsChecked = True
		End Get
	End Property

	Public ReadOnly Property SourceFilePath As String
		Get
			Return If(_sourcePathBox.Text, String.Empty).Trim()
		End Get
	End Property

	Public ReadOnly Property SelectedCachedFile As CachedFileChoice
		Get
			Return If(IsCachedFileMode, TryCast(_cachedFileList.SelectedItem, CachedFileChoice), Nothing)
		End Get
	End Property

	Public ReadOnly Property DestinationPath As String
		Get
			Return If(_destinationBox.Text, String.Empty).Trim()
		End Get
	End Property

	Public ReadOnly Property Overwrite As Boolean
		Get
			Return _overwriteCheckBox.IsChecked = True
		End Get
	End Property

	Private Sub UpdateSourceInputs()
		_sourcePathBox.IsEnabled = Not IsCachedFileMode
		_cachedFileList.IsEnabled = IsCachedFileMode
		If IsCachedFileMode AndAlso _cachedFileList.SelectedIndex < 0 AndAlso _cachedFileList.Items.Count > 0 Then
			_cachedFileList.SelectedIndex = 0
		End If
	End Sub

	Private Sub BrowseButton_Click(sender As Object, e As RoutedEventArgs)
		Dim picker As New OpenFileDialog With {.Title = "Select a file to send", .CheckFileExists = True}
		If picker.ShowDialog(Me) = True Then
			_sourcePathBox.Text = picker.FileName
		End If
	End Sub

	Private Sub SendButton_Click(sender As Object, e As RoutedEventArgs)
		Dim validationMessage As String = String.Empty
		If IsCachedFileMode Then
			If SelectedCachedFile Is Nothing Then validationMessage = "Select a cached file."
		ElseIf String.IsNullOrWhiteSpace(SourceFilePath) Then
			validationMessage = "Select a local file."
		ElseIf Not IO.File.Exists(SourceFilePath) Then
			validationMessage = "The local file was not found."
		End If

		If Not String.IsNullOrEmpty(validationMessage) Then
			_errorText.Text = validationMessage
			_errorText.Visibility = Visibility.Visible
			Return
		End If

		DialogResult = True
		Close()
	End Sub
End Class
End Namespace
