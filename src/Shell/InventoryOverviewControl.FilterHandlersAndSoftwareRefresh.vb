' Filter, search and view-mode events on the inventory panel are routed here to the refresh method
' of the section named by _activeSection. Each handler checks that section first, so events from
' controls of an inactive section do nothing. Refreshes fetch rows from the server through
' _connection and refill the collections shown in _aggregateGrid. RefreshSoftwareAsync uses a
' generation counter so that only the newest call applies its rows and status. Cancellation
' propagates to the caller, while other load failures become status text or are absorbed.
Imports System.Net.Sockets
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services

Namespace Shell

Partial Friend Class InventoryOverviewControl
    Inherits UserControl

    Private Async Sub ChangesSearchDebounceTimer_Tick(sender As Object, e As EventArgs)
        ' The timer is stopped first so one pause in typing causes one refresh; it returns early
        ' if the user has left the Changes section.
        _changesSearchDebounceTimer.Stop()
        If Not String.Equals(_activeSection, SectionChanges, StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        Await RefreshChangesAsync(CancellationToken.None)
    End Sub

    Private Async Sub ClearFilters_Click(sender As Object, e As RoutedEventArgs)
        ' The current view's filters are cleared, then only the active section's own controls are
        ' reset; the Changes date range goes back to its third entry, not the first.
        GetFiltersForCurrentView().Clear()
        If String.Equals(_activeSection, SectionChanges, StringComparison.OrdinalIgnoreCase) Then
            _changesSearchBox.Text = String.Empty
            _changesDateRangeBox.SelectedIndex = 2
            _changesAreaBox.SelectedIndex = 0
            _changesTypeBox.SelectedIndex = 0
            ' Columns are rebuilt before the refresh so the reloaded rows appear under the reset
            ' layout.
            RebuildAggregateColumns()
            Await RefreshChangesAsync(CancellationToken.None)
        ElseIf String.Equals(_activeSection, SectionSoftware, StringComparison.OrdinalIgnoreCase) Then
            _softwareSearchBox.Text = String.Empty
            _softwareStatusBox.SelectedIndex = 0
            RebuildAggregateColumns()
            Await RefreshSoftwareAsync(CancellationToken.None)
        Else
            _hardwareSearchBox.Text = String.Empty
            RebuildAggregateColumns()
            Await RefreshHardwareAsync(CancellationToken.None)
        End If
    End Sub

    Private Async Sub SoftwareViewModeBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If String.Equals(_activeSection, SectionSoftware, StringComparison.OrdinalIgnoreCase) Then
            ConfigureSoftwareView()
            Await RefreshSoftwareAsync(CancellationToken.None)
        End If
    End Sub

    Private Async Sub HardwareComponentBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If String.Equals(_activeSection, SectionHardware, StringComparison.OrdinalIgnoreCase) Then
            ' Rows and selection from the previous component are dropped before the view is
            ' reconfigured, so stale rows and details are not shown while the new refresh runs.
            _hardwareRows.Clear()
            _selectedHardwareRow = Nothing
            _aggregateGrid.SelectedItem = Nothing
            ShowDetailsPlaceholder()
            ConfigureHardwareView()
            Await RefreshHardwareAsync(CancellationToken.None)
        End If
    End Sub

    Private Async Sub ChangesFilterBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If String.Equals(_activeSection, SectionChanges, StringComparison.OrdinalIgnoreCase) Then
            Await RefreshChangesAsync(CancellationToken.None)
        End If
    End Sub

    Private Async Function LoadExposureGroupsAsync(cancellationToken As CancellationToken) As Task
        ' Loading is skipped only when the flag is set and the box has items; after a failed load
        ' the box stays empty, so a later call tries again.
        If _exposureGroupsLoaded AndAlso _exposureGroupBox.Items.Count > 0 Then
            Return
        End If

        Try
            Dim dto = Await _connection.GetGroupListAsync(cancellationToken)
            ' The typed text is saved because clearing Items can change Text; it is restored after
            ' refilling.
            Dim selectedValue = _exposureGroupBox.Text
            ' A group with a blank FullPath falls back to its Name, blank results are dropped, and
            ' names differing only in case, such as "Lab" and "lab", are kept once.
            Dim groups = (dto.Groups _
                         .Select(Function(group) If(String.IsNullOrWhiteSpace(group.FullPath), group.Name, group.FullPath)) _
                         .Where(Function(groupName) Not String.IsNullOrWhiteSpace(groupName)) _
                         .Distinct(StringComparer.OrdinalIgnoreCase) _
                         .OrderBy(Function(groupName) groupName, StringComparer.CurrentCultureIgnoreCase) _
                         .ToList())

            _exposureGroupBox.Items.Clear()
            For Each groupName In groups
                _exposureGroupBox.Items.Add(groupName)
            Next

            _exposureGroupBox.Text = selectedValue
            _exposureGroupsLoaded = True
        Catch ex As OperationCanceledException
            ' Cancellation is rethrown so the caller stops, unlike other failures.
            Throw
        Catch
            ' Search by group still works with free text. Do not block the
            ' filter panel if the server is old or temporarily unavailable.
            _exposureGroupsLoaded = True
        End Try
    End Function

    Private Async Function RefreshSoftwareAsync(cancellationToken As CancellationToken) As Task
        ' Each call takes the next generation number: if call A gets 5 and call B gets 6 before
        ' A's response arrives, A sees 5 <> 6 and discards its result.
        Dim refreshGeneration As Integer = _softwareRefreshGeneration + 1
        _softwareRefreshGeneration = refreshGeneration
        ' The selection is captured before the await, since the grid can change while the request
        ' is pending.
        Dim previouslySelected = _selectedSoftwareRow
        _statusText.Text = "Loading software inventory..."

        Dim response As InventorySoftwareAggregateResponseDto
        Try
            response = Await _connection.GetInventorySoftwareAggregateAsync(
                New InventorySoftwareAggregateRequestDto With {
                    .SearchText = _softwareSearchBox.Text,
                    .StatusFilter = SelectedComboText(_softwareStatusBox),
                    .ViewMode = SelectedSoftwareViewMode()
                }, cancellationToken)
        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            ' An error message is shown only if no newer refresh has started meanwhile.
            If refreshGeneration = _softwareRefreshGeneration Then
                _statusText.Text = "Could not load software inventory: " & ex.Message
            End If
            Return
        End Try

        If refreshGeneration <> _softwareRefreshGeneration Then
            Return
        End If

        _softwareRows.Clear()
        For Each item In response.Items
            _softwareRows.Add(item)
        Next

        ' Sorting happens before the selection is restored so the grid selects the row in its
        ' final order.
        ApplyDefaultAggregateSort()

        ' The previous row is found again by SoftwareRowsMatch, compared without case, not by
        ' reference.
        Dim previousSelection = _softwareRows.FirstOrDefault(Function(item) SoftwareRowsMatch(item, previouslySelected))

        If previousSelection IsNot Nothing Then
            _selectedSoftwareRow = previousSelection
            _aggregateGrid.SelectedItem = previousSelection
        Else
            _selectedSoftwareRow = Nothing
            _aggregateGrid.SelectedItem = Nothing
            ShowDetailsPlaceholder()
        End If
        ' Status text is built from the final row count, with separate wording for no data and no
        ' matches.
        _statusText.Text = BuildAggregateStatusText(SectionSoftware, _softwareRows.Count,
                                                    "No software inventory found.",
                                                    "No software rows match the current filters.")
    End Function

End Class

End Namespace
