' Runs a local-network ICMP sweep from the main window and cleans up after it, and also refreshes
' the OUI vendor database. StartLocalScanAsync rejects a second start, finds the active local
' subnets, checks the target text against them, clamps the concurrency and timeout inputs, and
' resets the result state. It then awaits the scanner, which reports each probe result and its
' progress through callbacks. Buffered results are flushed to the UI by a timer. Hostname lookups
' are tracked in a dictionary of tasks and limited by a semaphore sized from the concurrency.
' Whether the scan completes, is cancelled or fails, the same cleanup then stops the timer,
' releases the token source, waits for any leftover lookups, disposes the semaphore and re-enables
' the UI.
Imports System.Net.Sockets
Imports System.Windows
Imports System.Windows.Controls
Imports Alverix.Studio.Services
Imports Alverix.Studio.Views
Imports Alverix.Studio.Views.Scan

Namespace Shell


    Partial Public Class MainWindow
        Inherits Window


        Private Async Function StartLocalScanAsync() As Task

            ' Both guards are needed: _scanStartInProgress covers the period before the token
            ' source exists, and _scanCancellation covers a scan that is already running.
            If Me._scanStartInProgress OrElse Me._scanCancellation IsNot Nothing Then
                Me.StatusText.Text = "A scan is already running."
                Return
            End If

            ' These stay set until the shared cleanup at the end, or until an early return resets
            ' them.
            Me._scanStartInProgress = True
            Me.StartScanButton.IsEnabled = False

            ' Null combo text becomes an empty string, so the parser always gets a trimmed string.
            Dim requestedTargetText = (If(Me.ScanTargetComboBox.Text, String.Empty)).Trim()

            Dim localSubnets As List(Of LocalIpv4Subnet)

            ' A failure here has changed nothing except the start flag. So resetting that flag and
            ' recomputing validation is enough to undo it.
            Try
                localSubnets = Me._scanSubnetService.GetActiveLocalSubnets()
            Catch ex As Exception
                Me.StatusText.Text = $"Local subnet discovery failed: {ex.Message}"
                Me._scanStartInProgress = False
                Me.UpdateScanTargetValidation()
                Return
            End Try

            ' The local subnets and 4096 go to the parser together with the text. An invalid
            ' result is undone the same way as a discovery failure.
            Dim parseResult = Me._scanTargetParser.ParseAndValidate(requestedTargetText, localSubnets, 4096)

            If Not parseResult.IsValid Then
                Me.StatusText.Text = parseResult.Message
                Me._scanStartInProgress = False
                Me.UpdateScanTargetValidation()
                Return
            End If

            ' The fallback is ScanResultFlushBatchSize, and the value is clamped to 1–256. For
            ' example, 1000 becomes 256 and 0 becomes 1.
            Dim maxConcurrency = ParsePositiveInteger(Me.ScanMaxConcurrencyBox.Text, ScanResultFlushBatchSize)
            maxConcurrency = Math.Max(1, Math.Min(256, maxConcurrency))

            ' The fallback is 800 ms, clamped to 100–10000. For example, 50 becomes 100.
            Dim icmpTimeoutMilliseconds = ParsePositiveInteger(Me.ScanTimeoutBox.Text, 800)
            icmpTimeoutMilliseconds = Math.Max(100, Math.Min(10000, icmpTimeoutMilliseconds))

            Me._hostNameLookupEnabled = If(Me.HostNameLookupCheckBox IsNot Nothing, Me.HostNameLookupCheckBox.IsChecked.GetValueOrDefault(False), False)
            ' The hostname timeout falls back to 1000 and is clamped to 250–10000 ms.
            Me._hostNameLookupTimeoutMilliseconds =
        Math.Max(250, Math.Min(10000, ParsePositiveInteger(Me.HostNameTimeoutBox.Text, 1000)))
            ' The clamped values are written back, so the boxes show what the scan actually uses.
            Me.ScanMaxConcurrencyBox.Text = maxConcurrency.ToString()
            Me.ScanTimeoutBox.Text = icmpTimeoutMilliseconds.ToString()

            If Me.HostNameTimeoutBox IsNot Nothing Then
                Me.HostNameTimeoutBox.Text = Me._hostNameLookupTimeoutMilliseconds.ToString()
            End If

            ' Rows, pending batches and lookup tasks from the previous scan are dropped. The
            ' known-device index is rebuilt from the current _devices.
            Me._scanResults.Clear()
            Me._scanResultRowsByIp.Clear()
            Me.ClearPendingScanResults()
            Me._scanKnownDeviceIndex = Me._knownDeviceMatcher.CreateIndex(Me._devices)
            Me._hostNameLookupTasks.Clear()

            If Me._hostNameLookupSemaphore IsNot Nothing Then
                Me._hostNameLookupSemaphore.Dispose()
            End If

            ' The permit count is maxConcurrency \ 4, raised to at least 4 and capped at 32. For
            ' example, 256 gives 64, then 32; 40 gives 10; 8 gives 2, then 4.
            Me._hostNameLookupSemaphore = New System.Threading.SemaphoreSlim(
        Math.Max(1, Math.Min(32, Math.Max(4, maxConcurrency \ 4))),
        Math.Max(1, Math.Min(32, Math.Max(4, maxConcurrency \ 4))))
            Me._scanResponsiveCount = 0
            Me.ResetScanProgressState(requestedTargetText)
            Me.UpdateScanEmptyState()
            ' The source is linked to the connection token, so cancelling the connection also
            ' cancels the scan.
            Me._scanCancellation = System.Threading.CancellationTokenSource.CreateLinkedTokenSource(
        Me._connectionCancellation.Token)
            ' The same TaskId appears in the start and end log lines, which pairs them.
            Me._scanTaskId = Guid.NewGuid().ToString("D")
            Me._scanStartedAtUtc = DateTimeOffset.UtcNow

            MainWindow.Logger.Info(
        "Studio network scan started. TaskId={0}; Target={1}; Hosts={2}; MaxConcurrency={3}; IcmpTimeoutMs={4}; HostnameLookup={5}; HostnameTimeoutMs={6}; KnownDevices={7}; KnownMacs={8}; KnownIps={9}",
        Me._scanTaskId,
        requestedTargetText,
        parseResult.HostCount,
        maxConcurrency,
        icmpTimeoutMilliseconds,
        Me._hostNameLookupEnabled,
        Me._hostNameLookupTimeoutMilliseconds,
        Me._devices.Count,
        (Me._scanKnownDeviceIndex?.MacDevices?.Count).GetValueOrDefault(),
        (Me._scanKnownDeviceIndex?.IpDevices?.Count).GetValueOrDefault())

            Me.AddOrUpdateLocalScanTask(requestedTargetText, parseResult.HostCount, 0, parseResult.HostCount, "Running", False, False)

            Me.SetScanUiRunning(True)
            Me._scanUiFlushTimer.Start()

            ' Math.Max keeps the maximum above zero when the host count is 0.
            Me.UpdateScanProgressBar(0, Math.Max(1, parseResult.HostCount))
            Me.StatusText.Text = $"Scanning {parseResult.HostCount} IP address(es)..."

            Try
                Await Me._icmpScanner.ScanAsync(
            parseResult.Ranges,
            maxConcurrency,
            icmpTimeoutMilliseconds,
            AddressOf Me.AddScanProbeResultFromWorker,
            Sub(processed, total) Me.UpdateScanProgressFromWorker(requestedTargetText, processed, total),
            Me._scanCancellation.Token)

                ' A forced flush puts every buffered result on screen before the hostname phase or
                ' the completion status.
                Me.FlushScanUiChanges(True)

                If Me._hostNameLookupEnabled Then
                    ' The scan token is passed, so a cancellation during lookups ends up in the
                    ' OperationCanceledException handler.
                    Await Me.WaitForHostNameLookupsAsync(requestedTargetText, parseResult.HostCount, Me._scanCancellation.Token)
                End If

                ' The target is remembered only on this success path.
                Me.RememberSuccessfulScanTarget(requestedTargetText)
                Me.ScanTargetComboBox.Text = requestedTargetText
                Me.AddOrUpdateLocalScanTask(
            requestedTargetText,
            parseResult.HostCount,
            parseResult.HostCount,
            parseResult.HostCount,
            "Completed",
            False,
            True)
                Me.UpdateScanProgressBar(parseResult.HostCount, parseResult.HostCount)
                Me.StatusText.Text = $"Scan complete. {Me._scanResponsiveCount} responsive host(s)."
            Catch ex As OperationCanceledException
                Me.FlushScanUiChanges(True)
                Me.AddOrUpdateLocalScanTask(
            requestedTargetText,
            parseResult.HostCount,
            Me._scanResults.Count,
            parseResult.HostCount,
            "Cancelled",
            False,
            True)
                Me.StatusText.Text = $"Scan cancelled. {Me._scanResponsiveCount} responsive host(s) found."
            Catch ex As Exception
                Me.FlushScanUiChanges(True)
                Me.AddOrUpdateLocalScanTask(
            requestedTargetText,
            parseResult.HostCount,
            Me._scanResults.Count,
            parseResult.HostCount,
            $"Failed: {ex.Message}",
            True,
            True)
                Me.StatusText.Text = $"Scan failed: {ex.Message}"
            End Try

            ' The cleanup below runs after any of the three outcomes above, once their final flush
            ' is done.
            Me._scanUiFlushTimer.Stop()

            ' Nulling the source, together with the flag reset at 170, lets a new scan start.
            Me._scanCancellation.Dispose()
            Me._scanCancellation = Nothing
            ' The dictionary is snapshotted and cleared, and the snapshot is awaited before the
            ' semaphore is disposed.
            Dim hostNameLookupTasksToWaitFor = Me._hostNameLookupTasks.Values.ToList()
            Me._hostNameLookupTasks.Clear()
            Await MainWindow.WaitForHostNameLookupTasksToFinishAsync(hostNameLookupTasksToWaitFor)

            If Me._hostNameLookupSemaphore IsNot Nothing Then
                Me._hostNameLookupSemaphore.Dispose()
                Me._hostNameLookupSemaphore = Nothing
            End If

            Me._scanStartInProgress = False
            Me.SetScanUiRunning(False)
            Me._scanKnownDeviceIndex = Nothing

            Me.ScanTargetComboBox.Text = requestedTargetText
            Me.UpdateScanTargetValidation()
            Me.RefreshActiveTaskViews()
            ' PendingHostnames is read after the clear at 162, so it counts only tasks added since
            ' then.
            MainWindow.Logger.Info(
        "Studio network scan ended. TaskId={0}; Target={1}; ResponsiveHosts={2}; PendingResults={3}; PendingHostnames={4}",
        Me._scanTaskId,
        requestedTargetText,
        Me._scanResponsiveCount,
        Me._pendingScanResults.Count,
        Me._hostNameLookupTasks.Count)
        End Function

        ''' <summary>
        ''' The method loops because the dictionary can gain tasks while it awaits. Each pass
        ''' snapshots the tasks, updates the status and awaits them all, and it returns once a
        ''' snapshot is empty. A faulted lookup is rethrown by WhenAll into the caller's general
        ''' catch.
        ''' </summary>
        Private Async Function WaitForHostNameLookupsAsync(targetText As String, hostCount As Integer, cancellationToken As System.Threading.CancellationToken) As Task

            cancellationToken.ThrowIfCancellationRequested()

            While True

                Dim activeTasks = Me._hostNameLookupTasks.Values.ToList()

                If activeTasks.Count = 0 Then
                    Return
                End If

                Me.StatusText.Text = $"Resolving hostnames... {activeTasks.Count} lookup(s) pending."
                Me.AddOrUpdateLocalScanTask(
            targetText,
            hostCount,
            hostCount,
            hostCount,
            "Resolving hostnames",
            False,
            False)

                Await Task.WhenAll(activeTasks)
                cancellationToken.ThrowIfCancellationRequested()

            End While

        End Function

        ''' <summary>
        ''' A null sequence and null entries are both tolerated. Cancellation, disposal and
        ''' invalid-operation exceptions are swallowed so the cleanup can finish, while any other
        ''' exception still propagates.
        ''' </summary>
        Private Shared Async Function WaitForHostNameLookupTasksToFinishAsync(tasks As IEnumerable(Of Task)) As Task

            Dim activeTasks = If(tasks, Enumerable.Empty(Of Task)()).
            Where(Function(task) task IsNot Nothing).
            ToList()

            If activeTasks.Count = 0 Then
                Return
            End If

            Try
                Await Task.WhenAll(activeTasks)
            Catch ex As OperationCanceledException
            Catch ex As ObjectDisposedException
            Catch ex As InvalidOperationException
            End Try

        End Function

        Private Async Sub RefreshOuiButton_Click(sender As Object, e As RoutedEventArgs)

            ' The flag and the disabled button both stop overlapping refreshes.
            If Me._isRefreshingOui Then
                Return
            End If

            Me._isRefreshingOui = True
            Me.RefreshOuiButton.IsEnabled = False
            Me.RefreshOuiButton.Content = "Refreshing..."
            Me.OuiRefreshStatusText.Text = "Downloading IEEE OUI database..."

            Try

                ' The connection token is used, so closing the connection cancels the download.
                Dim result = Await Me._ouiService.RefreshAsync(Me._connectionCancellation.Token)
                Me.OuiRefreshStatusText.Text = result.Message
                Me.UpdateOuiStatus()

                If result.Success Then
                    ' Manufacturer names in the visible rows are recomputed only after a
                    ' successful refresh.
                    Me.RefreshVisibleScanManufacturers()
                End If

            Finally
                ' The Finally block restores the button even when RefreshAsync throws.
                Me._isRefreshingOui = False
                Me.RefreshOuiButton.Content = "Refresh OUI Database"
                Me.RefreshOuiButton.IsEnabled = True
            End Try

        End Sub

    End Class

End Namespace
