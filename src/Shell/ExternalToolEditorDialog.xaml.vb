' Builds, entirely in code, a modal WPF dialog for adding or editing an external tool definition.
' The constructor takes the tool to edit, or a default personal tool when none is given, then
' builds the form and fills it from that tool. Callers read the edited result back through Tool,
' which merges the current inputs with the fields the form cannot change. Save checks the inputs
' and closes with a true result, while read-only mode turns Save into Close with a false result.
' The permission flags decide which visibility choices appear and which status messages show.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services

Namespace Shell
Public NotInheritable Class ExternalToolEditorDialog
    Inherits Window

    Private ReadOnly _nameBox As TextBox = New System.Windows.Controls.TextBox()
    Private ReadOnly _commandBox As TextBox = New System.Windows.Controls.TextBox()
    Private ReadOnly _visibilityBox As ComboBox = New System.Windows.Controls.ComboBox()
    Private ReadOnly _managedDeviceCheck As CheckBox = New CheckBox With {.Content = "Managed Alverix devices"}
    Private ReadOnly _scanCheck As CheckBox = New CheckBox With {.Content = "Network scan results"}
    Private ReadOnly _statusText As TextBlock = New System.Windows.Controls.TextBlock()
    Private ReadOnly _canManageGlobal As Boolean
    Private ReadOnly _isReadOnly As Boolean
    ''' <summary>
    ''' Holds the tool passed in, or the default one, so that fields the form cannot edit can be
    ''' copied unchanged into Tool.
    ''' </summary>
    Private ReadOnly _originalTool As ExternalToolDto

    Public Sub New(ByVal tool As ExternalToolDto, ByVal canManageGlobal As Boolean, ByVal canManageOwn As Boolean, ByVal isReadOnly As Boolean)
        ' A null tool becomes a new personal, enabled tool for managed devices; its ToolId is left
        ' at Guid.Empty, which makes the title below read "Add External Tool".
        _originalTool = If(tool, New ExternalToolDto With {.Visibility = "Personal", .Enabled = True, .AvailableOnManagedDevices = True})
        _canManageGlobal = canManageGlobal
        _isReadOnly = isReadOnly
        Title = If(_originalTool.ToolId = Guid.Empty, "Add External Tool", "Edit External Tool")
        MinWidth = 560.0R
        Width = 640.0R
        SizeToContent = SizeToContent.Height
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ResizeMode = ResizeMode.NoResize
        ShowInTaskbar = False
        ' A resource reference, not a fixed brush, so the background follows later changes to the
        ' WindowBackgroundBrush resource.
        SetResourceReference(Control.BackgroundProperty, "WindowBackgroundBrush")
        NativeWindowChromeThemeService.Attach(Me)
        ' BuildContent must run before LoadTool, because SelectVisibility only finds the
        ' visibility items BuildContent adds; LoadTool's read-only message also replaces any
        ' permission message set here.
        Content = BuildContent(canManageOwn)
        LoadTool()
    End Sub

    ''' <summary>
    ''' Visibility comes from GetSelectedVisibility, so it reads "Personal" when no visibility item
    ''' is selected.
    ''' </summary>
    Public ReadOnly Property Tool As ExternalToolDto
        Get
            ' Each read builds a new DTO from the current inputs. Id, enabled state,
            ' owner, sort order and timestamps are copied from the tool passed in.
            Return New ExternalToolDto With {.ToolId = _originalTool.ToolId, .Visibility = GetSelectedVisibility(), .OwnerUserId = _originalTool.OwnerUserId, .Name = _nameBox.Text, .CommandTemplate = _commandBox.Text, .AvailableOnManagedDevices = _managedDeviceCheck.IsChecked.GetValueOrDefault(False), .AvailableOnNetworkScanResults = _scanCheck.IsChecked.GetValueOrDefault(False), .Enabled = _originalTool.Enabled, .SortOrder = _originalTool.SortOrder, .CreatedByUserId = _originalTool.CreatedByUserId, .CreatedUtc = _originalTool.CreatedUtc, .UpdatedUtc = _originalTool.UpdatedUtc}
        End Get
    End Property

    Private Function BuildContent(ByVal canManageOwn As Boolean) As FrameworkElement
        Dim rootGrid As Grid = New Grid()
        rootGrid.Margin = New Thickness(18.0R)
        rootGrid.SetResourceReference(TextElement.ForegroundProperty, "PrimaryTextBrush")
        ' Root rows: row 0 holds the form, row 1 the status text and row 2 the buttons.
        Dim rowDefinitions As RowDefinitionCollection = rootGrid.RowDefinitions
        rowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        rowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        rowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        rowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        rowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        Dim formGrid As Grid = New Grid()
        Dim columnDefinitions As ColumnDefinitionCollection = formGrid.ColumnDefinitions
        ' A fixed 150-unit label column; the input column takes all remaining width.
        columnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(150.0R)})
        columnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1.0R, GridUnitType.Star)})

        ' One auto-height row for each field: name, command, variable picker, availability and
        ' visibility.
        For i As Integer = 0 To 4
            formGrid.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        Next

        AddLabel(formGrid, "Name", 0)
        Grid.SetRow(_nameBox, 0)
        Grid.SetColumn(_nameBox, 1)
        _nameBox.Margin = New Thickness(0.0R, 0.0R, 0.0R, 10.0R)
        formGrid.Children.Add(_nameBox)
        AddLabel(formGrid, "Launch command", 1)
        Grid.SetRow(_commandBox, 1)
        Grid.SetColumn(_commandBox, 1)
        _commandBox.Margin = New Thickness(0.0R, 0.0R, 0.0R, 8.0R)
        formGrid.Children.Add(_commandBox)
        AddLabel(formGrid, "Variable", 2)
        Dim tokenBox As ComboBox = New ComboBox()
        tokenBox.Margin = New Thickness(0.0R, 0.0R, 0.0R, 10.0R)

        For Each item As ComboBoxItem In BuildTokenItems()
            tokenBox.Items.Add(item)
        Next

        ' Picking a variable inserts its Tag at the caret and then clears the selection, so the
        ' same variable can be picked again; the clearing raises this handler once more with no
        ' selected item, and nothing is inserted.
        AddHandler tokenBox.SelectionChanged, Sub()
                                                  Dim selectedItem As ComboBoxItem = TryCast(tokenBox.SelectedItem, ComboBoxItem)
                                                  Dim text As String = TryCast(selectedItem?.Tag, String)

                                                  If Not String.IsNullOrWhiteSpace(text) Then
                                                      InsertCommandToken(text)
                                                  End If

                                                  tokenBox.SelectedIndex = -1
                                              End Sub
        Grid.SetRow(tokenBox, 2)
        Grid.SetColumn(tokenBox, 1)
        formGrid.Children.Add(tokenBox)
        AddLabel(formGrid, "Available on", 3)
        Dim availablePanel As StackPanel = New StackPanel With {.Orientation = Orientation.Horizontal}
        availablePanel.Margin = New Thickness(0.0R, 0.0R, 0.0R, 10.0R)
        _managedDeviceCheck.Margin = New Thickness(0.0R, 0.0R, 18.0R, 0.0R)
        availablePanel.Children.Add(_managedDeviceCheck)
        availablePanel.Children.Add(_scanCheck)
        Grid.SetRow(availablePanel, 3)
        Grid.SetColumn(availablePanel, 1)
        formGrid.Children.Add(availablePanel)
        AddLabel(formGrid, "Visibility", 4)
        _visibilityBox.Width = 180.0R
        _visibilityBox.HorizontalAlignment = HorizontalAlignment.Left
        _visibilityBox.Items.Add(New ComboBoxItem With {.Content = "Personal", .Tag = "Personal"})

        ' Global is offered only to users who may manage global tools; for other users an existing
        ' Global tool finds no match in SelectVisibility and shows Personal instead.
        If _canManageGlobal Then
            _visibilityBox.Items.Add(New ComboBoxItem With {.Content = "Global", .Tag = "Global"})
        End If

        ' Visibility can be changed only by a user who may manage global tools and only when the
        ' dialog is editable.
        _visibilityBox.IsEnabled = (_canManageGlobal AndAlso Not _isReadOnly)
        Grid.SetRow(_visibilityBox, 4)
        Grid.SetColumn(_visibilityBox, 1)
        formGrid.Children.Add(_visibilityBox)
        rootGrid.Children.Add(formGrid)
        _statusText.SetResourceReference(TextBlock.ForegroundProperty, "SecondaryTextBrush")
        _statusText.Margin = New Thickness(0.0R, 12.0R, 0.0R, 0.0R)
        _statusText.TextWrapping = TextWrapping.Wrap
        Grid.SetRow(_statusText, 1)
        rootGrid.Children.Add(_statusText)
        Dim buttonPanel As StackPanel = New StackPanel With {.Orientation = Orientation.Horizontal}
        buttonPanel.HorizontalAlignment = HorizontalAlignment.Right
        buttonPanel.Margin = New Thickness(0.0R, 18.0R, 0.0R, 0.0R)
        ' IsDefault lets Enter trigger SaveButton_Click; in read-only mode the same button is
        ' captioned Close and Cancel is never added.
        Dim saveButton As Button = New Button With {.Content = If(_isReadOnly, "Close", "Save"), .MinWidth = 90.0R, .IsDefault = True}
        Dim cancelButton As Button = New Button With {.Content = "Cancel", .MinWidth = 90.0R, .Margin = New Thickness(8.0R, 0.0R, 0.0R, 0.0R), .IsCancel = True}
        AddHandler saveButton.Click, AddressOf SaveButton_Click
        buttonPanel.Children.Add(saveButton)

        If Not _isReadOnly Then
            buttonPanel.Children.Add(cancelButton)
        End If

        Grid.SetRow(buttonPanel, 2)
        rootGrid.Children.Add(buttonPanel)
        _nameBox.IsReadOnly = _isReadOnly
        _commandBox.IsReadOnly = _isReadOnly
        _managedDeviceCheck.IsEnabled = Not _isReadOnly
        _scanCheck.IsEnabled = Not _isReadOnly

        ' Shown when the user may manage neither own nor global tools; LoadTool replaces it with
        ' the read-only message when the dialog is read-only.
        If Not canManageOwn AndAlso Not _canManageGlobal Then
            _statusText.Text = "You do not have permission to save External Tools."
        End If

        Dim contentBorder As Border = New Border With {.Padding = New Thickness(0.0R)}
        contentBorder.Child = rootGrid
        contentBorder.SetResourceReference(Border.BackgroundProperty, "PanelBackgroundBrush")
        contentBorder.SetResourceReference(TextElement.ForegroundProperty, "PrimaryTextBrush")
        Return contentBorder
    End Function

    ''' <summary>
    ''' Puts a themed caption in column 0 of the given row, next to the input in column 1.
    ''' </summary>
    Private Shared Sub AddLabel(ByVal targetGrid As Grid, ByVal text As String, ByVal row As Integer)
        Dim label As TextBlock = New TextBlock With {
        .Text = text,
        .Margin = New Thickness(0.0R, 3.0R, 12.0R, 10.0R),
        .VerticalAlignment = VerticalAlignment.Center
    }
        label.SetResourceReference(TextBlock.ForegroundProperty, "PrimaryTextBrush")
        Grid.SetRow(label, row)
        Grid.SetColumn(label, 0)
        targetGrid.Children.Add(label)
    End Sub

    ''' <summary>
    ''' Copies the tool's values into the controls; unknown or null visibility values fall back to
    ''' the first item.
    ''' </summary>
    Private Sub LoadTool()
        _nameBox.Text = _originalTool.Name
        _commandBox.Text = _originalTool.CommandTemplate
        _managedDeviceCheck.IsChecked = _originalTool.AvailableOnManagedDevices
        _scanCheck.IsChecked = _originalTool.AvailableOnNetworkScanResults
        SelectVisibility(_originalTool.Visibility)

        If _isReadOnly Then
            _statusText.Text = "This External Tool is read-only for your role."
        End If
    End Sub

    ''' <summary>
    ''' Checks run in order (name, then command, then availability), and only the first failure is
    ''' reported, leaving the dialog open; setting DialogResult closes a dialog shown with
    ''' ShowDialog.
    ''' </summary>
    Private Sub SaveButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If _isReadOnly Then
            DialogResult = False
        Else
            If String.IsNullOrWhiteSpace(_nameBox.Text) Then
                _statusText.Text = "Name is required."
                _nameBox.Focus()
            ElseIf String.IsNullOrWhiteSpace(_commandBox.Text) Then
                _statusText.Text = "Launch command is required."
                _commandBox.Focus()
            ElseIf Not _managedDeviceCheck.IsChecked.GetValueOrDefault(False) AndAlso Not _scanCheck.IsChecked.GetValueOrDefault(False) Then
                _statusText.Text = "Select at least one Available On option."
            Else
                DialogResult = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Inserts the token at the caret and puts the caret just after it, because assigning Text
    ''' moves the caret. For example, "ping " with the caret at 5 and "{ip}" gives "ping {ip}" with
    ''' the caret at 9. Selected text is kept, and the token goes in front of it.
    ''' </summary>
    Private Sub InsertCommandToken(ByVal token As String)
        Dim selectionStart As Integer = _commandBox.SelectionStart
        Dim text As String = If(_commandBox.Text, String.Empty)
        _commandBox.Text = text.Insert(selectionStart, token)
        _commandBox.SelectionStart = selectionStart + token.Length
        _commandBox.Focus()
    End Sub

    Private Function GetSelectedVisibility() As String
        ' The selected item's Tag string is returned, or "Personal" when nothing is selected.
        Return If(TryCast(TryCast(_visibilityBox.SelectedItem, ComboBoxItem)?.Tag, String), "Personal")
    End Function

    ''' <summary>
    ''' Tags are matched ignoring case, so "global" selects the Global item; a value with no match
    ''' selects index 0, which is always Personal.
    ''' </summary>
    Private Sub SelectVisibility(ByVal value As String)
        For Each item As ComboBoxItem In _visibilityBox.Items.OfType(Of ComboBoxItem)()
            If String.Equals(TryCast(item.Tag, String), value, StringComparison.OrdinalIgnoreCase) Then
                _visibilityBox.SelectedItem = item
                Exit Sub
            End If
        Next

        _visibilityBox.SelectedIndex = 0
    End Sub

    Private Shared Function BuildTokenItems() As List(Of ComboBoxItem)
        ' Entries that do not start with "{" are group headings ("Common", "Managed Device",
        ' "Network Scan", "Aliases"), and the tokens after each one belong to that group.
        Dim tokens() As String = {"Common", "{ip}", "{hostname}", "{mac}", "{displayName}", "Managed Device", "{device.id}", "{device.name}", "{device.fqdn}", "{device.ip}", "{device.lastKnownIp}", "{device.mac}", "{device.status}", "{device.username}", "{device.domain}", "{device.os}", "{device.serial}", "{device.manufacturer}", "{device.model}", "Network Scan", "{scan.ip}", "{scan.hostname}", "{scan.mac}", "{scan.vendor}", "{scan.openPorts}", "{scan.firstSeenUtc}", "{scan.lastSeenUtc}", "Aliases", "{name}", "{deviceName}", "{username}"}
        Dim items As List(Of ComboBoxItem) = New List(Of ComboBoxItem)()

        For Each text As String In tokens
            ' Tokens carry their text in Tag for the selection handler; headings are disabled and
            ' have no Tag, so they can't be chosen and insert nothing.
            If text.StartsWith("{", StringComparison.Ordinal) Then
                items.Add(New ComboBoxItem With {.Content = text, .Tag = text})
            Else
                items.Add(New ComboBoxItem With {.Content = text, .IsEnabled = False})
            End If
        Next

        Return items
    End Function
End Class
End Namespace
