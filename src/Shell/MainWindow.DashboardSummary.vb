' Builds and fills the main window's dashboard from server summaries. The operational card panel
' is cleared and rebuilt in a fixed order from the user's card choices, and those choices are
' saved through the settings store whenever they change. ApplyDashboardSummary takes one summary
' object and writes its device, monitor, alert, task, inventory, watched-object, scan and
' estate-insight figures into the cards; ApplyDashboardSecurityPostureSummary does the same for
' security posture. Missing parts of a summary are replaced by empty objects, so every label is
' still written. Every bar and donut percentage goes through Percent, which clamps results to
' 0–100.
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Windows
Imports System.Windows.Controls
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Controls

Namespace Shell

    Partial Public Class MainWindow

        ''' <summary>
        ''' Rebuilds the card panel from scratch, so the order of the calls below is the order the
        ''' cards appear in. Hidden or absent cards are skipped by the helper.
        ''' </summary>
        Private Sub ReflowDashboardOperationalCards()
            If DashboardOperationalCardsPanel Is Nothing Then
                Return
            End If

            DashboardOperationalCardsPanel.Children.Clear()
            AddDashboardOperationalCardIfVisible(DashboardEstateCard, DashboardCardEstateHealth)
            AddDashboardOperationalCardIfVisible(DashboardMonitorCard, DashboardCardMonitorHealth)
            AddDashboardOperationalCardIfVisible(DashboardAlertsCard, DashboardCardAlertsSummary)
            AddDashboardOperationalCardIfVisible(DashboardTasksCard, DashboardCardTaskActivity)
            AddDashboardOperationalCardIfVisible(DashboardInventoryCard, DashboardCardInventoryFreshness)
            AddDashboardOperationalCardIfVisible(DashboardWatchedObjectsCard, DashboardCardWatchedObjects)
            AddDashboardOperationalCardIfVisible(DashboardScanCard, DashboardCardScanSummary)
            ' The security posture card is only added when the user may view posture, even if it
            ' is marked visible.
            If CanViewSecurityPosture() Then
                AddDashboardOperationalCardIfVisible(DashboardSecurityPostureCard, DashboardCardSecurityPosture)
            End If

            ' Assumes three cards per row and sizes the panel to fit. For example, 8 visible cards
            ' give Ceiling(8 / 3) = 3 rows, so MinHeight = 3 * 300 + 2 * 10 = 920. With no cards,
            ' Math.Max keeps one row, which gives 300.
            Dim estimatedRows = Math.Max(1, CInt(Math.Ceiling(DashboardOperationalCardsPanel.Children.Count / 3.0R)))
            DashboardOperationalCardsPanel.MinHeight = estimatedRows * 300 + Math.Max(0, estimatedRows - 1) * 10
        End Sub


        ''' <summary>
        ''' Adds one card to the operational panel only when the element exists and its key is
        ''' marked visible. It also sets a uniform size for the card.
        ''' </summary>
        Private Sub AddDashboardOperationalCardIfVisible(element As UIElement, cardKey As String)
            If element Is Nothing OrElse Not IsDashboardCardVisible(cardKey) Then
                Return
            End If

            Dim frameworkElement = TryCast(element, FrameworkElement)
            If frameworkElement IsNot Nothing Then
                ' A 290 minimum height plus 5 pixels of margin above and below makes 300 pixels,
                ' the per-row height used in the panel height estimate.
                frameworkElement.Margin = New Thickness(5)
                frameworkElement.MinHeight = 290
            End If

            DashboardOperationalCardsPanel.Children.Add(element)
        End Sub


        ''' <summary>
        ''' Stores the watched-objects filter picked in the combo box, then refreshes the device
        ''' view and its dependent text so the new filter shows.
        ''' </summary>
        Private Sub WatchedObjectsFilterBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            Dim selectedItem = TryCast(WatchedObjectsFilterBox?.SelectedItem, ComboBoxItem)
            ' If nothing is selected or the item has no content, the result is blank, and the
            ' filter falls back to "Online".
            Dim filter = Convert.ToString(selectedItem?.Content, CultureInfo.InvariantCulture)
            If String.IsNullOrWhiteSpace(filter) Then
                filter = "Online"
            End If

            _watchedObjectsFilter = filter

            ' Without a device view there is nothing to refresh. The new filter is still stored
            ' for later use.
            If _deviceView IsNot Nothing Then
                _deviceView.Refresh()
                UpdateDeviceEmptyState()
                UpdateDeviceWorkspaceText()
                UpdateStatus()
            End If
        End Sub


        ''' <summary>
        ''' Shows the watched-objects filter only while the watched system view is the selected
        ''' scope and the device rail is active. In every other case the panel is collapsed.
        ''' </summary>
        Private Sub UpdateWatchedObjectsFilterPanel()
            If WatchedObjectsFilterPanel Is Nothing Then
                Return
            End If

            Dim shouldShow = _selectedScope IsNot Nothing AndAlso _selectedScope.IsSystemView _
                AndAlso String.Equals(_selectedScope.SystemViewKey, SystemViewWatched, StringComparison.OrdinalIgnoreCase) _
                AndAlso IsDeviceRailSelected()
            WatchedObjectsFilterPanel.Visibility = If(shouldShow, Visibility.Visible, Visibility.Collapsed)
        End Sub


        ''' <summary>
        ''' Saves which cards are visible. It loads the current settings first, so other saved
        ''' values are kept.
        ''' </summary>
        Private Sub SaveDashboardCardVisibility()
            Dim settings = _settingsStore.Load()
            settings.DashboardVisibleCardKeys = _dashboardCardOptions.Where(Function(optionValue) optionValue.IsVisible).Select(Function(optionValue) optionValue.Key).ToList()
            ' Also records every card key defined now, alongside the visible ones, so the saved
            ' settings list the full set of keys that existed when they were written.
            settings.DashboardKnownCardKeys = GetDashboardCardDefinitions().Select(Function(definition) definition.Item1).ToList()
            _settingsStore.Save(settings)
        End Sub


        ''' <summary>
        ''' Each click flips the popup between open and closed.
        ''' </summary>
        Private Sub DashboardCardsButton_Click(sender As Object, e As RoutedEventArgs)
            DashboardCardsPopup.IsOpen = Not DashboardCardsPopup.IsOpen
        End Sub


        ''' <summary>
        ''' Applies the changed visibility to the screen first, then saves it, so what is saved
        ''' matches what is shown.
        ''' </summary>
        Private Sub DashboardCardPickerCheckBox_Click(sender As Object, e As RoutedEventArgs)
            ApplyDashboardCardVisibility()
            SaveDashboardCardVisibility()
        End Sub


        ''' <summary>
        ''' Sets each card option back to the default visible set. Options whose key is not in the
        ''' defaults become hidden. The result is then applied and saved like a manual change.
        ''' </summary>
        Private Sub DashboardCardsResetButton_Click(sender As Object, e As RoutedEventArgs)
            Dim defaultKeys = GetDefaultDashboardVisibleCardKeys()
            For Each optionValue In _dashboardCardOptions
                optionValue.IsVisible = defaultKeys.Contains(optionValue.Key)
            Next

            ApplyDashboardCardVisibility()
            SaveDashboardCardVisibility()
        End Sub


        ''' <summary>
        ''' Switches the workspace to the dashboard by showing its panel and collapsing every other
        ''' workspace panel.
        ''' </summary>
        Private Sub ShowDashboardWorkspace()
            WorkspaceHeading.Text = "Dashboard"
            WorkspaceSubheading.Text = "High-level overview of Alverix estate health."
            WorkspaceSubheading.Visibility = Visibility.Visible
            DashboardPanel.Visibility = Visibility.Visible
            DeviceWorkspacePanel.Visibility = Visibility.Collapsed
            ActiveTasksPanel.Visibility = Visibility.Collapsed
            MonitorWorkspacePanel.Visibility = Visibility.Collapsed
            ScanWorkspacePanel.Visibility = Visibility.Collapsed
            SettingsPanel.Visibility = Visibility.Collapsed
            PackagesPanel.Visibility = Visibility.Collapsed
            DeploymentsPanel.Visibility = Visibility.Collapsed
            DeviceSearchPanel.Visibility = Visibility.Collapsed
            ' Availability is updated before any load, so an unauthenticated user sees the
            ' unavailable message and no load or timer is started.
            UpdateDashboardAvailability()
            If IsAdminAuthenticated() Then
                ' The load is started without waiting for it to finish, then the auto-refresh
                ' timer is started.
                LoadDashboardAsync(True)
                StartDashboardAutoRefresh()
            End If
        End Sub


        ''' <summary>
        ''' Starts the refresh timer only if it exists and is not already running. Repeated calls
        ''' leave a running timer untouched.
        ''' </summary>
        Private Sub StartDashboardAutoRefresh()
            If _dashboardAutoRefreshTimer IsNot Nothing AndAlso Not _dashboardAutoRefreshTimer.IsEnabled Then
                _dashboardAutoRefreshTimer.Start()
            End If
        End Sub


        ''' <summary>
        ''' Stops the timer if one exists. Calling this when it is already stopped has no effect.
        ''' </summary>
        Private Sub StopDashboardAutoRefresh()
            If _dashboardAutoRefreshTimer IsNot Nothing Then
                _dashboardAutoRefreshTimer.Stop()
            End If
        End Sub


        ''' <summary>
        ''' Shows the unavailable panel and its message only when the admin session is not
        ''' authenticated.
        ''' </summary>
        Private Sub UpdateDashboardAvailability()
            If DashboardUnavailablePanel Is Nothing Then
                Return
            End If

            Dim authenticated = IsAdminAuthenticated()
            DashboardUnavailablePanel.Visibility = If(authenticated, Visibility.Collapsed, Visibility.Visible)
            ' When authenticated, the existing last-updated text is left as it is. It is only
            ' replaced by the unavailable notice when signed out.
            DashboardLastUpdatedText.Text = If(authenticated, DashboardLastUpdatedText.Text, "Unavailable until connected")
            If Not authenticated Then
                DashboardUnavailableTitleText.Text = "Dashboard unavailable"
                DashboardUnavailableBodyText.Text = "Connect and sign in to Alverix Server to load real dashboard data."
            End If
        End Sub


        ''' <summary>
        ''' Decides whether an exception during a dashboard load means the connection was lost. It
        ''' only returns True while the state is Authenticated; in any other state it returns False,
        ''' whatever the exception.
        ''' </summary>
        Private Function IsDashboardConnectionFailure(ex As Exception) As Boolean
            If _connectionState <> StudioAdminConnectionState.Authenticated Then
                Return False
            End If

            ' I/O, socket and disposed-object exceptions always count as connection failures here.
            If TypeOf ex Is IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException Then
                Return True
            End If

            ' An InvalidOperationException counts only if its message contains "not authenticated"
            ' or "not open", ignoring case. Any other message returns False.
            If TypeOf ex Is InvalidOperationException Then
                Dim message = If(ex.Message, String.Empty)
                Return message.IndexOf("not authenticated", StringComparison.OrdinalIgnoreCase) >= 0 _
                    OrElse message.IndexOf("not open", StringComparison.OrdinalIgnoreCase) >= 0
            End If

            Return False
        End Function


        ''' <summary>
        ''' Writes one server summary into the dashboard cards. A null summary, or a null section,
        ''' is replaced by an empty object, so the labels show that object's default values instead
        ''' of failing.
        ''' </summary>
        Private Sub ApplyDashboardSummary(summary As DashboardSummaryDto)
            Dim dashboard = If(summary, New DashboardSummaryDto())
            Dim devices = If(dashboard.DeviceSummary, New DeviceDashboardSummaryDto())
            Dim monitors = If(dashboard.MonitorSummary, New MonitorDashboardSummaryDto())
            Dim alerts = If(dashboard.AlertSummary, New AlertDashboardSummaryDto())
            Dim tasks = If(dashboard.TaskSummary, New TaskDashboardSummaryDto())
            Dim inventory = If(dashboard.InventorySummary, New InventoryDashboardSummaryDto())
            Dim watched = If(dashboard.WatchedObjectsSummary, New WatchedObjectsDashboardSummaryDto())
            Dim client = If(dashboard.ClientIdentitySummary, New ClientIdentityDashboardSummaryDto())

            ' The server's generation time is shown in local time as the last-updated stamp.
            DashboardLastUpdatedText.Text = $"Last updated {FormatLocalDashboardTime(dashboard.GeneratedAtUtc)}"

            DashboardDevicesTotalText.Text = devices.Total.ToString()
            DashboardDevicesOnlineText.Text = $"{devices.Online} online"
            DashboardDevicesOfflineText.Text = $"{devices.Offline} offline"
            DashboardDevicesUnknownText.Text = $"{devices.Unknown} unknown"
            DashboardDevicesStaleText.Text = $"{devices.Stale} stale"
            ' Shows devices seen in the last 24 hours, then identity as bound over approved. For
            ' example, 7 bound of 10 approved shows "identity 7/10 bound".
            DashboardDevicesRecentText.Text = $"{devices.RecentlySeen24h} seen in 24h; identity {client.BoundDevices}/{client.ApprovedDevices} bound"
            ' A bar value is the online share of all devices. For example, 45 online of 60 gives
            ' 75. A total of 0 gives 0.
            DashboardDevicesOnlineBar.Value = Percent(devices.Online, devices.Total)
            DashboardEstateDonut.Slices = BuildEstateHealthDonutSlices(devices)
            DashboardEstateDonut.CenterPrimaryText = $"{devices.Online} / {devices.Total}"
            DashboardEstateDonut.CenterSecondaryText = "online"

            DashboardMonitorsTotalText.Text = monitors.Total.ToString()
            DashboardMonitorsUpText.Text = $"{monitors.Up} up"
            DashboardMonitorsWarningText.Text = $"{monitors.Warning} warn"
            DashboardMonitorsDownText.Text = $"{monitors.Down} down"
            DashboardMonitorsPausedText.Text = $"{monitors.Paused} paused"
            ' The "0.#" format keeps at most one decimal place. For example, 99.44 shows as "99.4"
            ' and 100 shows as "100". A missing value shows a not-available message instead.
            DashboardMonitorAvailabilityText.Text = If(monitors.AverageAvailability24h.HasValue,
                $"{monitors.AverageAvailability24h.Value:0.#}% average availability",
                "Availability not available")
            DashboardMonitorsHealthyBar.Value = Percent(monitors.Up, monitors.Total)
            DashboardMonitorDonut.Slices = BuildMonitorHealthDonutSlices(monitors)
            DashboardMonitorDonut.CenterPrimaryText = $"{monitors.Up} / {monitors.Total}"
            DashboardMonitorDonut.CenterSecondaryText = "up"

            DashboardAlertsActiveText.Text = alerts.Active.ToString()
            DashboardAlertsUnackText.Text = $"{alerts.Unacknowledged} unacked"
            DashboardAlertsWarningText.Text = $"{alerts.Warning} warn"
            DashboardAlertsDownText.Text = $"{alerts.DownOrCritical} critical"
            ' The denominator is at least 1. With no active alerts and no critical ones, the bar
            ' is 0. If critical alerts are reported while Active is 0, the bar clamps to 100.
            DashboardAlertsCriticalBar.Value = Percent(alerts.DownOrCritical, Math.Max(1, alerts.Active))

            DashboardTasksRunningText.Text = tasks.Running.ToString()
            DashboardTasksPendingText.Text = $"{tasks.Pending} pending"
            DashboardTasksSuccessText.Text = $"{tasks.Successful24h} success"
            DashboardTasksFailedText.Text = $"{tasks.Failed24h} failed"
            ' A missing cancelled count is shown as 0.
            DashboardTasksCancelledText.Text = $"{tasks.Cancelled24h.GetValueOrDefault()} cancelled"
            DashboardTasksSuccessRateText.Text = If(tasks.SuccessRate24h.HasValue,
                $"{tasks.SuccessRate24h.Value:0.#}% success rate in last 24h",
                "24h success rate not available")
            ' A missing success rate leaves the bar at 0, while the text says it is not available.
            DashboardTasksSuccessBar.Value = If(tasks.SuccessRate24h.HasValue, tasks.SuccessRate24h.Value, 0R)

            ' Missing coverage values become 0 for the bars. The separate HasValue flags stored
            ' next let the text show "n/a" rather than a misleading 0%.
            Dim hardwareCoverage = If(inventory.HardwareCoveragePercent.HasValue, inventory.HardwareCoveragePercent.Value, 0R)
            Dim softwareCoverage = If(inventory.SoftwareCoveragePercent.HasValue, inventory.SoftwareCoveragePercent.Value, 0R)
            _dashboardHardwareCoverageAvailable = inventory.HardwareCoveragePercent.HasValue
            _dashboardSoftwareCoverageAvailable = inventory.SoftwareCoveragePercent.HasValue
            DashboardInventoryCoverageText.Text = If(inventory.HardwareCoveragePercent.HasValue, $"{hardwareCoverage:0.#}%", "n/a")
            DashboardInventoryHardwareLabelText.Text = If(inventory.HardwareCoveragePercent.HasValue,
                $"{hardwareCoverage:0.#}% hardware inventory coverage",
                "Hardware inventory coverage not available")
            DashboardInventorySoftwareLabelText.Text = If(inventory.SoftwareCoveragePercent.HasValue,
                $"{softwareCoverage:0.#}% software inventory coverage",
                "Software inventory coverage not available")
            ' The coverage text elements get their clickable look only when the matching coverage
            ' value was reported.
            SetDashboardMetricClickVisual(DashboardInventoryCoverageText, _dashboardHardwareCoverageAvailable)
            SetDashboardMetricClickVisual(DashboardInventoryHardwareLabelText, _dashboardHardwareCoverageAvailable)
            SetDashboardMetricClickVisual(DashboardInventorySoftwareLabelText, _dashboardSoftwareCoverageAvailable)
            DashboardInventoryHardwareBar.Value = hardwareCoverage
            DashboardInventorySoftwareBar.Value = softwareCoverage
            DashboardInventoryHardwareMissingText.Text = $"{inventory.DevicesMissingHardwareInventory} hardware missing"
            DashboardInventorySoftwareMissingText.Text = $"{inventory.DevicesMissingSoftwareInventory} software missing"
            ' Hardware and software stale counts are added into one figure. For example, 3 stale
            ' hardware and 2 stale software shows "5 stale".
            DashboardInventoryStaleText.Text = $"{inventory.StaleHardwareInventory + inventory.StaleSoftwareInventory} stale"

            ' Each watched donut has two slices: online, and the offline or not-seen remainder.
            ' The centre shows online over total.
            DashboardWatchedDevicesDonut.Slices = BuildWatchedDonutSlices(watched.WatchedDevicesOnline, watched.WatchedDevicesOfflineOrNotSeen, "Online", "Offline / not seen")
            DashboardWatchedDevicesDonut.CenterPrimaryText = $"{watched.WatchedDevicesOnline} / {watched.WatchedDevicesTotal}"
            DashboardWatchedDevicesDonut.CenterSecondaryText = String.Empty
            DashboardWatchedDevicesText.Text = $"{watched.WatchedDevicesOnline} / {watched.WatchedDevicesTotal} devices online"
            DashboardWatchedUsersDonut.Slices = BuildWatchedDonutSlices(watched.WatchedUsersOnline, watched.WatchedUsersNotSeen, "Online", "Not seen")
            DashboardWatchedUsersDonut.CenterPrimaryText = $"{watched.WatchedUsersOnline} / {watched.WatchedUsersTotal}"
            DashboardWatchedUsersDonut.CenterSecondaryText = String.Empty
            DashboardWatchedUsersText.Text = $"{watched.WatchedUsersOnline} / {watched.WatchedUsersTotal} users online"

            ' Without a scan summary, the scan card shows client identity counts in its place.
            If dashboard.ScanSummary Is Nothing Then
                DashboardScanPrimaryText.Text = "Not available"
                DashboardScanSecondaryText.Text = $"Client identity: {client.LegacyOrUnboundDevices} legacy/unbound, {client.RequiredDevices} required, {client.RecentVerificationFailures} recent failure(s)."
            Else
                ' A missing discovered count or last scan time each shows its own not-available
                ' text.
                DashboardScanPrimaryText.Text = If(dashboard.ScanSummary.DevicesDiscovered.HasValue, dashboard.ScanSummary.DevicesDiscovered.Value.ToString(), "n/a")
                DashboardScanSecondaryText.Text = If(dashboard.ScanSummary.LastScanUtc.HasValue,
                    $"Last scan {FormatLocalDashboardTime(dashboard.ScanSummary.LastScanUtc.Value)}",
                    "Last scan not available")
            End If

            ' Estate insights are applied last. They rebuild the insight card collection.
            ApplyDashboardEstateInsights(dashboard.EstateInsights)
        End Sub


        ''' <summary>
        ''' Fills the security posture card. The counts are always written; the state, donut and top
        ''' issue depend on whether any device has posture data.
        ''' </summary>
        Private Sub ApplyDashboardSecurityPostureSummary(summary As SecurityPostureSummaryResponseDto)
            If DashboardSecurityPostureCard Is Nothing Then
                Return
            End If

            Dim posture = If(summary, New SecurityPostureSummaryResponseDto())
            ' Posture data counts as present only when a summary arrived and at least one device
            ' was assessed. A summary with zero assessed devices is treated like no summary.
            Dim hasPostureData = summary IsNot Nothing AndAlso posture.DevicesWithPosture > 0
            Dim totalDevices = Math.Max(0, posture.TotalDevices)
            ' Uses UnknownDevices when it is positive, and otherwise falls back to
            ' DevicesWithoutPosture. For example, 0 unknown and 4 without posture gives 4.
            ' Negative results are clamped to 0.
            Dim unknownDevices = Math.Max(0, If(posture.UnknownDevices > 0, posture.UnknownDevices, posture.DevicesWithoutPosture))
            DashboardSecurityPostureCriticalText.Text = $"{Math.Max(0, posture.CriticalDevices)} critical"
            DashboardSecurityPostureAtRiskText.Text = $"{Math.Max(0, posture.AtRiskDevices)} at risk"
            DashboardSecurityPostureAttentionText.Text = $"{Math.Max(0, posture.AttentionNeededDevices)} attention"
            DashboardSecurityPostureUnknownText.Text = $"{unknownDevices} unknown / no data"
            DashboardSecurityPostureUnknownText.ToolTip = "Devices without recent posture data"
            DashboardSecurityPostureHealthyText.Text = $"{Math.Max(0, posture.HealthyDevices)} healthy"
            DashboardSecurityPostureFindingsText.Text = $"{Math.Max(0, posture.ActiveFindingsTotal)} active findings"

            ' With no data, the card shows a neutral message, an empty donut and a blank top
            ' issue, and the method returns before any state is worked out.
            If Not hasPostureData Then
                DashboardSecurityPostureStateText.Text = "No posture data yet"
                DashboardSecurityPostureStateText.SetResourceReference(TextBlock.ForegroundProperty, "PrimaryTextBrush")
                DashboardSecurityPostureSubtext.Text = "Unknown / no data means devices without recent posture data."
                DashboardSecurityPostureTopIssueText.Text = String.Empty
                DashboardSecurityPostureDonut.Slices = New List(Of DashboardChartSlice)()
                DashboardSecurityPostureDonut.CenterPrimaryText = "No data"
                DashboardSecurityPostureDonut.CenterSecondaryText = String.Empty
                Return
            End If

            Dim postureState = GetDashboardSecurityPostureState(posture, unknownDevices)
            DashboardSecurityPostureStateText.Text = postureState.Item1
            ' The text colour is set as a resource reference, so it follows the brush named by the
            ' state.
            DashboardSecurityPostureStateText.SetResourceReference(TextBlock.ForegroundProperty, postureState.Item2)
            DashboardSecurityPostureSubtext.Text = $"{posture.DevicesWithPosture} assessed of {totalDevices} devices"
            DashboardSecurityPostureDonut.Slices = BuildSecurityPostureDonutSlices(posture, unknownDevices)
            DashboardSecurityPostureDonut.CenterPrimaryText = $"{posture.DevicesWithPosture} / {totalDevices}"
            DashboardSecurityPostureDonut.CenterSecondaryText = "assessed"
            ' The top issue is the first entry in TopFindings. A missing list, an empty list or a
            ' blank title shows "Top issue: none".
            Dim topFinding = (If(posture.TopFindings, New List(Of SecurityPostureFindingSummaryDto)())).FirstOrDefault()
            DashboardSecurityPostureTopIssueText.Text = If(topFinding Is Nothing OrElse String.IsNullOrWhiteSpace(topFinding.Title), "Top issue: none", $"Top issue: {topFinding.Title}")
        End Sub


        ''' <summary>
        ''' Returns the state label and the name of its brush resource. The checks run from worst to
        ''' best, so the first nonzero category wins. For example, 0 critical and 2 at risk gives
        ''' "At risk" even if other devices are healthy.
        ''' </summary>
        Private Shared Function GetDashboardSecurityPostureState(summary As SecurityPostureSummaryResponseDto, unknownDevices As Integer) As (String, String)
            If summary Is Nothing OrElse summary.DevicesWithPosture <= 0 Then
                Return ("Unknown", "SecondaryTextBrush")
            End If

            If summary.CriticalDevices > 0 Then
                Return ("Critical", "MonitorStatusDownBrush")
            End If

            If summary.AtRiskDevices > 0 Then
                Return ("At risk", "EventSeverityWarningBrush")
            End If

            If summary.AttentionNeededDevices > 0 Then
                Return ("Attention needed", "MonitorStatusWarningBrush")
            End If

            ' Healthy is only reported when no device is unknown. For example, 10 healthy and 1
            ' unknown falls through to "Unknown".
            If summary.HealthyDevices > 0 AndAlso unknownDevices <= 0 Then
                Return ("Healthy", "DeviceStatusOnlineBrush")
            End If

            Return ("Unknown", "SecondaryTextBrush")
        End Function


        ''' <summary>
        ''' Builds five fixed slices in severity order, SortOrder 0 to 4. Each percentage is worked
        ''' out against the total device count, not the assessed count, so the slices can add up to
        ''' less than 100.
        ''' </summary>
        Private Function BuildSecurityPostureDonutSlices(summary As SecurityPostureSummaryResponseDto, unknownDevices As Integer) As List(Of DashboardChartSlice)
            Dim posture = If(summary, New SecurityPostureSummaryResponseDto())
            Dim totalDevices = Math.Max(0, posture.TotalDevices)
            Return New List(Of DashboardChartSlice) From {
                New DashboardChartSlice() With {.Label = "Critical", .Count = Math.Max(0, posture.CriticalDevices), .Percent = Percent(posture.CriticalDevices, totalDevices), .Category = "Critical", .SortOrder = 0, .Brush = GetDashboardBrush("MonitorStatusDownBrush")},
                New DashboardChartSlice() With {.Label = "At risk", .Count = Math.Max(0, posture.AtRiskDevices), .Percent = Percent(posture.AtRiskDevices, totalDevices), .Category = "AtRisk", .SortOrder = 1, .Brush = GetDashboardBrush("EventSeverityWarningBrush")},
                New DashboardChartSlice() With {.Label = "Attention", .Count = Math.Max(0, posture.AttentionNeededDevices), .Percent = Percent(posture.AttentionNeededDevices, totalDevices), .Category = "AttentionNeeded", .SortOrder = 2, .Brush = GetDashboardBrush("MonitorStatusWarningBrush")},
                New DashboardChartSlice() With {.Label = "Healthy", .Count = Math.Max(0, posture.HealthyDevices), .Percent = Percent(posture.HealthyDevices, totalDevices), .Category = "Healthy", .SortOrder = 3, .Brush = GetDashboardBrush("DeviceStatusOnlineBrush")},
                New DashboardChartSlice() With {.Label = "Unknown / no data", .Count = Math.Max(0, unknownDevices), .Percent = Percent(unknownDevices, totalDevices), .Category = "Unknown", .SortOrder = 4, .Brush = GetDashboardBrush("SecondaryTextBrush")}
            }
        End Function


        ''' <summary>
        ''' Clears the insight card collection, then adds one card per estate metric. The order of
        ''' these calls is the order the cards are listed in. Only operating systems, RAM and
        ''' manufacturers are drawn as donuts.
        ''' </summary>
        Private Sub ApplyDashboardEstateInsights(insights As EstateInsightsDashboardDto)
            Dim estateInsights = If(insights, New EstateInsightsDashboardDto())
            _dashboardInsightCards.Clear()
            AddDashboardInsightCard(DashboardCardOperatingSystems, "Operating Systems", estateInsights.OperatingSystems, "No operating system inventory data available yet.", True)
            AddDashboardInsightCard(DashboardCardWindowsVersions, "Windows Versions", estateInsights.WindowsVersions, "No Windows version inventory data available yet.")
            AddDashboardInsightCard(DashboardCardWindowsBuilds, "Windows Builds", estateInsights.WindowsBuilds, "No Windows build inventory data available yet.")
            AddDashboardInsightCard(DashboardCardCpuModels, "CPU Models", estateInsights.CpuModels, "No CPU inventory data available yet.")
            AddDashboardInsightCard(DashboardCardRamDistribution, "RAM Distribution", estateInsights.RamBuckets, "No RAM inventory data available yet.", True)
            AddDashboardInsightCard(DashboardCardDeviceManufacturers, "Device Manufacturers", estateInsights.DeviceManufacturers, "No manufacturer inventory data available yet.", True)
            AddDashboardInsightCard(DashboardCardDeviceModels, "Device Models", estateInsights.DeviceModels, "No device model inventory data available yet.")
            AddDashboardInsightCard(DashboardCardDiskFreeSpace, "Disk Free Space", estateInsights.DiskFreeSpaceBuckets, "No disk inventory data available yet.")
        End Sub


        ''' <summary>
        ''' Builds one insight card from metric buckets. It keeps a list entry and a donut slice for
        ''' each bucket with a positive count, and the card's visibility comes from the saved card
        ''' choices.
        ''' </summary>
        Private Sub AddDashboardInsightCard(cardKey As String, title As String, buckets As IEnumerable(Of DashboardMetricBucketDto), emptyText As String, Optional usesDonutChart As Boolean = False)
            Dim card = New DashboardInsightCardViewModel() With {
                .CardKey = cardKey,
                .Title = title,
                .EmptyText = emptyText,
                .IsVisible = IsDashboardCardVisible(cardKey),
                .UsesDonutChart = usesDonutChart,
                .DonutCenterSecondaryText = "with data"
            }

            ' A null bucket sequence is treated as empty, which leaves the card with no buckets,
            ' and its centre total becomes "0".
            For Each bucket In If(buckets, Enumerable.Empty(Of DashboardMetricBucketDto)())
                ' Null buckets and buckets with zero or negative counts are dropped, so they take
                ' up neither a list row nor a donut slice.
                If bucket Is Nothing OrElse bucket.Count <= 0 Then
                    Continue For
                End If

                ' A blank label is shown as "Unknown".
                Dim label = If(String.IsNullOrWhiteSpace(bucket.Label), "Unknown", bucket.Label)
                ' A percentage outside 0–100 is clamped. For example, 120 becomes 100 and -5
                ' becomes 0.
                Dim clampedPercent = Math.Max(0R, Math.Min(100R, bucket.Percent))
                card.Buckets.Add(New DashboardInsightBucketViewModel() With {
                    .Label = label,
                    .Count = bucket.Count,
                    .Percent = clampedPercent,
                    .Category = If(bucket.Category, String.Empty)
                })
                ' SortOrder and the palette brush both use the slice count before this add, so
                ' kept buckets get 0, 1, 2 and so on in their input order, even when skipped
                ' buckets lie between them.
                card.DonutSlices.Add(New DashboardChartSlice() With {
                    .Label = label,
                    .Count = bucket.Count,
                    .Percent = clampedPercent,
                    .Category = If(bucket.Category, String.Empty),
                    .SortOrder = card.DonutSlices.Count,
                    .Brush = GetDashboardPaletteBrush(card.DonutSlices.Count)
                })
            Next

            ' The centre total adds up only the kept buckets. For example, counts 5, 0 and 3 give
            ' "8".
            card.DonutCenterPrimaryText = card.Buckets.Sum(Function(bucketItem) bucketItem.Count).ToString()
            _dashboardInsightCards.Add(card)
        End Sub


        ''' <summary>
        ''' Returns value as a percentage of total, clamped to 0–100. For example, 45 of 60 gives
        ''' 75, and 70 of 50 gives 140, clamped to 100. A zero or negative total returns 0, so there
        ''' is never a division by zero.
        ''' </summary>
        Private Shared Function Percent(value As Integer, total As Integer) As Double
            If total <= 0 Then
                Return 0
            End If

            Return Math.Max(0R, Math.Min(100R, value / CDbl(total) * 100))
        End Function

    End Class

End Namespace
