' Routes the inventory overview's UI events to section-specific view setup and data loads. Picking
' a section reconfigures the shared aggregate grid. For most sections it fetches data only when
' that section's row collection is empty, but exposure lookup reloads its groups on every pick.
' Picking a grid row dispatches on _activeSection, stores the typed row in the matching
' selected-row field, and shows either details or a placeholder. Refresh buttons and the two
' search debounce timers reuse the same refresh methods, each with CancellationToken.None.
Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Alverix.Protocol.Admin
Imports NLog
Imports WpfHorizontalAlignment = System.Windows.HorizontalAlignment
Imports WpfBrushes = System.Windows.Media.Brushes
Imports WpfTextAlignment = System.Windows.TextAlignment

Namespace Shell

Partial Friend Class InventoryOverviewControl
    Inherits UserControl

    Private Async Sub SectionList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' A key that matches none of the compared sections, including an empty selection, falls
        ' through to the software view as the default.
        Dim selectedSectionKey As String = Convert.ToString(_sectionList.SelectedItem, CultureInfo.InvariantCulture)

        If String.Equals(selectedSectionKey, SectionHardware, StringComparison.OrdinalIgnoreCase) Then
            ConfigureHardwareView()

            ' Rows that are already loaded are kept, so switching back to this section does not
            ' refetch. The refresh button reloads them.
            If _hardwareRows.Count = 0 Then
                Await RefreshHardwareAsync(CancellationToken.None)
            End If

            Return
        End If

        If String.Equals(selectedSectionKey, SectionChanges, StringComparison.OrdinalIgnoreCase) Then
            ConfigureChangesView()

            If _changeRows.Count = 0 Then
                Await RefreshChangesAsync(CancellationToken.None)
            End If

            Return

        End If

        If String.Equals(selectedSectionKey, SectionExposureLookup, StringComparison.OrdinalIgnoreCase) Then
            ConfigureExposureLookupView()
            ' Unlike the other sections, exposure groups are loaded on every selection, whatever
            ' was loaded before.
            Await LoadExposureGroupsAsync(CancellationToken.None)
            Return
        End If

        ConfigureSoftwareView()

        If _softwareRows.Count = 0 Then
            Await RefreshSoftwareAsync(CancellationToken.None)
        End If
    End Sub
    Private Async Sub AggregateGrid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Dispatch reads _activeSection rather than the section list. Any value other than
        ' changes, exposure lookup or hardware is handled as software.
        If String.Equals(_activeSection, SectionChanges, StringComparison.OrdinalIgnoreCase) Then
            ' TryCast gives Nothing when no row is selected or the grid holds another row type.
            ' The field is then cleared before the placeholder is shown.
            Dim selectedChange As InventoryChangeItemDto = TryCast(_aggregateGrid.SelectedItem, InventoryChangeItemDto)
            _selectedChangeRow = selectedChange

            If selectedChange Is Nothing Then
                ShowDetailsPlaceholder()
                Return
            End If

            ' Change and exposure details are built straight from the row, while hardware and
            ' software details are loaded asynchronously.
            ShowChangeDetails(selectedChange)
            Return

        End If

        If String.Equals(_activeSection, SectionExposureLookup, StringComparison.OrdinalIgnoreCase) Then
            Dim selectedExposure As InventoryExposureLookupItemDto = TryCast(_aggregateGrid.SelectedItem, InventoryExposureLookupItemDto)
            _selectedExposureRow = selectedExposure

            If selectedExposure Is Nothing Then
                ShowDetailsPlaceholder()
                Return
            End If

            ShowExposureDetails(selectedExposure)
            Return
        End If

        If String.Equals(_activeSection, SectionHardware, StringComparison.OrdinalIgnoreCase) Then
            Dim selectedHardware As InventoryHardwareAggregateItemDto = TryCast(_aggregateGrid.SelectedItem, InventoryHardwareAggregateItemDto)
            _selectedHardwareRow = selectedHardware

            If selectedHardware Is Nothing Then
                ShowDetailsPlaceholder()
                Return
            End If

            ' The selected row is stored before the await, so it reflects the latest selection
            ' even while an earlier load is still running.
            Await LoadHardwareDetailsAsync(selectedHardware, CancellationToken.None)
            Return
        End If

        Dim selectedSoftware As InventorySoftwareAggregateItemDto = TryCast(_aggregateGrid.SelectedItem, InventorySoftwareAggregateItemDto)
        _selectedSoftwareRow = selectedSoftware

        If selectedSoftware Is Nothing Then
            ShowDetailsPlaceholder()
            Return
        End If

        Await LoadSoftwareDetailsAsync(selectedSoftware, CancellationToken.None)

    End Sub
    ''' <summary>
    ''' These button handlers await the same refresh methods used by section selection and the
    ''' debounce timers, so a manual refresh cannot be cancelled from here.
    ''' </summary>
    Private Async Sub RefreshSoftware_Click(sender As Object, e As RoutedEventArgs)
        Await RefreshSoftwareAsync(CancellationToken.None)
    End Sub
    Private Async Sub RefreshHardware_Click(sender As Object, e As RoutedEventArgs)
        Await RefreshHardwareAsync(CancellationToken.None)
    End Sub
    Private Async Sub RefreshChanges_Click(sender As Object, e As RoutedEventArgs)
        Await RefreshChangesAsync(CancellationToken.None)
    End Sub
    Private Async Sub LookupExposure_Click(sender As Object, e As RoutedEventArgs)
        Await LookupExposureAsync(CancellationToken.None)
    End Sub

    Private Async Sub SoftwareSearchDebounceTimer_Tick(sender As Object, e As EventArgs)
        ' Stopping first makes the timer fire once per pause in typing rather than repeating.
        _softwareSearchDebounceTimer.Stop()

        ' If the user left the software section before the timer elapsed, the pending search is
        ' dropped rather than reloading a view that is not shown.
        If Not String.Equals(_activeSection, SectionSoftware, StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        Await RefreshSoftwareAsync(CancellationToken.None)
    End Sub
    Private Async Sub HardwareSearchDebounceTimer_Tick(sender As Object, e As EventArgs)
        ' Same one-shot debounce as the software timer; the refresh is skipped unless hardware is
        ' still the active section.
        _hardwareSearchDebounceTimer.Stop()

        If Not String.Equals(_activeSection, SectionHardware, StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        Await RefreshHardwareAsync(CancellationToken.None)
    End Sub
End Class
End Namespace
