' Drives the LAN scan workspace of the main window. It checks the typed scan target, fills the
' concurrency and timeout boxes from profile presets, and turns results and progress reported by
' scan workers into grid rows and an entry in the active-task list. Workers put results on a
' pending queue and write progress into lock-guarded fields marked dirty. A UI timer tick merges a
' batch of results and then publishes the latest progress snapshot, so the UI refreshes at the
' timer's pace rather than once per probe. Merged rows are keyed by IP and collect response type,
' manufacturer, a known-device match and, optionally, a host name resolved in a background task
' throttled by a semaphore.
Imports System.IO
Imports System.Net
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Threading
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services
Imports Alverix.Studio.Shell.Controls
Imports Alverix.Studio.Shell.ViewModels
Namespace Shell
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Presets only write text into the boxes; nothing is parsed or applied to a scan here. The
    ''' guard returns when the boxes do not exist yet, such as for a selection change raised before
    ''' they are created.
    ''' </summary>
    Private Sub ScanProfileComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If ScanMaxConcurrencyBox Is Nothing OrElse ScanTimeoutBox Is Nothing Then
            Return
        End If

        ' A label that matches no case leaves every box unchanged. A missing selection reads as
        ' Balanced through GetScanProfileText.
        Select Case GetScanProfileText()
            Case "Fast"
                ' Fast has the highest concurrency and the shortest timeout of the three presets,
                ' and it is the only preset that turns host name lookup off.
                ScanMaxConcurrencyBox.Text = "128"
                ScanTimeoutBox.Text = "350"
                If HostNameLookupCheckBox IsNot Nothing Then
                    HostNameLookupCheckBox.IsChecked = False
                End If

                If HostNameTimeoutBox IsNot Nothing Then
                    HostNameTimeoutBox.Text = "1000"
                End If

            Case "Reliable"
                ScanMaxConcurrencyBox.Text = "32"
                ScanTimeoutBox.Text = "1500"
                If HostNameLookupCheckBox IsNot Nothing Then
                    HostNameLookupCheckBox.IsChecked = True
                End If

                If HostNameTimeoutBox IsNot Nothing Then
                    HostNameTimeoutBox.Text = "2000"
                End If

            Case "Balanced"
                ScanMaxConcurrencyBox.Text = "64"
                ScanTimeoutBox.Text = "800"
                If HostNameLookupCheckBox IsNot Nothing Then
                    HostNameLookupCheckBox.IsChecked = True
                End If

                If HostNameTimeoutBox IsNot Nothing Then
                    HostNameTimeoutBox.Text = "1000"
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Returns the selected item's content text. It falls back to "Balanced" when nothing is
    ''' selected, when the selection is not a ComboBoxItem, or when its content is null.
    ''' </summary>
    Private Function GetScanProfileText() As String
        Dim selectedItem = TryCast(ScanProfileComboBox?.SelectedItem, ComboBoxItem)
        Return If(selectedItem?.Content?.ToString(), "Balanced")
    End Function

    ''' <summary>
    ''' Enter starts a scan only while validation has enabled the button, so the keyboard cannot get
    ''' past the checks in UpdateScanTargetValidation.
    ''' </summary>
    Private Sub ScanTargetComboBox_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter AndAlso StartScanButton.IsEnabled Then
            e.Handled = True
            StartScanButton_Click(StartScanButton, New RoutedEventArgs())
        End If
    End Sub

    Private Sub ScanTargetComboBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        UpdateScanTargetValidation()
    End Sub

    ''' <summary>
    ''' Validation is deferred to Background priority because a combo box's Text may not yet show a
    ''' newly picked item while SelectionChanged is running. Running it later reads the updated
    ''' text.
    ''' </summary>
    Private Sub ScanTargetComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dispatcher.BeginInvoke(New Action(AddressOf UpdateScanTargetValidation), DispatcherPriority.Background)
    End Sub

    ''' <summary>
    ''' Each history entry's delete button carries its target string in Tag. Marking the Click
    ''' handled stops it from bubbling to the elements around the button.
    ''' </summary>
    Private Sub DeleteScanTargetHistoryButton_Click(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        Dim btn = TryCast(sender, Button)
        Dim target = TryCast(btn?.Tag, String)
        If Not String.IsNullOrWhiteSpace(target) Then
            RemoveScanTargetHistoryEntry(target)
        End If
    End Sub

    ''' <summary>
    ''' Removes every case-insensitive match of the trimmed target, then writes the list back to
    ''' settings. If the removed entry was the last successful target, the newest remaining entry
    ''' takes its place, or an empty string when the list is now empty.
    ''' </summary>
    Private Sub RemoveScanTargetHistoryEntry(targetText As String)
        Dim normalized = If(targetText, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(normalized) Then
            Return
        End If

        ' The current text is captured before the history is edited so the user's typed entry can
        ' be put back afterwards.
        Dim currentText = If(ScanTargetComboBox?.Text, String.Empty)

        ' The loop walks backwards so each RemoveAt does not shift the indexes still to be
        ' visited, which lets it remove every duplicate.
        For i = _scanRecentTargets.Count - 1 To 0 Step -1
            If String.Equals(_scanRecentTargets(i), normalized, StringComparison.OrdinalIgnoreCase) Then
                _scanRecentTargets.RemoveAt(i)
            End If
        Next

        ' Settings are loaded fresh and only the scan-target fields are changed, so all other
        ' stored settings are saved back as they were loaded.
        Dim settings = _settingsStore.Load()
        settings.RecentScanTargets = _scanRecentTargets.ToList()
        If String.Equals(settings.LastSuccessfulScanTarget, normalized, StringComparison.OrdinalIgnoreCase) Then
            settings.LastSuccessfulScanTarget = _scanRecentTargets.FirstOrDefault()
            If settings.LastSuccessfulScanTarget Is Nothing Then
                settings.LastSuccessfulScanTarget = String.Empty
            End If
        End If
        _settingsStore.Save(settings)

        ScanTargetComboBox.Text = currentText
        UpdateScanTargetValidation()
        StatusText.Text = $"Removed scan target '{normalized}' from history."
    End Sub

    ''' <summary>
    ''' Checks run in this order: missing controls, then a scan starting or running, then empty
    ''' text, then the parser's verdict. The parser receives the active local subnets and the fixed
    ''' argument 4096.
    ''' </summary>
    Private Sub UpdateScanTargetValidation()
        If StartScanButton Is Nothing OrElse ScanTargetComboBox Is Nothing Then
            Return
        End If

        ' While a scan is starting, or its cancellation source is still set, Start stays disabled
        ' whatever the text says. SetScanUiRunning(False) calls back into this method to re-check
        ' the target once scanning stops.
        If _scanStartInProgress OrElse _scanCancellation IsNot Nothing Then
            StartScanButton.IsEnabled = False
            Return
        End If

        Dim targetText = If(ScanTargetComboBox.Text, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(targetText) Then
            StartScanButton.IsEnabled = False
            ScanTargetComboBox.ToolTip = "Enter an IP address, IP range, or CIDR subnet to scan."
            StartScanButton.ToolTip = "Enter a valid scan target first."
            Return
        End If

        ' Any exception from parsing or subnet lookup disables Start and puts the message in the
        ' tooltip, instead of letting it escape a text-change handler.
        Try
            Dim validation = _scanTargetParser.ParseAndValidate(targetText, _scanSubnetService.GetActiveLocalSubnets(), 4096)
            StartScanButton.IsEnabled = validation.IsValid
            ScanTargetComboBox.ToolTip = If(validation.IsValid, "Scan target", validation.Message)
            StartScanButton.ToolTip = If(validation.IsValid, "Scan", validation.Message)
        Catch ex As Exception
            StartScanButton.IsEnabled = False
            ScanTargetComboBox.ToolTip = $"Scan target could not be validated: {ex.Message}"
            StartScanButton.ToolTip = "Scan target could not be validated."
        End Try
    End Sub

    ''' <summary>
    ''' Only requests cancellation through the token and updates the status text; no UI state is
    ''' reset here.
    ''' </summary>
    Private Sub CancelScanButton_Click(sender As Object, e As RoutedEventArgs)
        If _scanCancellation IsNot Nothing Then
            _scanCancellation.Cancel()
            StatusText.Text = "Cancelling scan..."
        End If
    End Sub

    ''' <summary>
    ''' Results without an address are dropped because rows are keyed by the address text. This
    ''' method only enqueues; merging happens in the timer flush, so the bound collections are
    ''' changed only there.
    ''' </summary>
    Private Sub AddScanProbeResultFromWorker(result As ScanProbeResult)
        If result Is Nothing OrElse result.Address Is Nothing Then
            Return
        End If

        _pendingScanResults.Enqueue(result)
    End Sub

    ''' <summary>
    ''' A normal tick merges at most ScanResultFlushBatchSize results, so a burst of results is
    ''' spread over several ticks instead of one long pass on the UI thread.
    ''' </summary>
    Private Sub ScanUiFlushTimer_Tick(sender As Object, e As EventArgs)
        FlushScanUiChanges(flushAllResults:=False)
    End Sub

    ''' <summary>
    ''' Results are merged before progress is published, so the responsive count in the status text
    ''' includes rows added in the same flush.
    ''' </summary>
    Private Sub FlushScanUiChanges(flushAllResults As Boolean)
        FlushPendingScanResults(flushAllResults)
        FlushLatestScanProgress()
    End Sub

    ''' <summary>
    ''' When flushAllResults is True the cap is Integer.MaxValue, which drains everything queued so
    ''' far. With a batch size of 50 and 120 queued results, normal ticks merge 50, 50, then 20.
    ''' </summary>
    Private Sub FlushPendingScanResults(flushAllResults As Boolean)
        Dim processed = 0
        Dim result As ScanProbeResult = Nothing
        Dim maxItems = If(flushAllResults, Integer.MaxValue, ScanResultFlushBatchSize)
        While processed < maxItems AndAlso _pendingScanResults.TryDequeue(result)
            MergeScanProbeResult(result)
            processed += 1
        End While

        ' The empty-state text is rechecked only when at least one result was merged.
        If processed > 0 Then
            UpdateScanEmptyState()
        End If
    End Sub

    ''' <summary>
    ''' Discards queued results without merging them into rows.
    ''' </summary>
    Private Sub ClearPendingScanResults()
        Dim ignored As ScanProbeResult = Nothing
        While _pendingScanResults.TryDequeue(ignored)
        End While
    End Sub

    ''' <summary>
    ''' Clears the dirty flag so that, after a reset, a tick publishes nothing until a worker
    ''' reports progress again.
    ''' </summary>
    Private Sub ResetScanProgressState(targetText As String)
        SyncLock _scanProgressLock
            _scanProgressTargetText = If(targetText, String.Empty)
            _scanProgressDone = 0
            _scanProgressTotal = 0
            _scanProgressDirty = False
        End SyncLock
    End Sub

    ''' <summary>
    ''' Copies the snapshot and clears the flag under the lock, then updates controls outside it, so
    ''' workers never wait on UI work. Returning inside SyncLock releases the lock. When several
    ''' reports arrive between ticks, only the latest one is shown.
    ''' </summary>
    Private Sub FlushLatestScanProgress()
        Dim targetText As String
        Dim done As Integer
        Dim total As Integer

        SyncLock _scanProgressLock
            If Not _scanProgressDirty Then
                Return
            End If

            targetText = _scanProgressTargetText
            done = _scanProgressDone
            total = _scanProgressTotal
            _scanProgressDirty = False
        End SyncLock

        ' Passes total as the host count, with status "Running", not failed and not terminal.
        AddOrUpdateLocalScanTask(targetText, total, done, total, "Running", False, False)
        UpdateScanProgressBar(done, total)
        StatusText.Text = $"Scanning {done}/{total} IP address(es). {_scanResponsiveCount} responsive host(s)."
    End Sub

    ''' <summary>
    ''' One row is kept per IP text, so later results for the same address update the existing row.
    ''' _scanResponsiveCount equals the row count, which means every address with any merged result
    ''' counts as responsive.
    ''' </summary>
    Private Sub MergeScanProbeResult(result As ScanProbeResult)
        Dim ipText = result.Address.ToString()
        Dim row As ScanResultRow = Nothing
        If Not _scanResultRowsByIp.TryGetValue(ipText, row) Then
            row = New ScanResultRow() With {.IpAddress = ipText}
            _scanResultRowsByIp(ipText) = row
            _scanResults.Add(row)
            _scanResponsiveCount = _scanResults.Count
        End If

        ' Called on every merge. QueueHostNameLookup returns early when the row already has a name
        ' or a lookup for that IP is already recorded.
        QueueHostNameLookup(result.Address, row)

        ' Fields are written only when the new result carries a value, so a later result without a
        ' round-trip time or a MAC keeps the earlier values.
        If result.RoundtripTimeMilliseconds.HasValue Then
            row.ResponseTime = $"{result.RoundtripTimeMilliseconds.Value} ms"
        End If

        If Not String.IsNullOrWhiteSpace(result.MacAddress) Then
            row.MacAddress = result.MacAddress
            row.Manufacturer = _ouiService.TryLookupManufacturer(result.MacAddress)
        End If

        row.ResponseType = MergeResponseType(row.ResponseType, result)
        ' Matching is re-run after each merge because the MAC and manufacturer may have just
        ' changed.
        ApplyKnownDeviceMatch(row)
    End Sub

    ''' <summary>
    ''' Uses the per-scan index when one exists, and otherwise matches against the loaded device
    ''' list. All five match fields are overwritten, so an earlier match never lingers on the row.
    ''' </summary>
    Private Sub ApplyKnownDeviceMatch(row As ScanResultRow)
        If row Is Nothing Then
            Return
        End If

        Dim match = If(_scanKnownDeviceIndex Is Nothing, _knownDeviceMatcher.Match(row, _devices), _knownDeviceMatcher.Match(row, _scanKnownDeviceIndex))
        row.KnownStatus = match.KnownStatus
        row.MatchedDeviceId = match.MatchedDeviceId
        row.MatchedDeviceName = match.MatchedDeviceName
        row.MatchType = match.MatchType
        row.StatusDetail = match.StatusDetail
    End Sub

    ''' <summary>
    ''' Starts a reverse lookup only when lookups are enabled, a scan is running, and the row has no
    ''' host name yet. Lookups are recorded by IP, so each address gets at most one lookup while
    ''' that record exists.
    ''' </summary>
    Private Sub QueueHostNameLookup(address As IPAddress, row As ScanResultRow)
        If Not _hostNameLookupEnabled OrElse address Is Nothing OrElse row Is Nothing OrElse _scanCancellation Is Nothing Then
            Return
        End If

        Dim ipText = address.ToString()
        If Not String.IsNullOrWhiteSpace(row.HostName) OrElse _hostNameLookupTasks.ContainsKey(ipText) Then
            Return
        End If

        ' The current cancellation source and semaphore are copied into locals so the background
        ' task keeps using them even if the fields are later replaced or cleared. The second null
        ' check also covers the semaphore, which the first guard did not test.
        Dim cancellation = _scanCancellation
        Dim semaphore = _hostNameLookupSemaphore
        If cancellation Is Nothing OrElse semaphore Is Nothing Then
            Return
        End If

        Dim token = cancellation.Token
        ' Each task waits for a semaphore slot, which limits how many lookups run at once.
        ' Cancellation is checked after the wait and again after resolving, so a stopped scan
        ' applies no names.
        Dim lookupTask = Task.Run(
            Async Function() As Task
                Dim acquired As Boolean = False
                ' Every exception, cancellation included, is swallowed, so a failed lookup just
                ' leaves the row without a host name. The slot is released only if it was taken.
                Try
                    Await semaphore.WaitAsync(token)
                    acquired = True
                    If token.IsCancellationRequested Then
                        Return
                    End If

                    Dim lookup = Await ResolveScanHostNameAsync(address, token)
                    If token.IsCancellationRequested OrElse Not lookup.HasValue OrElse String.IsNullOrWhiteSpace(lookup.Value.HostName) Then
                        Return
                    End If

                    ' Row changes are sent to the dispatcher because this code runs on a pool
                    ' thread while the row is bound to the grid.
                    Dispatcher.BeginInvoke(
                        Sub()
                            row.HostName = lookup.Value.HostName
                            row.HostNameSource = lookup.Value.Source
                            UpdateScanResultInfrastructureRoles(row, lookup.Value)
                        End Sub,
                        DispatcherPriority.Background)
                Catch ex As OperationCanceledException
                Catch
                Finally
                    ' A wait cancelled before it took a slot has none to give back.
                    If acquired Then semaphore.Release()
                End Try
            End Function)

        ' The task is recorded by IP so the ContainsKey check skips later results for the same
        ' address. TryAdd keeps an existing entry rather than replacing it.
        _hostNameLookupTasks.TryAdd(ipText, lookupTask)
    End Sub

    ''' <summary>
    ''' Existing flags are read from the current text by substring and combined with the new result,
    ''' so the type can only grow. A MAC address counts as ARP evidence. For example, existing
    ''' "ICMP" plus a result with FoundByArp gives "ICMP + ARP". An empty existing value plus a
    ''' result with no flags and no MAC gives "ICMP".
    ''' </summary>
    Private Shared Function MergeResponseType(existingResponseType As String, result As ScanProbeResult) As String
        Dim hasIcmp = Not String.IsNullOrWhiteSpace(existingResponseType) AndAlso
                      existingResponseType.IndexOf("ICMP", StringComparison.OrdinalIgnoreCase) >= 0
        Dim hasArp = Not String.IsNullOrWhiteSpace(existingResponseType) AndAlso
                     existingResponseType.IndexOf("ARP", StringComparison.OrdinalIgnoreCase) >= 0

        hasIcmp = hasIcmp OrElse result.RespondedToIcmp
        hasArp = hasArp OrElse result.FoundByArp OrElse Not String.IsNullOrWhiteSpace(result.MacAddress)
        If hasIcmp AndAlso hasArp Then
            Return "ICMP + ARP"
        ElseIf hasArp Then
            Return "ARP"
        Else
            Return "ICMP"
        End If
    End Function

    ''' <summary>
    ''' Stores only the latest values and marks them dirty, so many calls between timer ticks
    ''' collapse into a single UI update.
    ''' </summary>
    Private Sub UpdateScanProgressFromWorker(targetText As String, done As Integer, total As Integer)
        SyncLock _scanProgressLock
            _scanProgressTargetText = If(targetText, String.Empty)
            _scanProgressDone = done
            _scanProgressTotal = total
            _scanProgressDirty = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' Does nothing when no scan task ID is set. The task is looked up by source "StudioLocal" and
    ''' ID, and created at the top of the list when missing. Target, item name and start time are
    ''' fixed at creation, so later calls only change progress fields.
    ''' </summary>
    Private Sub AddOrUpdateLocalScanTask(targetText As String, hostCount As Integer, done As Integer, total As Integer, status As String, isFailed As Boolean, isTerminal As Boolean)
        If String.IsNullOrWhiteSpace(_scanTaskId) Then
            Return
        End If

        Dim task = _activeTasks.FirstOrDefault(Function(item) String.Equals(item.Source, "StudioLocal", StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(item.TaskId, _scanTaskId, StringComparison.OrdinalIgnoreCase))
        If task Is Nothing Then
            task = New ActiveTaskRow() With {
                .TaskId = _scanTaskId,
                .TaskType = "LAN Scan",
                .Direction = "Local",
                .Target = targetText,
                .ItemName = $"{hostCount} IPs",
                .Source = "StudioLocal",
                .StartedText = DateTimeOffset.UtcNow.ToLocalTime().ToString("g"),
                .CanRetry = False
            }
            _activeTasks.Insert(0, task)
        End If

        Dim percent As Decimal? = Nothing
        ' Percent is clamped to 0–100. For example, done 37 of total 200 gives 18.5, shown as
        ' "18.5%". A total of 0 leaves percent null and the text empty.
        If total > 0 Then
            percent = CDec(Math.Max(0.0, Math.Min(100.0, (CDbl(done) / CDbl(total)) * 100.0)))
        End If

        Dim updated = DateTimeOffset.UtcNow
        ' Completion time is stamped only on terminal updates, and the task becomes clearable at
        ' the same point.
        Dim completed As DateTimeOffset? = If(isTerminal, CType(updated, DateTimeOffset?), Nothing)
        Dim percentText = If(percent.HasValue, $"{percent.Value:0.##}%", String.Empty)
        task.CanClear = isTerminal
        ' The boolean arguments come from the flags: the first is set only while the task is
        ' neither terminal nor failed, the second is always False, the third mirrors isFailed, and
        ' the fourth is set only on a terminal update that did not fail.
        task.UpdateLocalTask(status,
                             percent,
                             percentText,
                             $"{_scanResponsiveCount} responsive host(s)",
                             Not isTerminal AndAlso Not isFailed,
                             False,
                             isFailed,
                             isTerminal AndAlso Not isFailed,
                             updated,
                             completed)

        RefreshActiveTaskViews()
    End Sub

    ''' <summary>
    ''' Both views over the active-task collection are refreshed, because its rows change in place,
    ''' and then the views' empty state, menu states and refresh cadence are updated.
    ''' </summary>
    Private Sub RefreshActiveTaskViews()
        _activeTaskView?.Refresh()
        _activeTaskPaneView?.Refresh()
        UpdateActiveTasksEmptyState()
        UpdateActiveTasksContextMenuStates(Nothing)
        UpdateActiveTasksRefreshCadence()
    End Sub

    ''' <summary>
    ''' Every scan input is locked while running so settings cannot change mid-scan. On stop, Start
    ''' is first enabled here, then the call to UpdateScanTargetValidation may disable it again if
    ''' the target is invalid.
    ''' </summary>
    Private Sub SetScanUiRunning(isRunning As Boolean)
        StartScanButton.IsEnabled = Not isRunning
        CancelScanButton.IsEnabled = isRunning
        ScanTargetComboBox.IsEnabled = Not isRunning
        ScanProfileComboBox.IsEnabled = Not isRunning
        ScanMaxConcurrencyBox.IsEnabled = Not isRunning
        ScanTimeoutBox.IsEnabled = Not isRunning
        HostNameLookupCheckBox.IsEnabled = Not isRunning
        HostNameTimeoutBox.IsEnabled = Not isRunning
        UpdateThemeControlsAvailability()
        UpdateScanRailProgressVisibility(isRunning)

        If ScanProgressBar IsNot Nothing Then
            ScanProgressBar.Visibility = If(isRunning, Visibility.Visible, Visibility.Collapsed)
            If Not isRunning Then
                ScanProgressBar.Value = 0
            End If
        End If

        If Not isRunning Then
            UpdateScanTargetValidation()
        End If
    End Sub

    ''' <summary>
    ''' Uses the same clamped percentage as the task row and feeds both the workspace bar and the
    ''' rail item. For example, done 250 of total 200 clamps to 100.
    ''' </summary>
    Private Sub UpdateScanProgressBar(done As Integer, total As Integer)
        Dim percent = 0.0
        If total > 0 Then
            percent = Math.Max(0.0, Math.Min(100.0, (CDbl(done) / CDbl(total)) * 100.0))
        End If

        If ScanProgressBar IsNot Nothing Then
            ScanProgressBar.Value = percent
        End If

        If _scanRailItem IsNot Nothing Then
            _scanRailItem.ScanProgressPercent = percent
        End If
    End Sub

    ''' <summary>
    ''' Hiding the rail progress also zeroes it, so the next scan does not briefly show the old
    ''' value.
    ''' </summary>
    Private Sub UpdateScanRailProgressVisibility(isRunning As Boolean)
        If _scanRailItem IsNot Nothing Then
            _scanRailItem.ScanProgressVisible = isRunning
            If Not isRunning Then
                _scanRailItem.ScanProgressPercent = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' The empty-state text is visible only when no rows exist.
    ''' </summary>
    Private Sub UpdateScanEmptyState()
        If ScanEmptyStateText IsNot Nothing Then
            ScanEmptyStateText.Visibility = If(_scanResults.Count = 0, Visibility.Visible, Visibility.Collapsed)
        End If
    End Sub

    ''' <summary>
    ''' When the cache exists but has no timestamp, the text says "unknown" instead of a date.
    ''' </summary>
    Private Sub UpdateOuiStatus()
        If OuiStatusText Is Nothing Then
            Return
        End If

        Dim status = _ouiService.GetStatus()
        If status.Exists Then
            Dim lastUpdated = If(status.LastUpdatedUtc.HasValue, status.LastUpdatedUtc.Value.ToLocalTime().ToString("g"), "unknown")
            OuiStatusText.Text = $"OUI cache: {status.EntryCount} prefixes, updated {lastUpdated}"
        Else
            OuiStatusText.Text = "OUI cache: not available"
        End If
    End Sub

    ''' <summary>
    ''' Re-runs the manufacturer lookup for every row that has a MAC, then re-applies device
    ''' matching, so rows reflect the current cache contents.
    ''' </summary>
    Private Sub RefreshVisibleScanManufacturers()
        For Each row In _scanResults
            If row Is Nothing OrElse String.IsNullOrWhiteSpace(row.MacAddress) Then
                Continue For
            End If

            row.Manufacturer = _ouiService.TryLookupManufacturer(row.MacAddress)
            ApplyKnownDeviceMatch(row)
        Next
    End Sub

    ''' <summary>
    ''' A right click selects the row under the pointer before the context menu opens, so menu
    ''' commands act on that row. A click outside any row leaves the selection unchanged.
    ''' </summary>
    Private Sub ScanResultsGrid_PreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim row = FindVisualParent(Of DataGridRow)(TryCast(e.OriginalSource, DependencyObject))
        If row Is Nothing Then
            Return
        End If

        row.IsSelected = True
        ScanResultsGrid.SelectedItem = row.Item
    End Sub

    ''' <summary>
    ''' Open Device is shown and enabled only when the selected row matched a device, meaning its ID
    ''' is not Guid.Empty.
    ''' </summary>
    Private Sub ScanResultsContextMenu_Opened(sender As Object, e As RoutedEventArgs)
        Dim selectedRow = TryCast(ScanResultsGrid.SelectedItem, ScanResultRow)
        Dim hasMatchedDevice = selectedRow IsNot Nothing AndAlso selectedRow.MatchedDeviceId <> Guid.Empty
        ScanResultsOpenDeviceMenuItem.IsEnabled = hasMatchedDevice
        ScanResultsOpenDeviceMenuItem.Visibility = If(hasMatchedDevice, Visibility.Visible, Visibility.Collapsed)
        PopulateScanExternalToolsMenu(selectedRow)
    End Sub

    ''' <summary>
    ''' The device is found by the matched ID among the loaded devices. If it is no longer in that
    ''' list, only the status text reports it.
    ''' </summary>
    Private Sub ScanResultsOpenDeviceMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Dim selectedRow = TryCast(ScanResultsGrid.SelectedItem, ScanResultRow)
        If selectedRow Is Nothing OrElse selectedRow.MatchedDeviceId = Guid.Empty Then
            Return
        End If

        Dim device = _devices.FirstOrDefault(Function(item) item.DeviceId = selectedRow.MatchedDeviceId)
        If device Is Nothing Then
            StatusText.Text = "Matched Alverix device is not currently loaded."
            Return
        End If

        OpenDeviceWindow(device)
    End Sub

    ''' <summary>
    ''' Moves the target to the front of the history: case-insensitive duplicates are removed, it is
    ''' inserted at index 0, and the list is trimmed to ten. With ten entries A–J, scanning "K"
    ''' gives K, A–I; scanning "c" replaces C and keeps ten entries.
    ''' </summary>
    Private Sub RememberSuccessfulScanTarget(targetText As String)
        If String.IsNullOrWhiteSpace(targetText) Then
            Return
        End If

        Dim normalized = targetText.Trim()
        For i = _scanRecentTargets.Count - 1 To 0 Step -1
            If String.Equals(_scanRecentTargets(i), normalized, StringComparison.OrdinalIgnoreCase) Then
                _scanRecentTargets.RemoveAt(i)
            End If
        Next

        _scanRecentTargets.Insert(0, normalized)
        While _scanRecentTargets.Count > 10
            _scanRecentTargets.RemoveAt(_scanRecentTargets.Count - 1)
        End While

        Dim settings = _settingsStore.Load()
        settings.LastSuccessfulScanTarget = normalized
        settings.RecentScanTargets = _scanRecentTargets.ToList()
        _settingsStore.Save(settings)

        ScanTargetComboBox.Text = normalized
        UpdateScanTargetValidation()
    End Sub

    ''' <summary>
    ''' Zero, negative numbers, non-numeric text, null and whitespace all return the fallback.
    ''' Surrounding spaces are trimmed, so " 64 " returns 64.
    ''' </summary>
    Private Shared Function ParsePositiveInteger(text As String, fallback As Integer) As Integer
        Dim value As Integer
        If Integer.TryParse(If(text, String.Empty).Trim(), value) AndAlso value > 0 Then
            Return value
        End If

        Return fallback
    End Function

    ''' <summary>
    ''' Shows only the packages panel. When the console is collapsed and the bottom host is empty,
    ''' the console pane is put back into it. Packages load from the server once per session state,
    ''' only when authenticated and not already loaded or loading; otherwise the list and details
    ''' are cleared and show connect prompts.
    ''' </summary>
    Private Sub ShowPackagesWorkspace()
        WorkspaceHeading.Text = "Packages"
        WorkspaceSubheading.Text = "Server package repository."
        WorkspaceSubheading.Visibility = Visibility.Visible
        RestoreActiveTasksPanelAfterTasksModule()
        If _consoleState = ConsoleDockState.Collapsed AndAlso BottomConsoleHost.Content Is Nothing Then
            BottomConsoleHost.Content = _consolePane
        End If
        UpdateLowerDockVisibility()
        DashboardPanel.Visibility = Visibility.Collapsed
        DeviceWorkspacePanel.Visibility = Visibility.Collapsed
        ActiveTasksPanel.Visibility = Visibility.Collapsed
        MonitorWorkspacePanel.Visibility = Visibility.Collapsed
        ScanWorkspacePanel.Visibility = Visibility.Collapsed
        SettingsPanel.Visibility = Visibility.Collapsed
        PackagesPanel.Visibility = Visibility.Visible
        DeploymentsPanel.Visibility = Visibility.Collapsed
        DeviceSearchPanel.Visibility = Visibility.Collapsed
        StatusText.Text = "Packages selected."
        RefreshPackageDrafts()
        If _connectionState = StudioAdminConnectionState.Authenticated AndAlso _adminConnection.IsAuthenticated Then
            If Not _packagesLoadedFromServer AndAlso Not _isLoadingPackages Then
                LoadPackagesAsync("", "")
                Return
            End If
        Else
            PackageStatusText.Text = "Connect to Alverix Server to browse packages."
            PackageListSummaryText.Text = "Unavailable"
            _packageSummaries.Clear()
            RebuildPackageRows(String.Empty, String.Empty)
            ClearPackageDetails("Package metadata", "Connect to Alverix Server to view package metadata.")
            UpdatePackageListEmptyState()
        End If
    End Sub

    ''' <summary>
    ''' The console and active-tasks panel are collapsed here. The overview control is created and
    ''' its handlers wired only on the first visit; later visits reuse it and call LoadAsync(False).
    ''' The connection token is taken when the control is created.
    ''' </summary>
    Private Sub ShowDeploymentsWorkspace()
        WorkspaceHeading.Text = "Deployments"
        WorkspaceSubheading.Text = "Package deployment overview."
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
        DeploymentsPanel.Visibility = Visibility.Visible
        DeviceSearchPanel.Visibility = Visibility.Collapsed
        StatusText.Text = "Deployments selected."
        If _deploymentsOverviewControl Is Nothing Then
            _deploymentsOverviewControl = New DeploymentsOverviewControl(_adminConnection, _permissions, _connectionCancellation.Token)
            AddHandler _deploymentsOverviewControl.OpenDeviceRequested, AddressOf Deployments_OpenDeviceRequested
            AddHandler _deploymentsOverviewControl.OpenGroupPackagesRequested, AddressOf Deployments_OpenGroupPackagesRequested
            AddHandler _deploymentsOverviewControl.OpenGroupPolicyRequested, AddressOf Deployments_OpenGroupPolicyRequested
            AddHandler _deploymentsOverviewControl.OpenPackageRequested, AddressOf Deployments_OpenPackageRequested
            AddHandler _deploymentsOverviewControl.OpenTaskRequested, AddressOf Deployments_OpenTaskRequested
            DeploymentsOverviewHost.Content = _deploymentsOverviewControl
        End If

        _deploymentsOverviewControl.LoadAsync(False)
    End Sub

    ''' <summary>
    ''' Opening packages needs a device-view permission and the installer-view permission. A plain
    ''' open needs only one of the two device-view permissions. Soft-deleted devices are treated as
    ''' not found.
    ''' </summary>
    Private Sub Deployments_OpenDeviceRequested(sender As Object, e As DeploymentDeviceNavigationEventArgs)
        If e Is Nothing Then
            Return
        End If

        If e.OpenPackages AndAlso (Not HasAnyPermission("studio.module.devices", "devices.view") OrElse Not HasAnyPermission("device.software_installer.view")) Then
            AlverixDialogService.ShowInfo(Me, "Open Device Packages", "You do not have permission to view device packages.")
            Return
        End If

        If Not e.OpenPackages AndAlso Not HasAnyPermission("studio.module.devices", "devices.view") Then
            AlverixDialogService.ShowInfo(Me, "Open Device", "You do not have permission to view devices.")
            Return
        End If

        Dim device = _devices.FirstOrDefault(Function(item) item.DeviceId = e.DeviceId AndAlso Not item.DeletedAt.HasValue)
        If device Is Nothing Then
            AlverixDialogService.ShowInfo(Me, "Open Device", "Device could not be opened. It may have been removed.")
            Return
        End If

        Dim window = OpenDeviceWindow(device)
        ' OpenDeviceWindow may return Nothing. The packages-page result decides which status text
        ' is shown.
        If e.OpenPackages AndAlso window IsNot Nothing Then
            If window.OpenPackagesPage() Then
                StatusText.Text = $"Device packages opened for {device.DeviceName}."
            Else
                StatusText.Text = $"Device opened for {device.DeviceName}. Package access is not available."
            End If

            Return
        End If

        StatusText.Text = $"Device opened for {device.DeviceName}."
    End Sub

    ''' <summary>
    ''' Both group requests share one helper. The Boolean marks the policy request (True) apart from
    ''' the packages request (False).
    ''' </summary>
    Private Sub Deployments_OpenGroupPackagesRequested(sender As Object, e As DeploymentGroupNavigationEventArgs)
        OpenDeploymentsGroupPackages(e, False)
    End Sub

    Private Sub Deployments_OpenGroupPolicyRequested(sender As Object, e As DeploymentGroupNavigationEventArgs)
        OpenDeploymentsGroupPackages(e, True)
    End Sub

End Class
End Namespace
