' Handles the left navigation rail of the main window: it switches the workspace panels when a
' rail item is chosen, remembers the last module and device scope in settings, and decides which
' dashboard cards can be shown. RailList_SelectionChanged is the hub: it checks permission and
' unsaved script edits, stops the monitor and dashboard refresh, hides the shared panels, runs the
' branch for the chosen module, then saves the module name and schedules the overflow-indicator
' update. The _isUpdatingRailSelection flag stops its own SelectedItem writes from running it
' again. GetStartupModuleName and SaveLastModuleName read and write the same setting, and the
' dashboard card helpers build _dashboardCardOptions from the definitions and the saved keys.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Linq
Imports System.Text.Json
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports Alverix.Studio.Diagnostics.Inventory
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services
Imports Alverix.Studio.Shell.Views
Imports Alverix.Studio.ViewModels
Imports Microsoft.Win32
Imports WinForms = System.Windows.Forms

Namespace Shell
    Partial Public Class MainWindow
        Inherits Window

        ''' <summary>
        ''' Runs for each rail selection change, including the ones this class makes itself. Every
        ''' module branch first restores or minimises the tasks panel and shows or hides the scope
        ''' pane, then refreshes the scope filter so the pane matches the new module.
        ''' </summary>
        Private Sub RailList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            ' Set while this class writes RailList.SelectedItem, which raises this event again;
            ' returning here stops that nested run from redoing the whole switch.
            If _isUpdatingRailSelection Then
                Return
            End If

            Dim railList = TryCast(sender, ListBox)
            Dim item = TryCast(railList?.SelectedItem, RailItem)
            If item Is Nothing Then
                Return
            End If

            ' A module the user may not use is not opened. SelectFirstAvailableRailItem writes
            ' SelectedItem without the guard, so this handler runs again for the first rail item.
            If Not CanUseModule(item.Name) Then
                SelectFirstAvailableRailItem()
                Return
            End If

            ' Only applies when leaving a visible Scripts workspace for another module. If
            ' ConfirmDiscardDirty returns False, Scripts is reselected under the guard and nothing
            ' else changes, so the unsaved script stays open.
            If _scriptsPanel IsNot Nothing AndAlso _scriptsPanel.Visibility = Visibility.Visible AndAlso Not String.Equals(item.Name, "Scripts", StringComparison.OrdinalIgnoreCase) Then
                If Not _scriptsPanel.ConfirmDiscardDirty() Then
                    _isUpdatingRailSelection = True
                    Try
                        Me.RailList.SelectedItem = _railItems.FirstOrDefault(Function(railItem) String.Equals(railItem.Name, "Scripts", StringComparison.OrdinalIgnoreCase))
                    Finally
                        _isUpdatingRailSelection = False
                    End Try
                    Return
                End If
            End If

            ' The sender is only cast to a plain ListBox, so RailList is set to the chosen item
            ' here, under the guard, to keep RailList showing it without running this switch a
            ' second time.
            _isUpdatingRailSelection = True
            Try
                Me.RailList.SelectedItem = item
            Finally
                _isUpdatingRailSelection = False
            End Try

            ' Both refresh loops stop on every switch; ShowMonitorWorkspace and
            ' ShowDashboardWorkspace are the places that can start them again.
            StopMonitorAutoRefresh()
            StopDashboardAutoRefresh()
            ' These panels are only created for some modules and may still be Nothing, so each is
            ' null-checked before it is hidden.
            If _securityPanel IsNot Nothing Then
                _securityPanel.Visibility = Visibility.Collapsed
            End If
            If _scriptsPanel IsNot Nothing Then
                _scriptsPanel.Visibility = Visibility.Collapsed
            End If
            If _securityPosturePanel IsNot Nothing Then
                _securityPosturePanel.Visibility = Visibility.Collapsed
            End If
            If _inventoryPanel IsNot Nothing Then
                _inventoryPanel.Visibility = Visibility.Collapsed
            End If
            SecurityPostureHeaderPanel.Visibility = Visibility.Collapsed

            If String.Equals(item.Name, "Dashboard", StringComparison.OrdinalIgnoreCase) Then
                RestoreActiveTasksPanelAfterTasksModule()
                HideScopePaneForFullWidthModule()
                RefreshScopeFilterForCurrentModule()
                ShowDashboardWorkspace()
            ElseIf String.Equals(item.Name, "Devices", StringComparison.OrdinalIgnoreCase) Then
                RestoreActiveTasksPanelAfterTasksModule()
                RestoreScopePaneAfterFullWidthModule()
                RefreshScopeFilterForCurrentModule()
                SetScopePaneText("Device Groups", "Views and device groups")
                DashboardPanel.Visibility = Visibility.Collapsed
                DeviceWorkspacePanel.Visibility = Visibility.Visible
                ActiveTasksPanel.Visibility = Visibility.Collapsed
                MonitorWorkspacePanel.Visibility = Visibility.Collapsed
                ScanWorkspacePanel.Visibility = Visibility.Collapsed
                SettingsPanel.Visibility = Visibility.Collapsed
                PackagesPanel.Visibility = Visibility.Collapsed
                DeploymentsPanel.Visibility = Visibility.Collapsed
                DeviceSearchPanel.Visibility = Visibility.Visible
                UpdateWatchedObjectsFilterPanel()
                UpdateDeviceWorkspaceText()
                StatusText.Text = $"{DeviceGrid.Items.Count} device(s) visible."
            ElseIf String.Equals(item.Name, "Tasks", StringComparison.OrdinalIgnoreCase) Then
                MinimizeActiveTasksPanelForTasksModule()
                RestoreScopePaneAfterFullWidthModule()
                RefreshScopeFilterForCurrentModule()
                SetScopePaneText("Task Groups", "Tasks assigned to groups")
                EnsureTasksScopeSelectionIsVisible()
                DashboardPanel.Visibility = Visibility.Collapsed
                DeviceWorkspacePanel.Visibility = Visibility.Collapsed
                ActiveTasksPanel.Visibility = Visibility.Visible
                MonitorWorkspacePanel.Visibility = Visibility.Collapsed
                ScanWorkspacePanel.Visibility = Visibility.Collapsed
                SettingsPanel.Visibility = Visibility.Collapsed
                PackagesPanel.Visibility = Visibility.Collapsed
                DeploymentsPanel.Visibility = Visibility.Collapsed
                DeviceSearchPanel.Visibility = Visibility.Collapsed
                UpdateTasksWorkspaceText()
                UpdateActiveTasksEmptyState()
                StatusText.Text = $"{ActiveTasksGrid.Items.Count} task item(s) visible."
            ElseIf String.Equals(item.Name, "Scan", StringComparison.OrdinalIgnoreCase) Then
                RestoreActiveTasksPanelAfterTasksModule()
                HideScopePaneForFullWidthModule()
                RefreshScopeFilterForCurrentModule()
                ShowScanWorkspace()
            ElseIf String.Equals(item.Name, MonitorRailName, StringComparison.OrdinalIgnoreCase) Then
                RestoreActiveTasksPanelAfterTasksModule()
                HideScopePaneForFullWidthModule()
                RefreshScopeFilterForCurrentModule()
                ShowMonitorWorkspace()
            ElseIf String.Equals(item.Name, "Inventory", StringComparison.OrdinalIgnoreCase) Then
                RestoreActiveTasksPanelAfterTasksModule()
                HideScopePaneForFullWidthModule()
                RefreshScopeFilterForCurrentModule()
                ShowInventoryWorkspace()
            ElseIf String.Equals(item.Name, "Packages", StringComparison.OrdinalIgnoreCase) Then
                RestoreActiveTasksPanelAfterTasksModule()
                HideScopePaneForFullWidthModule()
                RefreshScopeFilterForCurrentModule()
                ShowPackagesWorkspace()
            ElseIf String.Equals(item.Name, "Security Posture", StringComparison.OrdinalIgnoreCase) Then
                RestoreActiveTasksPanelAfterTasksModule()
                HideScopePaneForFullWidthModule()
                RefreshScopeFilterForCurrentModule()
                ShowSecurityPostureWorkspace()
            ElseIf String.Equals(item.Name, "Deployments", StringComparison.OrdinalIgnoreCase) Then
                RestoreActiveTasksPanelAfterTasksModule()
                HideScopePaneForFullWidthModule()
                RefreshScopeFilterForCurrentModule()
                ShowDeploymentsWorkspace()
            ElseIf String.Equals(item.Name, "Scripts", StringComparison.OrdinalIgnoreCase) Then
                RestoreActiveTasksPanelAfterTasksModule()
                HideScopePaneForFullWidthModule()
                RefreshScopeFilterForCurrentModule()
                ShowScriptsWorkspace()
            ElseIf String.Equals(item.Name, "Security", StringComparison.OrdinalIgnoreCase) Then
                _selectedSettingsArea = "SecurityAccess"
                RestoreActiveTasksPanelAfterTasksModule()
                RestoreScopePaneAfterFullWidthModule()
                RefreshScopeFilterForCurrentModule()
                SetScopePaneText("Device Groups", "Views and device groups")
                ShowSettingsWorkspace()
            ElseIf String.Equals(item.Name, "Settings", StringComparison.OrdinalIgnoreCase) Then
                RestoreActiveTasksPanelAfterTasksModule()
                RestoreScopePaneAfterFullWidthModule()
                RefreshScopeFilterForCurrentModule()
                SetScopePaneText("Device Groups", "Views and device groups")
                ShowSettingsWorkspace()
            Else
                RestoreActiveTasksPanelAfterTasksModule()
                RestoreScopePaneAfterFullWidthModule()
                RefreshScopeFilterForCurrentModule()
                SetScopePaneText("Device Groups", "Views and device groups")
                WorkspaceHeading.Text = item.Name
                DashboardPanel.Visibility = Visibility.Collapsed
                DeviceWorkspacePanel.Visibility = Visibility.Visible
                ActiveTasksPanel.Visibility = Visibility.Collapsed
                MonitorWorkspacePanel.Visibility = Visibility.Collapsed
                ScanWorkspacePanel.Visibility = Visibility.Collapsed
                SettingsPanel.Visibility = Visibility.Collapsed
                PackagesPanel.Visibility = Visibility.Collapsed
                DeploymentsPanel.Visibility = Visibility.Collapsed
                DeviceSearchPanel.Visibility = Visibility.Collapsed
                UpdateWatchedObjectsFilterPanel()
                WorkspaceSubheading.Text = $"{item.Name} is not available in this build."
                WorkspaceSubheading.Visibility = Visibility.Visible
                StatusText.Text = $"{item.Name} selected."
            End If

            ' The Devices branch already updated the watched-objects panel, so it only runs again
            ' here for the other modules.
            If Not IsDeviceRailSelected() Then
                UpdateWatchedObjectsFilterPanel()
            End If
            ' The rail item's own name is stored, so picking Security saves "Security".
            ' GetStartupModuleName turns that back into Settings at the next start.
            SaveLastModuleName(item.Name)
            ' Queued at Background priority so it runs after layout, when the ScrollViewer's
            ' ScrollableHeight reflects the new content.
            Dispatcher.BeginInvoke(New Action(AddressOf UpdateRailOverflowIndicators), DispatcherPriority.Background)
        End Sub

        Private Sub RailList_Loaded(sender As Object, e As RoutedEventArgs)
            ' Waits until layout is done, because a just-loaded list has not yet measured its
            ' scroll extent.
            Dispatcher.BeginInvoke(New Action(AddressOf UpdateRailOverflowIndicators), DispatcherPriority.Background)
        End Sub

        ''' <summary>
        ''' The scope pane's text blocks may not exist yet, so each is set only when present.
        ''' </summary>
        Private Sub SetScopePaneText(title As String, subtitle As String)
            If ScopePaneTitleText IsNot Nothing Then
                ScopePaneTitleText.Text = title
            End If

            If ScopePaneSubtitleText IsNot Nothing Then
                ScopePaneSubtitleText.Text = subtitle
            End If
        End Sub

        Private Sub RailList_SizeChanged(sender As Object, e As SizeChangedEventArgs)
            UpdateRailOverflowIndicators()
        End Sub

        Private Sub RailList_ScrollChanged(sender As Object, e As ScrollChangedEventArgs)
            UpdateRailOverflowIndicators()
        End Sub

        ''' <summary>
        ''' Scrolls the rail itself at a quarter of the wheel delta and marks the event handled, so
        ''' the wheel does not also reach outer controls. Example: Delta 120 at offset 50 gives 50 -
        ''' 30 = 20. A target below 0 or above ScrollableHeight is clamped to that range.
        ''' </summary>
        Private Sub RailList_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs)
            Dim scrollViewer = FindVisualChild(Of ScrollViewer)(RailList)
            ' ScrollableHeight at or below 0.1 means the rail fits, so the wheel event is left
            ' unhandled for the default behaviour.
            If scrollViewer Is Nothing OrElse scrollViewer.ScrollableHeight <= 0.1 Then
                Return
            End If

            Dim targetOffset = Math.Max(0.0, Math.Min(scrollViewer.ScrollableHeight, scrollViewer.VerticalOffset - (e.Delta / 4.0)))
            scrollViewer.ScrollToVerticalOffset(targetOffset)
            e.Handled = True
            UpdateRailOverflowIndicators()
        End Sub

        ''' <summary>
        ''' Shows the top marker when the rail is scrolled down and the bottom marker when more
        ''' items lie below. A 0.1 tolerance absorbs fractional offsets. Example: ScrollableHeight
        ''' 200 at offset 0 shows only the bottom marker, and at offset 200 only the top one.
        ''' </summary>
        Private Sub UpdateRailOverflowIndicators()
            If RailOverflowTopIndicator Is Nothing OrElse RailOverflowBottomIndicator Is Nothing Then
                Return
            End If

            Dim scrollViewer = FindVisualChild(Of ScrollViewer)(RailList)
            If scrollViewer Is Nothing OrElse scrollViewer.ScrollableHeight <= 0.1 Then
                RailOverflowTopIndicator.Visibility = Visibility.Collapsed
                RailOverflowBottomIndicator.Visibility = Visibility.Collapsed
                Return
            End If

            RailOverflowTopIndicator.Visibility = If(scrollViewer.VerticalOffset > 0.1, Visibility.Visible, Visibility.Collapsed)
            RailOverflowBottomIndicator.Visibility = If(scrollViewer.VerticalOffset < scrollViewer.ScrollableHeight - 0.1, Visibility.Visible, Visibility.Collapsed)
        End Sub

        ''' <summary>
        ''' Matches names case-insensitively and scrolls the match into view. It writes SelectedItem
        ''' without the guard, so RailList_SelectionChanged runs for the change. Returns False and
        ''' leaves the selection alone when no rail item has the name.
        ''' </summary>
        Private Function SelectRailItem(name As String) As Boolean
            For Each item In _railItems
                If String.Equals(item.Name, name, StringComparison.OrdinalIgnoreCase) Then
                    RailList.SelectedItem = item
                    RailList.ScrollIntoView(item)
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Picks the first rail item whether or not the user may use it, and returns False only
        ''' when the rail is empty.
        ''' </summary>
        Private Function SelectFirstAvailableRailItem() As Boolean
            Dim item = _railItems.FirstOrDefault()
            If item IsNot Nothing Then
                RailList.SelectedItem = item
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Turns the saved LastModuleName into the module to open at startup. Null or whitespace
        ''' becomes "Dashboard" after trimming. "Security" maps to Settings with the SecurityAccess
        ''' area preselected. A name that no longer matches any rail item or "Settings" also falls
        ''' back to "Dashboard".
        ''' </summary>
        Private Function GetStartupModuleName(settings As StudioSettings) As String
            Dim moduleName = (If(settings?.LastModuleName, String.Empty)).Trim()
            If String.Equals(moduleName, "Security", StringComparison.OrdinalIgnoreCase) Then
                _selectedSettingsArea = "SecurityAccess"
                Return "Settings"
            End If

            Return If(IsKnownModuleName(moduleName), moduleName, "Dashboard")
        End Function

        ''' <summary>
        ''' "Settings" counts as known even when no rail item carries that name, so the startup
        ''' mapping from Security always resolves.
        ''' </summary>
        Private Function IsKnownModuleName(moduleName As String) As Boolean
            If String.IsNullOrWhiteSpace(moduleName) Then
                Return False
            End If

            Return _railItems.Any(Function(item) String.Equals(item.Name, moduleName, StringComparison.OrdinalIgnoreCase)) _
                OrElse String.Equals(moduleName, "Settings", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Loads the settings and writes them back only when the name is known and differs from the
        ''' stored one, ignoring case, so switching back to the same module causes no save.
        ''' </summary>
        Private Sub SaveLastModuleName(moduleName As String)
            If String.IsNullOrWhiteSpace(moduleName) OrElse Not IsKnownModuleName(moduleName) Then
                Return
            End If

            Dim settings = _settingsStore.Load()
            If String.Equals(settings.LastModuleName, moduleName, StringComparison.OrdinalIgnoreCase) Then
                Return
            End If

            settings.LastModuleName = moduleName
            _settingsStore.Save(settings)
        End Sub

        ''' <summary>
        ''' Remembers the device scope as either a group, by id and name, or a system view, by key,
        ''' and clears the fields of the other kind. A scope that is Nothing, not selectable, or
        ''' neither kind is never stored.
        ''' </summary>
        Private Sub SaveLastDeviceScope(scope As ScopeItem)
            If scope Is Nothing OrElse Not scope.IsSelectable Then
                Return
            End If

            Dim settings = _settingsStore.Load()
            If scope.IsGroup Then
                ' The name is compared with ordinal, case-sensitive rules, so a renamed group with
                ' the same id is still saved again.
                If settings.LastDeviceGroupId.HasValue AndAlso settings.LastDeviceGroupId.Value = scope.GroupId AndAlso String.Equals(settings.LastDeviceScopeKind, "Group", StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(settings.LastDeviceGroupName, scope.Name, StringComparison.Ordinal) Then
                    Return
                End If

                settings.LastDeviceScopeKind = "Group"
                settings.LastDeviceScopeSystemViewKey = String.Empty
                settings.LastDeviceGroupId = scope.GroupId
                settings.LastDeviceGroupName = If(scope.Name, String.Empty)
                _settingsStore.Save(settings)
            ElseIf scope.IsSystemView Then
                If String.Equals(settings.LastDeviceScopeKind, "SystemView", StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(settings.LastDeviceScopeSystemViewKey, scope.SystemViewKey, StringComparison.OrdinalIgnoreCase) Then
                    Return
                End If

                settings.LastDeviceScopeKind = "SystemView"
                ' A system view without a key is stored as SystemViewAllDevices, so a blank key is
                ' never written.
                settings.LastDeviceScopeSystemViewKey = If(scope.SystemViewKey, SystemViewAllDevices)
                settings.LastDeviceGroupId = Nothing
                settings.LastDeviceGroupName = String.Empty
                _settingsStore.Save(settings)
            End If
        End Sub

        ''' <summary>
        ''' Re-runs the scope view's filter so the pane shows the items that fit the module just
        ''' chosen. Nothing happens if the view has not been created.
        ''' </summary>
        Private Sub RefreshScopeFilterForCurrentModule()
            _scopeView?.Refresh()
        End Sub

        ''' <summary>
        ''' After the filter refresh, the selection may point at an item FilterScopeItem now
        ''' rejects. In that case, or when nothing is selected, the default groups-pane item is
        ''' selected instead.
        ''' </summary>
        Private Sub EnsureTasksScopeSelectionIsVisible()
            Dim selectedScope = TryCast(ScopeList.SelectedItem, ScopeItem)
            If selectedScope Is Nothing OrElse Not FilterScopeItem(selectedScope) Then
                SelectDefaultGroupsPaneItem()
            End If
        End Sub

        ''' <summary>
        ''' Builds the Tasks heading from the selected scope, using "All Devices" when there is no
        ''' scope or its name is blank. Example: a group named Finance gives "Finance Tasks" and the
        ''' group wording. A system view other than SystemViewAllDevices gets the "for Finance
        ''' devices" form.
        ''' </summary>
        Private Sub UpdateTasksWorkspaceText()
            If WorkspaceHeading Is Nothing OrElse WorkspaceSubheading Is Nothing Then
                Return
            End If

            Dim scopeName = If(_selectedScope?.Name, "All Devices")
            If String.IsNullOrWhiteSpace(scopeName) Then
                scopeName = "All Devices"
            End If

            WorkspaceHeading.Text = $"{scopeName} Tasks"
            If _selectedScope IsNot Nothing AndAlso _selectedScope.IsGroup Then
                WorkspaceSubheading.Text = $"View and manage task history, progress, failures and retries for devices in {scopeName}."
            ElseIf _selectedScope IsNot Nothing AndAlso _selectedScope.IsSystemView AndAlso Not String.Equals(_selectedScope.SystemViewKey, SystemViewAllDevices, StringComparison.OrdinalIgnoreCase) Then
                WorkspaceSubheading.Text = $"View and manage task history, progress, failures and retries for {scopeName} devices."
            Else
                ' Only the all-devices text mentions whether server data has been loaded, based on
                ' _activeTasksLoadedFromServer.
                WorkspaceSubheading.Text = If(_activeTasksLoadedFromServer,
                    "View and manage task history, progress, failures and retries for all devices.",
                    "View and manage task history, progress, failures and retries for all devices. No server data loaded.")
            End If
            WorkspaceSubheading.Visibility = Visibility.Visible
        End Sub

        ''' <summary>
        ''' Does nothing unless the Devices rail is selected, so other modules' headings are not
        ''' overwritten when the scope changes.
        ''' </summary>
        Private Sub UpdateDeviceWorkspaceText()
            If WorkspaceHeading Is Nothing OrElse WorkspaceSubheading Is Nothing Then
                Return
            End If

            If Not IsDeviceRailSelected() Then
                Return
            End If

            Dim scope = _selectedScope
            WorkspaceHeading.Text = If(String.IsNullOrWhiteSpace(scope?.Name), "All Devices", scope.Name)
            Dim description = GetSystemViewDescription(scope)
            WorkspaceSubheading.Text = description
            ' The subheading is hidden when GetSystemViewDescription returns nothing, so no empty
            ' gap is left under the heading.
            WorkspaceSubheading.Visibility = If(String.IsNullOrWhiteSpace(description), Visibility.Collapsed, Visibility.Visible)
        End Sub

        ''' <summary>
        ''' Each of these checks casts the selected rail item and compares its name ignoring case. A
        ''' missing list or an empty selection gives False.
        ''' </summary>
        Private Function IsDeviceRailSelected() As Boolean
            Dim selected = TryCast(RailList?.SelectedItem, RailItem)
            Return selected IsNot Nothing AndAlso String.Equals(selected.Name, "Devices", StringComparison.OrdinalIgnoreCase)
        End Function

        Private Function IsTasksRailSelected() As Boolean
            Dim selected = TryCast(RailList?.SelectedItem, RailItem)
            Return selected IsNot Nothing AndAlso String.Equals(selected.Name, "Tasks", StringComparison.OrdinalIgnoreCase)
        End Function

        Private Function IsSettingsRailSelected() As Boolean
            Dim selected = TryCast(RailList?.SelectedItem, RailItem)
            Return selected IsNot Nothing AndAlso String.Equals(selected.Name, "Settings", StringComparison.OrdinalIgnoreCase)
        End Function

        Private Function IsPackagesRailSelected() As Boolean
            Dim selected = TryCast(RailList?.SelectedItem, RailItem)
            Return selected IsNot Nothing AndAlso String.Equals(selected.Name, "Packages", StringComparison.OrdinalIgnoreCase)
        End Function

        Private Function IsSecurityPostureRailSelected() As Boolean
            Dim selected = TryCast(RailList?.SelectedItem, RailItem)
            Return selected IsNot Nothing AndAlso String.Equals(selected.Name, "Security Posture", StringComparison.OrdinalIgnoreCase)
        End Function

        Private Function IsDeploymentsRailSelected() As Boolean
            Dim selected = TryCast(RailList?.SelectedItem, RailItem)
            Return selected IsNot Nothing AndAlso String.Equals(selected.Name, "Deployments", StringComparison.OrdinalIgnoreCase)
        End Function

        Private Function IsScriptsRailSelected() As Boolean
            Dim selected = TryCast(RailList?.SelectedItem, RailItem)
            Return selected IsNot Nothing AndAlso String.Equals(selected.Name, "Scripts", StringComparison.OrdinalIgnoreCase)
        End Function

        Private Function IsSecurityRailSelected() As Boolean
            Dim selected = TryCast(RailList?.SelectedItem, RailItem)
            Return selected IsNot Nothing AndAlso String.Equals(selected.Name, "Security", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' True only when the selected rail item is named Settings. When the Security item is
        ''' selected this returns False, even though _selectedSettingsArea is also SecurityAccess.
        ''' </summary>
        Private Function IsSecurityAccessSettingsSelected() As Boolean
            Return IsSettingsRailSelected() AndAlso String.Equals(_selectedSettingsArea, "SecurityAccess", StringComparison.OrdinalIgnoreCase)
        End Function

        Private Function IsScanRailSelected() As Boolean
            Dim selected = TryCast(RailList?.SelectedItem, RailItem)
            Return selected IsNot Nothing AndAlso String.Equals(selected.Name, "Scan", StringComparison.OrdinalIgnoreCase)
        End Function

        Private Function IsMonitorRailSelected() As Boolean
            Dim selected = TryCast(RailList?.SelectedItem, RailItem)
            Return selected IsNot Nothing AndAlso String.Equals(selected.Name, MonitorRailName, StringComparison.OrdinalIgnoreCase)
        End Function

        Private Function IsDashboardRailSelected() As Boolean
            Dim selected = TryCast(RailList?.SelectedItem, RailItem)
            Return selected IsNot Nothing AndAlso String.Equals(selected.Name, "Dashboard", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Rebuilds _dashboardCardOptions in definition order, marking each card visible when its
        ''' key is in the effective visible set, then applies that state to the cards.
        ''' </summary>
        Private Sub InitializeDashboardCardOptions(settings As StudioSettings)
            Dim visibleKeys = GetEffectiveDashboardVisibleCardKeys(settings?.DashboardVisibleCardKeys, settings?.DashboardKnownCardKeys)
            _dashboardCardOptions.Clear()
            For Each definition In GetDashboardCardDefinitions()
                _dashboardCardOptions.Add(New DashboardCardOptionViewModel(definition.Item1, definition.Item2, visibleKeys.Contains(definition.Item1)))
            Next
            ApplyDashboardCardVisibility()
        End Sub

        ''' <summary>
        ''' Order here sets the order of the card options. Security Posture is inserted after Scan
        ''' Summary only when CanViewSecurityPosture allows it, so without that permission the card
        ''' has no option and IsDashboardCardVisible returns False for it.
        ''' </summary>
        Private Function GetDashboardCardDefinitions() As List(Of (Key As String, Title As String))
            Dim definitions As New List(Of (Key As String, Title As String)) From {
                (DashboardCardEstateHealth, "Estate Health"),
                (DashboardCardMonitorHealth, "Monitor Health"),
                (DashboardCardAlertsSummary, "Alerts Summary"),
                (DashboardCardTaskActivity, "Task Activity"),
                (DashboardCardInventoryFreshness, "Inventory Freshness"),
                (DashboardCardWatchedObjects, "Watched Objects"),
                (DashboardCardScanSummary, "Scan Summary")
            }

            If CanViewSecurityPosture() Then
                definitions.Add((DashboardCardSecurityPosture, "Security Posture"))
            End If

            definitions.AddRange(New List(Of (Key As String, Title As String)) From {
                (DashboardCardOperatingSystems, "Operating Systems"),
                (DashboardCardWindowsVersions, "Windows Versions"),
                (DashboardCardWindowsBuilds, "Windows Builds"),
                (DashboardCardCpuModels, "CPU Models"),
                (DashboardCardRamDistribution, "RAM Distribution"),
                (DashboardCardDiskFreeSpace, "Disk Free Space"),
                (DashboardCardDeviceManufacturers, "Device Manufacturers"),
                (DashboardCardDeviceModels, "Device Models")
            })

            Return definitions
        End Function

        ''' <summary>
        ''' Scan Summary, Disk Free Space, Device Manufacturers and Device Models are defined but
        ''' left out here, so they start hidden. The set ignores case, matching the other key
        ''' lookups.
        ''' </summary>
        Private Function GetDefaultDashboardVisibleCardKeys() As HashSet(Of String)
            Dim keys = New HashSet(Of String)(New String() {
                DashboardCardEstateHealth,
                DashboardCardMonitorHealth,
                DashboardCardAlertsSummary,
                DashboardCardTaskActivity,
                DashboardCardInventoryFreshness,
                DashboardCardWatchedObjects,
                DashboardCardOperatingSystems,
                DashboardCardWindowsVersions,
                DashboardCardWindowsBuilds,
                DashboardCardCpuModels,
                DashboardCardRamDistribution
            }, StringComparer.OrdinalIgnoreCase)
            If CanViewSecurityPosture() Then
                keys.Add(DashboardCardSecurityPosture)
            End If

            Return keys
        End Function

        ''' <summary>
        ''' Merges the saved choice with defaults the user has never seen. If savedKeys is Nothing,
        ''' the defaults are returned and the known keys are ignored. Otherwise saved keys are
        ''' trimmed, blanks are dropped and keys with no current definition are discarded. Then any
        ''' default key missing from the known list is added.
        ''' </summary>
        Private Function GetEffectiveDashboardVisibleCardKeys(savedKeys As IEnumerable(Of String), savedKnownKeys As IEnumerable(Of String)) As HashSet(Of String)
            If savedKeys Is Nothing Then
                Return GetDefaultDashboardVisibleCardKeys()
            End If

            Dim definitionKeys = New HashSet(Of String)(GetDashboardCardDefinitions().Select(Function(definition) definition.Key), StringComparer.OrdinalIgnoreCase)
            Dim visibleKeys = New HashSet(Of String)(savedKeys.Where(Function(key) Not String.IsNullOrWhiteSpace(key)).Select(Function(key) key.Trim()).Where(Function(key) definitionKeys.Contains(key)), StringComparer.OrdinalIgnoreCase)
            Dim knownKeys = New HashSet(Of String)(If(savedKnownKeys, Enumerable.Empty(Of String)()), StringComparer.OrdinalIgnoreCase)
            ' Example: saved keys hold only DashboardCardScanSummary, and the known list holds
            ' every default except DashboardCardMonitorHealth. The result is Scan Summary plus
            ' Monitor Health. A default the user has seen and turned off stays off. An empty but
            ' non-Nothing saved list with no known keys yields all defaults.
            For Each defaultKey In GetDefaultDashboardVisibleCardKeys()
                If Not knownKeys.Contains(defaultKey) Then
                    visibleKeys.Add(defaultKey)
                End If
            Next

            Return visibleKeys
        End Function

        ''' <summary>
        ''' Looks the key up in the options list, ignoring case. A key with no option, such as
        ''' Security Posture without permission, counts as hidden.
        ''' </summary>
        Private Function IsDashboardCardVisible(cardKey As String) As Boolean
            Dim [option] = _dashboardCardOptions.FirstOrDefault(Function(item) String.Equals(item.Key, cardKey, StringComparison.OrdinalIgnoreCase))
            Return [option] IsNot Nothing AndAlso [option].IsVisible
        End Function

        ''' <summary>
        ''' Filter predicate for the insight cards: any item that is not a
        ''' DashboardInsightCardViewModel is rejected, as is any card whose IsVisible is False.
        ''' </summary>
        Private Function FilterDashboardInsightCard(item As Object) As Boolean
            Dim card = TryCast(item, DashboardInsightCardViewModel)
            Return card IsNot Nothing AndAlso card.IsVisible
        End Function

        ''' <summary>
        ''' Reflows the operational cards first, then copies each insight card's visibility from its
        ''' option. The view refresh comes last, so the filter re-runs on the new IsVisible values.
        ''' </summary>
        Private Sub ApplyDashboardCardVisibility()
            ReflowDashboardOperationalCards()

            For Each card In _dashboardInsightCards
                card.IsVisible = IsDashboardCardVisible(card.CardKey)
            Next
            _dashboardInsightCardsView?.Refresh()
        End Sub

    End Class

End Namespace
