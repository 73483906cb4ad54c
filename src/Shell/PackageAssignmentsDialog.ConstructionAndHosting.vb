Imports System.Threading
Imports System.Windows.Interop
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services

Namespace Shell
Partial Public NotInheritable Class PackageAssignmentsDialog
    Inherits Window

    ''' <summary>
    ''' WM_MOUSEHWHEEL, the horizontal tilt-wheel message.
    ''' </summary>
    Private Const WmMouseHWheel As Integer = &H20E

    Private ReadOnly _adminConnection As StudioAdminConnection
    Private ReadOnly _cancellationToken As CancellationToken
    Private ReadOnly _isDeviceTarget As Boolean
    Private ReadOnly _targetId As String
    Private ReadOnly _targetName As String
    Private ReadOnly _openEditAssignment As PackageAssignmentDto
    Private ReadOnly _statusText As TextBlock
    Private ReadOnly _contentRoot As Grid
    Private ReadOnly _allProducts As New List(Of String)()
    Private ReadOnly _approvedVersionsByProduct As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
    Private _groupPackageRows As New List(Of GroupPackageRow)()
    Private _assignmentRows As New List(Of PackagePolicyAssignmentRow)()
    Private _reconciliationRows As New List(Of PackageReconciliationRowDto)()
    Private _reconciliationDisplayRows As New List(Of PackagePolicyReconciliationRow)()
    Private _hwndSource As HwndSource

    ''' <summary>
    ''' targetKind is "group" or "device". With embedded True the layout is meant to be taken out
    ''' through DetachEmbeddedContent and loaded through LoadEmbeddedAsync; otherwise the window
    ''' loads itself when shown. A non-Nothing openEditAssignment opens in the policy editor once
    ''' loading finishes.
    ''' </summary>
    Public Sub New(adminConnection As StudioAdminConnection,
                   targetKind As String,
                   targetId As String,
                   targetName As String,
                   cancellationToken As CancellationToken,
                   openEditAssignment As PackageAssignmentDto,
                   permissions As StudioPermissionService,
                   embedded As Boolean)
        _adminConnection = adminConnection
        _isDeviceTarget = String.Equals(targetKind, "device", StringComparison.OrdinalIgnoreCase)
        _targetId = If(targetId, String.Empty)
        _targetName = If(targetName, String.Empty)
        _cancellationToken = cancellationToken
        _openEditAssignment = openEditAssignment
        _permissions = permissions
        _assignments = New List(Of PackageAssignmentDto)()

        _groupPackagesGrid = New DataGrid()
        _assignmentsGrid = New DataGrid()
        _reconciliationGrid = New DataGrid()
        For Each packageGrid In {_groupPackagesGrid, _assignmentsGrid, _reconciliationGrid}
            ConfigureGrid(packageGrid)
        Next
        AddColumns(_groupPackagesGrid, {"Product", "Product", "Latest approved", "LatestApprovedVersion", "Devices", "DeviceCount", "Installed", "InstalledCount", "Missing", "MissingCount", "Update available", "UpdateAvailableCount", "Pending", "PendingCount", "Failed", "FailedCount", "Status", "StatusSummary"})
        _groupPackagesGrid.Columns.Add(MakeStarColumn("Last action", "LastActionResult", 1))
        AddColumns(_assignmentsGrid, {"Product", "PackageId", "Policy", "Policy", "Version choice", "VersionMode", "Version", "PackageVersion", "Type", "AssignmentType", "Source group", "SourceGroup", "Target", "TargetName", "State", "State"})
        _assignmentsGrid.Columns.Add(MakeStarColumn("Explanation", "Explanation", 1))
        AddColumns(_reconciliationGrid, {"Product", "Product", "Policy", "Policy", "Policy version", "PolicyVersion", "Installed", "InstalledState", "Installed version", "InstalledVersion", "Status", "Status", "Source", "Source", "Task", "Task"})
        _reconciliationGrid.Columns.Add(MakeStarColumn("Reason", "Reason", 1))
        AddGridContextMenu(_groupPackagesGrid, BuildGroupPackagesContextMenu())
        AddGridContextMenu(_assignmentsGrid, BuildPolicyContextMenu())
        AddHandler _groupPackagesGrid.SelectionChanged, Sub() UpdateGroupPackageActionButtons()
        AddHandler _assignmentsGrid.SelectionChanged, Sub() UpdateAssignmentDetails()

        ' Group package actions: one row of buttons above the group's package summary.
        Dim packageActions As New WrapPanel()
        _groupInstallButton = AddActionButton(packageActions, "Install", AddressOf GroupInstall_Click)
        _groupUninstallButton = AddActionButton(packageActions, "Uninstall", AddressOf GroupUninstall_Click)
        AddActionButton(packageActions, "Refresh", AddressOf GroupPackagesRefresh_Click)
        Dim packagesSection = BuildSection(packageActions, BuildGridFrame(_groupPackagesGrid), Nothing, Nothing)

        ' Policy actions, the policy grid, the selected policy's details and, for a device, the
        ' reconciliation preview.
        Dim policyActions As New WrapPanel()
        _addPolicyButton = AddActionButton(policyActions, "Add Policy", AddressOf AddAssignment_Click)
        _editPolicyButton = AddActionButton(policyActions, "Edit Policy", AddressOf EditAssignment_Click)
        _removePolicyButton = AddActionButton(policyActions, "Remove Policy", AddressOf RemoveAssignment_Click)
        _checkPolicyButton = AddActionButton(policyActions, "Check Compliance", AddressOf Preview_Click)
        _enforcePolicyButton = AddActionButton(policyActions, "Enforce Policy", AddressOf Apply_Click)
        AddActionButton(policyActions, "Refresh", AddressOf Refresh_Click)
        ' Compliance checks and enforcement run per device, so a group shows neither button.
        _checkPolicyButton.Visibility = If(_isDeviceTarget, Visibility.Visible, Visibility.Collapsed)
        _enforcePolicyButton.Visibility = _checkPolicyButton.Visibility
        _detailsBox = New TextBox With {.IsReadOnly = True, .TextWrapping = TextWrapping.Wrap, .Height = 130, .Margin = New Thickness(0, 8, 0, 0), .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
        _detailsBox.SetResourceReference(Control.BackgroundProperty, "InputBackgroundBrush")
        _detailsBox.SetResourceReference(Control.ForegroundProperty, "PrimaryTextBrush")
        _detailsBox.SetResourceReference(Control.BorderBrushProperty, "BorderBrush")
        Dim policySection = BuildSection(policyActions, BuildGridFrame(_assignmentsGrid), _detailsBox,
                                         If(_isDeviceTarget, BuildGridFrame(_reconciliationGrid), Nothing))

        _sectionSelector = New ListBox With {.BorderThickness = New Thickness(0), .Background = Media.Brushes.Transparent}
        If Not _isDeviceTarget Then
            _sectionSelector.Items.Add(New ListBoxItem With {.Content = "Packages", .Tag = "Packages", .Padding = New Thickness(10, 8, 10, 8)})
        End If
        _sectionSelector.Items.Add(New ListBoxItem With {.Content = "Policy", .Tag = "Policy", .Padding = New Thickness(10, 8, 10, 8)})
        _sectionSelector.SetResourceReference(Control.ForegroundProperty, "PrimaryTextBrush")
        AddHandler _sectionSelector.SelectionChanged,
            Sub()
                Dim selectedTag = TryCast(TryCast(_sectionSelector.SelectedItem, ListBoxItem)?.Tag, String)
                packagesSection.Visibility = If(selectedTag = "Packages", Visibility.Visible, Visibility.Collapsed)
                policySection.Visibility = If(selectedTag = "Policy", Visibility.Visible, Visibility.Collapsed)
            End Sub

        _statusText = MakeText(String.Empty, 12, FontWeights.Normal, "SecondaryTextBrush")
        _statusText.Margin = New Thickness(0, 8, 0, 0)
        Dim header = MakeText($"{If(_isDeviceTarget, "Device", "Group")}: {_targetName}", 16, FontWeights.SemiBold, "PrimaryTextBrush")
        header.Margin = New Thickness(0, 0, 0, 12)

        _contentRoot = New Grid With {.Margin = New Thickness(16)}
        _contentRoot.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        _contentRoot.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})
        _contentRoot.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        _contentRoot.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(150)})
        _contentRoot.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
        Grid.SetColumnSpan(header, 2)
        _contentRoot.Children.Add(header)
        For Each element As FrameworkElement In {_sectionSelector, packagesSection, policySection}
            Grid.SetRow(element, 1)
            Grid.SetColumn(element, If(element Is _sectionSelector, 0, 1))
            _contentRoot.Children.Add(element)
        Next
        _sectionSelector.Margin = New Thickness(0, 0, 12, 0)
        Grid.SetRow(_statusText, 2)
        Grid.SetColumnSpan(_statusText, 2)
        _contentRoot.Children.Add(_statusText)
        AddHandler _contentRoot.Loaded, AddressOf ContentRoot_Loaded
        AddHandler _contentRoot.Unloaded, AddressOf ContentRoot_Unloaded
        _sectionSelector.SelectedIndex = 0

        UpdateGroupPackageActionButtons()
        UpdateAssignmentDetails()
        Content = _contentRoot
        If Not embedded Then
            Title = $"Packages - {_targetName}"
            Width = 1100
            Height = 700
            MinWidth = 760
            MinHeight = 480
            WindowStartupLocation = WindowStartupLocation.CenterOwner
            SetResourceReference(BackgroundProperty, "WindowBackgroundBrush")
            NativeWindowChromeThemeService.Attach(Me)
            AddHandler Loaded, AddressOf PackageAssignmentsDialog_Loaded
        End If
    End Sub

    ''' <summary>
    ''' Hands the layout to a host; this window is then never shown and its dialogs are owned by the
    ''' host's window.
    ''' </summary>
    Friend Function DetachEmbeddedContent() As UIElement
        Content = Nothing
        Return _contentRoot
    End Function

    Private Async Sub PackageAssignmentsDialog_Loaded(sender As Object, e As RoutedEventArgs)
        Try
            Await LoadAsync()
        Catch ex As OperationCanceledException
            _statusText.Text = "Loading was cancelled."
        Catch ex As Exception
            _statusText.Text = $"Package data could not be loaded. {ex.Message}"
        End Try
    End Sub

    ''' <summary>
    ''' The window that shows the layout: this one, or the host it was embedded into.
    ''' </summary>
    Private Function GetDialogOwner() As Window
        Return If(Window.GetWindow(_contentRoot), Me)
    End Function

    ''' <summary>
    ''' Only a policy set on this very target can be edited or removed here; inherited rows name
    ''' their source group as target.
    ''' </summary>
    Private Function IsDirectTargetAssignment(assignment As PackageAssignmentDto) As Boolean
        Return assignment IsNot Nothing AndAlso
               String.Equals(assignment.TargetType, If(_isDeviceTarget, "Device", "Group"), StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(assignment.TargetId, _targetId, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function ConfirmGroupPackageAction(title As String, row As GroupPackageRow, message As String) As Boolean
        Return AlverixDialogService.ConfirmDanger(GetDialogOwner(), title,
            $"{message}{Environment.NewLine}Group: {_targetName}{Environment.NewLine}Devices: {row.DeviceCount}{Environment.NewLine}{Environment.NewLine}A task is created for each device in the group. Continue?")
    End Function

    Private Sub GroupPackageGrid_ContextMenuOpened(sender As Object, e As RoutedEventArgs)
        UpdateGroupPackageActionButtons()
        SetMenuItemsEnabled(TryCast(sender, ContextMenu), New Dictionary(Of String, Boolean) From {
            {"Install", _groupInstallButton.IsEnabled},
            {"Uninstall", _groupUninstallButton.IsEnabled}
        })
    End Sub

    Private Sub PolicyContextMenu_Opened(sender As Object, e As RoutedEventArgs)
        UpdatePolicyActionButtons()
        SetMenuItemsEnabled(TryCast(sender, ContextMenu), New Dictionary(Of String, Boolean) From {
            {"Add", _addPolicyButton.IsEnabled},
            {"Edit", _editPolicyButton.IsEnabled},
            {"Remove", _removePolicyButton.IsEnabled}
        })
    End Sub

    ''' <summary>
    ''' Menu items follow the matching button by their Tag; items without an entry stay enabled.
    ''' </summary>
    Private Shared Sub SetMenuItemsEnabled(menu As ContextMenu, enabledByTag As Dictionary(Of String, Boolean))
        If menu Is Nothing Then Return
        For Each item In menu.Items.OfType(Of MenuItem)()
            Dim isEnabled As Boolean
            If enabledByTag.TryGetValue(TryCast(item.Tag, String), isEnabled) Then
                item.IsEnabled = isEnabled
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds columns from header and binding path pairs.
    ''' </summary>
    Private Shared Sub AddColumns(grid As DataGrid, headerAndPathPairs As String())
        For index = 0 To headerAndPathPairs.Length - 2 Step 2
            grid.Columns.Add(MakeColumn(headerAndPathPairs(index), headerAndPathPairs(index + 1), 120))
        Next
    End Sub

    ''' <summary>
    ''' Actions on top, then the main grid; the optional details box and second grid follow below.
    ''' </summary>
    Private Shared Function BuildSection(actions As UIElement, mainGrid As UIElement, details As UIElement, secondGrid As UIElement) As Grid
        Dim section As New Grid With {.Visibility = Visibility.Collapsed}
        Dim parts As UIElement() = {actions, mainGrid, details, secondGrid}
        For index = 0 To parts.Length - 1
            If parts(index) Is Nothing Then Continue For
            Dim isGrid = index = 1 OrElse index = 3
            section.RowDefinitions.Add(New RowDefinition With {.Height = If(isGrid, New GridLength(1, GridUnitType.Star), GridLength.Auto)})
            Grid.SetRow(parts(index), section.RowDefinitions.Count - 1)
            section.Children.Add(parts(index))
        Next
        If secondGrid IsNot Nothing Then
            DirectCast(secondGrid, FrameworkElement).Margin = New Thickness(0, 8, 0, 0)
        End If
        Return section
    End Function

    Private Sub ContentRoot_Loaded(sender As Object, e As RoutedEventArgs)
        If _hwndSource IsNot Nothing Then Return
        _hwndSource = TryCast(PresentationSource.FromVisual(_contentRoot), HwndSource)
        _hwndSource?.AddHook(AddressOf PackageAssignments_WndProc)
    End Sub

    Private Sub ContentRoot_Unloaded(sender As Object, e As RoutedEventArgs)
        If _hwndSource Is Nothing Then Return
        _hwndSource.RemoveHook(AddressOf PackageAssignments_WndProc)
        _hwndSource = Nothing
    End Sub

    ''' <summary>
    ''' A tilt-wheel notch of 120 scrolls the package grid under the mouse by 96 DIPs.
    ''' </summary>
    Private Function PackageAssignments_WndProc(hwnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr, ByRef handled As Boolean) As IntPtr
        If msg = WmMouseHWheel Then
            Dim delta = GetSignedHighWord(wParam)
            If delta <> 0 AndAlso ScrollActivePackageGridHorizontally(delta / 120 * 96) Then
                handled = True
            End If
        End If
        Return IntPtr.Zero
    End Function

End Class
End Namespace
