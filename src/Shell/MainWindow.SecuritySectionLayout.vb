' Routes navigation requests from deployment grid cells to the group packages or policy dialog,
' the Packages workspace or the Tasks workspace, and builds and shows the Scripts and Security
' workspaces. Each navigation handler checks its input, authentication or permissions, and that
' the target still exists, and stops with an info dialog at the first failure. The Security
' workspace is a lazily built, two-pane layout: a navigation ListBox on the left and a
' ContentControl on the right that shows the FrameworkElement stored in the selected item's Tag.
' That single layout grid can be moved between the Security panel and a Settings host, so it is
' always detached before being attached elsewhere. The Audit section is added or removed on every
' Security visit according to the current audit permission, and navigation visuals are redrawn
' after every selection, item change or theme change.
Imports Alverix.Common
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Converters
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services
Imports Alverix.Studio.ViewModels
Imports Microsoft.Win32
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Linq
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports Alverix
Imports Alverix.Studio.Shell

Namespace Shell
    Partial Public Class MainWindow
        Inherits Window

        ''' <summary>
        ''' Checks run in a fixed order: null arguments are ignored silently, then sign-in, then the
        ''' permission for the requested mode (package.policy.view for policy, packages.view for
        ''' packages), then group validity. Dialog titles follow openPolicy.
        ''' </summary>
        Private Sub OpenDeploymentsGroupPackages(e As DeploymentGroupNavigationEventArgs, openPolicy As Boolean)
            If e Is Nothing Then
                Return
            End If

            If Not IsAdminAuthenticated() Then
                AlverixDialogService.ShowInfo(Me, If(openPolicy, "Open Group Policy", "Open Group Packages"), "Connect and sign in to Alverix Server before viewing group packages.")
                Return
            End If

            If openPolicy AndAlso Not HasAnyPermission(New String() {"package.policy.view"}) Then
                AlverixDialogService.ShowInfo(Me, "Open Group Policy", "You do not have permission to view package policy.")
                Return
            End If

            If Not openPolicy AndAlso Not HasAnyPermission(New String() {"packages.view"}) Then
                AlverixDialogService.ShowInfo(Me, "Open Group Packages", "You do not have permission to view group packages.")
                Return
            End If

            ' An empty GroupId is always rejected. The known-scope check only applies once _scopes
            ' holds entries, so while _scopes is empty any non-empty GroupId is accepted.
            If e.GroupId = Guid.Empty OrElse (_scopes.Count > 0 AndAlso Not _scopes.Any(Function(scope) scope.GroupId = e.GroupId)) Then
                AlverixDialogService.ShowInfo(Me, If(openPolicy, "Open Group Policy", "Open Group Packages"), "Group could not be opened. It may have been removed.")
                Return
            End If

            ' A blank name falls back to the GroupId in "D" form (hyphenated, 36 characters), so
            ' the dialog and the status line always have a label.
            Dim groupName = If(String.IsNullOrWhiteSpace(e.GroupName), e.GroupId.ToString("D"), e.GroupName)

            ' The dialog gets the id as a "D" string, the current connection's cancellation token
            ' and the permission set. SelectPolicySection is called before ShowDialog, so the
            ' dialog opens on that section.
            Dim dialog As New PackageAssignmentsDialog(_adminConnection, "group", e.GroupId.ToString("D"), groupName, _connectionCancellation.Token, Nothing, _permissions, False) With {.Owner = Me}
            If openPolicy Then
                dialog.SelectPolicySection()
            End If
            dialog.ShowDialog()
            ' ShowDialog is modal, so this status text is written only after the dialog closes,
            ' whatever the user did in it.
            StatusText.Text = If(openPolicy, $"Group policy checked for {groupName}.", $"Group packages checked for {groupName}.")
        End Sub


        ''' <summary>
        ''' Either of the two permissions is enough because HasAnyPermission is given both. The rail
        ''' switch must succeed before any package data is touched.
        ''' </summary>
        Private Sub Deployments_OpenPackageRequested(sender As Object, e As DeploymentPackageNavigationEventArgs)
            If e Is Nothing OrElse String.IsNullOrWhiteSpace(e.Product) Then
                AlverixDialogService.ShowInfo(Me, "Open Package", "Package could not be opened. The deployment cell does not include a package name.")
                Return
            End If

            If Not HasAnyPermission(New String() {"studio.module.packages", "packages.view"}) Then
                AlverixDialogService.ShowInfo(Me, "Open Package", "You do not have permission to view packages.")
                Return
            End If

            If Not SelectRailItem("Packages") Then
                AlverixDialogService.ShowInfo(Me, "Open Package", "Packages could not be opened from the current workspace.")
                Return
            End If

            ' When packages have not come from the server yet, the load is started with the
            ' product and not awaited. This handler returns at once and selects nothing itself.
            If Not _packagesLoadedFromServer Then
                LoadPackagesAsync(e.Product, String.Empty)
                StatusText.Text = $"Loading package {e.Product}..."
                Return
            End If

            ' The lookup searches _packages, not the rebuilt rows, ignoring case. If several
            ' products differ only by case, the first match wins.
            RebuildPackageRows(e.Product, String.Empty)

            Dim package = _packages.FirstOrDefault(Function(candidate) String.Equals(candidate.Product, e.Product, StringComparison.OrdinalIgnoreCase))
            If package Is Nothing Then
                AlverixDialogService.ShowInfo(Me, "Open Package", "Package could not be opened. It may have been removed.")
                Return
            End If

            ' The item is selected first and then scrolled into view, so the selected row is the
            ' one brought on screen.
            PackageList.SelectedItem = package
            PackageList.ScrollIntoView(package)
            StatusText.Text = $"Package selected: {e.Product}."
        End Sub

        Private Sub Deployments_OpenTaskRequested(sender As Object, e As DeploymentTaskNavigationEventArgs)
            If e Is Nothing OrElse String.IsNullOrWhiteSpace(e.TaskId) Then
                AlverixDialogService.ShowInfo(Me, "Open Task", "Task could not be opened. The deployment cell does not include a task id.")
                Return
            End If

            If Not HasAnyPermission(New String() {"studio.module.tasks", "tasks.view"}) Then
                AlverixDialogService.ShowInfo(Me, "Open Task", "You do not have permission to view tasks.")
                Return
            End If

            ' The existence check only runs once active tasks have loaded from the server. Before
            ' that, any non-blank id passes. The check comes before the rail switch, so a stale id
            ' does not change the workspace.
            If _activeTasksLoadedFromServer AndAlso Not _activeTasks.Any(Function(task) String.Equals(task.TaskId, e.TaskId, StringComparison.OrdinalIgnoreCase)) Then
                AlverixDialogService.ShowInfo(Me, "Open Task", "Task could not be opened. It may no longer be available.")
                Return
            End If

            If Not SelectRailItem("Tasks") Then
                AlverixDialogService.ShowInfo(Me, "Open Task", "Tasks could not be opened from the current workspace.")
                Return
            End If

            ' No task row is selected. The id is copied to the clipboard, and the status line
            ' tells the user where it is.
            Clipboard.SetText(e.TaskId)
            StatusText.Text = $"Tasks selected. Task id copied: {e.TaskId}."
        End Sub
        ''' <summary>
        ''' Hides every other workspace panel and collapses the console and the active-tasks panel
        ''' before showing scripts. _scriptsPanel may be Nothing, so both showing and loading are
        ''' guarded. LoadAsync(True) is only started when signed in and is not awaited.
        ''' </summary>
        Private Sub ShowScriptsWorkspace()
            WorkspaceHeading.Text = "Script Repository"
            WorkspaceSubheading.Text = "Scripts used by other areas of Alverix"
            WorkspaceSubheading.Visibility = Visibility.Visible
            ApplyConsoleState(ConsoleDockState.Collapsed)
            CollapseActiveTasksPanel()
            DashboardPanel.Visibility = Visibility.Collapsed
            DeviceWorkspacePanel.Visibility = Visibility.Collapsed
            ActiveTasksPanel.Visibility = Visibility.Collapsed
            MonitorWorkspacePanel.Visibility = Visibility.Collapsed
            ScanWorkspacePanel.Visibility = Visibility.Collapsed
            SettingsPanel.Visibility = Visibility.Collapsed
            PackagesPanel.Visibility = Visibility.Collapsed
            DeploymentsPanel.Visibility = Visibility.Collapsed
            If _scriptsPanel IsNot Nothing Then
                _scriptsPanel.Visibility = Visibility.Visible
            End If
            DeviceSearchPanel.Visibility = Visibility.Collapsed

            StatusText.Text = "Scripts selected."
            If IsAdminAuthenticated() AndAlso _scriptsPanel IsNot Nothing Then
                _scriptsPanel.LoadAsync(True)
            End If
        End Sub

        ''' <summary>
        ''' The order matters. EnsureSecurityPanel builds the panel on first use. Attach pulls the
        ''' section layout back if Settings currently hosts it. Reconcile then matches the Audit
        ''' item to the current permissions before the panel is shown.
        ''' </summary>
        Private Sub ShowSecurityWorkspace()
            WorkspaceHeading.Text = "Security"
            WorkspaceSubheading.Text = "Manage Alverix users, roles, and permissions."
            WorkspaceSubheading.Visibility = Visibility.Visible
            ApplyConsoleState(ConsoleDockState.Collapsed)
            CollapseActiveTasksPanel()
            DashboardPanel.Visibility = Visibility.Collapsed
            DeviceWorkspacePanel.Visibility = Visibility.Collapsed
            ActiveTasksPanel.Visibility = Visibility.Collapsed
            MonitorWorkspacePanel.Visibility = Visibility.Collapsed
            ScanWorkspacePanel.Visibility = Visibility.Collapsed
            SettingsPanel.Visibility = Visibility.Collapsed
            PackagesPanel.Visibility = Visibility.Collapsed
            DeploymentsPanel.Visibility = Visibility.Collapsed
            DeviceSearchPanel.Visibility = Visibility.Collapsed
            EnsureSecurityPanel()
            AttachSecuritySectionLayoutToSecurityPanel()
            ReconcileSecurityAuditSection()
            _securityPanel.Visibility = Visibility.Visible

            StatusText.Text = "Security selected."
            ' When not signed in, every cached user, role and permission collection is cleared so
            ' data from an earlier session is not shown behind the authentication gate.
            If IsAdminAuthenticated() Then
                LoadSecurityManagementAsync()
            Else
                _securityStatusText.Text = "Connect and sign in to manage security."
                _securityUsers.Clear()
                _securityUserRows.Clear()
                _securityRoles.Clear()
                _securityRoleRows.Clear()
                _securityPermissions.Clear()
                _securityUserRoleRows.Clear()
                _securityRolePermissionRows.Clear()
                ShowAuthenticationGateAsync(True, String.Empty)
            End If
        End Sub

        ''' <summary>
        ''' Idempotent: only the first call builds anything. The layout has a 170 px navigation
        ''' column, a 14 px gap and a star-sized content column. The content host is created before
        ''' any item is added, because selecting an item writes into it.
        ''' </summary>
        Private Sub EnsureSecurityPanel()
            If _securityPanel Is Nothing Then
                _securityPanel = New Grid With {.Visibility = Visibility.Collapsed}
                _securityPanel.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})
                Grid.SetRow(_securityPanel, 1)
                _securityStatusText = New TextBlock With {.Visibility = Visibility.Collapsed, .Text = String.Empty}

                Dim sectionLayout As New Grid()
                sectionLayout.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(170)})
                sectionLayout.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(14)})
                sectionLayout.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
                Grid.SetRow(sectionLayout, 0)
                _securitySectionLayout = sectionLayout

                _securitySectionNavigationList = CreateSecuritySectionNavigationList()
                Dim navigationBorder = CreateSecurityPaneBorder(_securitySectionNavigationList, New Thickness(8))
                Grid.SetColumn(navigationBorder, 0)
                sectionLayout.Children.Add(navigationBorder)

                _securitySectionContentHost = New ContentControl()
                Grid.SetColumn(_securitySectionContentHost, 2)
                sectionLayout.Children.Add(_securitySectionContentHost)

                AddSecuritySectionNavigationItem("Users", CreateSecurityUsersSection())
                AddSecuritySectionNavigationItem("Roles & Permissions", CreateSecurityRolesSection())

                ' Setting SelectedIndex to 0 raises SelectionChanged, which puts the Users section
                ' into the content host. Until then no item is selected and the content pane is
                ' empty. The panel then goes into row 1 of WorkspaceContentGrid.
                _securitySectionNavigationList.SelectedIndex = 0
                UpdateSecuritySectionNavigationVisuals()
                _securityPanel.Children.Add(sectionLayout)
                WorkspaceContentGrid.Children.Add(_securityPanel)
            End If
        End Sub

        ''' <summary>
        ''' A WPF element may have only one logical parent, so the layout is detached from Settings
        ''' or elsewhere before being added back. The Contains guard stops a double add into the
        ''' same Children collection. The row is reset to 0 because the layout may have come from
        ''' another container.
        ''' </summary>
        Private Sub AttachSecuritySectionLayoutToSecurityPanel()
            EnsureSecurityPanel()
            DetachSecuritySectionLayout()
            Grid.SetRow(_securitySectionLayout, 0)
            If Not _securityPanel.Children.Contains(_securitySectionLayout) Then
                _securityPanel.Children.Add(_securitySectionLayout)
            End If
        End Sub

        ''' <summary>
        ''' Does nothing when the Settings host is absent, leaving the layout wherever it currently
        ''' is. Otherwise it detaches the layout first for the same single-parent reason.
        ''' </summary>
        Private Sub AttachSecuritySectionLayoutToSettings()
            EnsureSecurityPanel()
            If SettingsSecurityAccessContentHost IsNot Nothing Then
                DetachSecuritySectionLayout()
                SettingsSecurityAccessContentHost.Content = _securitySectionLayout
            End If
        End Sub

        ''' <summary>
        ''' Handles the two parent kinds the layout can have: a Panel, by removing it from Children,
        ''' or a ContentControl, by clearing Content only when that content is the layout itself.
        ''' Any other parent is left alone.
        ''' </summary>
        Private Sub DetachSecuritySectionLayout()
            If _securitySectionLayout Is Nothing Then
                Return
            End If

            Dim parentPanel = TryCast(_securitySectionLayout.Parent, Panel)
            If parentPanel IsNot Nothing Then
                parentPanel.Children.Remove(_securitySectionLayout)
                Return
            End If

            Dim contentControl = TryCast(_securitySectionLayout.Parent, ContentControl)
            If contentControl IsNot Nothing AndAlso ReferenceEquals(contentControl.Content, _securitySectionLayout) Then
                contentControl.Content = Nothing
            End If
        End Sub

        ''' <summary>
        ''' The Audit item is found by its Tag type, not its title. Without the audit permission, an
        ''' existing item is removed; with it, a missing item is added as the last section.
        ''' </summary>
        Private Sub ReconcileSecurityAuditSection()
            If _securitySectionNavigationList Is Nothing Then
                Return
            End If

            Dim existingItem As ListBoxItem = Nothing
            For Each entry As Object In _securitySectionNavigationList.Items
                Dim candidate = TryCast(entry, ListBoxItem)
                If TypeOf candidate?.Tag Is SecurityAuditPanel Then
                    existingItem = candidate
                    Exit For
                End If
            Next

            If Not HasAnyPermission(New String() {AuditViewPermission}) Then
                If existingItem IsNot Nothing Then
                    Dim wasSelected = existingItem.IsSelected
                    _securitySectionNavigationList.Items.Remove(existingItem)
                    ' Removing the selected item would leave no section shown, so selection falls
                    ' back to the first item (Users) or to -1 when the list is empty.
                    If wasSelected Then
                        _securitySectionNavigationList.SelectedIndex = If(_securitySectionNavigationList.Items.Count > 0, 0, -1)
                    End If
                    UpdateSecuritySectionNavigationVisuals()
                End If
                Return
            End If

            If existingItem Is Nothing Then
                If _securityAuditPanel Is Nothing Then
                    ' The panel instance is cached and reused when permission is granted again.
                    ' Its lambdas read _adminConnection and _connectionCancellation at call time,
                    ' so a reconnect is picked up. A missing cancellation source gives
                    ' CancellationToken.None.
                    _securityAuditPanel = New SecurityAuditPanel(Me, Function() _adminConnection, Function() If(_connectionCancellation Is Nothing, CancellationToken.None, _connectionCancellation.Token))
                End If

                AddSecuritySectionNavigationItem("Audit", _securityAuditPanel)
                UpdateSecuritySectionNavigationVisuals()
            End If
        End Sub

        ''' <summary>
        ''' Items get no padding, a 4 px bottom gap and are not focusable. The template is replaced
        ''' with a bare ContentPresenter, which removes ListBoxItem's built-in selection chrome, so
        ''' the selected look comes entirely from UpdateSecuritySectionNavigationVisuals.
        ''' </summary>
        Private Function CreateSecuritySectionNavigationList() As ListBox
            Dim sectionNavigationList As New ListBox() With {
                .BorderThickness = New Thickness(0),
                .Padding = New Thickness(0),
                .Margin = New Thickness(0),
                .Background = Brushes.Transparent,
                .HorizontalContentAlignment = HorizontalAlignment.Stretch,
                .VerticalContentAlignment = VerticalAlignment.Stretch
            }
            AddHandler sectionNavigationList.SelectionChanged, AddressOf SecuritySectionNavigationList_SelectionChanged

            Dim itemStyle As New Style(GetType(ListBoxItem))
            itemStyle.Setters.Add(New Setter(Control.PaddingProperty, New Thickness(0)))
            itemStyle.Setters.Add(New Setter(FrameworkElement.MarginProperty, New Thickness(0, 0, 0, 4)))
            itemStyle.Setters.Add(New Setter(Control.HorizontalContentAlignmentProperty, HorizontalAlignment.Stretch))
            itemStyle.Setters.Add(New Setter(UIElement.FocusableProperty, False))
            itemStyle.Setters.Add(New Setter(Control.TemplateProperty, CreateSecuritySectionNavigationItemTemplate()))
            sectionNavigationList.ItemContainerStyle = itemStyle
            Return sectionNavigationList
        End Function

        ''' <summary>
        ''' The template holds only a stretched ContentPresenter with no triggers, so hover and
        ''' selection states produce no styling of their own.
        ''' </summary>
        Private Function CreateSecuritySectionNavigationItemTemplate() As ControlTemplate
            Dim presenterFactory As New FrameworkElementFactory(GetType(ContentPresenter))
            presenterFactory.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Stretch)
            presenterFactory.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Stretch)

            Dim itemTemplate As New ControlTemplate(GetType(ListBoxItem))
            itemTemplate.VisualTree = presenterFactory
            Return itemTemplate
        End Function

        ''' <summary>
        ''' Each cell is a Grid whose children are, in this order, the marker Border (index 0) and
        ''' the title TextBlock (index 1). UpdateSecuritySectionNavigationVisuals depends on that
        ''' order. The section content goes into the item's Tag, which the selection handler reads.
        ''' </summary>
        Private Sub AddSecuritySectionNavigationItem(title As String, content As FrameworkElement)
            If _securitySectionNavigationList Is Nothing Then
                Return
            End If

            ' The marker starts Hidden rather than Collapsed, so showing it never shifts the
            ' layout. Its brush is a resource reference, so it follows theme changes.
            Dim selectionMarker As New Border() With {.Width = 3, .CornerRadius = New CornerRadius(2), .Visibility = Visibility.Hidden}
            selectionMarker.SetResourceReference(Control.BackgroundProperty, "AccentBrush")
            Dim titleText As New TextBlock() With {
                .Text = title,
                .Margin = New Thickness(10, 8, 10, 8),
                .VerticalAlignment = VerticalAlignment.Center,
                .TextTrimming = TextTrimming.CharacterEllipsis,
                .FontWeight = FontWeights.SemiBold
            }
            titleText.SetResourceReference(TextElement.ForegroundProperty, "SecondaryTextBrush")

            ' The Transparent background makes the whole cell, not just the text, respond to mouse
            ' clicks.
            Dim cellContent As New Grid() With {
                .MinHeight = 34,
                .Tag = content,
                .Cursor = Cursors.Hand,
                .Background = Brushes.Transparent
            }
            cellContent.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(3)})
            cellContent.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
            cellContent.Children.Add(selectionMarker)
            Grid.SetColumn(titleText, 1)
            cellContent.Children.Add(titleText)

            Dim item As New ListBoxItem()
            item.Content = cellContent
            item.Tag = content
            item.ToolTip = title
            AddHandler item.PreviewMouseLeftButtonDown, AddressOf SecuritySectionNavigationItem_PreviewMouseLeftButtonDown
            _securitySectionNavigationList.Items.Add(item)
        End Sub

        ''' <summary>
        ''' Because items are not focusable, selection happens on mouse press here. Marking the
        ''' event handled stops the ListBoxItem's own mouse processing.
        ''' </summary>
        Private Sub SecuritySectionNavigationItem_PreviewMouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
            Dim item = TryCast(sender, ListBoxItem)
            If item IsNot Nothing AndAlso _securitySectionNavigationList IsNot Nothing Then
                _securitySectionNavigationList.SelectedItem = item
                e.Handled = True
            End If
        End Sub

        ''' <summary>
        ''' A Tag that is not a FrameworkElement, or no selection at all, leaves the content pane
        ''' empty. The audit panel loads lazily the first time it is selected while signed in. That
        ''' load is not awaited.
        ''' </summary>
        Private Sub SecuritySectionNavigationList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            Dim selectedItem = TryCast(_securitySectionNavigationList?.SelectedItem, ListBoxItem)
            _securitySectionContentHost.Content = TryCast(selectedItem?.Tag, FrameworkElement)
            UpdateSecuritySectionNavigationVisuals()
            Dim auditPanel = TryCast(selectedItem?.Tag, SecurityAuditPanel)
            If auditPanel IsNot Nothing AndAlso IsAdminAuthenticated() Then
                auditPanel.EnsureLoadedAsync()
            End If
        End Sub

        ''' <summary>
        ''' The theme event may arrive on another thread, so the redraw is marshalled to the UI
        ''' thread. useDarkTheme is not used because all brushes come from resource references that
        ''' the redraw re-applies.
        ''' </summary>
        Private Sub StudioThemeManager_ThemeApplied(useDarkTheme As Boolean)
            If Dispatcher.CheckAccess() Then
                UpdateSecuritySectionNavigationVisuals()
            Else
                Dispatcher.BeginInvoke(New Action(Sub() UpdateSecuritySectionNavigationVisuals()))
            End If
        End Sub

        Private Sub UpdateSecuritySectionNavigationVisuals()
            If _securitySectionNavigationList Is Nothing Then
                Return
            End If

            For Each entry As Object In _securitySectionNavigationList.Items
                Dim item = TryCast(entry, ListBoxItem)
                Dim cellContent = TryCast(item?.Content, Grid)
                ' Items that lack the two-child Grid built by AddSecuritySectionNavigationItem are
                ' skipped rather than failing.
                If item Is Nothing OrElse cellContent Is Nothing OrElse cellContent.Children.Count < 2 Then
                    Continue For
                End If

                Dim selectionMarker = TryCast(cellContent.Children(0), Border)
                Dim titleText = TryCast(cellContent.Children(1), TextBlock)
                Dim isSelected = item.IsSelected

                ' Example: after choosing "Roles & Permissions", the Users cell goes transparent
                ' with a hidden marker and SecondaryTextBrush text. The Roles cell gets
                ' PanelAltBackgroundBrush, a visible marker and PrimaryTextBrush text.
                If isSelected Then
                    cellContent.SetResourceReference(Panel.BackgroundProperty, "PanelAltBackgroundBrush")
                Else
                    ' The resource reference is cleared before Transparent is assigned, so the
                    ' background is never left null and the cell stays clickable.
                    cellContent.ClearValue(Panel.BackgroundProperty)
                    cellContent.Background = Brushes.Transparent
                End If

                If selectionMarker IsNot Nothing Then
                    selectionMarker.Visibility = If(isSelected, Visibility.Visible, Visibility.Hidden)
                End If

                If titleText IsNot Nothing Then
                    ' The old foreground is cleared before the new resource reference is set, so
                    ' the text colour is always driven by the chosen brush key.
                    titleText.ClearValue(TextElement.ForegroundProperty)
                    titleText.SetResourceReference(TextElement.ForegroundProperty, If(isSelected, "PrimaryTextBrush", "SecondaryTextBrush"))
                End If
            Next
        End Sub

        ''' <summary>
        ''' The grid is bound to _securityUserRows. The eight columns through "Recovery codes" pass
        ''' True as the last argument and the seven after pass False. What that flag controls is up
        ''' to AddSecurityTextColumn and AddSecurityCheckColumn. Handlers for selection,
        ''' double-click and right-button press are attached after the columns are in place.
        ''' </summary>
        Private Function CreateSecurityUsersSection() As FrameworkElement
            Dim usersPanel As New Grid()
            usersPanel.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
            _securityUsersGrid = CreateSecurityDataGrid(_securityUserRows)
            _securityUsersGrid.ContextMenu = CreateSecurityUsersContextMenu()
            AddSecurityTextColumn(_securityUsersGrid, "Username", "Username", 150, True)
            AddSecurityTextColumn(_securityUsersGrid, "Name", "Name", 190, True)
            AddSecurityCheckColumn(_securityUsersGrid, "Enabled", "Enabled", 82, True)
            AddSecurityTextColumn(_securityUsersGrid, "Last login", "LastLogin", 150, True)
            AddSecurityCheckColumn(_securityUsersGrid, "Admin", "Admin", 70, True)
            AddSecurityCheckColumn(_securityUsersGrid, "2FA", "TwoFactorEnabled", 70, True)
            AddSecurityCheckColumn(_securityUsersGrid, "2FA pending", "TwoFactorSetupPending", 100, True)
            AddSecurityTextColumn(_securityUsersGrid, "Recovery codes", "TwoFactorRecoveryCodesRemaining", 115, True)
            AddSecurityTextColumn(_securityUsersGrid, "2FA enrolled", "TwoFactorEnrolled", 150, False)
            AddSecurityTextColumn(_securityUsersGrid, "UserID", "UserId", 230, False)
            AddSecurityCheckColumn(_securityUsersGrid, "IsProtected", "IsProtected", 95, False)
            AddSecurityTextColumn(_securityUsersGrid, "CreatedUtc", "CreatedUtc", 150, False)
            AddSecurityCheckColumn(_securityUsersGrid, "Mustchangepassword", "MustChangePassword", 150, False)
            AddSecurityTextColumn(_securityUsersGrid, "Roles", "Roles", 220, False)
            AddSecurityTextColumn(_securityUsersGrid, "Effectivepermissions", "EffectivePermissions", 260, False)
            AddHandler _securityUsersGrid.SelectionChanged, AddressOf SecurityUsersGrid_SelectionChanged
            AddHandler _securityUsersGrid.MouseDoubleClick, AddressOf SecurityUsersGrid_MouseDoubleClick
            AddHandler _securityUsersGrid.PreviewMouseRightButtonDown, AddressOf SecurityUsersGrid_PreviewMouseRightButtonDown
            AddSecurityColumnHeaderContextMenu(_securityUsersGrid)

            Dim usersBorder = CreateSecurityPaneBorder(_securityUsersGrid, New Thickness())
            Grid.SetColumn(usersBorder, 0)
            usersPanel.Children.Add(usersBorder)
            Return usersPanel
        End Function

    End Class
End Namespace
