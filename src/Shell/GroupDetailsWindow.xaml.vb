' Shows one group's details, its device list, an optional security posture summary, its Remote
' Desktop port override, its agent policy override and an embedded package assignments view. On
' Loaded the package surface is built once, and then RefreshAsync fetches details, devices and
' posture in turn. Each server call uses a token linked to both the owner's token and the window's
' own source, which is cancelled when the window closes. ApplyDetails fills the summary and the
' editable fields and caches _currentGroupDetails. The two save handlers read that cache to name
' the prompt target and to re-enable their buttons, and they feed the server's returned group back
' through ApplyDetails.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services

Namespace Shell

    Public Class GroupDetailsWindow

        ''' <summary>
        ''' Flattens a GroupDeviceDto into display strings for DevicesGrid. A Nothing DTO leaves
        ''' Guid.Empty and empty strings, because the properties default to String.Empty.
        ''' </summary>
        Private Class GroupDeviceRow

            Public Sub New(device As GroupDeviceDto)
                If device IsNot Nothing Then
                    Me.DeviceId = device.DeviceId
                    Me.DeviceName = device.DeviceName
                    Me.Status = device.Status
                    Me.ApprovalStatus = device.ApprovalStatus
                    Me.CurrentUser = device.CurrentUser
                    Me.MembershipKind = device.MembershipKind
                    ' Stored as preformatted text in local time, or "-" when the server sent no
                    ' timestamp.
                    Me.LastSeenDisplay = FormatDateTime(device.LastSeenUtc)
                End If
            End Sub

            Public Property DeviceId As Guid
            Public Property DeviceName As String = String.Empty
            Public Property Status As String = String.Empty
            Public Property ApprovalStatus As String = String.Empty
            Public Property CurrentUser As String = String.Empty
            Public Property MembershipKind As String = String.Empty
            Public Property LastSeenDisplay As String = String.Empty
        End Class

        Private ReadOnly _adminConnection As StudioAdminConnection
        Private ReadOnly _permissions As StudioPermissionService
        Private ReadOnly _groupId As Guid
        Private ReadOnly _displayName As String
        Private ReadOnly _initialPage As String
        ''' <summary>
        ''' Supplied by the owner. It is combined with _windowCancellation for the refresh and save
        ''' calls, but it is passed alone to the embedded package surface.
        ''' </summary>
        Private ReadOnly _ownerCancellationToken As CancellationToken
        ''' <summary>
        ''' Cancelled and disposed in GroupDetailsWindow_Closed, so requests still in flight through
        ''' linked tokens stop when the window closes.
        ''' </summary>
        Private ReadOnly _windowCancellation As New CancellationTokenSource()
        ''' <summary>
        ''' Bound once as DevicesGrid.ItemsSource in the constructor. ApplyDevices refills this same
        ''' instance instead of replacing it, so the binding never has to be reset.
        ''' </summary>
        Private ReadOnly _deviceRows As New ObservableCollection(Of GroupDeviceRow)
        ''' <summary>
        ''' Created at most once. Its being non-Nothing is what stops LoadPackagesSurfaceAsync from
        ''' building a second surface if Loaded fires again.
        ''' </summary>
        Private _packageAssignmentsSurface As PackageAssignmentsDialog
        ''' <summary>
        ''' Re-entrancy guard: a Refresh click while a load is running returns at once instead of
        ''' starting overlapping requests that would both rewrite the grids.
        ''' </summary>
        Private _isLoading As Boolean
        ''' <summary>
        ''' Nothing until the first successful details load. The save handlers use it for the
        ''' prompt's target name and to decide whether a system-owned group keeps its save buttons
        ''' disabled.
        ''' </summary>
        Private _currentGroupDetails As GroupDetailsResponseDto

        ''' <summary>
        ''' Named controls exist only after InitializeComponent, so every control access follows it.
        ''' Data loading waits for Loaded; the constructor only sets up static state and picks the
        ''' starting tab.
        ''' </summary>
        Public Sub New(adminConnection As StudioAdminConnection, permissions As StudioPermissionService, groupId As Guid, displayName As String, cancellationToken As CancellationToken, Optional initialPage As String = "")
            InitializeComponent()
            NativeWindowChromeThemeService.Attach(Me)
            _adminConnection = adminConnection
            ' A Nothing service is replaced here, so _permissions is non-Nothing from this point
            ' on.
            _permissions = If(permissions, New StudioPermissionService())
            _groupId = groupId
            _displayName = If(displayName, String.Empty)
            _initialPage = If(initialPage, String.Empty)
            _ownerCancellationToken = cancellationToken
            GroupTitleText.Text = If(String.IsNullOrWhiteSpace(_displayName), "Group Details", _displayName)
            DevicesGrid.ItemsSource = _deviceRows
            ' The same permission check in RefreshAsync skips the posture request, so a hidden tab
            ' never triggers that call.
            SecurityPostureTab.Visibility = If(CanViewSecurityPosture(), Visibility.Visible, Visibility.Collapsed)
            ' The combo boxes are initialised before any ApplyDetails call writes override values
            ' into them.
            AgentPolicyComboBoxHelper.Initialize(GetGroupAgentPolicyComboBoxes())
            SelectInitialPage()
            AddHandler Loaded, AddressOf GroupDetailsWindow_Loaded
            AddHandler Closed, AddressOf GroupDetailsWindow_Closed
        End Sub

        ''' <summary>
        ''' The package surface is loaded before the refresh, so both start only once the window's
        ''' visual tree is ready.
        ''' </summary>
        Private Async Sub GroupDetailsWindow_Loaded(sender As Object, e As RoutedEventArgs)
            Await LoadPackagesSurfaceAsync()
            Await RefreshAsync()
        End Sub

        Private Sub GroupDetailsWindow_Closed(sender As Object, e As EventArgs)
            _windowCancellation.Cancel()
            _windowCancellation.Dispose()
        End Sub

        Private Async Sub RefreshButton_Click(sender As Object, e As RoutedEventArgs)
            Await RefreshAsync()
        End Sub

        Private Async Function LoadPackagesSurfaceAsync() As Task
            ' Returns if the host control is absent or the surface was already created.
            If PackagesHost Is Nothing OrElse _packageAssignmentsSurface IsNot Nothing Then
                Return
            End If

            ' Addresses the surface by the "group" scope and the id in hyphenated "D" format. It
            ' falls back to "Group" as the label when no display name was given.
            _packageAssignmentsSurface = New PackageAssignmentsDialog(_adminConnection, "group", _groupId.ToString("D"), If(String.IsNullOrWhiteSpace(_displayName), "Group", _displayName), _ownerCancellationToken, Nothing, _permissions, True)
            ' The surface's content is detached from its own dialog and placed into this window's
            ' host before its data loads, so loading fills the visible copy.
            PackagesHost.Content = _packageAssignmentsSurface.DetachEmbeddedContent()
            Await _packageAssignmentsSurface.LoadEmbeddedAsync()
        End Function

        Private Async Function RefreshAsync() As Task
            If _isLoading Then
                Return
            End If

            _isLoading = True
            StatusText.Text = "Loading group details..."
            Try
                ' Either the owner cancelling or this window closing cancels every await below.
                ' The linked source is disposed at End Using.
                Using linkedCancellation = CancellationTokenSource.CreateLinkedTokenSource(_ownerCancellationToken, _windowCancellation.Token)
                    Dim details = Await _adminConnection.GetGroupDetailsAsync(_groupId, linkedCancellation.Token)
                    ' Details are applied before the device request. If a later call fails, the
                    ' summary already shown stays, and the status line reports the error.
                    ApplyDetails(details)

                    ' Nested groups are included, and the request caps the device list at 2000
                    ' rows.
                    Dim devices = Await _adminConnection.GetGroupDevicesAsync(New GroupDevicesGetRequestDto With {
                        .GroupId = _groupId,
                        .IncludeNested = True,
                        .Limit = 2000
                    }, linkedCancellation.Token)
                    ApplyDevices(devices)

                    If CanViewSecurityPosture() Then
                        Dim posture = Await _adminConnection.GetGroupSecurityPostureSummaryAsync(_groupId, linkedCancellation.Token)
                        ApplySecurityPosture(posture)
                    End If
                End Using

                StatusText.Text = $"Last refreshed: {DateTime.Now:HH:mm:ss}."
            Catch ex As OperationCanceledException
                StatusText.Text = "Refresh cancelled."
            Catch ex As Exception
                StatusText.Text = $"Group details could not be loaded: {ex.Message}"
            Finally
                ' Cleared in Finally so a failed or cancelled load does not block later refreshes.
                _isLoading = False
            End Try
        End Function

        Private Async Sub GroupRdpSaveButton_Click(sender As Object, e As RoutedEventArgs)
            Dim portOverride As Integer? = Nothing
            ' A blank box means "no override" and sends Nothing. For example, " 3390 " becomes
            ' 3390, while "0", "70000" or "abc" stop here with no server call and leave the button
            ' untouched.
            Dim portText = If(GroupRdpPortOverrideTextBox.Text, String.Empty).Trim()
            If Not String.IsNullOrWhiteSpace(portText) Then
                Dim port As Integer
                If Not Integer.TryParse(portText, port) OrElse port < 1 OrElse port > 65535 Then
                    GroupRdpStatusText.Text = "Port must be blank or an integer from 1 to 65535."
                    Return
                End If

                portOverride = port
            End If

            Try
                ' The button is disabled inside Try, so every path after this point, including a
                ' cancelled reason prompt, reaches Finally and has its enablement recomputed.
                GroupRdpSaveButton.IsEnabled = False
                GroupRdpStatusText.Text = "Saving Remote Desktop settings..."
                Using linkedCancellation = CancellationTokenSource.CreateLinkedTokenSource(_ownerCancellationToken, _windowCancellation.Token)
                    ' The server action key and the target name are passed to the prompt. The name
                    ' prefers the loaded group name over the name the window was opened with.
                    Dim reasonResult = Await StudioReasonPromptService.EnsureReasonAsync(Me, _adminConnection, "group.rdpport.set", "Save Group Remote Desktop Settings", If(_currentGroupDetails?.Name, _displayName), linkedCancellation.Token)
                    If reasonResult.Cancelled Then
                        GroupRdpStatusText.Text = "Save cancelled."
                        Return
                    End If

                    Dim response = Await _adminConnection.UpdateGroupRdpPortOverrideAsync(_groupId, portOverride, linkedCancellation.Token, reasonResult.Reason)
                    If response IsNot Nothing AndAlso response.Group IsNot Nothing Then
                        ' ApplyDetails resets GroupRdpStatusText, so the message set below must
                        ' come after it to stay visible.
                        ApplyDetails(response.Group)
                    End If

                    GroupRdpStatusText.Text = If(String.IsNullOrWhiteSpace(response?.StatusMessage), "Remote Desktop settings saved.", response.StatusMessage)
                End Using
            Catch ex As OperationCanceledException
                GroupRdpStatusText.Text = "Save cancelled."
            Catch ex As Exception
                GroupRdpStatusText.Text = $"Save failed. {ex.Message}"
            Finally
                ' Uses the same rule as ApplyDetails, except that a group whose details never
                ' loaded is treated as editable when the user has permission.
                GroupRdpSaveButton.IsEnabled = CanManageGroups() AndAlso (_currentGroupDetails Is Nothing OrElse Not _currentGroupDetails.IsSystemOwned)
            End Try
        End Sub

        ''' <summary>
        ''' Follows the RDP save pattern, but without client-side validation. The override is built
        ''' from the current combo box selections.
        ''' </summary>
        Private Async Sub GroupAgentPolicySaveButton_Click(sender As Object, e As RoutedEventArgs)
            Try
                GroupAgentPolicySaveButton.IsEnabled = False
                GroupAgentPolicyStatusText.Text = "Saving Agent Policy..."
                Using linkedCancellation = CancellationTokenSource.CreateLinkedTokenSource(_ownerCancellationToken, _windowCancellation.Token)
                    Dim reasonResult = Await StudioReasonPromptService.EnsureReasonAsync(Me, _adminConnection, "agent.policy.group.updated", "Save Group Agent Policy", If(_currentGroupDetails?.Name, _displayName), linkedCancellation.Token)
                    If reasonResult.Cancelled Then
                        GroupAgentPolicyStatusText.Text = "Save cancelled."
                        Return
                    End If

                    ' ApplyDetails, which may run just after this call, rewrites the combo boxes
                    ' from the server's stored override. The status line is set after it so the
                    ' save message is not cleared.
                    Dim response = Await _adminConnection.UpdateGroupAgentPolicyOverrideAsync(_groupId, AgentPolicyComboBoxHelper.BuildOverride(GetGroupAgentPolicyComboBoxes()), linkedCancellation.Token, reasonResult.Reason)
                    If response IsNot Nothing AndAlso response.Group IsNot Nothing Then
                        ApplyDetails(response.Group)
                    End If

                    GroupAgentPolicyStatusText.Text = If(String.IsNullOrWhiteSpace(response?.StatusMessage), "Agent Policy saved.", response.StatusMessage)
                End Using
            Catch ex As OperationCanceledException
                GroupAgentPolicyStatusText.Text = "Save cancelled."
            Catch ex As Exception
                GroupAgentPolicyStatusText.Text = $"Save failed. {ex.Message}"
            Finally
                GroupAgentPolicySaveButton.IsEnabled = CanManageAgentPolicy() AndAlso (_currentGroupDetails Is Nothing OrElse Not _currentGroupDetails.IsSystemOwned)
            End Try
        End Sub

        ''' <summary>
        ''' Selects the tab whose header text equals _initialPage, ignoring case. Tabs with
        ''' non-string headers are never matched, and no match leaves the default tab selected.
        ''' </summary>
        Private Sub SelectInitialPage()
            If String.IsNullOrWhiteSpace(_initialPage) OrElse GroupTabs Is Nothing Then
                Return
            End If

            For Each item In GroupTabs.Items.OfType(Of TabItem)()
                If String.Equals(TryCast(item.Header, String), _initialPage, StringComparison.OrdinalIgnoreCase) Then
                    GroupTabs.SelectedItem = item
                    Return
                End If
            Next
        End Sub

        ''' <summary>
        ''' Does nothing for a Nothing response, so a failed save or empty reply keeps the previous
        ''' values on screen.
        ''' </summary>
        Private Sub ApplyDetails(details As GroupDetailsResponseDto)
            If details Is Nothing Then
                Return
            End If

            Title = $"{details.Name} - Group Details"
            GroupTitleText.Text = details.Name
            GroupSubtitleText.Text = If(String.IsNullOrWhiteSpace(details.FullPath), "Group details", details.FullPath)
            DirectDeviceCountText.Text = details.DirectDeviceCount.ToString()
            EffectiveDeviceCountText.Text = details.EffectiveDeviceCount.ToString()
            ChildGroupCountText.Text = details.ChildGroupCount.ToString()
            MembershipTypeText.Text = If(details.IsDynamicMembership, "Dynamic", "Manual")

            SummaryNameText.Text = details.Name
            ' A group with no parent name is shown as a root group.
            SummaryParentText.Text = If(String.IsNullOrWhiteSpace(details.ParentGroupName), "Root", details.ParentGroupName)
            SummaryPathText.Text = If(String.IsNullOrWhiteSpace(details.FullPath), details.Name, details.FullPath)
            SummaryCreatedText.Text = FormatDateTime(details.CreatedAtUtc)
            SummaryUpdatedText.Text = FormatDateTime(details.UpdatedAtUtc)
            SummaryDescriptionText.Text = If(String.IsNullOrWhiteSpace(details.Description), "No description.", details.Description)

            _currentGroupDetails = details
            ' Written with the invariant culture, so no group separators appear and the text
            ' parses back through Integer.TryParse on save.
            GroupRdpPortOverrideTextBox.Text = If(details.RdpPortOverride.HasValue, details.RdpPortOverride.Value.ToString(CultureInfo.InvariantCulture), "")
            ' Prefers the source's display name and falls back to the raw source value when the
            ' display name is blank.
            GroupRdpEffectivePortText.Text = $"Effective port: {details.EffectiveRdpPort} ({If(String.IsNullOrWhiteSpace(details.EffectiveRdpPortSourceDisplayName), details.EffectiveRdpPortSource, details.EffectiveRdpPortSourceDisplayName)})"
            ' System-owned groups stay read-only even when the user has the groups.manage
            ' permission.
            GroupRdpSaveButton.IsEnabled = CanManageGroups() AndAlso Not details.IsSystemOwned
            GroupRdpStatusText.Text = If(GroupRdpSaveButton.IsEnabled, "", "You do not have permission to change this setting.")

            AgentPolicyComboBoxHelper.ApplyOverride(GetGroupAgentPolicyComboBoxes(), details.AgentPolicyOverride)
            GroupAgentPolicyEffectiveText.Text = AgentPolicyComboBoxHelper.FormatEffectiveText(details.EffectiveAgentPolicy, details.EffectiveAgentPolicySourceDisplayName, details.EffectiveAgentPolicySource)
            GroupAgentPolicySaveButton.IsEnabled = CanManageAgentPolicy() AndAlso Not details.IsSystemOwned
            GroupAgentPolicyStatusText.Text = If(GroupAgentPolicySaveButton.IsEnabled, "", "You do not have permission to change this policy.")
        End Sub

        ''' <summary>
        ''' A Nothing response or device list leaves the grid empty rather than keeping stale rows.
        ''' </summary>
        Private Sub ApplyDevices(response As GroupDevicesResponseDto)
            _deviceRows.Clear()
            For Each device In If(response?.Devices, New List(Of GroupDeviceDto)())
                _deviceRows.Add(New GroupDeviceRow(device))
            Next

            ' The sort is re-applied after refilling, so new rows come out ordered by device name.
            ApplyDefaultSort(DevicesGrid, "DeviceName", ListSortDirection.Ascending)
        End Sub

        Private Sub ApplySecurityPosture(response As GroupSecurityPostureSummaryResponseDto)
            Dim summary = response?.Summary
            ' Without a summary, the posture figures from the previous refresh stay on screen.
            If summary Is Nothing Then
                Return
            End If

            PostureDeviceCountText.Text = summary.TotalDevices.ToString()
            PostureAttentionText.Text = summary.AttentionNeededDevices.ToString()
            PostureFindingsText.Text = summary.ActiveFindingsTotal.ToString()
            PostureUnknownText.Text = summary.UnknownDevices.ToString()
            PostureCategoriesGrid.ItemsSource = summary.CategorySummaries
            PostureFindingsGrid.ItemsSource = summary.TopFindings
            ' The attention list is replaced with an empty list when missing, so the grid's view
            ' is never built from Nothing.
            PostureDevicesGrid.ItemsSource = If(response.DevicesNeedingAttention, New List(Of SecurityPostureDeviceSearchResultDto)())
            ApplyDefaultSort(PostureCategoriesGrid, "Category", ListSortDirection.Ascending)
            ApplyDefaultSort(PostureFindingsGrid, "Severity", ListSortDirection.Ascending)
            ApplyDefaultSort(PostureDevicesGrid, "DeviceName", ListSortDirection.Ascending)
        End Sub

        ''' <summary>
        ''' Sets the header arrow only on columns whose SortMemberPath matches, ignoring case, and
        ''' clears the others. It then applies the same sort to the default collection view so the
        ''' arrows match the row order.
        ''' </summary>
        Private Shared Sub ApplyDefaultSort(grid As DataGrid, sortMemberPath As String, direction As ListSortDirection)
            If grid Is Nothing OrElse String.IsNullOrWhiteSpace(sortMemberPath) Then
                Return
            End If

            For Each column As DataGridColumn In grid.Columns
                If String.Equals(column.SortMemberPath, sortMemberPath, StringComparison.OrdinalIgnoreCase) Then
                    column.SortDirection = direction
                Else
                    column.SortDirection = Nothing
                End If
            Next

            ' GetDefaultView returns Nothing for a Nothing ItemsSource. In that case only the
            ' arrows are changed.
            Dim view = CollectionViewSource.GetDefaultView(grid.ItemsSource)
            If view Is Nothing Then
                Return
            End If

            view.SortDescriptions.Clear()
            view.SortDescriptions.Add(New SortDescription(sortMemberPath, direction))
            view.Refresh()
        End Sub

        ''' <summary>
        ''' The walk starts at the grid itself and climbs, so the first ScrollViewer found is the
        ''' enclosing page scroller, not the grid's own internal one. Marking the tunnelling event
        ''' handled stops the inner grid from scrolling. Re-raising it as a bubbling MouseWheel on
        ''' that scroller scrolls the page.
        ''' </summary>
        Private Sub NestedGrid_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs)
            Dim parentScrollViewer = FindVisualParent(Of ScrollViewer)(TryCast(sender, DependencyObject))
            If parentScrollViewer Is Nothing Then
                Return
            End If

            e.Handled = True
            parentScrollViewer.RaiseEvent(New MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta) With {
                .RoutedEvent = MouseWheelEvent,
                .Source = sender
            })
        End Sub

        ''' <summary>
        ''' Gates both the posture tab's visibility and the posture request in RefreshAsync.
        ''' </summary>
        Private Function CanViewSecurityPosture() As Boolean
            Return _permissions IsNot Nothing AndAlso _permissions.HasPermission("security.posture.view")
        End Function

        ''' <summary>
        ''' Combined with IsSystemOwned to enable the Remote Desktop save button.
        ''' </summary>
        Private Function CanManageGroups() As Boolean
            Return _permissions IsNot Nothing AndAlso _permissions.HasPermission("groups.manage")
        End Function

        Private Function CanManageAgentPolicy() As Boolean
            Return _permissions IsNot Nothing AndAlso _permissions.HasPermission("agent.policy.manage")
        End Function

        ''' <summary>
        ''' Initialize, ApplyOverride and BuildOverride all take this same list, so adding or
        ''' reordering a box here changes all three together.
        ''' </summary>
        Private Function GetGroupAgentPolicyComboBoxes() As IEnumerable(Of ComboBox)
            Return New ComboBox() {
                GroupAgentPolicyShowTrayIconComboBox,
                GroupAgentPolicyAllowTrayExitComboBox,
                GroupAgentPolicyAllowAgentOpenComboBox,
                GroupAgentPolicyAllowRemoteViewComboBox,
                GroupAgentPolicyAllowRemoteControlComboBox,
                GroupAgentPolicyShowRemoteViewNotificationComboBox,
                GroupAgentPolicyShowRemoteControlNotificationComboBox,
                GroupAgentPolicyAllowUserRemoteViewDeclineComboBox,
                GroupAgentPolicyAllowUserRemoteControlDeclineComboBox
            }
        End Function

        ''' <summary>
        ''' Missing values show as "-". Present values are converted to local time, and the "/" in
        ''' the format becomes the current culture's date separator.
        ''' </summary>
        Private Shared Function FormatDateTime(value As DateTimeOffset?) As String
            If Not value.HasValue Then
                Return "-"
            End If

            Return value.Value.ToLocalTime().ToString("dd/MM/yyyy HH:mm")
        End Function

        ''' <summary>
        ''' Checks the starting element itself before climbing the visual tree, and returns Nothing
        ''' when no ancestor of type T exists or the start is Nothing.
        ''' </summary>
        Private Shared Function FindVisualParent(Of T As DependencyObject)(child As DependencyObject) As T
            Dim parent = child
            While parent IsNot Nothing
                Dim match = TryCast(parent, T)
                If match IsNot Nothing Then
                    Return match
                End If

                parent = VisualTreeHelper.GetParent(parent)
            End While

            Return Nothing
        End Function

    End Class

End Namespace
