' Loads the hardware, changes and exposure result lists for the inventory overview, and the device
' lists shown when a software or hardware row is opened, all through async calls on _connection.
' Each loader replaces the contents of a shared row collection, reapplies the default sort, then
' restores or clears the grid selection and details pane. Hardware and changes refreshes use
' generation counters so that only the newest request updates the UI. Cancellation is rethrown to
' the caller, and other failures become status text.
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports Alverix.Protocol.Admin
Imports MessageBox = System.Windows.MessageBox

Namespace Shell
    Partial Friend Class InventoryOverviewControl
        Inherits UserControl

        Private Async Function RefreshHardwareAsync(cancellationToken As CancellationToken) As Task
            ' Each call takes the next generation number, for example 5 while an older call still
            ' holds 4, so when the older call resumes it sees 4 <> 5 and leaves the UI alone.
            Dim requestId = _hardwareRefreshGeneration + 1
            _hardwareRefreshGeneration = requestId
            ' The selection is captured before the await because a newer call or user action may
            ' change _selectedHardwareRow while the request is in flight.
            Dim selectedRow = _selectedHardwareRow
            _statusText.Text = "Loading hardware inventory..."

            Dim response As InventoryHardwareAggregateResponseDto
            Try
                response = Await _connection.GetInventoryHardwareAggregateAsync(New InventoryHardwareAggregateRequestDto With {
                    .ComponentType = SelectedComboText(_hardwareComponentBox),
                    .SearchText = _hardwareSearchBox.Text
                }, cancellationToken)
            Catch ex As OperationCanceledException
                ' Cancellation is rethrown rather than reported, so the "Loading..." text stays
                ' and the caller decides what cancellation means.
                Throw
            Catch ex As Exception
                ' A failed request only writes its error if no newer refresh has started, so a
                ' stale failure cannot overwrite a newer request's status.
                If requestId = _hardwareRefreshGeneration Then _statusText.Text = "Could not load hardware inventory: " & ex.Message
                Return
            End Try

            ' The same stale check runs after a successful response, before any shared collection
            ' is touched.
            If requestId <> _hardwareRefreshGeneration Then Return
            _hardwareRows.Clear()

            For Each item In response.Items
                _hardwareRows.Add(item)
            Next

            ' The sort is reapplied after every item is added, so the grid shows the default order
            ' for the new rows.
            ApplyDefaultAggregateSort()

            ' Rows are replaced with new objects, so the earlier selection is found again by
            ' HardwareRowsMatch. If none matches, the details pane goes back to the placeholder.
            Dim selection = _hardwareRows.FirstOrDefault(Function(candidate) HardwareRowsMatch(candidate, selectedRow))
            If selection IsNot Nothing Then
                _selectedHardwareRow = selection
                _aggregateGrid.SelectedItem = selection
            Else
                _selectedHardwareRow = Nothing
                _aggregateGrid.SelectedItem = Nothing
                ShowDetailsPlaceholder()
            End If

            ' The status is built from the final row count, with separate texts passed for the
            ' no-data and no-match cases.
            _statusText.Text = BuildAggregateStatusText(SectionHardware, _hardwareRows.Count, "No hardware inventory found.", "No hardware rows match the current filters.")
        End Function

        Private Async Function RefreshChangesAsync(cancellationToken As CancellationToken) As Task
            ' Changes use their own counter, so a hardware refresh never invalidates a changes
            ' refresh, and the reverse is also true.
            Dim requestId = _changesRefreshGeneration + 1
            _changesRefreshGeneration = requestId
            Dim selectedRow = _selectedChangeRow
            ' The date range is read before the await, and its Item1 and Item2 become the
            ' request's FromUtc and ToUtc bounds.
            Dim dateRange = GetSelectedChangesDateRange()
            _statusText.Text = "Loading inventory changes..."

            Dim response As InventoryChangesResponseDto
            Try
                response = Await _connection.GetInventoryChangesAsync(New InventoryChangesRequestDto With {
                    .FromUtc = dateRange.Item1,
                    .ToUtc = dateRange.Item2,
                    .Area = SelectedComboText(_changesAreaBox),
                    .ChangeType = SelectedComboText(_changesTypeBox),
                    .SearchText = _changesSearchBox.Text
                }, cancellationToken)
            Catch ex As OperationCanceledException
                Throw
            Catch ex As Exception
                If requestId = _changesRefreshGeneration Then _statusText.Text = "Could not load inventory changes: " & ex.Message
                Return
            End Try

            If requestId <> _changesRefreshGeneration Then Return
            _changeRows.Clear()

            For Each item In response.Items
                _changeRows.Add(item)
            Next

            ApplyDefaultAggregateSort()

            ' As for hardware, the earlier change row is matched by ChangeRowsMatch among the new
            ' objects. If none matches, the details pane is cleared.
            Dim selection = _changeRows.FirstOrDefault(Function(candidate) ChangeRowsMatch(candidate, selectedRow))
            If selection IsNot Nothing Then
                _selectedChangeRow = selection
                _aggregateGrid.SelectedItem = selection
            Else
                _selectedChangeRow = Nothing
                _aggregateGrid.SelectedItem = Nothing
                ShowDetailsPlaceholder()
            End If

            ' The same message is passed for both empty cases, so the status does not tell the
            ' user whether filters caused an empty result.
            _statusText.Text = BuildAggregateStatusText(SectionChanges, _changeRows.Count, "No changes found for the selected filters.", "No changes found for the selected filters.")
        End Function

        Private Async Function LookupExposureAsync(cancellationToken As CancellationToken) As Task
            Dim fromUtc As DateTimeOffset
            Dim toUtc As DateTimeOffset
            ' The uninitialized bounds are passed to ValidateExposureLookup and later sent as the
            ' request range. A non-blank return is treated as an error message and ends the lookup
            ' before any request is made.
            Dim validationError = ValidateExposureLookup(fromUtc, toUtc)
            If Not String.IsNullOrWhiteSpace(validationError) Then
                _statusText.Text = validationError
                ShowDetailsPlaceholder()
                Return
            End If

            _statusText.Text = "Looking up software exposure..."

            Try
                ' Unchecked or indeterminate include boxes are sent as False, because
                ' GetValueOrDefault maps a Nothing IsChecked to False.
                Dim response = Await _connection.LookupInventoryExposureAsync(New InventoryExposureLookupRequestDto With {
                    .SoftwareContains = _exposureSoftwareBox.Text,
                    .PublisherContains = _exposurePublisherBox.Text,
                    .VersionText = _exposureVersionBox.Text,
                    .VersionMatchMode = SelectedComboText(_exposureVersionModeBox),
                    .GroupContains = GetExposureGroupText(),
                    .FromUtc = fromUtc,
                    .ToUtc = toUtc,
                    .IncludeCurrent = _exposureIncludeCurrentBox.IsChecked.GetValueOrDefault(),
                    .IncludeRemoved = _exposureIncludeRemovedBox.IsChecked.GetValueOrDefault()
                }, cancellationToken)

                ' The rows are cleared only after a response arrives, so a failed lookup keeps the
                ' previous exposure results on screen.
                _exposureRows.Clear()

                For Each item In response.Items
                    _exposureRows.Add(item)
                Next

                ApplyDefaultAggregateSort()
                ' Unlike the refreshes, a lookup never restores the earlier selection. The grid
                ' and details pane always reset.
                _selectedExposureRow = Nothing
                _aggregateGrid.SelectedItem = Nothing
                ShowDetailsPlaceholder()
                _statusText.Text = If(_exposureRows.Count = 0,
                    "No exposure results found.",
                    $"Exposure results: {_exposureRows.Count}")
            Catch ex As OperationCanceledException
                ' Rethrown so cancellation reaches the caller instead of showing as a lookup
                ' failure.
                Throw
            Catch ex As Exception
                _statusText.Text = $"Exposure lookup failed. {ex.Message}"
            End Try
        End Function

        ''' <summary>
        ''' The details pane is filled at once from the row itself, so the user sees fields while
        ''' the device request runs.
        ''' </summary>
        Private Async Function LoadSoftwareDetailsAsync(row As InventorySoftwareAggregateItemDto, cancellationToken As CancellationToken) As Task
            ConfigureSoftwareDetailsGrid()
            ShowDetailsContent()
            _detailsTitleText.Text = If(String.IsNullOrWhiteSpace(row.Software), "(Unknown software)", row.Software)
            ' Nothing is passed for the device list here. The fields are built again after the
            ' devices load.
            SetDetailsFields(BuildSoftwareDetailsFields(row, Nothing))
            ShowDeviceState("Loading affected devices...", False)
            _statusText.Text = $"Loading devices for {DisplayValue(row.Software)}..."

            Try
                ' Version is sent only in product-versions mode. Otherwise an empty string is
                ' sent, so the devices are not limited to the row's version.
                Dim response = Await _connection.GetInventorySoftwareDevicesAsync(New InventorySoftwareDevicesRequestDto With {
                    .Software = row.Software,
                    .Publisher = row.Publisher,
                    .Version = If(IsSoftwareProductVersionsMode(), row.Version, String.Empty),
                    .StatusFilter = SelectedComboText(_softwareStatusBox)
                }, cancellationToken)

                ' The full response is kept in _softwareAllDeviceRows, and the status count
                ' reports _softwareDeviceRows after ApplyDeviceSearch, not the full list size.
                _softwareAllDeviceRows.Clear()
                _softwareAllDeviceRows.AddRange(response.Items)
                SetDetailsFields(BuildSoftwareDetailsFields(row, _softwareAllDeviceRows))
                ApplyDeviceSearch()
                _statusText.Text = $"Devices for {DisplayValue(row.Software)}: {_softwareDeviceRows.Count}"
            Catch ex As OperationCanceledException
                Throw
            Catch ex As Exception
                ' Both device lists are cleared on failure, so devices from a previously opened
                ' row do not remain under the new title.
                _softwareAllDeviceRows.Clear()
                _softwareDeviceRows.Clear()
                ShowDeviceState($"Could not load affected devices. {ex.Message}", False)
                _statusText.Text = "Software device list failed to load."
            End Try
        End Function

        Private Async Function LoadHardwareDetailsAsync(row As InventoryHardwareAggregateItemDto, cancellationToken As CancellationToken) As Task
            ConfigureHardwareDetailsGrid()
            ShowDetailsContent()
            ' When Component is blank the title falls back to the component type, shown through
            ' DisplayValue.
            _detailsTitleText.Text = If(String.IsNullOrWhiteSpace(row.Component), DisplayValue(row.ComponentType), row.Component)
            SetDetailsFields(BuildHardwareDetailsFields(row))
            ShowDeviceState("Loading affected devices...", False)
            _statusText.Text = $"Loading devices for {DisplayValue(row.Component)}..."

            Try
                ' Every identifying field of the aggregate row is sent back, so the server can
                ' find the devices behind that exact row.
                Dim response = Await _connection.GetInventoryHardwareDevicesAsync(New InventoryHardwareDevicesRequestDto With {
                    .ComponentType = row.ComponentType,
                    .Component = row.Component,
                    .Manufacturer = row.Manufacturer,
                    .Model = row.Model,
                    .Value1 = row.Value1,
                    .Value2 = row.Value2
                }, cancellationToken)

                _hardwareAllDeviceRows.Clear()
                _hardwareAllDeviceRows.AddRange(response.Items)
                ' Unlike the software path, the detail fields are not rebuilt once the device list
                ' arrives.
                ApplyDeviceSearch()
                _statusText.Text = $"Devices for {DisplayValue(row.Component)}: {_hardwareDeviceRows.Count}"
            Catch ex As OperationCanceledException
                Throw
            Catch ex As Exception
                ' Clearing both collections mirrors the software failure path and leaves only the
                ' error state visible.
                _hardwareAllDeviceRows.Clear()
                _hardwareDeviceRows.Clear()
                ShowDeviceState($"Could not load affected devices. {ex.Message}", False)
                _statusText.Text = "Hardware device list failed to load."
            End Try
        End Function

    End Class

End Namespace
