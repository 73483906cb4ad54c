' Shows a read-only matrix of package deployment state, with custom groups and their approved
' devices as rows and approved package products as columns, plus a details pane for the selected
' cell. LoadAsync fetches packages, groups and per-group package rows from the admin connection.
' Device rows are fetched per expanded group and cached until Refresh. Search and checkbox filters
' only re-render from data already in memory through RenderMatrix. Each cell's normalized status
' string drives its icon, brush, issue flag and explanation. Navigation happens elsewhere:
' permission-checked events ask the host to open devices, groups, packages or tasks.
Imports System.Globalization
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services

Namespace Shell
    ''' <summary>
    ''' The control is created with a connection, a permission service and a token, and keeps all
    ''' view state itself. Hosts call LoadAsync and subscribe to the Open...Requested events.
    ''' </summary>
    Public NotInheritable Class DeploymentsOverviewControl
        Inherits UserControl

        ''' <summary>
        ''' Layout sizes are in device-independent units. The first grid column holds row names,
        ''' each product column is CellWidth wide and every data row is RowHeight tall. The product
        ''' header height is computed on each render and clamped between the minimum and maximum
        ''' header heights.
        ''' </summary>
        Private Const RowHeaderWidth As Double = 260
        Private Const CellWidth As Double = 44
        Private Const MinimumHeaderHeight As Double = 92
        Private Const MaximumHeaderHeight As Double = 190
        Private Const RowHeight As Double = 34

        Private ReadOnly _adminConnection As StudioAdminConnection
        Private ReadOnly _permissions As StudioPermissionService
        ''' <summary>
        ''' Passed to every admin request. A cancelled token surfaces as OperationCanceledException,
        ''' which LoadAsync and ToggleGroup_Click report in the status text.
        ''' </summary>
        Private ReadOnly _cancellationToken As System.Threading.CancellationToken
        ''' <summary>
        ''' Groups the user has expanded. The set survives reloads, so LoadAsync fetches device rows
        ''' for these groups again and the tree keeps its shape after Refresh.
        ''' </summary>
        Private ReadOnly _expandedGroupIds As New HashSet(Of Guid)
        ''' <summary>
        ''' Cache of device rows per group id, filled lazily by LoadDeviceRowsForGroupAsync. A
        ''' present key means that group's rows are loaded, even when the list is empty. Only the
        ''' Refresh handler clears it.
        ''' </summary>
        Private ReadOnly _deviceRowsByGroupId As New Dictionary(Of Guid, List(Of DeploymentMatrixRow))
        Private ReadOnly _searchBox As New TextBox()
        Private ReadOnly _issuesOnlyCheckBox As New CheckBox()
        Private ReadOnly _policyOnlyCheckBox As New CheckBox()
        Private ReadOnly _refreshButton As New Button()
        Private ReadOnly _statusText As New TextBlock()
        Private ReadOnly _matrixHost As New Grid With {.Margin = New Thickness(12)}
        Private ReadOnly _detailsPanel As New StackPanel()

        ''' <summary>
        ''' _products are the matrix columns and _groupRows the top-level rows; each LoadAsync
        ''' rebuilds both. _devices is the approved device list shared by every group.
        ''' </summary>
        Private _groups As New List(Of GroupSummaryDto)
        Private _devices As New List(Of DeviceSummaryDto)
        Private _products As New List(Of DeploymentProductColumn)
        Private _groupRows As New List(Of DeploymentMatrixRow)
        ''' <summary>
        ''' Set once the device list has been fetched. Refresh resets it, so the next expansion
        ''' fetches the list again.
        ''' </summary>
        Private _devicesLoaded As Boolean
        ''' <summary>
        ''' Re-entrancy guard for LoadAsync. A second call made while one is running returns
        ''' immediately.
        ''' </summary>
        Private _isLoading As Boolean
        ''' <summary>
        ''' Key of the selected cell (row kind, entity id, product) and the plain-text copy of its
        ''' details. ShowEmptyDetails resets both to empty.
        ''' </summary>
        Private _selectedCellKey As String = String.Empty
        Private _selectedDetailsText As String = String.Empty

        ''' <summary>
        ''' These events are raised only from the Request... methods, after permission checks; the
        ''' host performs the actual navigation.
        ''' </summary>
        Public Event OpenDeviceRequested As EventHandler(Of DeploymentDeviceNavigationEventArgs)
        Public Event OpenGroupPackagesRequested As EventHandler(Of DeploymentGroupNavigationEventArgs)
        Public Event OpenGroupPolicyRequested As EventHandler(Of DeploymentGroupNavigationEventArgs)
        Public Event OpenPackageRequested As EventHandler(Of DeploymentPackageNavigationEventArgs)
        Public Event OpenTaskRequested As EventHandler(Of DeploymentTaskNavigationEventArgs)

        Public Sub New(adminConnection As StudioAdminConnection,
                       permissions As StudioPermissionService,
                       cancellationToken As System.Threading.CancellationToken)
            _adminConnection = adminConnection
            _permissions = permissions
            _cancellationToken = cancellationToken

            ' Builds the visual tree immediately. No data is requested until the host calls
            ' LoadAsync.
            BuildLayout()
        End Sub

        ''' <summary>
        ''' Fetches packages and groups, builds the group rows, reloads device rows for expanded
        ''' groups, then renders and restores the previous selection. isRefresh only changes the
        ''' final status message.
        ''' </summary>
        Public Async Function LoadAsync(Optional isRefresh As Boolean = False) As Task
            ' A call made during a load is skipped, not queued.
            If _isLoading Then Return

            ' The permission check runs before the loading flag is set, so a denied user gets the
            ' message without any request being sent.
            If Not CanViewDeployments() Then
                ShowPermissionDenied()
                Return
            End If

            ' Captured before the rows are rebuilt, so the same row/product cell can be selected
            ' again afterwards even though the cell objects are new.
            Dim previousCellKey = _selectedCellKey

            _isLoading = True
            _refreshButton.IsEnabled = False
            _statusText.Text = "Loading deployment overview..."
            Try
                ' Packages and groups are requested one after the other. A failure in either goes
                ' to the general catch, which clears the matrix.
                Dim response = Await _adminConnection.GetPackagesAsync(_cancellationToken)
                Dim groupResponse = Await _adminConnection.GetGroupListAsync(_cancellationToken)
                ' Only custom groups become rows. The null-conditional fallback turns a missing
                ' response into an empty list.
                _products = BuildProductColumns(response)
                _groups = If(groupResponse?.Groups, New List(Of GroupSummaryDto)()).
                    [Where](AddressOf IsCustomGroup).
                    ToList()

                ' Sends one group-packages request per group. A failure for one group is stored on
                ' its row instead of aborting the load.
                _groupRows = Await BuildGroupRowsAsync()
                ' On a plain load, groups already in the cache return at once. After Refresh the
                ' cache is empty, so each expanded group's devices are fetched again. A
                ' device-list failure here propagates to the catch blocks below.
                For Each groupRow In _groupRows.
                        Where(Function(row) _expandedGroupIds.Contains(row.GroupId))
                    Await LoadDeviceRowsForGroupAsync(groupRow)
                Next

                RenderMatrix()
                ' The key is looked up in the current rows and products. If that cell is no longer
                ' reachable, for example because its group collapsed or its product was filtered
                ' out, the details pane returns to its empty hint.
                RestoreSelectedCell(previousCellKey)
                ' Sums every cached device list, so a device that belongs to two loaded groups is
                ' counted twice.
                Dim visibleDeviceCount = _deviceRowsByGroupId.Values.Sum(Function(rows) rows.Count)
                _statusText.Text = If(isRefresh,
                    $"Deployments refreshed. {_groupRows.Count} group(s), {visibleDeviceCount} visible device(s), {_products.Count} package(s).",
                    $"{_groupRows.Count} custom group(s), {_products.Count} approved package product(s).")
            Catch ex As OperationCanceledException
                ' Cancellation leaves the previously rendered matrix in place and only updates the
                ' status.
                _statusText.Text = "Deployment overview load cancelled."
            Catch ex As Exception
                _statusText.Text = $"Deployment overview is not available. {ex.Message}"
                ' Any other failure clears the matrix, so no old rows are shown beside the error
                ' text.
                _matrixHost.Children.Clear()
            Finally
                ' Runs on success, cancellation and failure alike, so neither the Refresh button
                ' nor the guard stays locked.
                _refreshButton.IsEnabled = True
                _isLoading = False
            End Try
        End Function

        ''' <summary>
        ''' Builds one row per custom group in tree order. Example: FullPath 'Site/Lab/Bench' with
        ''' RecursiveMemberCount 12 becomes Name 'Site/Lab/Bench' with IndentLevel 2, displayed as
        ''' 'Site/Lab/Bench (12)'.
        ''' </summary>
        Private Async Function BuildGroupRowsAsync() As Task(Of List(Of DeploymentMatrixRow))
            Dim rows As New List(Of DeploymentMatrixRow)()
            For Each groupSummary In OrderedGroups(_groups)
                Dim groupRow As New DeploymentMatrixRow() With {
                    .RowKind = "Group",
                    .GroupId = groupSummary.GroupId
                }
                ' The full path keeps same-named groups under different parents apart. The plain
                ' name is used when no path is set.
                groupRow.Name = If(String.IsNullOrWhiteSpace(groupSummary.FullPath), groupSummary.Name, groupSummary.FullPath)
                groupRow.IndentLevel = GetGroupDepth(groupSummary)
                groupRow.DeviceCount = groupSummary.RecursiveMemberCount

                Try
                    ' Cells are keyed by product name, ignoring case, so a later package row with
                    ' the same product replaces the earlier cell. Products without a cell render
                    ' as blank placeholders through GetCell.
                    Dim response = Await _adminConnection.GetGroupPackagesAsync(groupSummary.GroupId, _cancellationToken)
                    For Each package In If(response?.Packages, New List(Of GroupPackageRowDto)())
                        groupRow.Cells(package.Product) = DeploymentMatrixCell.FromGroupPackage(groupRow, package)
                    Next
                Catch ex As Exception
                    ' Any exception from the per-group request is kept as LoadError. The row is
                    ' still added and renders with '- packages not loaded' in the error brush.
                    groupRow.LoadError = ex.Message
                End Try

                rows.Add(groupRow)
            Next

            Return rows
        End Function

        ''' <summary>
        ''' Builds and caches the device rows for one group. The approved device list is fetched
        ''' once and shared by all groups until Refresh; each matching device then costs one
        ''' device-packages request.
        ''' </summary>
        Private Async Function LoadDeviceRowsForGroupAsync(groupRow As DeploymentMatrixRow) As Task
            ' A group that is already cached costs nothing, so collapsing and re-expanding it
            ' sends no requests.
            If _deviceRowsByGroupId.ContainsKey(groupRow.GroupId) Then Return

            If Not _devicesLoaded Then
                ' This call has no Try around it. A failure reaches the caller and leaves
                ' _devicesLoaded False, so the next attempt fetches the list again.
                Dim response = Await _adminConnection.GetDeviceListAsync(_cancellationToken)
                ' Null entries and unapproved devices are dropped. The rest are sorted by machine
                ' name, ignoring case, which fixes the order of device rows under every group.
                _devices = If(response?.Devices, New List(Of DeviceSummaryDto)()).
                    Where(Function(device) device IsNot Nothing AndAlso device.IsApproved).
                    OrderBy(Function(device) device.MachineName, StringComparer.OrdinalIgnoreCase).
                    ToList()
                _devicesLoaded = True
            End If

            Dim deviceRows As New List(Of DeploymentMatrixRow)()
            ' Membership uses the device's effective group ids, so a device can be listed under
            ' several groups. A null id list counts as no membership.
            For Each device In _devices.
                    Where(Function(item) If(item.EffectiveGroupIds, New List(Of Guid)()).Contains(groupRow.GroupId))
                Dim deviceRow As New DeploymentMatrixRow()
                deviceRow.RowKind = "Device"
                deviceRow.GroupId = groupRow.GroupId
                ' GroupContext carries the parent row's name, used by the search filter and by the
                ' copied details text.
                deviceRow.GroupContext = groupRow.Name
                deviceRow.DeviceId = device.DeviceId
                deviceRow.Name = device.MachineName
                ' One level deeper than its group. AddMatrixRow turns each level into 16 more
                ' units of left padding.
                deviceRow.IndentLevel = groupRow.IndentLevel + 1

                Try
                    Dim packagesResponse = Await _adminConnection.GetDevicePackagesAsync(device.DeviceId, _cancellationToken)
                    For Each package In If(packagesResponse?.Packages, New List(Of DevicePackageRowDto)())
                        deviceRow.Cells(package.Product) = DeploymentMatrixCell.FromDevicePackage(deviceRow, package)
                    Next
                Catch ex As Exception
                    ' As with groups, a per-device failure is kept on the row, so the remaining
                    ' devices still load.
                    deviceRow.LoadError = ex.Message
                End Try

                deviceRows.Add(deviceRow)
            Next

            ' Stored only after every matching device was processed, so no partial list is put in
            ' the cache.
            _deviceRowsByGroupId(groupRow.GroupId) = deviceRows
        End Function

        ''' <summary>
        ''' Expands or collapses a group row. Collapsing only hides the cached device rows.
        ''' Expanding loads them first and renders after the await, so the new rows appear together
        ''' with the turned chevron.
        ''' </summary>
        Private Async Sub ToggleGroup_Click(sender As Object, e As RoutedEventArgs)
            ' The clicked chevron button carries its row in Tag, which AddMatrixRow sets.
            Dim toggleButton = TryCast(sender, Button)
            Dim groupRow = TryCast(toggleButton?.Tag, DeploymentMatrixRow)
            If groupRow Is Nothing Then Return

            If _expandedGroupIds.Contains(groupRow.GroupId) Then
                _expandedGroupIds.Remove(groupRow.GroupId)
                RenderMatrix()
                Return
            End If

            ' The id is added before the await and removed again if loading throws, so the set
            ' does not keep a group whose devices could not be loaded.
            _expandedGroupIds.Add(groupRow.GroupId)
            _statusText.Text = $"Loading devices for {groupRow.Name}..."
            Try
                Await LoadDeviceRowsForGroupAsync(groupRow)
            Catch ex As Exception
                _expandedGroupIds.Remove(groupRow.GroupId)
                RenderMatrix()
                ' Cancellation arrives as OperationCanceledException and gets its own message. Any
                ' other error shows its message text.
                _statusText.Text = If(TypeOf ex Is OperationCanceledException,
                                      $"Loading devices for {groupRow.Name} cancelled.",
                                      $"Devices for {groupRow.Name} are not available. {ex.Message}")
                Return
            End Try
            RenderMatrix()
            _statusText.Text = $"{groupRow.Name} expanded."
        End Sub

        ''' <summary>
        ''' Builds the fixed layout once: a header with the title and filter controls, the
        ''' scrollable matrix beside a fixed-width details pane, and a footer with the legend and
        ''' status text. Theme brushes are bound by resource key, so they follow resource changes.
        ''' </summary>
        Private Sub BuildLayout()
            Dim root As New Grid()
            root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
            root.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})
            root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
            Content = root

            Dim header As New Grid()
            header.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
            header.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})
            Grid.SetRow(header, 0)
            root.Children.Add(header)

            Dim titlePanel As New StackPanel()
            titlePanel.Children.Add(New TextBlock() With {
                .Text = "Deployments",
                .FontSize = 24,
                .FontWeight = FontWeights.SemiBold
            })
            titlePanel.Children.Add(New TextBlock() With {
                .Text = "View package deployment and policy status across groups and devices.",
                .Margin = New Thickness(0, 4, 0, 0)
            })
            header.Children.Add(titlePanel)

            Dim controls As New WrapPanel() With {
                .VerticalAlignment = VerticalAlignment.Top,
                .HorizontalAlignment = HorizontalAlignment.Right
            }
            Grid.SetColumn(controls, 1)
            header.Children.Add(controls)

            _searchBox.Width = 220
            _searchBox.Margin = New Thickness(0, 0, 8, 8)
            _searchBox.ToolTip = "Search groups, devices, and packages."
            _searchBox.Text = String.Empty
            ' Filter changes only re-render from data already in memory; none of them sends a
            ' request.
            AddHandler _searchBox.TextChanged, Sub() RenderMatrix()
            controls.Children.Add(_searchBox)

            _issuesOnlyCheckBox.Content = "Show only issues"
            _issuesOnlyCheckBox.Margin = New Thickness(0, 3, 10, 8)
            AddHandler _issuesOnlyCheckBox.Checked, Sub() RenderMatrix()
            AddHandler _issuesOnlyCheckBox.Unchecked, Sub() RenderMatrix()
            controls.Children.Add(_issuesOnlyCheckBox)

            _policyOnlyCheckBox.Content = "Packages with policy"
            _policyOnlyCheckBox.Margin = New Thickness(0, 3, 10, 8)
            AddHandler _policyOnlyCheckBox.Checked, Sub() RenderMatrix()
            AddHandler _policyOnlyCheckBox.Unchecked, Sub() RenderMatrix()
            controls.Children.Add(_policyOnlyCheckBox)

            _refreshButton.Content = "Refresh"
            _refreshButton.MinWidth = 86
            _refreshButton.Margin = New Thickness(0, 0, 0, 8)
            ' Refresh drops the device cache and the device-list flag first, so expanded groups
            ' get fresh device rows. LoadAsync rebuilds the group rows and columns in any case.
            AddHandler _refreshButton.Click,
                Async Sub()
                    _deviceRowsByGroupId.Clear()
                    _devicesLoaded = False
                    Await LoadAsync(True)
                End Sub
            controls.Children.Add(_refreshButton)

            Dim contentGrid As New Grid With {
                .Margin = New Thickness(0, 12, 0, 0)
            }
            ' Star-sized matrix column, a 12-unit gap and a 320-unit details column.
            contentGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
            contentGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(12)})
            contentGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(320)})
            Grid.SetRow(contentGrid, 1)
            root.Children.Add(contentGrid)

            Dim matrixBorder As New Border With {
                .BorderThickness = New Thickness(1),
                .CornerRadius = New CornerRadius(6),
                .ClipToBounds = True
            }
            matrixBorder.SetResourceReference(Border.BackgroundProperty, "PanelBackgroundBrush")
            matrixBorder.SetResourceReference(Border.BorderBrushProperty, "BorderBrush")
            contentGrid.Children.Add(matrixBorder)

            ' With CanContentScroll set to False the scroll viewer moves the grid by physical
            ' offset, so wide product sets scroll both horizontally and vertically.
            Dim scroller As New ScrollViewer() With {
                .HorizontalScrollBarVisibility = ScrollBarVisibility.Auto,
                .VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
                .CanContentScroll = False
            }
            matrixBorder.Child = scroller
            scroller.Content = _matrixHost

            Dim detailsBorder As New Border With {
                .BorderThickness = New Thickness(1),
                .CornerRadius = New CornerRadius(6),
                .Padding = New Thickness(14)
            }
            detailsBorder.SetResourceReference(Border.BackgroundProperty, "PanelBackgroundBrush")
            detailsBorder.SetResourceReference(Border.BorderBrushProperty, "BorderBrush")
            Grid.SetColumn(detailsBorder, 2)
            contentGrid.Children.Add(detailsBorder)
            detailsBorder.Child = _detailsPanel
            ' Starts the details pane in its empty state, which also clears any selection key.
            ShowEmptyDetails()

            Dim footer As New DockPanel() With {
                .Margin = New Thickness(0, 10, 0, 0)
            }
            Grid.SetRow(footer, 2)
            root.Children.Add(footer)

            ' The status text is docked right and added before the legend, so the legend, as the
            ' DockPanel's last child, takes the remaining width.
            DockPanel.SetDock(_statusText, Dock.Right)
            _statusText.Margin = New Thickness(12, 3, 0, 0)
            _statusText.TextWrapping = TextWrapping.Wrap
            _statusText.SetResourceReference(TextBlock.ForegroundProperty, "SecondaryTextBrush")
            footer.Children.Add(_statusText)

            Dim legend As New WrapPanel()
            footer.Children.Add(legend)
            ' Legend symbols and brush keys are the same ones ApplyVisualState assigns, so each
            ' entry explains one kind of cell icon.
            AddLegendItem(legend, "✓", "Installed / compliant", "DeviceStatusOnlineBrush")
            AddLegendItem(legend, "!", "Attention required", "EventSeverityWarningBrush")
            AddLegendItem(legend, "...", "Pending/running", "AccentBrush")
            AddLegendItem(legend, "X", "Failed", "EventSeverityErrorBrush")
            AddLegendItem(legend, "/", "Excluded", "SecondaryTextBrush")
            AddLegendItem(legend, "", "Blank = no policy/no data", "SecondaryTextBrush")
            AddLegendItem(legend, "<>", "Mixed", "PrimaryTextBrush")
        End Sub

        ''' <summary>
        ''' Adds one legend entry: a fixed-width, centered icon in the given brush, followed by a
        ''' label in the secondary brush.
        ''' </summary>
        Private Sub AddLegendItem(panel As Panel, icon As String, label As String, brushKey As String)
            Dim item As New StackPanel() With {.Orientation = Orientation.Horizontal,
                .Margin = New Thickness(0, 0, 14, 6)}
            ' An empty icon is replaced by a non-breaking space, so the blank entry still has a
            ' character in its icon slot.
            Dim iconText As New TextBlock() With {
                .Text = If(String.IsNullOrEmpty(icon), ChrW(160).ToString(), icon),
                .Width = 18,
                .FontWeight = FontWeights.SemiBold,
                .TextAlignment = TextAlignment.Center
            }
            iconText.SetResourceReference(TextBlock.ForegroundProperty, brushKey)
            item.Children.Add(iconText)

            Dim text As New TextBlock() With {
                .Text = label
            }
            text.SetResourceReference(TextBlock.ForegroundProperty, "SecondaryTextBrush")
            item.Children.Add(text)
            panel.Children.Add(item)
        End Sub

        ''' <summary>
        ''' Returns True when no permission service is supplied or the user is not authenticated.
        ''' Only an authenticated user is checked for 'packages.view'. CanNavigate, by contrast,
        ''' returns False when there is no service.
        ''' </summary>
        Private Function CanViewDeployments() As Boolean
            Return _permissions Is Nothing OrElse
                   Not _permissions.IsAuthenticated OrElse
                   _permissions.HasAnyPermission("packages.view")
        End Function

        ''' <summary>
        ''' Clears the matrix and shows the same message in the status bar and in the details pane.
        ''' </summary>
        Private Sub ShowPermissionDenied()
            _matrixHost.Children.Clear()
            _statusText.Text = "You do not have permission to view package deployments."
            ShowDetailsMessage("You do not have permission to view package deployments.")
        End Sub

        ''' <summary>
        ''' Orders groups depth-first. Parentless groups come first (a null ParentGroupId maps to
        ''' Guid.Empty), each followed by its children, with siblings sorted by name ignoring case.
        ''' Groups not reachable from the roots, such as those whose parent was filtered out as
        ''' non-custom, are appended afterwards in FullPath order. Example: roots A and C, child
        ''' A/B, and orphan X/Y whose parent X is absent give A, A/B, C, X/Y.
        ''' </summary>
        Private Function OrderedGroups(groups As IReadOnlyList(Of GroupSummaryDto)) As List(Of GroupSummaryDto)
            Dim byParent = groups.
                GroupBy(Function(group) If(group.ParentGroupId, Guid.Empty)).
                ToDictionary(Function(group) group.Key, Function(group) group.OrderBy(Function(item) item.Name, StringComparer.OrdinalIgnoreCase).ToList())
            Dim ordered As New List(Of GroupSummaryDto)()
            AddOrderedGroups(Guid.Empty, byParent, ordered)

            For Each group In groups.OrderBy(Function(item) item.FullPath, StringComparer.OrdinalIgnoreCase)
                ' Skips groups the tree walk already placed, so each group appears once.
                If Not ordered.Any(Function(item) item.GroupId = group.GroupId) Then
                    ordered.Add(group)
                End If
            Next

            Return ordered
        End Function

        ''' <summary>
        ''' Recursive pre-order walk: appends each child of parentId, then that child's whole
        ''' subtree, before moving to the next sibling.
        ''' </summary>
        Private Sub AddOrderedGroups(parentId As Guid,
                                     byParent As Dictionary(Of Guid, List(Of GroupSummaryDto)),
                                     ordered As List(Of GroupSummaryDto))
            Dim children As List(Of GroupSummaryDto) = Nothing
            If Not byParent.TryGetValue(parentId, children) Then Return

            For Each child In children
                ordered.Add(child)
                AddOrderedGroups(child.GroupId, byParent, ordered)
            Next
        End Sub

        ''' <summary>
        ''' Depth is the number of '/' separators in FullPath. 'Site/Lab/Bench' gives 2, a path with
        ''' no separator gives 0, and a missing path also gives 0.
        ''' </summary>
        Private Function GetGroupDepth(group As GroupSummaryDto) As Integer
            If group Is Nothing OrElse String.IsNullOrWhiteSpace(group.FullPath) Then Return 0
            Return Math.Max(0, group.FullPath.Count(Function(ch) ch = "/"c))
        End Function

        ''' <summary>
        ''' Rebuilds the whole grid on every call. Column 0 holds row names and each visible product
        ''' gets one fixed-width column; row 0 is the rotated header and data rows start at 1.
        ''' Existing cell buttons and their context menus are discarded, so filters and permissions
        ''' are evaluated again each time.
        ''' </summary>
        Private Sub RenderMatrix()
            _matrixHost.Children.Clear()
            _matrixHost.RowDefinitions.Clear()
            _matrixHost.ColumnDefinitions.Clear()

            _matrixHost.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(RowHeaderWidth)})
            Dim visibleProducts = GetVisibleProducts()
            For Each unused In visibleProducts
                _matrixHost.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(CellWidth)})
            Next

            AddHeaderRow(visibleProducts)

            ' rowIndex tracks the next grid row and visibleRowCount the rows that passed the
            ' filters. Both advance together, so after the loop rowIndex equals visibleRowCount
            ' plus one.
            Dim rowIndex = 1
            Dim visibleRowCount = 0
            For Each row In GetVisibleRows()
                ' Filtering runs on the flattened list, so a collapsed group's device rows are
                ' never considered. An expanded group that fails the filter can still have device
                ' rows that pass it.
                If Not RowMatchesFilters(row, visibleProducts) Then Continue For
                AddMatrixRow(row, visibleProducts, rowIndex)
                rowIndex += 1
                visibleRowCount += 1
            Next

            ' With no columns or no rows, one message row is added at the next free index. For
            ' example, with zero matching rows the header stays in row 0 and the message lands in
            ' row 1, spanning the name column plus every product column, and at least one column.
            If visibleProducts.Count = 0 OrElse visibleRowCount = 0 Then
                _matrixHost.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(RowHeight)})
                Dim empty As New TextBlock() With {
                    .Text = GetEmptyMatrixMessage(visibleProducts.Count, visibleRowCount),
                    .Margin = New Thickness(12),
                    .VerticalAlignment = VerticalAlignment.Center
                }
                empty.SetResourceReference(TextBlock.ForegroundProperty, "SecondaryTextBrush")
                Grid.SetRow(empty, rowIndex)
                Grid.SetColumnSpan(empty, Math.Max(1, visibleProducts.Count + 1))
                _matrixHost.Children.Add(empty)
            End If
        End Sub

        ''' <summary>
        ''' Chooses the empty-matrix message by priority: policy-only with no columns, then
        ''' issues-only, then an active search, then no products at all, then a generic filter
        ''' message. Example: an active search with issues-only checked still reports 'No deployment
        ''' issues match the current filters.'
        ''' </summary>
        Private Function GetEmptyMatrixMessage(visibleProductCount As Integer, visibleRowCount As Integer) As String
            Dim hasSearch = Not String.IsNullOrWhiteSpace(_searchBox.Text)
            If visibleProductCount = 0 AndAlso _policyOnlyCheckBox.IsChecked.GetValueOrDefault(False) Then
                Return "No package policies match the current filters."
            End If

            If _issuesOnlyCheckBox.IsChecked.GetValueOrDefault(False) Then
                Return "No deployment issues match the current filters."
            End If

            If hasSearch Then
                Return "No groups or devices match the current search."
            End If

            If visibleProductCount = 0 Then
                Return "No approved package products are available."
            End If

            Return "No groups or devices match the current filters."
        End Function

        ''' <summary>
        ''' Flattens the tree for rendering: each group row, followed by its cached device rows when
        ''' the group is expanded. An expanded group whose devices are not cached yet shows only its
        ''' group row.
        ''' </summary>
        Private Function GetVisibleRows() As List(Of DeploymentMatrixRow)
            Dim rows As New List(Of DeploymentMatrixRow)()
            For Each groupRow In _groupRows
                rows.Add(groupRow)
                If _expandedGroupIds.Contains(groupRow.GroupId) Then
                    Dim deviceRows As List(Of DeploymentMatrixRow) = Nothing
                    If _deviceRowsByGroupId.TryGetValue(groupRow.GroupId, deviceRows) Then
                        rows.AddRange(deviceRows)
                    End If
                End If
            Next

            Return rows
        End Function

        ''' <summary>
        ''' Narrows the columns by the search text and the policy-only filter. A search that matches
        ''' no product name keeps every column, so a search for a group or device name does not
        ''' empty the column set. Policy-only keeps a column only when some flattened row, whether
        ''' or not it passes the row filters, has a cell with HasPolicy for it.
        ''' </summary>
        Private Function GetVisibleProducts() As List(Of DeploymentProductColumn)
            Dim products = _products
            Dim search = _searchBox.Text.Trim()
            If Not String.IsNullOrWhiteSpace(search) Then
                Dim filtered = products.Where(Function(item) TextMatches(item.Product, search) OrElse TextMatches(item.DisplayName, search)).ToList()
                If filtered.Count > 0 Then
                    products = filtered
                End If
            End If

            If _policyOnlyCheckBox.IsChecked.GetValueOrDefault(False) Then
                products = products.Where(
                    Function(product) GetVisibleRows().Any(Function(row) row.Cells.ContainsKey(product.Product) AndAlso row.Cells(product.Product).HasPolicy)).
                    ToList()
            End If

            Return products
        End Function

        ''' <summary>
        ''' A row passes the search if its name, its group context or any of the passed products
        ''' matches. Products are already narrowed to matches whenever the search hits a product, so
        ''' a product-name search lets every row through. Issues-only then requires an issue cell
        ''' among the visible products; rows with no cells for them fail.
        ''' </summary>
        Private Function RowMatchesFilters(row As DeploymentMatrixRow,
                                           products As IReadOnlyList(Of DeploymentProductColumn)) As Boolean
            Dim search = _searchBox.Text.Trim()
            If Not String.IsNullOrWhiteSpace(search) AndAlso
               Not TextMatches(row.Name, search) AndAlso
               Not TextMatches(row.GroupContext, search) AndAlso
               Not products.Any(Function(product) TextMatches(product.Product, search) OrElse TextMatches(product.DisplayName, search)) Then
                Return False
            End If

            If _issuesOnlyCheckBox.IsChecked.GetValueOrDefault(False) Then
                Return products.Any(Function(product) row.Cells.ContainsKey(product.Product) AndAlso row.Cells(product.Product).IsIssue)
            End If

            Return True
        End Function

        ''' <summary>
        ''' Adds row 0: a 'Groups and devices' caption over the name column and one header per
        ''' product. Each product header has its display name rotated by -90 degrees and a tooltip
        ''' with the latest approved version.
        ''' </summary>
        Private Sub AddHeaderRow(products As IReadOnlyList(Of DeploymentProductColumn))
            Dim headerHeight = CalculateHeaderHeight(products)
            _matrixHost.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(headerHeight)})

            Dim rowHeader As New Border With {
                .BorderThickness = New Thickness(0, 0, 1, 1),
                .Padding = New Thickness(10, 8, 10, 8)
            }
            rowHeader.SetResourceReference(Border.BackgroundProperty, "PanelAltBackgroundBrush")
            rowHeader.SetResourceReference(Border.BorderBrushProperty, "BorderBrush")
            rowHeader.Child = New TextBlock() With {.Text = "Groups and devices",
                .FontWeight = FontWeights.SemiBold,
                .VerticalAlignment = VerticalAlignment.Bottom}
            _matrixHost.Children.Add(rowHeader)

            For index = 0 To products.Count - 1
                Dim product = products(index)
                Dim header As New Border With {
                    .BorderThickness = New Thickness(0, 0, 1, 1),
                    .Padding = New Thickness(4),
                    .ToolTip = $"{product.DisplayName} ({product.LatestApprovedVersion})"
                }
                header.SetResourceReference(Border.BackgroundProperty, "PanelAltBackgroundBrush")
                header.SetResourceReference(Border.BorderBrushProperty, "BorderBrush")
                ' The inner grid is 10 units shorter than the header row, which leaves room for
                ' the border's 4-unit padding at top and bottom. Because the rotation is a layout
                ' transform, the label's measured height is its text length, and bottom alignment
                ' makes names read upward from the cells.
                Dim rotated As New Grid() With {
                    .Height = headerHeight - 10,
                    .Width = 36,
                    .ClipToBounds = False
                }
                Dim label As New TextBlock() With {
                    .Text = product.DisplayName,
                    .TextWrapping = TextWrapping.NoWrap,
                    .FontSize = 11,
                    .VerticalAlignment = VerticalAlignment.Bottom,
                    .HorizontalAlignment = HorizontalAlignment.Center,
                    .Margin = New Thickness(0, 0, 0, 8),
                    .LayoutTransform = New RotateTransform(-90)
                }
                label.SetResourceReference(TextBlock.ForegroundProperty, "PrimaryTextBrush")
                rotated.Children.Add(label)
                header.Child = rotated
                Grid.SetColumn(header, index + 1)
                _matrixHost.Children.Add(header)
            Next
        End Sub

        ''' <summary>
        ''' Sizes the header row from the longest display name measured at 11 units, the size the
        ''' header labels use, plus 30 units, rounded up and clamped. Example: a 120-unit label
        ''' gives ceiling(150) = 150; a 40-unit label gives 70, which is raised to 92; a 200-unit
        ''' label gives 230, which is capped at 190. With no products the minimum applies.
        ''' </summary>
        Private Function CalculateHeaderHeight(products As IReadOnlyList(Of DeploymentProductColumn)) As Double
            If products Is Nothing OrElse products.Count = 0 Then
                Return MinimumHeaderHeight
            End If

            ' FormattedText needs the pixels-per-dip of the control's current DPI to measure text.
            Dim pixelsPerDip = VisualTreeHelper.GetDpi(Me).PixelsPerDip
            Dim headerTypeface As New Typeface("Segoe UI")
            Dim longestLabelWidth = products.
                Select(Function(product) MeasureHeaderTextWidth(If(product?.DisplayName, String.Empty), headerTypeface, pixelsPerDip)).
                DefaultIfEmpty(0).
                Max()
            Return Math.Max(MinimumHeaderHeight, Math.Min(MaximumHeaderHeight, Math.Ceiling(longestLabelWidth + 30)))
        End Function

        ''' <summary>
        ''' Measures the width including trailing whitespace. Blank or missing names count as 0.
        ''' </summary>
        Private Shared Function MeasureHeaderTextWidth(text As String, typeface As Typeface, pixelsPerDip As Double) As Double
            If String.IsNullOrWhiteSpace(text) Then Return 0
            Return New FormattedText(
                text,
                CultureInfo.CurrentUICulture,
                FlowDirection.LeftToRight,
                typeface,
                11,
                Brushes.Black,
                pixelsPerDip).WidthIncludingTrailingWhitespace
        End Function

        ''' <summary>
        ''' Adds one data row: a bordered name cell, an expand button for groups, and one button per
        ''' visible product. The name cell is indented 16 units per level, so a device under a
        ''' depth-2 group has IndentLevel 3 and gets 8 + 48 = 56 units of left padding.
        ''' </summary>
        Private Sub AddMatrixRow(row As DeploymentMatrixRow,
                                 products As IReadOnlyList(Of DeploymentProductColumn),
                                 rowIndex As Integer)
            _matrixHost.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(RowHeight)})

            Dim rowHeader As New Border With {
                .BorderThickness = New Thickness(0, 0, 1, 1),
                .Padding = New Thickness(8 + row.IndentLevel * 16, 0, 8, 0)
            }
            rowHeader.SetResourceReference(Border.BorderBrushProperty, "BorderBrush")
            rowHeader.SetResourceReference(Border.BackgroundProperty,
                                           If(row.IsGroup, "PanelAltBackgroundBrush", "PanelBackgroundBrush"))
            Grid.SetRow(rowHeader, rowIndex)
            _matrixHost.Children.Add(rowHeader)

            Dim rowContent As New DockPanel() With {
                .LastChildFill = True
            }
            rowHeader.Child = rowContent

            If row.IsGroup Then
                ' The button carries its row in Tag for ToggleGroup_Click. The chevron shows the
                ' expansion state at render time.
                Dim expandButton As New Button() With {
                    .Content = CreateChevronIcon(_expandedGroupIds.Contains(row.GroupId)),
                    .Width = 26,
                    .Height = 26,
                    .Padding = New Thickness(0),
                    .Margin = New Thickness(0, 0, 4, 0),
                    .Tag = row,
                    .Background = Brushes.Transparent,
                    .BorderThickness = New Thickness(0)
                }
                AddHandler expandButton.Click, AddressOf ToggleGroup_Click
                DockPanel.SetDock(expandButton, Dock.Left)
                rowContent.Children.Add(expandButton)
            End If

            ' When a row's packages failed to load, a marker is appended to its text, the error
            ' goes into its tooltip and the name is drawn in the error brush.
            Dim rowText As New TextBlock() With {
                .Text = If(String.IsNullOrWhiteSpace(row.LoadError), row.DisplayName, $"{row.DisplayName} - packages not loaded"),
                .VerticalAlignment = VerticalAlignment.Center,
                .FontWeight = If(row.IsGroup, FontWeights.SemiBold, FontWeights.Normal),
                .TextTrimming = TextTrimming.CharacterEllipsis,
                .ToolTip = If(String.IsNullOrWhiteSpace(row.LoadError), row.Name, $"{row.Name}: {row.LoadError}")
            }
            If Not String.IsNullOrWhiteSpace(row.LoadError) Then
                rowText.SetResourceReference(TextBlock.ForegroundProperty, "EventSeverityErrorBrush")
            End If
            rowContent.Children.Add(rowText)

            For index = 0 To products.Count - 1
                Dim product = products(index)
                ' GetCell returns the stored cell or a new 'no policy / no data' placeholder, so
                ' every product column has a clickable button.
                Dim cell = row.GetCell(product)
                Dim cellButton As New Button() With {
                    .Content = cell.Icon,
                    .Tag = cell,
                    .ToolTip = cell.ToolTip,
                    .Padding = New Thickness(0),
                    .Margin = New Thickness(3),
                    .MinWidth = 26,
                    .MinHeight = 24,
                    .Background = Brushes.Transparent
                }
                cellButton.SetResourceReference(Control.ForegroundProperty, cell.BrushKey)
                AddHandler cellButton.Click, AddressOf Cell_Click
                ' Pressing the right button selects the cell before its context menu opens, so
                ' 'Copy details' copies this cell and not an earlier selection.
                AddHandler cellButton.PreviewMouseRightButtonDown, AddressOf Cell_PreviewMouseRightButtonDown
                AddHandler cellButton.MouseDoubleClick, AddressOf Cell_MouseDoubleClick
                ' The menu is built per cell at render time, so its entries reflect permissions as
                ' they stood when the matrix was last rendered.
                cellButton.ContextMenu = BuildCellContextMenu(cell)
                Grid.SetRow(cellButton, rowIndex)
                Grid.SetColumn(cellButton, index + 1)
                _matrixHost.Children.Add(cellButton)
            Next
        End Sub

        ''' <summary>
        ''' Draws a small stroked chevron that points down when expanded and right when collapsed.
        ''' </summary>
        Private Shared Function CreateChevronIcon(isExpanded As Boolean) As FrameworkElement
            Dim icon As New Shapes.Path() With {
                .Width = 9,
                .Height = 9,
                .Stretch = Stretch.Uniform,
                .StrokeThickness = 2,
                .StrokeStartLineCap = PenLineCap.Round,
                .StrokeEndLineCap = PenLineCap.Round
            }
            icon.Data = Geometry.Parse(If(isExpanded, "M 1 3 L 4.5 6.5 L 8 3", "M 3 1 L 6.5 4.5 L 3 8"))
            icon.SetResourceReference(Shapes.Path.StrokeProperty, "SecondaryTextBrush")
            Return icon
        End Function

        ''' <summary>
        ''' A left click only selects the cell; navigation needs a double click or the context menu.
        ''' </summary>
        Private Sub Cell_Click(sender As Object, e As RoutedEventArgs)
            Dim senderButton = TryCast(sender, Button)
            Dim cell = TryCast(senderButton?.Tag, DeploymentMatrixCell)
            If cell IsNot Nothing Then
                SelectCell(cell)
            End If
        End Sub

        Private Sub Cell_PreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
            Dim senderButton = TryCast(sender, Button)
            Dim cell = TryCast(senderButton?.Tag, DeploymentMatrixCell)
            If cell IsNot Nothing Then
                SelectCell(cell)
            End If
        End Sub

        ''' <summary>
        ''' A double click selects the cell and, where permitted, opens group packages for a group
        ''' row or the device's package view for a device row. The event is marked handled in either
        ''' case.
        ''' </summary>
        Private Sub Cell_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
            Dim senderButton = TryCast(sender, Button)
            Dim cell = TryCast(senderButton?.Tag, DeploymentMatrixCell)
            If cell Is Nothing OrElse cell.Row Is Nothing Then Return

            SelectCell(cell)
            e.Handled = True
            If cell.Row.IsGroup Then
                If CanOpenGroupPackages(cell) Then
                    RequestOpenGroupPackages(cell)
                End If
            ElseIf CanOpenDevicePackages(cell) Then
                RequestOpenDevice(cell, True)
            End If
        End Sub

        ''' <summary>
        ''' The selection is remembered by key, not by cell object, because every render and load
        ''' creates new cells.
        ''' </summary>
        Private Sub SelectCell(cell As DeploymentMatrixCell)
            If cell Is Nothing Then Return
            _selectedCellKey = cell.Key
            ShowCellDetails(cell)
        End Sub

        ''' <summary>
        ''' The menu holds only the entries current permissions allow: group or device navigation
        ''' first, then package and task links, then a separator if anything was added. 'Copy
        ''' details' is always present.
        ''' </summary>
        Private Function BuildCellContextMenu(cell As DeploymentMatrixCell) As ContextMenu
            Dim menu As New ContextMenu()
            If cell Is Nothing OrElse cell.Row Is Nothing Then
                AddContextMenuItem(menu, "Copy details", Sub() CopySelectedDetails())
                Return menu
            End If

            If cell.Row.IsGroup Then
                If CanOpenGroupPackages(cell) Then
                    AddContextMenuItem(menu, "Open group packages", Sub() RequestOpenGroupPackages(cell))
                End If
                If CanOpenGroupPolicy(cell) Then
                    AddContextMenuItem(menu, "Open group policy", Sub() RequestOpenGroupPolicy(cell))
                End If
            Else
                If CanOpenDevice(cell) Then
                    AddContextMenuItem(menu, "Open device", Sub() RequestOpenDevice(cell, False))
                End If
                If CanOpenDevicePackages(cell) Then
                    AddContextMenuItem(menu, "Open device packages", Sub() RequestOpenDevice(cell, True))
                End If
            End If

            If CanOpenPackage(cell) Then
                AddContextMenuItem(menu, "Open package", Sub() RequestOpenPackage(cell))
            End If
            If CanOpenTask(cell) Then
                AddContextMenuItem(menu, "Open task", Sub() RequestOpenTask(cell))
            End If
            If menu.Items.Count > 0 Then
                menu.Items.Add(New Separator())
            End If
            AddContextMenuItem(menu, "Copy details", Sub() CopySelectedDetails())
            Return menu
        End Function

        Private Sub AddContextMenuItem(menu As ContextMenu, header As String, action As Action)
            Dim item As New MenuItem() With {.Header = header}
            ' A click runs the given action; a null action does nothing.
            AddHandler item.Click, Sub() action?.Invoke()
            menu.Items.Add(item)
        End Sub

        ''' <summary>
        ''' True only when a permission service exists and grants at least one of the listed
        ''' permissions.
        ''' </summary>
        Private Function CanNavigate(ParamArray permissions As String()) As Boolean
            Return _permissions IsNot Nothing AndAlso _permissions.HasAnyPermission(permissions)
        End Function

        ''' <summary>
        ''' Device navigation needs a device row with a non-empty id, plus either the devices module
        ''' permission or devices.view.
        ''' </summary>
        Private Function CanOpenDevice(cell As DeploymentMatrixCell) As Boolean
            Return cell?.Row IsNot Nothing AndAlso
                   Not cell.Row.IsGroup AndAlso
                   cell.Row.DeviceId <> Guid.Empty AndAlso
                   CanNavigate("studio.module.devices", "devices.view")
        End Function

        Private Function CanOpenDevicePackages(cell As DeploymentMatrixCell) As Boolean
            ' Needs the device checks above and also the installer view permission.
            Return CanOpenDevice(cell) AndAlso CanNavigate("device.software_installer.view")
        End Function

        Private Function CanOpenGroupPackages(cell As DeploymentMatrixCell) As Boolean
            Return cell?.Row IsNot Nothing AndAlso
                   cell.Row.IsGroup AndAlso
                   cell.Row.GroupId <> Guid.Empty AndAlso
                   CanNavigate("packages.view")
        End Function

        Private Function CanOpenGroupPolicy(cell As DeploymentMatrixCell) As Boolean
            Return cell?.Row IsNot Nothing AndAlso
                   cell.Row.IsGroup AndAlso
                   cell.Row.GroupId <> Guid.Empty AndAlso
                   CanNavigate("package.policy.view")
        End Function

        Private Function CanOpenPackage(cell As DeploymentMatrixCell) As Boolean
            ' Package navigation works from any row. It needs a product name plus the packages
            ' module permission or packages.view.
            Return cell IsNot Nothing AndAlso
                   Not String.IsNullOrWhiteSpace(cell.Product) AndAlso
                   CanNavigate("studio.module.packages", "packages.view")
        End Function

        Private Function CanOpenTask(cell As DeploymentMatrixCell) As Boolean
            ' Task navigation is possible only for cells whose retry summary carried a related
            ' task id.
            Return cell IsNot Nothing AndAlso
                   Not String.IsNullOrWhiteSpace(cell.TaskId) AndAlso
                   CanNavigate("studio.module.tasks", "tasks.view")
        End Function

        ''' <summary>
        ''' Each Request method selects the cell first, so the details pane updates even when the
        ''' permission check then stops the navigation. The checks repeat those used to build the
        ''' menu, so the event is raised only if the permission still holds at click time.
        ''' </summary>
        Private Sub RequestOpenDevice(cell As DeploymentMatrixCell, openPackages As Boolean)
            SelectCell(cell)
            If cell?.Row Is Nothing OrElse cell.Row.DeviceId = Guid.Empty Then Return
            If openPackages AndAlso Not CanOpenDevicePackages(cell) Then Return
            If Not openPackages AndAlso Not CanOpenDevice(cell) Then Return

            ' openPackages tells the host whether to open the device's package view rather than
            ' the device itself.
            RaiseEvent OpenDeviceRequested(Me, New DeploymentDeviceNavigationEventArgs(cell.Row.DeviceId, cell.Row.Name, openPackages))
        End Sub

        Private Sub RequestOpenGroupPackages(cell As DeploymentMatrixCell)
            SelectCell(cell)
            If cell?.Row Is Nothing OrElse cell.Row.GroupId = Guid.Empty OrElse Not CanOpenGroupPackages(cell) Then Return

            RaiseEvent OpenGroupPackagesRequested(Me, New DeploymentGroupNavigationEventArgs(cell.Row.GroupId, cell.Row.Name))
        End Sub

        Private Sub RequestOpenGroupPolicy(cell As DeploymentMatrixCell)
            SelectCell(cell)
            If cell?.Row Is Nothing OrElse cell.Row.GroupId = Guid.Empty OrElse Not CanOpenGroupPolicy(cell) Then Return

            RaiseEvent OpenGroupPolicyRequested(Me, New DeploymentGroupNavigationEventArgs(cell.Row.GroupId, cell.Row.Name))
        End Sub

        Private Sub RequestOpenPackage(cell As DeploymentMatrixCell)
            SelectCell(cell)
            If cell Is Nothing OrElse String.IsNullOrWhiteSpace(cell.Product) OrElse Not CanOpenPackage(cell) Then Return

            ' Sends the product together with the latest approved version held by the cell.
            RaiseEvent OpenPackageRequested(Me, New DeploymentPackageNavigationEventArgs(cell.Product, cell.LatestApprovedVersion))
        End Sub

        Private Sub RequestOpenTask(cell As DeploymentMatrixCell)
            SelectCell(cell)
            If cell Is Nothing OrElse String.IsNullOrWhiteSpace(cell.TaskId) OrElse Not CanOpenTask(cell) Then Return

            RaiseEvent OpenTaskRequested(Me, New DeploymentTaskNavigationEventArgs(cell.TaskId))
        End Sub

        ''' <summary>
        ''' Copies the last built details text and does nothing when no cell is selected. Unlike the
        ''' Copy button, it leaves the status text unchanged.
        ''' </summary>
        Private Sub CopySelectedDetails()
            If Not String.IsNullOrWhiteSpace(_selectedDetailsText) Then
                Clipboard.SetText(_selectedDetailsText)
            End If
        End Sub

        ''' <summary>
        ''' Selects a cell again after a reload by scanning the flattened rows and visible products
        ''' for an equal key, ignoring case. Placeholder cells have stable keys too, so a blank cell
        ''' stays selected. If nothing matches, the pane returns to its empty hint and the key is
        ''' cleared.
        ''' </summary>
        Private Sub RestoreSelectedCell(cellKey As String)
            If String.IsNullOrWhiteSpace(cellKey) Then
                ShowEmptyDetails()
                Return
            End If

            Dim visibleProducts = GetVisibleProducts()
            For Each row In GetVisibleRows()
                For Each product In visibleProducts
                    Dim cell = row.GetCell(product)
                    If String.Equals(cell.Key, cellKey, StringComparison.OrdinalIgnoreCase) Then
                        _selectedCellKey = cellKey
                        ShowCellDetails(cell)
                        Return
                    End If
                Next
            Next

            ShowEmptyDetails()
        End Sub

        Private Sub ShowEmptyDetails()
            ' Clearing the key and the copy text here means Copy does nothing until a new cell is
            ' chosen.
            _selectedCellKey = String.Empty
            _selectedDetailsText = String.Empty
            _detailsPanel.Children.Clear()
            _detailsPanel.Children.Add(New TextBlock() With {
                .Text = "Package deployment details",
                .FontSize = 17,
                .FontWeight = FontWeights.SemiBold,
                .Margin = New Thickness(0, 0, 0, 12)
            })
            Dim hint As New TextBlock() With {
                .Text = "Select a package cell to view details.",
                .TextWrapping = TextWrapping.Wrap
            }
            hint.SetResourceReference(TextBlock.ForegroundProperty, "SecondaryTextBrush")
            _detailsPanel.Children.Add(hint)
        End Sub

        ''' <summary>
        ''' Replaces the details pane with a single message; the selection fields keep their values.
        ''' </summary>
        Private Sub ShowDetailsMessage(message As String)
            _detailsPanel.Children.Clear()
            Dim text As New TextBlock() With {
                .Text = message,
                .TextWrapping = TextWrapping.Wrap
            }
            text.SetResourceReference(TextBlock.ForegroundProperty, "SecondaryTextBrush")
            _detailsPanel.Children.Add(text)
        End Sub

        ''' <summary>
        ''' Rebuilds the details pane and, in the same pass, its plain-text copy: each section
        ''' helper adds visual rows and appends matching 'Label: value' lines to the builder. A
        ''' section whose values are all blank ('-', 'No recent action' or empty) is omitted. Every
        ''' cell built in this control carries its row, and the group/device branch relies on that.
        ''' </summary>
        Private Sub ShowCellDetails(cell As DeploymentMatrixCell)
            _detailsPanel.Children.Clear()
            Dim detailsText As New StringBuilder()
            AddDetailsTitle(cell.DetailTitle)
            AddStatusCard(cell, detailsText)

            Dim policyRows As New List(Of DetailRow) From {
                New DetailRow("Policy", cell.PolicySummary),
                New DetailRow("Source", cell.FriendlyPolicySource)
            }
            ' The policy section is shown for no-policy states even when its values are blank; it
            ' then shows 'Policy: None'.
            AddSection("Policy", policyRows, detailsText, cell.IsNoPolicyState, "Policy: None")

            Dim expectedRows As New List(Of DetailRow) From {
                New DetailRow("Latest approved version", cell.LatestApprovedVersion),
                New DetailRow("Required version", cell.RequiredVersionText)
            }
            AddSection("Expected", expectedRows, detailsText)

            ' Group cells show the counts the server reported; device cells show their own
            ' installed state and last action.
            If cell.Row.IsGroup Then
                Dim aggregateRows As New List(Of DetailRow) From {
                    New DetailRow("Devices considered", cell.DeviceCountText),
                    New DetailRow("Compliant / installed", cell.InstalledCountText),
                    New DetailRow("Missing", cell.MissingCountText),
                    New DetailRow("Update required", cell.UpdateCountText),
                    New DetailRow("Pending / running", cell.PendingCountText),
                    New DetailRow("Failed", cell.FailedCountText)
                }
                AddSection("Group aggregate", aggregateRows, detailsText)
            Else
                Dim currentRows As New List(Of DetailRow) From {
                    New DetailRow("Installed", cell.FriendlyInstalledState),
                    New DetailRow("Installed version", cell.InstalledVersion),
                    New DetailRow("Last package action", cell.LastActionResult)
                }
                AddSection("Current state", currentRows, detailsText)
            End If

            Dim taskRows As New List(Of DetailRow) From {
                New DetailRow("Task state", cell.TaskStateText),
                New DetailRow("Task id", cell.TaskId),
                New DetailRow("Failure summary", cell.FailureSummary),
                New DetailRow("Attempt count", cell.AttemptsText),
                New DetailRow("Retry state", cell.RetryState),
                New DetailRow("Next retry", cell.NextRetryText),
                New DetailRow("Next step", cell.NextStepText)
            }
            AddSection("Task / failure", taskRows, detailsText)

            ' Identity lines go only into the copied text, after all sections, so the clipboard
            ' text names its row and package and includes the raw status.
            AppendCopyLine(detailsText, "Row type", If(cell.Row.IsGroup, "Group", "Device"))
            AppendCopyLine(detailsText, If(cell.Row.IsGroup, "Group", "Device"), cell.Row.Name)
            If Not cell.Row.IsGroup Then
                AppendCopyLine(detailsText, "Group context", cell.Row.GroupContext)
            End If
            AppendCopyLine(detailsText, "Package", cell.Product)
            AppendCopyLine(detailsText, "Raw status", cell.Status)
            ' TrimEnd removes the final line break left by AppendLine.
            _selectedDetailsText = detailsText.ToString().TrimEnd()
        End Sub

        ''' <summary>
        ''' Title row with a Copy button docked right; the title fills the rest.
        ''' </summary>
        Private Sub AddDetailsTitle(text As String)
            Dim titleRow As New DockPanel() With {
                .Margin = New Thickness(0, 0, 0, 12)
            }
            Dim copyButton As New Button() With {
                .Content = "Copy",
                .MinWidth = 58,
                .Padding = New Thickness(8, 2, 8, 2)
            }
            AddHandler copyButton.Click, AddressOf CopyDetails_Click
            DockPanel.SetDock(copyButton, Dock.Right)
            titleRow.Children.Add(copyButton)
            Dim title As New TextBlock() With {
                .Text = text,
                .FontSize = 17,
                .FontWeight = FontWeights.SemiBold,
                .VerticalAlignment = VerticalAlignment.Center
            }
            titleRow.Children.Add(title)
            _detailsPanel.Children.Add(titleRow)
        End Sub

        ''' <summary>
        ''' Shows the friendly status in the cell's brush together with its explanation. It also
        ''' starts the copy text with the title line, the status and the explanation.
        ''' </summary>
        Private Sub AddStatusCard(cell As DeploymentMatrixCell, detailsText As StringBuilder)
            Dim container As New Border() With {
                .Padding = New Thickness(12),
                .CornerRadius = New CornerRadius(6),
                .Margin = New Thickness(0, 0, 0, 14),
                .BorderThickness = New Thickness(1)
            }
            container.SetResourceReference(Border.BackgroundProperty, "PanelAltBackgroundBrush")
            container.SetResourceReference(Border.BorderBrushProperty, "BorderBrush")
            Dim panel As New StackPanel()
            container.Child = panel

            Dim status As New TextBlock() With {
                .Text = cell.FriendlyStatus,
                .FontSize = 18,
                .FontWeight = FontWeights.SemiBold,
                .TextWrapping = TextWrapping.Wrap
            }
            status.SetResourceReference(TextBlock.ForegroundProperty, cell.BrushKey)
            panel.Children.Add(status)

            Dim explanation As New TextBlock() With {
                .Text = cell.Explanation,
                .Margin = New Thickness(0, 7, 0, 0),
                .TextWrapping = TextWrapping.Wrap
            }
            explanation.SetResourceReference(TextBlock.ForegroundProperty, "PrimaryTextBrush")
            panel.Children.Add(explanation)
            _detailsPanel.Children.Add(container)

            AppendCopyLine(detailsText, cell.DetailTitle, String.Empty)
            AppendCopyLine(detailsText, "Status", cell.FriendlyStatus)
            AppendCopyLine(detailsText, "Explanation", cell.Explanation)
        End Sub

        ''' <summary>
        ''' Copies the current details text and confirms it in the status bar. With no selection it
        ''' does nothing.
        ''' </summary>
        Private Sub CopyDetails_Click(sender As Object, e As RoutedEventArgs)
            If String.IsNullOrWhiteSpace(_selectedDetailsText) Then Return

            Clipboard.SetText(_selectedDetailsText)
            _statusText.Text = "Deployment cell details copied."
        End Sub

        ''' <summary>
        ''' Adds a titled section of label/value rows. Rows with blank values are dropped first. If
        ''' none remain, the section is skipped unless showWhenEmpty is set, in which case emptyText
        ''' is shown instead. The heading is also appended to the copy text as a bare line.
        ''' </summary>
        Private Sub AddSection(title As String,
                               rows As IEnumerable(Of DetailRow),
                               detailsText As StringBuilder,
                               Optional showWhenEmpty As Boolean = False,
                               Optional emptyText As String = "")
            Dim visibleRows = If(rows, Enumerable.Empty(Of DetailRow)()).
                    Where(Function(row) row IsNot Nothing AndAlso Not IsBlankDetailValue(row.Value)).
                    ToList()
            If visibleRows.Count = 0 AndAlso Not showWhenEmpty Then Return

            Dim section As New StackPanel() With {
                .Margin = New Thickness(0, 0, 0, 13)
            }
            Dim heading As New TextBlock() With {
                .Text = title,
                .FontWeight = FontWeights.SemiBold,
                .Margin = New Thickness(0, 0, 0, 7)
            }
            heading.SetResourceReference(TextBlock.ForegroundProperty, "PrimaryTextBrush")
            section.Children.Add(heading)
            AppendCopyLine(detailsText, title, String.Empty)

            If visibleRows.Count = 0 Then
                Dim empty As New TextBlock() With {
                    .Text = emptyText,
                    .TextWrapping = TextWrapping.Wrap
                }
                empty.SetResourceReference(TextBlock.ForegroundProperty, "SecondaryTextBrush")
                section.Children.Add(empty)
                AppendCopyLine(detailsText, emptyText, String.Empty)
            Else
                For Each row In visibleRows
                    AddSectionRow(section, row, detailsText)
                Next
            End If

            _detailsPanel.Children.Add(section)
        End Sub

        ''' <summary>
        ''' Two-column row: a 110-unit label column and a wrapping value column.
        ''' </summary>
        Private Sub AddSectionRow(section As Panel, row As DetailRow, detailsText As StringBuilder)
            Dim rowGrid As New Grid() With {
                .Margin = New Thickness(0, 0, 0, 5)
            }
            rowGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(110)})
            rowGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})

            Dim label As New TextBlock() With {
                .Text = row.Label,
                .TextWrapping = TextWrapping.Wrap
            }
            label.SetResourceReference(TextBlock.ForegroundProperty, "SecondaryTextBrush")
            rowGrid.Children.Add(label)

            Dim value As New TextBlock() With {
                .Text = row.Value,
                .TextWrapping = TextWrapping.Wrap
            }
            Grid.SetColumn(value, 1)
            rowGrid.Children.Add(value)
            section.Children.Add(rowGrid)
            AppendCopyLine(detailsText, row.Label, row.Value)
        End Sub

        ''' <summary>
        ''' Besides empty or whitespace text, '-' (what NullableInt returns for unknown counts) and
        ''' 'No recent action' count as blank.
        ''' </summary>
        Private Shared Function IsBlankDetailValue(value As String) As Boolean
            Return String.IsNullOrWhiteSpace(value) OrElse
                   String.Equals(value, "-", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(value, "No recent action", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Writes 'label: value', or just the label when the value is blank; a blank label writes
        ''' nothing. Example: ('Status', 'Failed') gives 'Status: Failed' and ('Policy', '') gives
        ''' 'Policy'.
        ''' </summary>
        Private Shared Sub AppendCopyLine(builder As StringBuilder, label As String, value As String)
            If builder Is Nothing OrElse String.IsNullOrWhiteSpace(label) Then Return
            If String.IsNullOrWhiteSpace(value) Then
                builder.AppendLine(label)
                Return
            End If

            builder.AppendLine($"{label}: {value}")
        End Sub

        ''' <summary>
        ''' Immutable label/value pair used by the section helpers.
        ''' </summary>
        Private NotInheritable Class DetailRow
            Public Sub New(labelText As String, valueText As String)
                Me.Label = labelText
                Me.Value = valueText
            End Sub

            Public ReadOnly Property Label As String
            Public ReadOnly Property Value As String
        End Class

        ''' <summary>
        ''' Turns the package list into matrix columns sorted by product name, ignoring case. A
        ''' package with no version whose approval state is 'Approved' gets no column. The product
        ''' falls back to the package id, and a package with neither is skipped.
        ''' </summary>
        Private Shared Function BuildProductColumns(response As PackageListResponseDto) As List(Of DeploymentProductColumn)
            Dim columns As New List(Of DeploymentProductColumn)()
            For Each item In If(response?.Packages, New List(Of PackageSummaryDto)()).
                    OrderBy(Function(packageItem) packageItem.Product, StringComparer.OrdinalIgnoreCase)
                ' The latest approved version is chosen by parsed version, with the raw string as
                ' tie-break. Example: approved '1.9', '1.10' and 'beta' parse as 1.9, 1.10 and
                ' Nothing; descending order puts 1.10 first, where plain string order would pick
                ' '1.9'. Unparsable strings sort after every parsed one.
                Dim latestApprovedVersion = (If(item.Versions, New List(Of PackageVersionSummaryDto)()).
                    Where(Function(version) String.Equals(version.ApprovalState, "Approved", StringComparison.OrdinalIgnoreCase)).
                    OrderByDescending(Function(version) ParseVersionOrNothing(version.Version)).
                    ThenByDescending(Function(version) version.Version, StringComparer.OrdinalIgnoreCase).
                    FirstOrDefault())
                If latestApprovedVersion Is Nothing Then
                    Continue For
                End If

                Dim product = If(String.IsNullOrWhiteSpace(item.Product), item.PackageId, item.Product)
                If String.IsNullOrWhiteSpace(product) Then
                    Continue For
                End If

                columns.Add(New DeploymentProductColumn() With {
                    .Product = product,
                    .DisplayName = product,
                    .LatestApprovedVersion = latestApprovedVersion.Version
                })
            Next

            Return columns
        End Function

        ''' <summary>
        ''' Accepts full dotted versions, and a bare non-negative integer as major.0: '7' becomes
        ''' 7.0 because Version.TryParse needs at least two components. Anything else, such as 'v7'
        ''' or '-1', returns Nothing.
        ''' </summary>
        Private Shared Function ParseVersionOrNothing(text As String) As System.Version
            Dim parsed As System.Version = Nothing
            If System.Version.TryParse(If(text, String.Empty).Trim(), parsed) Then Return parsed
            Dim major As Integer
            If Integer.TryParse(If(text, String.Empty).Trim(), NumberStyles.None, CultureInfo.InvariantCulture, major) Then Return New System.Version(major, 0)
            Return Nothing
        End Function

        ''' <summary>
        ''' Custom groups are non-null groups that are neither system-owned nor dynamically
        ''' populated and have no system view key.
        ''' </summary>
        Private Shared Function IsCustomGroup(group As GroupSummaryDto) As Boolean
            Return group IsNot Nothing AndAlso
                   Not group.IsSystemOwned AndAlso
                   Not group.IsDynamicMembership AndAlso
                   String.IsNullOrWhiteSpace(group.SystemViewKey)
        End Function

        ''' <summary>
        ''' Case-insensitive substring test. If either value is blank the result is False, so empty
        ''' names never match a search.
        ''' </summary>
        Private Shared Function TextMatches(value As String, search As String) As Boolean
            Return Not String.IsNullOrWhiteSpace(value) AndAlso
                   Not String.IsNullOrWhiteSpace(search) AndAlso
                   value.IndexOf(search, StringComparison.OrdinalIgnoreCase) >= 0
        End Function

        ''' <summary>
        ''' One matrix column. BuildProductColumns sets DisplayName to the same text as Product.
        ''' </summary>
        Private NotInheritable Class DeploymentProductColumn
            Public Property Product As String = String.Empty
            Public Property DisplayName As String = String.Empty
            Public Property LatestApprovedVersion As String = String.Empty
        End Class

        ''' <summary>
        ''' One matrix row, a group or a device depending on RowKind. Cells are keyed by product
        ''' name, ignoring case; GetCell fills in products that have no entry.
        ''' </summary>
        Private NotInheritable Class DeploymentMatrixRow
            Public Property RowKind As String = String.Empty
            Public Property GroupId As Guid
            Public Property DeviceId As Guid
            Public Property Name As String = String.Empty
            Public Property GroupContext As String = String.Empty
            Public Property IndentLevel As Integer
            Public Property DeviceCount As Integer
            Public Property LoadError As String = String.Empty
            Public ReadOnly Property Cells As New Dictionary(Of String, DeploymentMatrixCell)(StringComparer.OrdinalIgnoreCase)

            Public ReadOnly Property IsGroup As Boolean
                Get
                    Return String.Equals(RowKind, "Group", StringComparison.OrdinalIgnoreCase)
                End Get
            End Property

            ''' <summary>
            ''' Groups show their recursive member count, for example 'Lab (12)'; devices show only
            ''' their name.
            ''' </summary>
            Public ReadOnly Property DisplayName As String
                Get
                    Return If(IsGroup,
                              $"{Name} ({DeviceCount})",
                              Name)
                End Get
            End Property

            ''' <summary>
            ''' Returns the stored cell or a new placeholder that is not added to Cells. Repeated
            ''' calls for an empty slot therefore produce different objects with the same Key.
            ''' </summary>
            Public Function GetCell(product As DeploymentProductColumn) As DeploymentMatrixCell
                Dim cell As DeploymentMatrixCell = Nothing
                If product IsNot Nothing AndAlso Cells.TryGetValue(product.Product, cell) Then
                    Return cell
                End If

                Return DeploymentMatrixCell.Empty(Me,
                                                  If(product Is Nothing, String.Empty, product.Product),
                                                  If(product Is Nothing, String.Empty, product.LatestApprovedVersion))
            End Function

        End Class

        ''' <summary>
        ''' View model for one row/product intersection. Raw fields come from the server DTOs.
        ''' Status holds a normalized string, and the icon, brush, issue flag, explanation and
        ''' friendly texts are derived from it by substring checks.
        ''' </summary>
        Private NotInheritable Class DeploymentMatrixCell
            Public Property Row As DeploymentMatrixRow
            Public Property Product As String = String.Empty
            Public Property LatestApprovedVersion As String = String.Empty
            Public Property Status As String = String.Empty
            Public Property Summary As String = String.Empty
            Public Property Explanation As String = String.Empty
            Public Property Icon As String = String.Empty
            Public Property BrushKey As String = "SecondaryTextBrush"
            Public Property ToolTip As String = String.Empty
            Public Property HasPolicy As Boolean
            Public Property IsIssue As Boolean
            Public Property PolicyStatus As String = String.Empty
            Public Property PolicySource As String = String.Empty
            Public Property InstalledState As String = String.Empty
            Public Property InstalledVersion As String = String.Empty
            Public Property LastActionResult As String = String.Empty
            Public Property TaskId As String = String.Empty
            Public Property FailureSummary As String = String.Empty
            Public Property RetryState As String = String.Empty
            Public Property AttemptsText As String = String.Empty
            Public Property NextRetryText As String = String.Empty
            Public Property DeviceCountText As String = String.Empty
            Public Property InstalledCountText As String = String.Empty
            Public Property MissingCountText As String = String.Empty
            Public Property UpdateCountText As String = String.Empty
            Public Property PendingCountText As String = String.Empty
            Public Property FailedCountText As String = String.Empty

            ''' <summary>
            ''' Identity that survives reloads: the row kind, the group or device id in 'D' format,
            ''' and the product, joined by '|'. Example: 'Device|&lt;device guid&gt;|ProductA'.
            ''' Group rows use GroupId and device rows use DeviceId.
            ''' </summary>
            Public ReadOnly Property Key As String
                Get
                    Dim entityId = If(Row Is Nothing,
                                      String.Empty,
                                      If(Row.IsGroup,
                                         Row.GroupId.ToString("D"),
                                         Row.DeviceId.ToString("D")))
                    Return $"{Row?.RowKind}|{entityId}|{Product}"
                End Get
            End Property

            Public ReadOnly Property DetailTitle As String
                Get
                    If Row Is Nothing Then Return "Package deployment details"
                    If Row.IsGroup Then Return $"{Product} in {Row.Name}"
                    Return $"{Product} on {Row.Name}"
                End Get
            End Property

            ''' <summary>
            ''' Maps the status by substring in a fixed order where earlier checks win. 'Failed on
            ''' some devices' gives 'Failed' and 'Install pending' gives 'Pending'. 'Update
            ''' available' gives 'Update required', 'Installed but unmanaged' gives 'Compliant', and
            ''' 'No policy / no data' or 'No known relevance' give 'No policy'. 'uninstalling' is
            ''' tested before 'installing' because it contains that text.
            ''' </summary>
            Public ReadOnly Property FriendlyStatus As String
                Get
                    Dim normalized = If(Status, String.Empty).ToLowerInvariant()
                    If normalized.Contains("failed") Then Return "Failed"
                    If normalized.Contains("uninstalling") Then Return "Uninstalling"
                    If normalized.Contains("installing") Then Return "Installing"
                    If normalized.Contains("pending") OrElse normalized.Contains("running") Then Return "Pending"
                    If normalized.Contains("required") AndAlso normalized.Contains("missing") Then Return "Required but missing"
                    If normalized.Contains("update") Then Return "Update required"
                    If normalized.Contains("excluded") Then Return "Excluded"
                    If normalized.Contains("installed") OrElse normalized.Contains("compliant") Then Return "Compliant"
                    If normalized.Contains("unknown") Then Return "Unknown package state"
                    If normalized.Contains("no policy") OrElse normalized.Contains("no known relevance") OrElse normalized.Contains("no data") Then Return "No policy"
                    Return "No known package state"
                End Get
            End Property

            ''' <summary>
            ''' Translates the device intent into wording: 'Install' becomes 'Keep installed',
            ''' 'Uninstall' becomes 'Keep uninstalled' and 'NoOpinion' becomes 'No package policy'.
            ''' Any other non-blank text, such as a group cell's 'Required by group policy', is
            ''' shown unchanged. Without a policy status the text falls back on HasPolicy.
            ''' </summary>
            Public ReadOnly Property PolicySummary As String
                Get
                    If Not String.IsNullOrWhiteSpace(PolicyStatus) Then
                        If String.Equals(PolicyStatus, "Install", StringComparison.OrdinalIgnoreCase) Then Return "Keep installed"
                        If String.Equals(PolicyStatus, "Uninstall", StringComparison.OrdinalIgnoreCase) Then Return "Keep uninstalled"
                        If String.Equals(PolicyStatus, "Exclude", StringComparison.OrdinalIgnoreCase) Then Return "Excluded"
                        If String.Equals(PolicyStatus, "Excluded", StringComparison.OrdinalIgnoreCase) Then Return "Excluded by policy"
                        If String.Equals(PolicyStatus, "NoOpinion", StringComparison.OrdinalIgnoreCase) OrElse
                           String.Equals(PolicyStatus, "No package policy", StringComparison.OrdinalIgnoreCase) Then Return "No package policy"
                        Return PolicyStatus
                    End If

                    Return If(HasPolicy, "Package policy applies", "No package policy")
                End Get
            End Property

            Public ReadOnly Property FriendlyPolicySource As String
                Get
                    ' 'Group' and 'Device' sources get friendlier names; other source names pass
                    ' through unchanged.
                    If String.IsNullOrWhiteSpace(PolicySource) Then Return String.Empty
                    If String.Equals(PolicySource, "Group", StringComparison.OrdinalIgnoreCase) Then Return "Group policy"
                    If String.Equals(PolicySource, "Device", StringComparison.OrdinalIgnoreCase) Then Return "This device"
                    Return PolicySource
                End Get
            End Property

            Public ReadOnly Property IsNoPolicyState As Boolean
                Get
                    ' True when there is no policy, whether by flag or by friendly status;
                    ' ShowCellDetails uses it to force the policy section visible.
                    Return String.Equals(FriendlyStatus, "No policy", StringComparison.OrdinalIgnoreCase) OrElse
                           Not HasPolicy
                End Get
            End Property

            ''' <summary>
            ''' Only cells whose policy summary is 'Keep installed' (device intent 'Install') report
            ''' the latest approved version as required. Group cells have different policy text, so
            ''' this stays blank for them.
            ''' </summary>
            Public ReadOnly Property RequiredVersionText As String
                Get
                    If Not HasPolicy Then Return String.Empty
                    If String.Equals(PolicySummary, "Keep installed", StringComparison.OrdinalIgnoreCase) Then
                        Return LatestApprovedVersion
                    End If

                    Return String.Empty
                End Get
            End Property

            Public ReadOnly Property FriendlyInstalledState As String
                Get
                    ' Blank for group rows and for any installed state other than the two known
                    ' values.
                    If Row IsNot Nothing AndAlso Row.IsGroup Then Return String.Empty
                    If String.Equals(InstalledState, "Installed", StringComparison.OrdinalIgnoreCase) Then Return "Yes"
                    If String.Equals(InstalledState, "Not installed", StringComparison.OrdinalIgnoreCase) Then Return "No"
                    Return String.Empty
                End Get
            End Property

            ''' <summary>
            ''' Task state derived from the status text. 'installing' and 'uninstalling' count as
            ''' Running, while 'pending' or 'running' count as Pending.
            ''' </summary>
            Public ReadOnly Property TaskStateText As String
                Get
                    Dim normalized = If(Status, String.Empty).ToLowerInvariant()
                    If normalized.Contains("failed") Then Return "Failed"
                    If normalized.Contains("installing") OrElse normalized.Contains("uninstalling") Then Return "Running"
                    If normalized.Contains("pending") OrElse normalized.Contains("running") Then Return "Pending"
                    Return String.Empty
                End Get
            End Property

            ''' <summary>
            ''' Picks the next-step hint. The retry state wins over the task state and is checked in
            ''' the order blocked, deferred (with its local time if known), failed; then come
            ''' pending or running tasks, then failed tasks.
            ''' </summary>
            Public ReadOnly Property NextStepText As String
                Get
                    If String.Equals(RetryState, "Retry blocked", StringComparison.OrdinalIgnoreCase) Then
                        Return "The last package action failed. Retry is blocked after the configured attempts."
                    End If
                    If String.Equals(RetryState, "Retry deferred", StringComparison.OrdinalIgnoreCase) Then
                        Return If(String.IsNullOrWhiteSpace(NextRetryText),
                                  "Retry is deferred.",
                                  $"Retry is deferred until {NextRetryText}.")
                    End If
                    If String.Equals(RetryState, "Failed", StringComparison.OrdinalIgnoreCase) Then
                        Return "Retry is available from the Device package views when permitted."
                    End If
                    If String.Equals(TaskStateText, "Pending", StringComparison.OrdinalIgnoreCase) OrElse
                       String.Equals(TaskStateText, "Running", StringComparison.OrdinalIgnoreCase) Then
                        Return "View progress in Tasks."
                    End If
                    If String.Equals(TaskStateText, "Failed", StringComparison.OrdinalIgnoreCase) Then
                        Return "Review the package task or package policy outside this read-only matrix."
                    End If

                    Return String.Empty
                End Get
            End Property

            ''' <summary>
            ''' One-line meaning of a group cell's icon. Issues come first, then the check mark,
            ''' then a blank icon, else the friendly status; device rows get an empty string.
            ''' </summary>
            Public ReadOnly Property AggregateMeaning As String
                Get
                    If Row Is Nothing OrElse Not Row.IsGroup Then Return String.Empty
                    If IsIssue Then Return "Some devices require attention."
                    If Icon = "✓" Then Return "Devices are installed or compliant where known."
                    If String.IsNullOrWhiteSpace(Icon) Then Return "No package policy or known deployment state."
                    Return FriendlyStatus
                End Get
            End Property

            ''' <summary>
            ''' Placeholder for a row/product pair without server data. ApplyVisualState is not
            ''' applied, so Icon stays empty and IsIssue stays False: the slot renders blank and
            ''' never passes the issues-only filter.
            ''' </summary>
            Public Shared Function Empty(ownerRow As DeploymentMatrixRow, productName As String, latestVersion As String) As DeploymentMatrixCell
                Return New DeploymentMatrixCell() With {
                    .Row = ownerRow,
                    .Product = productName,
                    .LatestApprovedVersion = latestVersion,
                    .Status = "No policy / no data",
                    .Summary = "No package policy or known deployment state for this row/package.",
                    .Explanation = "Alverix has no package policy or known deployment state for this row/package. This does not necessarily mean the package is missing.",
                    .ToolTip = BuildToolTip(ownerRow, productName, "No policy", "No policy or known deployment state.")
                }
            End Function

            ''' <summary>
            ''' Builds a device cell from one package row. A policy exists when DesiredIntent is
            ''' non-blank and not 'NoOpinion'. Every input ApplyVisualState reads (row, product,
            ''' latest version, last action, failure summary) is set before it runs, and Summary is
            ''' computed last from the resulting status.
            ''' </summary>
            Public Shared Function FromDevicePackage(ownerRow As DeploymentMatrixRow, package As DevicePackageRowDto) As DeploymentMatrixCell
                Dim hasPolicy = Not String.IsNullOrWhiteSpace(package.DesiredIntent) AndAlso
                                Not String.Equals(package.DesiredIntent, "NoOpinion", StringComparison.OrdinalIgnoreCase)
                Dim cell As New DeploymentMatrixCell() With {
                    .Row = ownerRow,
                    .Product = package.Product,
                    .LatestApprovedVersion = package.LatestApprovedVersion,
                    .Status = NormalizeDeviceStatus(package, hasPolicy)
                }
                cell.InstalledState = If(package.Installed, "Installed", "Not installed")
                cell.InstalledVersion = package.InstalledVersion
                cell.PolicyStatus = If(String.IsNullOrWhiteSpace(package.DesiredIntent),
                                       "No package policy",
                                       package.DesiredIntent)
                cell.PolicySource = FirstNonEmpty(package.DesiredSourceName, package.DesiredSource)
                cell.LastActionResult = package.LastActionResult
                ' Task id, failure summary, retry state, attempts and next retry all come from the
                ' optional failure/retry summary and stay empty when it is absent.
                cell.TaskId = If(package.FailureRetry IsNot Nothing AndAlso
                                 package.FailureRetry.RelatedTaskId.HasValue,
                                 package.FailureRetry.RelatedTaskId.Value.ToString("D"),
                                 String.Empty)
                cell.FailureSummary = If(package.FailureRetry Is Nothing,
                                         String.Empty,
                                         package.FailureRetry.FailureSummary)
                cell.RetryState = If(package.FailureRetry Is Nothing,
                                     String.Empty,
                                     package.FailureRetry.Status)
                cell.AttemptsText = FormatAttempts(package.FailureRetry)
                ' An absent summary passes Nothing, which FormatNullableLocalTime turns into an
                ' empty string.
                cell.NextRetryText = FormatNullableLocalTime(If(package.FailureRetry Is Nothing,
                                                                DirectCast(Nothing, DateTimeOffset?),
                                                                package.FailureRetry.NextRetryUtc))
                cell.HasPolicy = hasPolicy
                ApplyVisualState(cell)
                cell.Summary = BuildDeviceSummary(cell)
                Return cell
            End Function

            ''' <summary>
            ''' Builds a group cell from an aggregate row. Policy here means 'required by group
            ''' policy', the policy source is the group's own name, and each nullable count becomes
            ''' text, with '-' for unknown.
            ''' </summary>
            Public Shared Function FromGroupPackage(ownerRow As DeploymentMatrixRow, package As GroupPackageRowDto) As DeploymentMatrixCell
                Dim cell As New DeploymentMatrixCell() With {
                    .Row = ownerRow,
                    .Product = package.Product,
                    .LatestApprovedVersion = package.LatestApprovedVersion,
                    .Status = NormalizeGroupStatus(package),
                    .LastActionResult = package.LastActionResult
                }
                cell.PolicyStatus = If(package.RequiredByPolicy,
                                       "Required by group policy",
                                       "No direct group install policy")
                cell.PolicySource = If(package.RequiredByPolicy, ownerRow.Name, String.Empty)
                cell.HasPolicy = package.RequiredByPolicy
                cell.DeviceCountText = NullableInt(package.DeviceCount)
                cell.InstalledCountText = NullableInt(package.InstalledCount)
                cell.MissingCountText = NullableInt(package.MissingCount)
                cell.UpdateCountText = NullableInt(package.UpdateAvailableCount)
                cell.PendingCountText = NullableInt(package.PendingCount)
                cell.FailedCountText = NullableInt(package.FailedCount)
                ApplyVisualState(cell)
                cell.Summary = BuildGroupCountSummary(cell)
                Return cell
            End Function

            ''' <summary>
            ''' Device status rules, first match wins. 'Excluded' intent gives 'Excluded by policy'.
            ''' Required but not installed gives 'Required but missing'. Raw 'Installed' without a
            ''' desired-state requirement gives 'Installed but unmanaged'. No policy, not installed,
            ''' and a raw status that is blank, 'Not installed' or 'Unknown' gives 'No known
            ''' relevance'. Otherwise the raw status is kept, or 'Unknown' when blank.
            ''' </summary>
            Private Shared Function NormalizeDeviceStatus(package As DevicePackageRowDto, hasPolicy As Boolean) As String
                If package Is Nothing Then Return "Unknown"

                If String.Equals(package.DesiredIntent, "Excluded", StringComparison.OrdinalIgnoreCase) Then
                    Return "Excluded by policy"
                End If

                If package.RequiredByDesiredState AndAlso Not package.Installed Then
                    Return "Required but missing"
                End If

                Dim rawStatus = If(package.Status, String.Empty)
                If String.Equals(rawStatus, "Installed", StringComparison.OrdinalIgnoreCase) AndAlso Not package.RequiredByDesiredState Then
                    Return "Installed but unmanaged"
                End If

                If Not hasPolicy AndAlso
                   Not package.Installed AndAlso
                   (String.IsNullOrWhiteSpace(rawStatus) OrElse
                    String.Equals(rawStatus, "Not installed", StringComparison.OrdinalIgnoreCase) OrElse
                    String.Equals(rawStatus, "Unknown", StringComparison.OrdinalIgnoreCase)) Then
                    Return "No known relevance"
                End If

                Return If(String.IsNullOrWhiteSpace(rawStatus), "Unknown", rawStatus)
            End Function

            ''' <summary>
            ''' Group status precedence: any failure, then pending (prefixed with the pending
            ''' operation when known), then updates, then required-and-missing, where an unknown
            ''' missing count counts as missing. Next come installed (compliant when required,
            ''' unmanaged otherwise) and no relevance when not required; otherwise the raw status.
            ''' Example: FailedCount 0, PendingCount 3 and PendingOperation 'Install' give 'Install
            ''' pending'.
            ''' </summary>
            Private Shared Function NormalizeGroupStatus(package As GroupPackageRowDto) As String
                If package Is Nothing Then Return "Unknown"

                If package.FailedCount.GetValueOrDefault(0) > 0 Then Return "Failed on some devices"
                If package.PendingCount.GetValueOrDefault(0) > 0 Then
                    Return If(String.IsNullOrWhiteSpace(package.PendingOperation),
                              "Pending",
                              $"{package.PendingOperation} pending")
                End If
                If package.UpdateAvailableCount.GetValueOrDefault(0) > 0 Then Return "Update available"
                If package.RequiredByPolicy AndAlso
                   (Not package.MissingCount.HasValue OrElse package.MissingCount.Value > 0) Then
                    Return "Required but missing"
                End If
                If package.InstalledCount.GetValueOrDefault(0) > 0 Then
                    Return If(package.RequiredByPolicy, "Installed / compliant", "Installed but unmanaged")
                End If
                If Not package.RequiredByPolicy Then Return "No known relevance"

                Return If(String.IsNullOrWhiteSpace(package.Status), "Unknown", package.Status)
            End Function

            ''' <summary>
            ''' Sets the icon, brush key, issue flag and explanation from the status by substring,
            ''' first match wins, then rebuilds the tooltip from the friendly status. Failures,
            ''' retry problems, pending work, missing or update states and mixed states are issues;
            ''' excluded, installed or compliant, and unmatched states are not. Example: 'Required
            ''' but missing' reaches the missing branch and becomes '!' in the warning brush.
            ''' </summary>
            Private Shared Sub ApplyVisualState(cell As DeploymentMatrixCell)
                Dim statusLower = If(cell.Status, String.Empty).ToLowerInvariant()
                cell.ToolTip = $"{cell.Product}: {cell.Status}"

                If statusLower.Contains("failed") Then
                    cell.Icon = "X"
                    cell.BrushKey = "EventSeverityErrorBrush"
                    cell.IsIssue = True
                    ' A failed cell with no failure summary takes the last action result, so the
                    ' details pane still shows a reason.
                    If String.IsNullOrWhiteSpace(cell.FailureSummary) Then
                        cell.FailureSummary = cell.LastActionResult
                    End If
                    cell.Explanation = "The last package action failed and needs attention."
                ElseIf statusLower.Contains("retry deferred") OrElse statusLower.Contains("retry blocked") Then
                    cell.Icon = "X"
                    cell.BrushKey = "EventSeverityErrorBrush"
                    cell.IsIssue = True
                    cell.Explanation = If(statusLower.Contains("blocked"),
                                         "Retry is blocked after repeated package failures.",
                                         "Retry is currently deferred by backoff.")
                ElseIf statusLower.Contains("pending") OrElse
                       statusLower.Contains("installing") OrElse
                       statusLower.Contains("uninstalling") OrElse
                       statusLower.Contains("running") Then
                    cell.Icon = "..."
                    cell.BrushKey = "AccentBrush"
                    cell.IsIssue = True
                    cell.Explanation = "A package task is pending or running. View progress in Tasks."
                ElseIf statusLower.Contains("missing") OrElse statusLower.Contains("update") Then
                    ' 'Update available' and 'Required but missing' both land in this branch; the
                    ' update wording is used whenever 'update' appears in the status.
                    cell.Icon = "!"
                    cell.BrushKey = "EventSeverityWarningBrush"
                    cell.IsIssue = True
                    cell.Explanation = If(statusLower.Contains("update"),
                                          "This target has an older version than the latest approved version required by policy.",
                                          "This package is required by policy but is not installed.")
                ElseIf statusLower.Contains("excluded") Then
                    cell.Icon = "/"
                    cell.BrushKey = "SecondaryTextBrush"
                    cell.Explanation = "An inherited package policy is excluded for this target."
                ElseIf statusLower.Contains("mixed") Then
                    cell.Icon = "<>"
                    cell.BrushKey = "PrimaryTextBrush"
                    cell.IsIssue = True
                    cell.Explanation = "Devices in this group have mixed package states."
                ElseIf statusLower.Contains("installed") OrElse statusLower.Contains("compliant") Then
                    cell.Icon = "✓"
                    cell.BrushKey = "DeviceStatusOnlineBrush"
                    cell.Explanation = If(String.IsNullOrWhiteSpace(cell.LatestApprovedVersion),
                                          "The package is installed or compliant.",
                                          $"Required version {cell.LatestApprovedVersion} is installed or compliant.")
                Else
                    ' Unmatched statuses such as 'No known relevance' or 'Unknown' render as a
                    ' blank cell that is not an issue.
                    cell.Icon = String.Empty
                    cell.BrushKey = "SecondaryTextBrush"
                    cell.Explanation = "Alverix has no package policy or known deployment state for this row/package. This does not necessarily mean the package is missing."
                End If
                cell.ToolTip = BuildToolTip(cell.Row, cell.Product, cell.FriendlyStatus, cell.Explanation)
            End Sub

            ''' <summary>
            ''' The friendly status, plus the installed version when one is known, for example
            ''' 'Compliant, installed 2.1'.
            ''' </summary>
            Private Shared Function BuildDeviceSummary(cell As DeploymentMatrixCell) As String
                If String.IsNullOrWhiteSpace(cell.InstalledVersion) Then Return cell.FriendlyStatus
                Return $"{cell.FriendlyStatus}, installed {cell.InstalledVersion}"
            End Function

            ''' <summary>
            ''' Joins the known counts into one sentence, skipping blanks and '-' markers. Example:
            ''' 10 devices, 7 installed, 3 missing and the rest unknown give '10 devices considered,
            ''' 7 compliant/installed, 3 missing.' With no counts the friendly status is used
            ''' instead.
            ''' </summary>
            Private Shared Function BuildGroupCountSummary(cell As DeploymentMatrixCell) As String
                Dim parts As New List(Of String)()
                If Not String.IsNullOrWhiteSpace(cell.DeviceCountText) AndAlso Not cell.DeviceCountText = "-" Then
                    parts.Add($"{cell.DeviceCountText} devices considered")
                End If
                If Not String.IsNullOrWhiteSpace(cell.InstalledCountText) AndAlso Not cell.InstalledCountText = "-" Then
                    parts.Add($"{cell.InstalledCountText} compliant/installed")
                End If
                If Not String.IsNullOrWhiteSpace(cell.MissingCountText) AndAlso Not cell.MissingCountText = "-" Then
                    parts.Add($"{cell.MissingCountText} missing")
                End If
                If Not String.IsNullOrWhiteSpace(cell.UpdateCountText) AndAlso Not cell.UpdateCountText = "-" Then
                    parts.Add($"{cell.UpdateCountText} update required")
                End If
                If Not String.IsNullOrWhiteSpace(cell.PendingCountText) AndAlso Not cell.PendingCountText = "-" Then
                    parts.Add($"{cell.PendingCountText} pending/running")
                End If
                If Not String.IsNullOrWhiteSpace(cell.FailedCountText) AndAlso Not cell.FailedCountText = "-" Then
                    parts.Add($"{cell.FailedCountText} failed")
                End If

                If parts.Count = 0 Then Return cell.FriendlyStatus
                Return String.Join(", ", parts) & "."
            End Function

            ''' <summary>
            ''' Tooltip format is 'row / package: status. reason'. A missing row name, package or
            ''' status gets placeholder text, and the reason is cut to 90 characters. Example: 'Lab
            ''' / ProductA: Failed. The last package action failed and needs attention.'
            ''' </summary>
            Private Shared Function BuildToolTip(ownerRow As DeploymentMatrixRow, productName As String, statusLabel As String, reason As String) As String
                Dim rowName = If(ownerRow Is Nothing OrElse String.IsNullOrWhiteSpace(ownerRow.Name),
                               "(row)",
                               ownerRow.Name)
                Dim packageName = If(String.IsNullOrWhiteSpace(productName),
                                     "(package)",
                                     productName)
                Dim statusText = If(String.IsNullOrWhiteSpace(statusLabel),
                                    "No known package state",
                                    statusLabel)
                Dim reasonText = If(String.IsNullOrWhiteSpace(reason),
                                    String.Empty,
                                    $" {TrimTooltipReason(reason)}")
                Return $"{rowName} / {packageName}: {statusText}.{reasonText}"
            End Function

            ''' <summary>
            ''' Keeps at most 90 characters: longer text is cut to 87, trailing spaces are removed
            ''' and '...' is appended.
            ''' </summary>
            Private Shared Function TrimTooltipReason(reason As String) As String
                Dim text = If(reason, String.Empty).Trim()
                If text.Length <= 90 Then Return text
                Return text.Substring(0, 87).TrimEnd() & "..."
            End Function

            Private Shared Function FirstNonEmpty(first As String, second As String) As String
                If Not String.IsNullOrWhiteSpace(first) Then Return first
                Return If(second, String.Empty)
            End Function

            ''' <summary>
            ''' Unknown counts become '-', which the summary and detail helpers treat as blank;
            ''' known counts use invariant digits.
            ''' </summary>
            Private Shared Function NullableInt(value As Integer?) As String
                If Not value.HasValue Then Return "-"
                Return value.Value.ToString(CultureInfo.InvariantCulture)
            End Function

            ''' <summary>
            ''' Formats 'attempts/max', with the maximum raised to at least 1; zero or negative
            ''' attempts give an empty string. Example: 2 attempts with MaxAttempts 5 give '2/5'.
            ''' </summary>
            Private Shared Function FormatAttempts(summary As PackageFailureRetrySummaryDto) As String
                If summary Is Nothing OrElse summary.AttemptCount <= 0 Then
                    Return String.Empty
                End If

                Return $"{summary.AttemptCount}/{Math.Max(1, summary.MaxAttempts)}"
            End Function

            ''' <summary>
            ''' Converts to local time and formats it with the current culture's short date and
            ''' short time pattern ('g').
            ''' </summary>
            Private Shared Function FormatNullableLocalTime(value As DateTimeOffset?) As String
                If Not value.HasValue Then Return String.Empty
                Return value.Value.ToLocalTime().ToString("g", CultureInfo.CurrentCulture)
            End Function
        End Class

    End Class
End Namespace
