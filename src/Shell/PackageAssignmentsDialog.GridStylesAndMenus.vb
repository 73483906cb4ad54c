' Builds the read-only grids, grid frames, header template and context menus of the package
' assignments dialog, and keeps its policy and group-package buttons in step with the selected row
' and the user's permissions. Grids share styles built from application resources. The custom
' header template draws a sort arrow from each column's SortDirection, which ApplyDefaultSort sets
' by matching a column's SortMemberPath; the column factories make that path equal the binding
' path. A right-click selects the row under the cursor before the grid's context menu opens, so
' menu commands act on that row. Selection handlers rebuild the details text and recompute every
' button's enabled state and tooltip on each change.
Imports System.Collections.Concurrent
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports Alverix.Common
Imports Alverix.Protocol
Imports Alverix.Studio.Services
Imports Alverix.Studio.Shell.PackageCatalog
Imports Microsoft.Win32
Imports QRCoder
Imports Alverix.Protocol.Admin

Namespace Shell
Partial Public NotInheritable Class PackageAssignmentsDialog
    Inherits Window

    ''' <summary>
    ''' May be Nothing; HasAnyPermission then reports no permission, so every permission-gated
    ''' button below is disabled.
    ''' </summary>
    Private ReadOnly _permissions As StudioPermissionService

    ''' <summary>
    ''' Must be non-null when UpdateAssignmentDetails runs, because its Count picks the empty-list
    ''' message.
    ''' </summary>
    Private _assignments As List(Of PackageAssignmentDto)

    ''' <summary>
    ''' Its SelectedItem is read as a PackagePolicyAssignmentRow by both the details text and the
    ''' policy button logic.
    ''' </summary>
    Private ReadOnly _assignmentsGrid As DataGrid

    ''' <summary>
    ''' In this code it only takes part in horizontal scrolling, as the last grid checked under the
    ''' mouse.
    ''' </summary>
    Private ReadOnly _reconciliationGrid As DataGrid

    Private ReadOnly _detailsBox As TextBox

    Private ReadOnly _groupPackagesGrid As DataGrid

    ''' <summary>
    ''' Enabled only when the selected group package row has a non-blank LatestApprovedVersion and
    ''' the user may install.
    ''' </summary>
    Private ReadOnly _groupInstallButton As Button

    Private ReadOnly _groupUninstallButton As Button

    Private ReadOnly _addPolicyButton As Button

    Private ReadOnly _editPolicyButton As Button

    Private ReadOnly _removePolicyButton As Button

    Private ReadOnly _checkPolicyButton As Button

    Private ReadOnly _enforcePolicyButton As Button

    ''' <summary>
    ''' Shows the selected policy in the details box, then refreshes the policy buttons. The buttons
    ''' are refreshed on both the empty and the filled path, so they never keep state from a
    ''' previous selection.
    ''' </summary>
    Private Sub UpdateAssignmentDetails()
        Dim selected = TryCast(_assignmentsGrid.SelectedItem, PackagePolicyAssignmentRow)
        Dim item = selected?.Assignment
        If item Is Nothing Then
            ' With no rows at all the user is told nothing exists; with rows but no selection they
            ' are asked to pick one.
            _detailsBox.Text = If(_assignments.Count = 0, "No package policies found.", "Select a policy row to view details.")
            UpdatePolicyActionButtons()
            Return
        End If

        ' Nullable fields fall back to "-" so each label always has a value. Type and state come
        ' from the row wrapper, not from the DTO.
        Dim builder As New StringBuilder()
        builder.AppendLine($"Policy id: {item.AssignmentId:D}")
        builder.AppendLine($"Product: {item.PackageId}")
        builder.AppendLine($"Policy: {FormatPolicyIntent(item.Intent)}")
        builder.AppendLine($"Version choice: {FormatVersionMode(item.VersionMode)}")
        builder.AppendLine($"Policy version: {If(String.IsNullOrWhiteSpace(item.PackageVersion), "-", item.PackageVersion)}")
        builder.AppendLine($"Policy type: {selected.AssignmentType}")
        builder.AppendLine($"Target: {item.TargetType} {item.TargetName}")
        builder.AppendLine($"State: {selected.State}")
        builder.AppendLine($"Explanation: {item.Explanation}")
        ' TrimEnd drops the newline left by the last AppendLine.
        _detailsBox.Text = builder.ToString().TrimEnd()
        UpdatePolicyActionButtons()
    End Sub

    Private Shared Sub ConfigureGrid(grid As DataGrid)
        grid.AutoGenerateColumns = False
        grid.IsReadOnly = True
        grid.SelectionMode = DataGridSelectionMode.Single
        grid.CanUserResizeColumns = True
        grid.CanUserSortColumns = True
        grid.RowHeight = 32
        grid.GridLinesVisibility = DataGridGridLinesVisibility.Vertical
        grid.VerticalGridLinesBrush = TryCast(Application.Current.TryFindResource("GridBorderBrush"), Brush)
        grid.CellStyle = BuildPackageGridCellStyle()
        grid.ColumnHeaderStyle = BuildPackageGridHeaderStyle()
        grid.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
        grid.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
    End Sub

    ''' <summary>
    ''' Wraps a grid in a one-pixel rounded border. Unlike the grid styles, background and border
    ''' brush are dynamic resource references, so they follow theme resource changes. ClipToBounds
    ''' keeps the grid from drawing outside the border's bounds.
    ''' </summary>
    Private Shared Function BuildGridFrame(grid As DataGrid) As Border
        Dim border As New Border With {.BorderThickness = New Thickness(1), .CornerRadius = New CornerRadius(4)}
        border.ClipToBounds = True
        border.SetResourceReference(Border.BackgroundProperty, "GridBackgroundBrush")
        border.SetResourceReference(Border.BorderBrushProperty, "BorderBrush")
        border.Child = grid
        Return border
    End Function

    ''' <summary>
    ''' Fixed-width column, with the width in device-independent pixels. SortMemberPath equals the
    ''' binding path, so sorting uses the displayed property and ApplyDefaultSort can find the
    ''' column by that name.
    ''' </summary>
    Private Shared Function MakeColumn(header As String, bindingPath As String, width As Double) As DataGridTextColumn
        Dim column As New DataGridTextColumn With {
            .Header = header,
            .Binding = New Binding(bindingPath),
            .SortMemberPath = bindingPath,
            .ElementStyle = BuildPackageGridTextStyle()
        }
        column.Width = New DataGridLength(width)
        Return column
    End Function

    ''' <summary>
    ''' Star column: star columns share the width left after fixed columns in proportion to their
    ''' weights. For example, weights 1 and 2 take one third and two thirds of the remainder.
    ''' </summary>
    Private Shared Function MakeStarColumn(header As String, bindingPath As String, weight As Double) As DataGridTextColumn
        Dim column As New DataGridTextColumn With {
            .Header = header,
            .Binding = New Binding(bindingPath),
            .SortMemberPath = bindingPath,
            .ElementStyle = BuildPackageGridTextStyle()
        }
        column.Width = New DataGridLength(weight, DataGridLengthUnitType.Star)
        Return column
    End Function

    ''' <summary>
    ''' Cell text is centred vertically and ends in an ellipsis when too long. Its 10-pixel left
    ''' margin matches the header content margin, so the text lines up under its header.
    ''' </summary>
    Private Shared Function BuildPackageGridTextStyle() As Style
        Dim style As New Style(GetType(TextBlock))
        style.Setters.Add(New Setter(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center))
        style.Setters.Add(New Setter(TextBlock.TextTrimmingProperty, TextTrimming.CharacterEllipsis))
        style.Setters.Add(New Setter(FrameworkElement.MarginProperty, New Thickness(10, 0, 10, 0)))
        style.Setters.Add(New Setter(TextBlock.ForegroundProperty, TryCast(Application.Current.TryFindResource("PrimaryTextBrush"), Brush)))
        Return style
    End Function

    ''' <summary>
    ''' Based on the application's implicit DataGridCell style when one exists; otherwise TryCast
    ''' yields Nothing and there is no base style. Cell borders are zero because the grid already
    ''' draws vertical lines.
    ''' </summary>
    Private Shared Function BuildPackageGridCellStyle() As Style
        Dim style As New Style(GetType(DataGridCell), TryCast(Application.Current.TryFindResource(GetType(DataGridCell)), Style))
        style.Setters.Add(New Setter(Control.VerticalContentAlignmentProperty, VerticalAlignment.Center))
        style.Setters.Add(New Setter(Control.BorderBrushProperty, TryCast(Application.Current.TryFindResource("GridBorderBrush"), Brush)))
        style.Setters.Add(New Setter(Control.BorderThicknessProperty, New Thickness(0)))
        Return style
    End Function

    ''' <summary>
    ''' Based on any application-wide header style. The Template setter replaces the header's
    ''' visuals with BuildPackageGridHeaderTemplate, and that template binds only Background from
    ''' the control.
    ''' </summary>
    Private Shared Function BuildPackageGridHeaderStyle() As Style
        Dim style As New Style(GetType(DataGridColumnHeader), TryCast(Application.Current.TryFindResource(GetType(DataGridColumnHeader)), Style))
        style.Setters.Add(New Setter(Control.PaddingProperty, New Thickness(10, 0, 8, 0)))
        style.Setters.Add(New Setter(Control.VerticalContentAlignmentProperty, VerticalAlignment.Center))
        style.Setters.Add(New Setter(Control.BorderBrushProperty, TryCast(Application.Current.TryFindResource("GridBorderBrush"), Brush)))
        style.Setters.Add(New Setter(Control.BorderThicknessProperty, New Thickness(0, 0, 1, 1)))
        style.Setters.Add(New Setter(DataGridColumnHeader.SeparatorVisibilityProperty, Visibility.Visible))
        style.Setters.Add(New Setter(DataGridColumnHeader.SeparatorBrushProperty, TryCast(Application.Current.TryFindResource("GridBorderBrush"), Brush)))
        style.Setters.Add(New Setter(Control.TemplateProperty, BuildPackageGridHeaderTemplate()))
        Return style
    End Function

    ''' <summary>
    ''' Header template built in code. It is a two-column Grid: a star column for the header content
    ''' and an auto-width column for the sort arrow. A non-hit-testable border draws the right and
    ''' bottom lines across both columns, and two transparent thumbs sit on the edges for resizing.
    ''' </summary>
    Private Shared Function BuildPackageGridHeaderTemplate() As ControlTemplate
        Dim template As New ControlTemplate(GetType(DataGridColumnHeader))
        Dim root As New FrameworkElementFactory(GetType(Grid))
        root.SetValue(Panel.BackgroundProperty, New TemplateBindingExtension(Control.BackgroundProperty))
        root.AppendChild(New FrameworkElementFactory(GetType(ColumnDefinition)))
        Dim arrowColumn As New FrameworkElementFactory(GetType(ColumnDefinition))
        arrowColumn.SetValue(ColumnDefinition.WidthProperty, GridLength.Auto)
        root.AppendChild(arrowColumn)

        Dim content As New FrameworkElementFactory(GetType(ContentPresenter))
        content.SetValue(FrameworkElement.MarginProperty, New Thickness(10, 0, 8, 0))
        content.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center)
        content.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Left)
        root.AppendChild(content)

        Dim arrow As New FrameworkElementFactory(GetType(TextBlock))
        ' The name lets the template triggers below target this TextBlock.
        arrow.Name = "SortArrow"
        arrow.SetValue(Grid.ColumnProperty, 1)
        arrow.SetValue(TextBlock.TextProperty, "▲")
        arrow.SetValue(TextBlock.FontSizeProperty, 10.0)
        arrow.SetValue(FrameworkElement.MarginProperty, New Thickness(0, 0, 10, 0))
        arrow.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center)
        ' Hidden until a trigger sees a sort direction. An unsorted column (SortDirection Nothing)
        ' matches neither trigger and shows no arrow.
        arrow.SetValue(UIElement.VisibilityProperty, Visibility.Collapsed)
        arrow.SetResourceReference(TextBlock.ForegroundProperty, "PrimaryTextBrush")
        root.AppendChild(arrow)

        Dim separator As New FrameworkElementFactory(GetType(Border))
        separator.SetValue(Grid.ColumnSpanProperty, 2)
        separator.SetResourceReference(Border.BorderBrushProperty, "GridBorderBrush")
        separator.SetValue(Border.BorderThicknessProperty, New Thickness(0, 0, 1, 1))
        ' Clicks pass through the line to the header, so sorting by click still works.
        separator.SetValue(UIElement.IsHitTestVisibleProperty, False)
        root.AppendChild(separator)

        Dim leftThumb As New FrameworkElementFactory(GetType(Thumb))
        ' DataGridColumnHeader looks up the template parts named PART_LeftHeaderGripper and
        ' PART_RightHeaderGripper to wire column resizing. With other names, dragging header edges
        ' would not resize columns.
        leftThumb.Name = "PART_LeftHeaderGripper"
        leftThumb.SetValue(Grid.ColumnSpanProperty, 2)
        leftThumb.SetValue(FrameworkElement.WidthProperty, 8.0)
        leftThumb.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Left)
        ' A transparent rather than null background keeps the 8-pixel strip hit-testable, so it
        ' receives the drag and shows the resize cursor.
        leftThumb.SetValue(Control.BackgroundProperty, Brushes.Transparent)
        leftThumb.SetValue(Control.TemplateProperty, BuildTransparentThumbTemplate())
        leftThumb.SetValue(FrameworkElement.CursorProperty, Cursors.SizeWE)
        root.AppendChild(leftThumb)

        Dim rightThumb As New FrameworkElementFactory(GetType(Thumb))
        rightThumb.Name = "PART_RightHeaderGripper"
        rightThumb.SetValue(Grid.ColumnSpanProperty, 2)
        rightThumb.SetValue(FrameworkElement.WidthProperty, 8.0)
        rightThumb.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Right)
        rightThumb.SetValue(Control.BackgroundProperty, Brushes.Transparent)
        rightThumb.SetValue(Control.TemplateProperty, BuildTransparentThumbTemplate())
        rightThumb.SetValue(FrameworkElement.CursorProperty, Cursors.SizeWE)
        root.AppendChild(rightThumb)

        template.VisualTree = root

        ' Ascending and descending sorts each make the arrow visible and set its glyph; both
        ' triggers read the header's SortDirection.
        Dim showAscendingArrow As New Trigger With {.Property = DataGridColumnHeader.SortDirectionProperty, .Value = System.ComponentModel.ListSortDirection.Ascending}
        showAscendingArrow.Setters.Add(New Setter(UIElement.VisibilityProperty, Visibility.Visible, "SortArrow"))
        showAscendingArrow.Setters.Add(New Setter(TextBlock.TextProperty, "▲", "SortArrow"))
        template.Triggers.Add(showAscendingArrow)

        Dim showDescendingArrow As New Trigger With {.Property = DataGridColumnHeader.SortDirectionProperty, .Value = System.ComponentModel.ListSortDirection.Descending}
        showDescendingArrow.Setters.Add(New Setter(UIElement.VisibilityProperty, Visibility.Visible, "SortArrow"))
        showDescendingArrow.Setters.Add(New Setter(TextBlock.TextProperty, "▼", "SortArrow"))
        template.Triggers.Add(showDescendingArrow)

        Return template
    End Function

    ''' <summary>
    ''' Thumb template that is only a transparent border, so the grippers take mouse input but draw
    ''' nothing.
    ''' </summary>
    Private Shared Function BuildTransparentThumbTemplate() As ControlTemplate
        Dim template As New ControlTemplate(GetType(Thumb))
        Dim border As New FrameworkElementFactory(GetType(Border))
        border.SetValue(System.Windows.Controls.Border.BackgroundProperty, Brushes.Transparent)
        template.VisualTree = border
        Return template
    End Function

    ''' <summary>
    ''' Creates a button through MakeButton, gives it the shared right and bottom spacing of 8,
    ''' wires its Click and appends it to the panel. The button is returned so callers can keep it
    ''' for enabling later.
    ''' </summary>
    Private Function AddActionButton(panel As Panel, text As String, handler As RoutedEventHandler) As Button
        Dim button = MakeButton(text)
        button.Margin = New Thickness(0, 0, 8, 8)
        AddHandler button.Click, handler
        panel.Children.Add(button)
        Return button
    End Function

    ''' <summary>
    ''' Attaches the menu and the right-click row selection together, so menu commands act on the
    ''' row that was clicked.
    ''' </summary>
    Private Sub AddGridContextMenu(grid As DataGrid, menu As ContextMenu)
        grid.ContextMenu = menu
        AddHandler grid.PreviewMouseRightButtonDown, AddressOf PackageGrid_PreviewMouseRightButtonDown
    End Sub

    ''' <summary>
    ''' PreviewMouseRightButtonDown tunnels before the context menu opens. It walks up from the
    ''' clicked element to its DataGridRow, selects that row and gives it focus. A click on a header
    ''' or on empty space finds no row and leaves the selection as it was.
    ''' </summary>
    Private Shared Sub PackageGrid_PreviewMouseRightButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
        Dim row = FindVisualParent(Of DataGridRow)(TryCast(e.OriginalSource, DependencyObject))
        If row IsNot Nothing Then
            row.IsSelected = True
            row.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Context menu for the group packages grid. Install and Uninstall share handlers with the
    ''' matching buttons. Each item carries a fixed Tag key, and the Opened handler runs every time
    ''' the menu is shown.
    ''' </summary>
    Private Function BuildGroupPackagesContextMenu() As ContextMenu
        Dim menu As New ContextMenu()
        AddHandler menu.Opened, AddressOf GroupPackageGrid_ContextMenuOpened

        Dim installItem As New MenuItem With {.Header = "Install"}
        installItem.Tag = "Install"
        AddHandler installItem.Click, AddressOf GroupInstall_Click
        menu.Items.Add(installItem)

        Dim uninstallItem As New MenuItem With {.Header = "Uninstall"}
        uninstallItem.Tag = "Uninstall"
        AddHandler uninstallItem.Click, AddressOf GroupUninstall_Click
        menu.Items.Add(uninstallItem)

        menu.Items.Add(New Separator())

        Dim refreshItem As New MenuItem With {.Header = "Refresh"}
        refreshItem.Tag = "Refresh"
        AddHandler refreshItem.Click, AddressOf GroupPackagesRefresh_Click
        menu.Items.Add(refreshItem)

        Return menu
    End Function

    ''' <summary>
    ''' Context menu for the policy grid, wired to the same add, edit, remove and refresh handlers
    ''' as the dialog's actions, with the same Tag keys and an Opened hook.
    ''' </summary>
    Private Function BuildPolicyContextMenu() As ContextMenu
        Dim menu As New ContextMenu()
        AddHandler menu.Opened, AddressOf PolicyContextMenu_Opened

        Dim addItem As New MenuItem With {.Header = "Add package policy"}
        addItem.Tag = "Add"
        AddHandler addItem.Click, AddressOf AddAssignment_Click
        menu.Items.Add(addItem)

        Dim editItem As New MenuItem With {.Header = "Edit selected package policy"}
        editItem.Tag = "Edit"
        AddHandler editItem.Click, AddressOf EditAssignment_Click
        menu.Items.Add(editItem)

        Dim removeItem As New MenuItem With {.Header = "Remove selected package policy"}
        removeItem.Tag = "Remove"
        AddHandler removeItem.Click, AddressOf RemoveAssignment_Click
        menu.Items.Add(removeItem)

        menu.Items.Add(New Separator())

        Dim refreshItem As New MenuItem With {.Header = "Refresh"}
        refreshItem.Tag = "Refresh"
        AddHandler refreshItem.Click, AddressOf Refresh_Click
        menu.Items.Add(refreshItem)

        Return menu
    End Function

    ''' <summary>
    ''' Walks up the visual tree starting at the child itself, so a child that is already a T is
    ''' returned. It returns Nothing when no ancestor matches or when child is Nothing.
    ''' </summary>
    Private Shared Function FindVisualParent(Of T As DependencyObject)(child As DependencyObject) As T
        Dim parent = child
        While parent IsNot Nothing
            Dim typed = TryCast(parent, T)
            If typed IsNot Nothing Then
                Return typed
            End If

            parent = VisualTreeHelper.GetParent(parent)
        End While

        Return Nothing
    End Function

    ''' <summary>
    ''' Gives the horizontal delta to the first grid that is visible, under the mouse and able to
    ''' scroll, checked in the order group packages, assignments, reconciliation. False means no
    ''' grid took the delta.
    ''' </summary>
    Private Function ScrollActivePackageGridHorizontally(delta As Double) As Boolean
        Return ScrollGridHorizontallyIfMouseOver(_groupPackagesGrid, delta) OrElse
               ScrollGridHorizontallyIfMouseOver(_assignmentsGrid, delta) OrElse
               ScrollGridHorizontallyIfMouseOver(_reconciliationGrid, delta)
    End Function

    ''' <summary>
    ''' Finds the grid's internal ScrollViewer. It declines when nothing can scroll, using a 0.5
    ''' tolerance for layout rounding. The new offset is clamped to the range 0 to ScrollableWidth:
    ''' with ScrollableWidth 200 and offset 180, a delta of 50 gives 230, clamped to 200, and a
    ''' delta of -250 gives 0.
    ''' </summary>
    Private Shared Function ScrollGridHorizontallyIfMouseOver(grid As DataGrid, delta As Double) As Boolean
        If grid Is Nothing OrElse Not grid.IsVisible OrElse Not grid.IsMouseOver Then
            Return False
        End If

        Dim scrollViewer = FindVisualChild(Of ScrollViewer)(grid)
        If scrollViewer Is Nothing OrElse scrollViewer.ScrollableWidth <= 0.5 Then
            Return False
        End If

        Dim targetOffset = Math.Max(0, Math.Min(scrollViewer.ScrollableWidth, scrollViewer.HorizontalOffset + delta))
        scrollViewer.ScrollToHorizontalOffset(targetOffset)
        Return True
    End Function

    ''' <summary>
    ''' Takes bits 16 to 31 of the value and sign-extends them from 16 bits. Shift binds tighter
    ''' than And, so this is (value &gt;&gt; 16) And &amp;HFFFF. For example, &amp;H00780000 gives
    ''' 120, while &amp;HFF880000 gives &amp;HFF88 = 65416, which is at least &amp;H8000, so 65536
    ''' is subtracted and the result is -120.
    ''' </summary>
    Private Shared Function GetSignedHighWord(value As IntPtr) As Integer
        Dim word = CInt(value.ToInt64() >> 16 And &HFFFFL)
        If word >= &H8000 Then
            word -= &H10000
        End If

        Return word
    End Function

    ''' <summary>
    ''' Depth-first pre-order search: each child is tested before its own subtree, so the shallowest
    ''' match on the first branch wins. It returns Nothing for a null parent or when the visual tree
    ''' has no children yet, for example before the template is applied.
    ''' </summary>
    Private Shared Function FindVisualChild(Of T As DependencyObject)(parent As DependencyObject) As T
        If parent Is Nothing Then
            Return Nothing
        End If

        For index = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
            Dim child = VisualTreeHelper.GetChild(parent, index)
            Dim typed = TryCast(child, T)
            If typed IsNot Nothing Then
                Return typed
            End If

            Dim nested = FindVisualChild(Of T)(child)
            If nested IsNot Nothing Then
                Return nested
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Replaces every sort on the grid's default collection view with one ascending sort on
    ''' propertyName. It does nothing for a null grid, a blank name or a null ItemsSource, for which
    ''' there is no view.
    ''' </summary>
    Private Shared Sub ApplyDefaultSort(grid As DataGrid, propertyName As String)
        If grid Is Nothing OrElse String.IsNullOrWhiteSpace(propertyName) Then
            Return
        End If

        Dim view = CollectionViewSource.GetDefaultView(grid.ItemsSource)
        If view Is Nothing Then
            Return
        End If

        view.SortDescriptions.Clear()
        view.SortDescriptions.Add(New System.ComponentModel.SortDescription(propertyName, System.ComponentModel.ListSortDirection.Ascending))

        ' The view's sort does not reach the headers by itself. Setting each column's
        ' SortDirection, matched case-insensitively on SortMemberPath, drives the header arrow
        ' triggers and clears stale arrows on the other columns.
        For Each column In grid.Columns
            column.SortDirection = If(String.Equals(column.SortMemberPath, propertyName, StringComparison.OrdinalIgnoreCase),
                                      System.ComponentModel.ListSortDirection.Ascending,
                                      CType(Nothing, System.ComponentModel.ListSortDirection?))
        Next
    End Sub

    ''' <summary>
    ''' Styles an existing button with the same spacing as AddActionButton and wires its Click,
    ''' without adding it to any panel.
    ''' </summary>
    Private Shared Sub ConfigureButton(button As Button, text As String, handler As RoutedEventHandler)
        button.Content = text
        button.MinHeight = 30
        button.Padding = New Thickness(12, 0, 12, 0)
        button.Margin = New Thickness(0, 0, 8, 8)
        AddHandler button.Click, handler
    End Sub

    ''' <summary>
    ''' Install and uninstall both need the permission plus a selected row with a non-blank latest
    ''' approved version. The tooltip gives one reason in priority order: missing permission, then
    ''' no selection, then no approved version. Nothing clears the tooltip when the button is
    ''' usable.
    ''' </summary>
    Private Sub UpdateGroupPackageActionButtons()
        Dim selectedRow = TryCast(_groupPackagesGrid.SelectedItem, GroupPackageRow)
        Dim hasApprovedVersion = selectedRow IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(selectedRow.LatestApprovedVersion)
        Dim canInstall = HasAnyPermission("package.group.install")
        Dim canUninstall = HasAnyPermission("package.group.uninstall")

        _groupInstallButton.IsEnabled = canInstall AndAlso hasApprovedVersion
        _groupUninstallButton.IsEnabled = canUninstall AndAlso hasApprovedVersion

        _groupInstallButton.ToolTip = If(Not canInstall,
                                         "You do not have permission to install packages to groups.",
                                         If(selectedRow Is Nothing,
                                         "Select a package first.",
                                         If(hasApprovedVersion, Nothing, "No approved package version is available.")))
        _groupUninstallButton.ToolTip = If(Not canUninstall,
                                           "You do not have permission to uninstall packages from groups.",
                                           If(selectedRow Is Nothing,
                                           "Select a package first.",
                                           If(hasApprovedVersion, Nothing, "No approved package version is available.")))
    End Sub

    ''' <summary>
    ''' Add, check and enforce depend only on their permission. Edit and remove also need a selected
    ''' assignment that IsDirectTargetAssignment accepts. Remove copies edit's tooltip, so the two
    ''' always show the same reason.
    ''' </summary>
    Private Sub UpdatePolicyActionButtons()
        Dim selected = TryCast(_assignmentsGrid.SelectedItem, PackagePolicyAssignmentRow)
        Dim item = selected?.Assignment
        Dim canManagePolicy = HasAnyPermission("package.policy.manage")
        Dim isDirectTargetSelected = canManagePolicy AndAlso IsDirectTargetAssignment(item)

        _addPolicyButton.IsEnabled = canManagePolicy
        _editPolicyButton.IsEnabled = isDirectTargetSelected
        _removePolicyButton.IsEnabled = isDirectTargetSelected

        _addPolicyButton.ToolTip = If(canManagePolicy, Nothing, "You do not have permission to manage package policy.")
        _editPolicyButton.ToolTip = If(canManagePolicy,
                                       If(item Is Nothing,
                                       "Select a policy first.",
                                       Nothing),
                                       "You do not have permission to manage package policy.")
        _removePolicyButton.ToolTip = _editPolicyButton.ToolTip

        Dim canCheckPolicy = HasAnyPermission("package.policy.check")
        _checkPolicyButton.IsEnabled = canCheckPolicy
        _checkPolicyButton.ToolTip = If(canCheckPolicy,
                                        Nothing,
                                        "You do not have permission to check package policy compliance.")

        Dim canEnforcePolicy = HasAnyPermission("package.policy.enforce")
        _enforcePolicyButton.IsEnabled = canEnforcePolicy
        _enforcePolicyButton.ToolTip = If(canEnforcePolicy,
                                          Nothing,
                                          "You do not have permission to enforce package policy.")
    End Sub

    ''' <summary>
    ''' True when the service grants at least one of the given permission names. A missing service
    ''' counts as no permissions.
    ''' </summary>
    Private Function HasAnyPermission(ParamArray permissions As String()) As Boolean
        Return _permissions IsNot Nothing AndAlso _permissions.HasAnyPermission(permissions)
    End Function

End Class
End Namespace
