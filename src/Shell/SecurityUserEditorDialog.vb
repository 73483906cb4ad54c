' Builds a modal WPF window, entirely in code, for creating a security user or editing an existing
' one, and exposes the entered values through read-only properties once the dialog closes. The
' constructor lays out the fields and a role grid backed by an observable list of per-role rows
' whose checkboxes write straight back to those rows. Every text or password change reruns the
' same validation, which toggles the Save button and shows the message. Save runs it once more,
' focuses the matching field, and only sets DialogResult when no message comes back.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Media
Imports Alverix.Protocol.Admin

Namespace Shell

    Friend NotInheritable Class SecurityUserEditorDialog
        Inherits Window

        ''' <summary>
        ''' Fixed from whether the constructor got a null user; it selects the title, window size,
        ''' button text, whether password fields are shown, and whether the password is validated.
        ''' </summary>
        Private ReadOnly _isNewUser As Boolean
        Private ReadOnly _usernameBox As TextBox
        Private ReadOnly _displayNameBox As TextBox
        Private ReadOnly _enabledCheckBox As CheckBox
        ''' <summary>
        ''' In edit mode both password boxes are created but never placed in the layout, so Password
        ''' and ValidateForm always have a non-null control to read.
        ''' </summary>
        Private ReadOnly _passwordBox As PasswordBox
        Private ReadOnly _confirmPasswordBox As PasswordBox
        ''' <summary>
        ''' One row per role passed to the constructor, sorted by name; AssignedRoleNames is read
        ''' back from these rows after the dialog closes.
        ''' </summary>
        Private ReadOnly _roleRows As ObservableCollection(Of RoleAssignmentOption)
        Private ReadOnly _errorText As TextBlock
        Private ReadOnly _saveButton As Button

        Public Sub New(user As SecurityUserDto, roles As IEnumerable(Of SecurityRoleDto))
            Alverix.Studio.Services.NativeWindowChromeThemeService.Attach(Me)
            ' Create mode is chosen purely by a null user, so every later "user?." access falls
            ' back to create-mode defaults.
            _isNewUser = user Is Nothing
            Title = If(_isNewUser, "Create User", "Edit User")
            Width = 620
            ' Create mode is taller because it adds a label row and an input row for the two
            ' password boxes.
            Height = If(_isNewUser, 650, 570)
            MinWidth = 560
            MinHeight = If(_isNewUser, 600, 520)
            WindowStartupLocation = WindowStartupLocation.CenterOwner
            ResizeMode = ResizeMode.CanResizeWithGrip
            SetResourceReference(BackgroundProperty, "WindowBackgroundBrush")

            ' Matching ignores case, so a user holding "admin" gets the "Admin" role ticked. Role
            ' names the user holds that are missing from the roles list get no row and are dropped
            ' from AssignedRoleNames.
            Dim assignedRoles = New HashSet(Of String)(If(user?.Roles, New List(Of String)()), StringComparer.OrdinalIgnoreCase)
            ' A null roles argument yields an empty grid rather than an exception; each row is
            ' pre-checked from the case-insensitive set above.
            _roleRows = New ObservableCollection(Of RoleAssignmentOption)(
                    If(roles, Enumerable.Empty(Of SecurityRoleDto)()).
                        OrderBy(Function(role) role.Name, StringComparer.OrdinalIgnoreCase).
                        Select(Function(role) New RoleAssignmentOption(role, assignedRoles.Contains(role.Name))))

            ' Root rows, top to bottom: title, field grid, Enabled checkbox, roles label, roles
            ' grid (the only star row, so it takes spare height), and footer.
            Dim rootGrid = New System.Windows.Controls.Grid() With {.Margin = New Thickness(18)}
            With rootGrid.RowDefinitions
                .Add(New RowDefinition() With {.Height = GridLength.Auto})
                .Add(New RowDefinition() With {.Height = GridLength.Auto})
                .Add(New RowDefinition() With {.Height = GridLength.Auto})
                .Add(New RowDefinition() With {.Height = GridLength.Auto})
                .Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})
                .Add(New RowDefinition() With {.Height = GridLength.Auto})
            End With

            ' Title must already be set, because the heading copies its current text once and is
            ' not bound to it.
            Dim titleText = New System.Windows.Controls.TextBlock() With {
            .Text = Me.Title,
            .FontSize = 20,
            .FontWeight = FontWeights.SemiBold,
            .Margin = New Thickness(0, 0, 0, 14)}
            rootGrid.Children.Add(titleText)

            ' Two equal star columns with a 12-pixel gap; rows 0 and 2 hold labels, rows 1 and 3
            ' hold inputs.
            Dim fields = New System.Windows.Controls.Grid()
            With fields.ColumnDefinitions
                .Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
                .Add(New ColumnDefinition() With {.Width = New GridLength(12)})
                .Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
            End With
            With fields.RowDefinitions
                .Add(New RowDefinition() With {.Height = GridLength.Auto})
                .Add(New RowDefinition() With {.Height = GridLength.Auto})
                .Add(New RowDefinition() With {.Height = GridLength.Auto})
                .Add(New RowDefinition() With {.Height = GridLength.Auto})
            End With

            AddLabel(fields, "Username", 0, 0)
            _usernameBox = New TextBox() With {.Text = If(user?.Username, String.Empty), .Margin = New Thickness(0, 4, 0, 12)}
            ' Protected users keep their username read-only; new users and unprotected users can
            ' edit it.
            _usernameBox.IsReadOnly = user IsNot Nothing AndAlso user.IsProtected
            If user IsNot Nothing AndAlso user.IsProtected Then _usernameBox.ToolTip = "Protected administrators cannot be renamed."
            System.Windows.Controls.Grid.SetRow(_usernameBox, 1)
            fields.Children.Add(_usernameBox)

            AddLabel(fields, "Name", 0, 2)
            _displayNameBox = New TextBox() With {.Text = If(user?.DisplayName, String.Empty), .Margin = New Thickness(0, 4, 0, 12)}
            System.Windows.Controls.Grid.SetRow(_displayNameBox, 1)
            System.Windows.Controls.Grid.SetColumn(_displayNameBox, 2)
            fields.Children.Add(_displayNameBox)

            ' Validation depends on these handlers; without them, typing a password would leave
            ' Save disabled from the initial check.
            If _isNewUser Then
                AddLabel(fields, "Temporary password", 2, 0)
                _passwordBox = New PasswordBox() With {.Margin = New Thickness(0, 4, 0, 12)}
                AddHandler _passwordBox.PasswordChanged, AddressOf Field_Changed
                System.Windows.Controls.Grid.SetRow(_passwordBox, 3)
                fields.Children.Add(_passwordBox)

                AddLabel(fields, "Confirm password", 2, 2)
                _confirmPasswordBox = New PasswordBox() With {.Margin = New Thickness(0, 4, 0, 12)}
                AddHandler _confirmPasswordBox.PasswordChanged, AddressOf Field_Changed
                System.Windows.Controls.Grid.SetRow(_confirmPasswordBox, 3)
                System.Windows.Controls.Grid.SetColumn(_confirmPasswordBox, 2)
                fields.Children.Add(_confirmPasswordBox)
            Else
                _passwordBox = New PasswordBox()
                _confirmPasswordBox = New PasswordBox()
            End If

            System.Windows.Controls.Grid.SetRow(fields, 1)
            rootGrid.Children.Add(fields)

            ' Handlers are attached only after the initial text is set, so seeding the boxes does
            ' not trigger validation with a half-built window.
            AddHandler _usernameBox.TextChanged, AddressOf Field_Changed
            AddHandler _displayNameBox.TextChanged, AddressOf Field_Changed

            ' A new user starts enabled because the null-conditional yields Nothing and falls back
            ' to True.
            _enabledCheckBox = New CheckBox() With {
            .Content = CObj("Enabled"),
            .IsChecked = If(user?.IsEnabled, True),
            .Margin = New Thickness(0, 0, 0, 12)}
            ' Protected users cannot be disabled here; the box stays checked with whatever value
            ' the user already had.
            If user IsNot Nothing AndAlso user.IsProtected Then
                _enabledCheckBox.IsEnabled = False
                _enabledCheckBox.ToolTip = "Protected administrators cannot be disabled."
            End If
            System.Windows.Controls.Grid.SetRow(_enabledCheckBox, 2)
            rootGrid.Children.Add(_enabledCheckBox)

            Dim rolesLabel = New System.Windows.Controls.TextBlock() With {
            .Text = "Assigned roles",
            .FontWeight = FontWeights.SemiBold,
            .Margin = New Thickness(0, 0, 0, 8)}
            System.Windows.Controls.Grid.SetRow(rolesLabel, 3)
            rootGrid.Children.Add(rolesLabel)

            Dim rolesGrid = CreateRolesGrid()
            System.Windows.Controls.Grid.SetRow(rolesGrid, 4)
            rootGrid.Children.Add(rolesGrid)

            Dim footer = New System.Windows.Controls.Grid() With {.Margin = New Thickness(0, 14, 0, 0)}
            With footer.ColumnDefinitions
                .Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
                .Add(New ColumnDefinition() With {.Width = GridLength.Auto})
                .Add(New ColumnDefinition() With {.Width = GridLength.Auto})
            End With

            ' Shared by live validation and the Save click; an empty message clears it.
            _errorText = New System.Windows.Controls.TextBlock() With {
            .VerticalAlignment = VerticalAlignment.Center,
            .TextWrapping = TextWrapping.Wrap}
            _errorText.Foreground = Brushes.IndianRed
            footer.Children.Add(_errorText)

            ' IsDefault lets Enter trigger Save, and IsCancel lets Escape close the dialog without
            ' setting DialogResult to True.
            _saveButton = New Button() With {
                .Content = If(_isNewUser, "Create", "Save"),
                .MinWidth = 86,
                .Margin = New Thickness(8, 0, 0, 0),
                .IsDefault = True
            }
            AddHandler _saveButton.Click, AddressOf SaveButton_Click
            System.Windows.Controls.Grid.SetColumn(_saveButton, 1)
            footer.Children.Add(_saveButton)

            Dim cancelButton = New Button() With {
                .Content = "Cancel",
                .MinWidth = 86,
                .Margin = New Thickness(8, 0, 0, 0),
                .IsCancel = True
            }
            System.Windows.Controls.Grid.SetColumn(cancelButton, 2)
            footer.Children.Add(cancelButton)

            System.Windows.Controls.Grid.SetRow(footer, 5)
            rootGrid.Children.Add(footer)

            Content = rootGrid
            ' Runs before the user types so Save starts disabled when required fields are empty,
            ' without showing an error yet.
            UpdateValidationState(False)
        End Sub

        ''' <summary>
        ''' Trimmed, so "  bob " comes back as "bob" and whitespace-only input reads as empty, which
        ''' fails validation.
        ''' </summary>
        Public ReadOnly Property Username As String
            Get
                Return If(_usernameBox.Text, String.Empty).Trim()
            End Get
        End Property

        Public ReadOnly Property DisplayName As String
            Get
                Return If(_displayNameBox.Text, String.Empty).Trim()
            End Get
        End Property

        Public ReadOnly Property UserIsEnabled As Boolean
            Get
                ' A null (indeterminate) check state counts as disabled.
                Return _enabledCheckBox.IsChecked.GetValueOrDefault(False)
            End Get
        End Property

        ''' <summary>
        ''' Not trimmed, unlike the name fields. In edit mode it reads the unplaced box and is
        ''' always empty.
        ''' </summary>
        Public ReadOnly Property Password As String
            Get
                Return If(_passwordBox.Password, String.Empty)
            End Get
        End Property

        ''' <summary>
        ''' Returns names taken from the role list, not from the user's original entries, so casing
        ''' follows the role list.
        ''' </summary>
        Public ReadOnly Property AssignedRoleNames As List(Of String)
            Get
                Return _roleRows.Where(Function(role) role.IsAssigned).Select(Function(role) role.RoleName).ToList()
            End Get
        End Property

        ''' <summary>
        ''' Adds a caption at the given grid cell; its colour comes from a dynamic resource so it
        ''' follows theme changes.
        ''' </summary>
        Private Shared Sub AddLabel(parent As System.Windows.Controls.Grid, text As String, row As Integer, column As Integer)
            Dim labelText = New System.Windows.Controls.TextBlock() With {.Text = text}
            labelText.SetResourceReference(System.Windows.Documents.TextElement.ForegroundProperty, "SecondaryTextBrush")
            System.Windows.Controls.Grid.SetRow(labelText, row)
            System.Windows.Controls.Grid.SetColumn(labelText, column)
            parent.Children.Add(labelText)
        End Sub

        ''' <summary>
        ''' Only the first column is editable; text columns are read-only, and rows cannot be added,
        ''' deleted or reordered by the user.
        ''' </summary>
        Private Function CreateRolesGrid() As DataGrid
            Dim rolesDataGrid = New DataGrid() With {
                .AutoGenerateColumns = False,
                .CanUserAddRows = False,
                .CanUserDeleteRows = False,
                .CanUserReorderColumns = False,
                .HeadersVisibility = DataGridHeadersVisibility.Column,
                .IsReadOnly = False,
                .ItemsSource = _roleRows,
                .MinHeight = 240,
                .SelectionMode = DataGridSelectionMode.Single,
                .RowHeight = 44
            }
            rolesDataGrid.SetResourceReference(BackgroundProperty, "GridBackgroundBrush")
            rolesDataGrid.SetResourceReference(BorderBrushProperty, "BorderBrush")
            rolesDataGrid.SetResourceReference(ForegroundProperty, "PrimaryTextBrush")
            ' With horizontal scrolling off, the grid is held to its width, so the star-sized
            ' Description column fills the remainder and long text is cut with an ellipsis instead
            ' of widening the grid.
            ScrollViewer.SetHorizontalScrollBarVisibility(rolesDataGrid, ScrollBarVisibility.Disabled)
            ScrollViewer.SetVerticalScrollBarVisibility(rolesDataGrid, ScrollBarVisibility.Auto)

            Dim checkTemplate = New DataTemplate()
            Dim checkFactory = New FrameworkElementFactory(GetType(CheckBox))
            ' TwoWay with PropertyChanged writes each click to IsAssigned immediately, without
            ' waiting for the cell edit to commit or focus to leave.
            checkFactory.SetBinding(ToggleButton.IsCheckedProperty, New Binding("IsAssigned") With {
                .Mode = BindingMode.TwoWay,
                .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
            })
            checkFactory.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Center)
            checkFactory.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center)
            checkTemplate.VisualTree = checkFactory

            rolesDataGrid.Columns.Add(New DataGridTemplateColumn() With {
                .Header = "Assigned",
                .CellTemplate = checkTemplate,
                .Width = New DataGridLength(86)
            })
            rolesDataGrid.Columns.Add(New DataGridTextColumn() With {
                .Header = "Role",
                .Binding = New Binding("RoleName"),
                .Width = New DataGridLength(180),
                .IsReadOnly = True,
                .ElementStyle = CreateRoleTextCellStyle()
            })
            rolesDataGrid.Columns.Add(New DataGridTextColumn() With {
                .Header = "Description",
                .Binding = New Binding("Description"),
                .Width = New DataGridLength(1, DataGridLengthUnitType.Star),
                .IsReadOnly = True,
                .ElementStyle = CreateRoleTextCellStyle()
            })

            Return rolesDataGrid
        End Function

        ''' <summary>
        ''' Builds a new Style per call; it centres cell text vertically in the 44-pixel rows and
        ''' trims overflow with an ellipsis.
        ''' </summary>
        Private Shared Function CreateRoleTextCellStyle() As Style
            Dim cellStyle = New Style(GetType(TextBlock))
            cellStyle.Setters.Add(New Setter(FrameworkElement.VerticalAlignmentProperty, System.Windows.VerticalAlignment.Center))
            cellStyle.Setters.Add(New Setter(FrameworkElement.MarginProperty, New Thickness(8, 0, 4, 0)))
            cellStyle.Setters.Add(New Setter(TextBlock.TextTrimmingProperty, TextTrimming.CharacterEllipsis))
            Return cellStyle
        End Function

        ''' <summary>
        ''' Validation is repeated here even though Save is disabled while invalid, because Enter
        ''' reaches this handler via IsDefault.
        ''' </summary>
        Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs)
            Dim validationError = ValidateForm()
            If Not String.IsNullOrWhiteSpace(validationError) Then
                ShowError(validationError)
                FocusFirstInvalidField(validationError)
                Return
            End If
            ' Setting DialogResult closes a window shown with ShowDialog and makes that call
            ' return True.
            DialogResult = True
        End Sub

        ''' <summary>
        ''' Shared by TextChanged and PasswordChanged; both pass routed event arguments, so one
        ''' handler serves both.
        ''' </summary>
        Private Sub Field_Changed(sender As Object, e As RoutedEventArgs)
            UpdateValidationState(True)
        End Sub

        ''' <summary>
        ''' Save is enabled only when there is no message; displayError is False only for the first
        ''' check at the end of the constructor.
        ''' </summary>
        Private Sub UpdateValidationState(displayError As Boolean)
            Dim validationError = ValidateForm()
            ' Guards against being called before the Save button has been assigned.
            If _saveButton IsNot Nothing Then
                _saveButton.IsEnabled = String.IsNullOrWhiteSpace(validationError)
            End If
            If displayError Then
                ShowError(validationError)
            End If
        End Sub

        ''' <summary>
        ''' Checks run in order and the first failure wins: username, then name, then, for new users
        ''' only, password rules applied to the username and both password entries. Edit mode checks
        ''' only the two names and returns an empty string when they are filled.
        ''' </summary>
        Private Function ValidateForm() As String
            Return If(String.IsNullOrWhiteSpace(Username), "Enter a username.",
                  If(String.IsNullOrWhiteSpace(DisplayName), "Enter a name.",
                  If(_isNewUser, SecurityPasswordValidation.Validate(Username, _passwordBox.Password, _confirmPasswordBox.Password),
                  String.Empty)))
        End Function

        ''' <summary>
        ''' Focus is picked by exact message text, so these strings must match what ValidateForm can
        ''' return. Any other message moves focus to the password box in create mode and does
        ''' nothing in edit mode.
        ''' </summary>
        Private Sub FocusFirstInvalidField(validationMessage As String)
            Select Case validationMessage
                Case "Enter a username."
                    _usernameBox.Focus()
                Case "Enter a name."
                    _displayNameBox.Focus()
                Case "Enter a temporary password."
                    _passwordBox.Focus()
                Case "Passwords do not match."
                    _confirmPasswordBox.Focus()
                Case Else
                    If _isNewUser Then
                        _passwordBox.Focus()
                    End If
            End Select
        End Sub

        Private Sub ShowError(message As String)
            _errorText.Text = message
        End Sub

        ''' <summary>
        ''' One grid row per role; name and description are copied from the role when the row is
        ''' built, and only the assignment flag can change afterwards.
        ''' </summary>
        Private NotInheritable Class RoleAssignmentOption
            Implements INotifyPropertyChanged

            Private _isAssigned As Boolean

            Public Sub New(role As SecurityRoleDto, isAssigned As Boolean)
                RoleName = role.Name
                Description = role.Description
                _isAssigned = isAssigned
            End Sub

            Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

            Public ReadOnly Property RoleName As String

            Public ReadOnly Property Description As String

            Public Property IsAssigned As Boolean
                Get
                    Return _isAssigned
                End Get
                Set(value As Boolean)
                    ' Returns early on an unchanged value, so no notification fires unless the
                    ' flag actually changes.
                    If _isAssigned = value Then Return
                    _isAssigned = value
                    ' The notification keeps the bound checkbox in step when the flag is changed
                    ' from code rather than by a click.
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsAssigned)))
                End Set
            End Property
        End Class
    End Class

End Namespace
