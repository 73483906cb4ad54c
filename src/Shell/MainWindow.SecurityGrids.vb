' Builds the Security roles section, a roles grid and a role-permissions grid side by side with a
' draggable splitter between them, together with the helpers that make grids, columns, pane
' borders and context menus for the security screens. Selecting a role rebuilds the permission
' rows from _securityPermissions, ticking those in the role's PermissionKeys, then updates the
' status text; the user-role rows are rebuilt the same way from the selected user's Roles. Each
' grid also gets a header right-click menu that toggles column visibility, built fresh on every
' click from the grid's current columns. RestoreSecuritySelection reselects a user and a role by
' name, falling back to the first row.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services
Namespace Shell

Partial Public Class MainWindow
    Inherits Window




    ''' <summary>
    ''' Lays out three columns: roles pane, a fixed 14-pixel splitter column, permissions pane. The
    ''' 3* and 2* widths share whatever is left after the splitter, so at 1014 pixels wide the panes
    ''' start at 600 and 400.
    ''' </summary>
    Private Function CreateSecurityRolesSection() As FrameworkElement
        Dim root As New Grid()
        root.ColumnDefinitions.Add(New ColumnDefinition() With {
        .Width = New GridLength(3, GridUnitType.Star)
    })
        root.ColumnDefinitions.Add(New ColumnDefinition() With {
        .Width = New GridLength(14)
    })
        root.ColumnDefinitions.Add(New ColumnDefinition() With {
        .Width = New GridLength(2, GridUnitType.Star)
    })

        ' Kept in a field so RestoreSecuritySelection can skip the roles branch until this section
        ' has been built, since it tests the field for Nothing.
        _securityRolesGrid = CreateSecurityDataGrid(_securityRoleRows)
        _securityRolesGrid.ContextMenu = CreateSecurityRolesContextMenu()

        AddSecurityTextColumn(_securityRolesGrid, "Role", "RoleName", 190)
        AddSecurityTextColumn(_securityRolesGrid, "Description", "Description", 320)
        AddSecurityCheckColumn(_securityRolesGrid, "Enabled", "Enabled", 80)
        AddSecurityTextColumn(_securityRolesGrid, "Type", "RoleType", 95)
        ' Columns passed False start collapsed; the header right-click menu added below lets the
        ' user show them.
        AddSecurityTextColumn(_securityRolesGrid, "AssignedUserCount", "AssignedUserCount", 130, False)
        AddSecurityCheckColumn(_securityRolesGrid, "isBuiltIn", "IsBuiltIn", 90, False)
        AddSecurityTextColumn(_securityRolesGrid, "CreatedUtc", "CreatedUtc", 150, False)
        AddSecurityTextColumn(_securityRolesGrid, "PermissionKeys", "PermissionKeys", DefaultConsoleHeight, False)
        ' Selecting a role refreshes the permission rows on the right, so the right pane always
        ' reflects the role selected here.
        AddHandler _securityRolesGrid.SelectionChanged, AddressOf SecurityRolesGrid_SelectionChanged
        AddSecurityColumnHeaderContextMenu(_securityRolesGrid)

        Dim rolesPane As Border = CreateSecurityPaneBorder(_securityRolesGrid)
        Grid.SetColumn(rolesPane, 0)
        root.Children.Add(rolesPane)

        ' PreviousAndNext makes a drag resize the two star columns on either side while the
        ' splitter column keeps its fixed 14 pixels.
        Dim splitter As New GridSplitter() With {
        .HorizontalAlignment = HorizontalAlignment.Stretch,
        .VerticalAlignment = VerticalAlignment.Stretch,
        .ResizeBehavior = GridResizeBehavior.PreviousAndNext,
        .Cursor = Input.Cursors.SizeWE
    }
        ' A dynamic resource reference, so the style is looked up at run time and follows changes
        ' to that resource.
        splitter.SetResourceReference(FrameworkElement.StyleProperty, "ScopeSplitterGripStyle")
        Grid.SetColumn(splitter, 1)
        root.Children.Add(splitter)


        _securityPermissionsGrid = CreateSecurityDataGrid(_securityRolePermissionRows)
        ' The permissions pane reuses the roles context menu, so the same role actions open from a
        ' right-click on either side; each call builds a separate menu instance.
        _securityPermissionsGrid.ContextMenu = CreateSecurityRolesContextMenu()

        ' The only editable column in this section: a two-way checkbox bound to IsAssigned whose
        ' Click goes to SecurityRolePermissionCheckBox_Click.
        AddSecurityAssignmentColumn(_securityPermissionsGrid, "Assigned", AddressOf SecurityRolePermissionCheckBox_Click)
        AddSecurityTextColumn(_securityPermissionsGrid, "Name", "Name", 180, True)
        AddSecurityTextColumn(_securityPermissionsGrid, "Description", "Description", 260, True)
        AddSecurityTextColumn(_securityPermissionsGrid, "Category", "Category", 110)
        AddSecurityTextColumn(_securityPermissionsGrid, "Permission Key", "Key", 180, False)
        AddSecurityCheckColumn(_securityPermissionsGrid, "isDangerous", "IsDangerous", 100, False)
        AddSecurityCheckColumn(_securityPermissionsGrid, "isBuiltin", "IsBuiltIn", 85, False)
        AddSecurityColumnHeaderContextMenu(_securityPermissionsGrid)

        Dim permissionsPane As Border = CreateSecurityPaneBorder(_securityPermissionsGrid)
        Grid.SetColumn(permissionsPane, 2)
        root.Children.Add(permissionsPane)

        Return root
    End Function

    ''' <summary>
    ''' When padding is left out it arrives as Nothing, which in VB is the default Thickness, zero
    ''' on all sides.
    ''' </summary>
    Private Function CreateSecurityPaneBorder(content As UIElement, Optional padding As Thickness = Nothing) As Border
        Dim border As New Border() With {
        .BorderThickness = New Thickness(1),
        .CornerRadius = New CornerRadius(6)
    }

        ' Clipping keeps the grid's square corners from drawing over the 6-pixel rounded border.
        border.ClipToBounds = True
        border.Child = content
        border.Padding = padding

        border.SetResourceReference(Control.BackgroundProperty, "PanelBackgroundBrush")
        border.SetResourceReference(Border.BorderBrushProperty, "BorderBrush")
        Return border
    End Function

    ''' <summary>
    ''' Columns come from the AddSecurity* helpers, so auto-generation is off. IsReadOnly stops
    ''' cells entering edit mode but leaves controls inside a CellTemplate, such as the assignment
    ''' checkbox, clickable.
    ''' </summary>
    Private Function CreateSecurityDataGrid(itemsSource As IEnumerable) As DataGrid
        Dim grid As New DataGrid() With {
        .ItemsSource = itemsSource,
        .AutoGenerateColumns = False,
        .CanUserAddRows = False,
        .IsReadOnly = True,
        .Margin = New Thickness(0)
    }
        ' Visible rather than Auto: both scroll bars show even when all rows and columns fit.
        ScrollViewer.SetHorizontalScrollBarVisibility(grid, ScrollBarVisibility.Visible)
        ScrollViewer.SetVerticalScrollBarVisibility(grid, ScrollBarVisibility.Visible)
        grid.SetResourceReference(Control.BackgroundProperty, "GridBackgroundBrush")
        Return grid
    End Function

    ''' <summary>
    ''' Returns a new style on each call, so every text column gets its own instance.
    ''' </summary>
    Private Function CreateSecurityTextCellStyle() As Style
        Dim style As New Style(GetType(TextBlock))
        style.Setters.Add(New Setter(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center))
        ' Long values are cut with an ellipsis instead of overflowing, keeping each cell on one
        ' line.
        style.Setters.Add(New Setter(TextBlock.TextTrimmingProperty, TextTrimming.CharacterEllipsis))
        style.Setters.Add(New Setter(FrameworkElement.MarginProperty, New Thickness(10, 0, 4, 0)))
        Return style
    End Function

    ''' <summary>
    ''' Replaces the CheckBox's whole template with a bare tick mark, so these display checkboxes
    ''' show no box, hover or focus chrome.
    ''' </summary>
    Private Function CreateSecurityReadOnlyCheckBoxStyle() As Style
        Dim tick As New FrameworkElementFactory(GetType(Path))
        tick.Name = "Tick"
        tick.SetValue(FrameworkElement.WidthProperty, 12.0)
        tick.SetValue(FrameworkElement.HeightProperty, 9.0)
        tick.SetValue(Shape.StretchProperty, Stretch.Fill)
        tick.SetValue(Shape.StrokeThicknessProperty, 2.4)
        tick.SetValue(Shape.StrokeStartLineCapProperty, PenLineCap.Round)
        tick.SetValue(Shape.StrokeEndLineCapProperty, PenLineCap.Round)
        ' Stretch.Fill scales this geometry to the 12 by 9 size set above.
        tick.SetValue(Path.DataProperty, Media.Geometry.Parse("M 1 4.5 L 4.3 8 L 11 1"))
        ' Hidden by default; only the IsChecked = True trigger below shows it, so both False and
        ' Nothing (indeterminate) render as blank.
        tick.SetValue(UIElement.VisibilityProperty, Visibility.Collapsed)
        tick.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Center)
        tick.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center)
        tick.SetResourceReference(Shape.StrokeProperty, "ReadOnlyCheckTickBrush")

        Dim root As New FrameworkElementFactory(GetType(Grid))
        ' The tick sits centred in a square host whose sides are SectionGapSize.
        root.SetValue(FrameworkElement.WidthProperty, SectionGapSize)
        root.SetValue(FrameworkElement.HeightProperty, SectionGapSize)
        root.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Center)
        root.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center)
        root.AppendChild(tick)

        Dim template As New ControlTemplate(GetType(CheckBox)) With {
        .VisualTree = root
    }
        Dim checkedTrigger As New Trigger() With {
        .Property = ToggleButton.IsCheckedProperty,
        .Value = True
    }
        ' The third Setter argument targets the template element named "Tick", which is why the
        ' tick factory was given a Name.
        checkedTrigger.Setters.Add(New Setter(UIElement.VisibilityProperty, Visibility.Visible, tick.Name))
        template.Triggers.Add(checkedTrigger)

        Dim style As New Style(GetType(CheckBox))
        style.Setters.Add(New Setter(Control.TemplateProperty, template))
        ' Not focusable and not a tab stop, so keyboard navigation through the grid passes over
        ' these display-only boxes.
        style.Setters.Add(New Setter(UIElement.FocusableProperty, False))
        style.Setters.Add(New Setter(Control.IsTabStopProperty, False))
        style.Setters.Add(New Setter(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Center))
        style.Setters.Add(New Setter(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center))
        style.Setters.Add(New Setter(FrameworkElement.CursorProperty, Cursors.Arrow))
        Return style
    End Function

    ''' <summary>
    ''' bindingPath names a property on the row objects; a wrong path fails silently in WPF and
    ''' leaves the cells empty.
    ''' </summary>
    Private Sub AddSecurityTextColumn(grid As DataGrid, header As String, bindingPath As String, width As Double, Optional visibleByDefault As Boolean = True)
        Dim column As New DataGridTextColumn() With {
        .Header = header,
        .Binding = New Binding(bindingPath),
        .ElementStyle = CreateSecurityTextCellStyle(),
        .Width = New DataGridLength(width),
        .Visibility = If(visibleByDefault, Visibility.Visible, Visibility.Collapsed)
    }
        grid.Columns.Add(column)
    End Sub

    ''' <summary>
    ''' Renders a boolean property as the read-only tick: a OneWay binding plus IsHitTestVisible
    ''' False means clicks pass through and the value only changes when the row object does.
    ''' </summary>
    Private Sub AddSecurityCheckColumn(grid As DataGrid, header As String, bindingPath As String, width As Double, Optional visibleByDefault As Boolean = True)
        Dim template As New DataTemplate()
        Dim factory As New FrameworkElementFactory(GetType(CheckBox))
        factory.SetBinding(ToggleButton.IsCheckedProperty, New Binding(bindingPath) With {
        .Mode = BindingMode.OneWay
    })
        factory.SetValue(UIElement.IsHitTestVisibleProperty, False)
        factory.SetValue(FrameworkElement.StyleProperty, CreateSecurityReadOnlyCheckBoxStyle())
        factory.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Center)
        factory.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center)
        template.VisualTree = factory

        Dim column As New DataGridTemplateColumn() With {
        .Header = header,
        .CellTemplate = template,
        .Width = New DataGridLength(width),
        .Visibility = If(visibleByDefault, Visibility.Visible, Visibility.Collapsed)
    }
        grid.Columns.Add(column)
    End Sub

    ''' <summary>
    ''' Unlike AddSecurityCheckColumn, this checkbox keeps its normal template and takes clicks.
    ''' Width is fixed at 82 and the column always starts visible, though the header menu can still
    ''' hide it.
    ''' </summary>
    Private Sub AddSecurityAssignmentColumn(grid As DataGrid, header As String, handler As RoutedEventHandler)
        Dim template As New DataTemplate()
        Dim factory As New FrameworkElementFactory(GetType(CheckBox))
        ' PropertyChanged pushes the new IsChecked into the row's IsAssigned at once; ToggleButton
        ' changes IsChecked before raising Click, so the handler already sees the updated
        ' IsAssigned.
        factory.SetBinding(ToggleButton.IsCheckedProperty, New Binding("IsAssigned") With {
        .Mode = BindingMode.TwoWay,
        .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
    })
        factory.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Center)
        factory.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center)
        ' The handler is attached to every checkbox the template generates, one per row.
        factory.AddHandler(ButtonBase.ClickEvent, handler)
        template.VisualTree = factory

        grid.Columns.Add(New DataGridTemplateColumn() With {
        .Header = header,
        .CellTemplate = template,
        .Width = New DataGridLength(82)
    })
    End Sub

    Private Sub AddSecurityColumnHeaderContextMenu(grid As DataGrid)
        ' The final True registers for handled events too, so this runs even when the grid or
        ' header has already marked the right-button release handled.
        grid.AddHandler(UIElement.PreviewMouseRightButtonUpEvent, New MouseButtonEventHandler(AddressOf SecurityGridColumnHeader_PreviewMouseRightButtonUp), True)
    End Sub

    ''' <summary>
    ''' Acts only on right-clicks over a column header; on cells or empty space header is Nothing
    ''' and the grid's own ContextMenu is left to open.
    ''' </summary>
    Private Sub SecurityGridColumnHeader_PreviewMouseRightButtonUp(sender As Object, e As MouseButtonEventArgs)
        Dim header As DataGridColumnHeader = FindAncestor(Of DataGridColumnHeader)(TryCast(e.OriginalSource, DependencyObject))
        Dim grid As DataGrid = TryCast(sender, DataGrid)
        If header Is Nothing OrElse grid Is Nothing OrElse grid.Columns.Count = 0 Then
            Return
        End If

        ' A new menu each time, so its ticks match each column's current Visibility, including
        ' changes made since the last open.
        Dim menu As New ContextMenu()
        For Each column As DataGridColumn In grid.Columns
            Dim item As New MenuItem() With {
                .Header = Convert.ToString(column.Header),
                .IsCheckable = True,
                .IsChecked = (column.Visibility = Visibility.Visible),
                .Tag = column
            }
            AddHandler item.Click, AddressOf SecurityColumnVisibilityMenuItem_Click
            menu.Items.Add(item)
        Next

        menu.PlacementTarget = header
        menu.IsOpen = True
        ' Marking the event handled stops this release from being processed further once the
        ' column menu is shown.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' A checkable MenuItem flips IsChecked before Click fires, so the new check state is what the
    ''' column takes: unticking collapses it, ticking shows it.
    ''' </summary>
    Private Sub SecurityColumnVisibilityMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Dim item As MenuItem = TryCast(sender, MenuItem)
        Dim column As DataGridColumn = TryCast(item?.Tag, DataGridColumn)
        If item Is Nothing OrElse column Is Nothing Then
            Return
        End If

        column.Visibility = If(item.IsChecked, Visibility.Visible, Visibility.Collapsed)
    End Sub

    ''' <summary>
    ''' Walks up the visual tree from start, testing start itself first; returns Nothing when start
    ''' is Nothing or the root is passed without a match.
    ''' </summary>
    Private Shared Function FindAncestor(Of T As DependencyObject)(start As DependencyObject) As T
        Dim current As DependencyObject = start
        While current IsNot Nothing
            Dim match = TryCast(current, T)
            If match IsNot Nothing Then
                Return match
            End If

            current = VisualTreeHelper.GetParent(current)
        End While

        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a new users menu on each call; Refresh sits after a separator, apart from the
    ''' per-user actions.
    ''' </summary>
    Private Function CreateSecurityUsersContextMenu() As ContextMenu
        Dim menu As New ContextMenu()
        AddSecurityMenuItem(menu, "New", AddressOf SecurityCreateUserButton_Click)
        AddSecurityMenuItem(menu, "Edit", AddressOf SecurityEditUserButton_Click)
        AddSecurityMenuItem(menu, "Delete", AddressOf SecurityDeleteUserButton_Click)
        AddSecurityMenuItem(menu, "Reset Password", AddressOf SecurityResetPasswordButton_Click)
        AddSecurityMenuItem(menu, "Reset 2FA", AddressOf SecurityResetTwoFactorButton_Click)
        menu.Items.Add(New Separator())
        AddSecurityMenuItem(menu, "Refresh", AddressOf SecurityRefreshButton_Click)
        Return menu
    End Function

    Private Function CreateSecurityRolesContextMenu() As ContextMenu
        Dim menu As New ContextMenu()
        AddSecurityMenuItem(menu, "Create Role", AddressOf SecurityCreateRoleButton_Click)
        AddSecurityMenuItem(menu, "Rename Role", AddressOf SecurityRenameRoleButton_Click)
        AddSecurityMenuItem(menu, "Edit Description", AddressOf SecuritySetRoleDescriptionButton_Click)
        AddSecurityMenuItem(menu, "Copy Role", AddressOf SecurityCopyRoleButton_Click)
        AddSecurityMenuItem(menu, "Delete Role", AddressOf SecurityDeleteRoleButton_Click)
        menu.Items.Add(New Separator())
        AddSecurityMenuItem(menu, "Refresh", AddressOf SecurityRefreshButton_Click)
        Return menu
    End Function

    ''' <summary>
    ''' isVisible False adds nothing at all rather than a hidden item, and isEnabled False adds a
    ''' greyed-out item that cannot be clicked. Every call in this file uses both defaults.
    ''' </summary>
    Private Sub AddSecurityMenuItem(menu As ContextMenu,
                                    header As String,
                                    handler As RoutedEventHandler,
                                    Optional isVisible As Boolean = True,
                                    Optional isEnabled As Boolean = True)
        If Not (isVisible) Then Return
        Dim item As New MenuItem() With {
            .Header = header,
            .IsEnabled = isEnabled
        }
        AddHandler item.Click, handler
        menu.Items.Add(item)
    End Sub

    ''' <summary>
    ''' Matching is by name, ignoring case, so a row still matches after the collections are
    ''' refilled with new row objects. It falls back to the first row when the name is gone and
    ''' clears the selection when the list is empty.
    ''' </summary>
    Private Sub RestoreSecuritySelection(username As String, roleName As String)
        If _securityUsersGrid IsNot Nothing Then
            SelectSecurityUser(username)
        End If

        If _securityRolesGrid IsNot Nothing Then
            ' Example: roleName "auditors" selects a row named "Auditors"; a Nothing or removed
            ' roleName selects the first role instead.
            Dim role As SecurityRoleRow = _securityRoleRows.FirstOrDefault(Function(item) String.Equals(item.RoleName, roleName, StringComparison.OrdinalIgnoreCase))
            If role Is Nothing AndAlso _securityRoleRows.Count > 0 Then
                role = _securityRoleRows(0)
            End If
            ' When this changes the selection, SelectionChanged fires and rebuilds the permission
            ' rows and status text for the chosen role.
            _securityRolesGrid.SelectedItem = role
        End If
    End Sub

    ''' <summary>
    ''' Same match-or-first-row rule as the roles branch of RestoreSecuritySelection, plus scrolling
    ''' the chosen row into view; returns early until the users grid exists.
    ''' </summary>
    Private Sub SelectSecurityUser(username As String)
        If _securityUsersGrid Is Nothing Then Return

        Dim row As SecurityUserRow = _securityUserRows.FirstOrDefault(Function(item) String.Equals(item.Username, username, StringComparison.OrdinalIgnoreCase))
        If row Is Nothing AndAlso _securityUserRows.Count > 0 Then
            row = _securityUserRows(0)
        End If

        _securityUsersGrid.SelectedItem = row
        If row IsNot Nothing Then
            ' Skipped when the list is empty and row is Nothing.
            _securityUsersGrid.ScrollIntoView(row)
        End If
    End Sub


    Private Sub SecurityUsersGrid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        RebuildSecurityUserRoleRows()
    End Sub

    ''' <summary>
    ''' Selects the row under the pointer on right-button down, before a context menu opens, so menu
    ''' actions that read the selected user act on the clicked row. Right-clicks outside a row leave
    ''' the selection unchanged.
    ''' </summary>
    Private Sub SecurityUsersGrid_PreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim row As DataGridRow = FindAncestor(Of DataGridRow)(TryCast(e.OriginalSource, DependencyObject))
        If row Is Nothing Then
            Return
        End If

        row.IsSelected = True
        row.Focus()
    End Sub

    ''' <summary>
    ''' Permission rows are rebuilt first, and even when no role is selected, so the right pane
    ''' empties rather than keeping the previous role's ticks.
    ''' </summary>
    Private Sub SecurityRolesGrid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        RebuildSecurityRolePermissionRows()

        Dim role As SecurityRoleDto = GetSelectedSecurityRole(False)
        If role Is Nothing OrElse _securityStatusText Is Nothing Then
            Return
        End If

        ' Checks run in this order, so a protected role reads as protected even if its RoleType is
        ' also "Default"; any other RoleType counts as custom.
        If role.IsProtectedSystemRole Then
            _securityStatusText.Text = "System Administrator is a protected system role."
        ElseIf String.Equals(role.RoleType, "Default", StringComparison.OrdinalIgnoreCase) Then
            _securityStatusText.Text = "This is a default starter role. You can customise it for your organisation."
        Else
            _securityStatusText.Text = "This is a custom role."
        End If
    End Sub

    ''' <summary>
    ''' One row per role in _securityRoles, sorted by Name; Key and Name both hold the role name
    ''' because assignments are matched by name.
    ''' </summary>
    Private Sub RebuildSecurityUserRoleRows()
        _securityUserRoleRows.Clear()

        Dim user As SecurityUserDto = GetSelectedSecurityUser(False)
        ' No selected user or no Roles list gives an empty set, so every row comes out unassigned.
        ' The set ignores case, so Roles {"admin"} ticks a role named "Admin".
        Dim assignedRoles As New HashSet(Of String)(If(user?.Roles, New List(Of String)), StringComparer.OrdinalIgnoreCase)

        For Each role In _securityRoles.OrderBy(Function(item) item.Name)
            _securityUserRoleRows.Add(New SecurityAssignmentRow() With {
            .Key = role.Name,
            .Name = role.Name,
            .Description = role.Description,
            .IsBuiltIn = role.IsBuiltIn,
            .IsAssigned = assignedRoles.Contains(role.Name)
        })
        Next
    End Sub

    ''' <summary>
    ''' One row for every known permission, not only those the role holds, ordered by Category, then
    ''' DisplayName, then PermissionKey.
    ''' </summary>
    Private Sub RebuildSecurityRolePermissionRows()
        _securityRolePermissionRows.Clear()

        Dim role As SecurityRoleDto = GetSelectedSecurityRole(False)
        ' Same rule as the user roles: no selected role or no PermissionKeys means nothing is
        ' ticked, and key matching ignores case.
        Dim assignedPermissions As New HashSet(Of String)(If(role?.PermissionKeys, New List(Of String)), StringComparer.OrdinalIgnoreCase)

        For Each permission In _securityPermissions.OrderBy(Function(item) item.Category).ThenBy(Function(item) item.DisplayName).ThenBy(Function(item) item.PermissionKey)
            _securityRolePermissionRows.Add(New SecurityAssignmentRow() With {
            .Key = permission.PermissionKey,
            .Name = If(String.IsNullOrWhiteSpace(permission.DisplayName), permission.PermissionKey, permission.DisplayName),
            .Description = permission.Description,
            .Category = permission.Category,
            .IsDangerous = permission.IsDangerous,
            .IsBuiltIn = permission.IsBuiltIn,
            .IsAssigned = assignedPermissions.Contains(permission.PermissionKey)
        })
        Next
    End Sub

    ''' <summary>
    ''' Yields Nothing when the users grid isn't built, nothing is selected, or the selection isn't
    ''' a SecurityUserRow. The prompt appears only when showMessage is True, its default;
    ''' RebuildSecurityUserRoleRows passes False to stay silent.
    ''' </summary>
    Private Function GetSelectedSecurityUser(Optional showMessage As Boolean = True) As SecurityUserDto
        Dim row As SecurityUserRow = TryCast(_securityUsersGrid?.SelectedItem, SecurityUserRow)
        Dim user As SecurityUserDto = row?.User
        If user Is Nothing AndAlso showMessage Then
            AlverixDialogService.ShowInfo(Me, "Security", "Select a user first.")
        End If
        Return user
    End Function


End Class
End Namespace
