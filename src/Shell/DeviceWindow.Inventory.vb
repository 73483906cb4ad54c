Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services

Namespace Shell
Partial Public Class DeviceWindow
    Inherits Window

#Region "Hardware and software inventory"

    ''' <summary>
    ''' Loads the stored hardware inventory into the Hardware page. A background refresh, as the
    ''' inventory-refresh poll makes, keeps the status line and the scroll position as they were.
    ''' </summary>
    Private Async Function LoadHardwareInventoryAsync(isBackgroundRefresh As Boolean) As Task
        Dim scrollPosition = If(isBackgroundRefresh, CaptureScrollPosition(HardwareScrollViewer), Nothing)
        If Not isBackgroundRefresh Then
            StatusText.Text = "Loading hardware inventory..."
        End If

        Try
            Dim response = Await _adminConnection.GetDeviceHardwareInventoryAsync(_deviceId, _cancellation.Token)
            ApplyHardwareInventory(response)
            ' A newer inventory announced while this load ran is fetched as well.
            If Not IsInventoryReceivedAtNewer(_pendingHardwareInventoryReceivedAtUtc, _hardwareInventoryReceivedAtUtc) Then
                _pendingHardwareInventoryReceivedAtUtc = Nothing
            End If
            UpdateInventoryFreshnessStatus()
            RestoreScrollPosition(HardwareScrollViewer, scrollPosition)
        Catch ex As OperationCanceledException
        Catch ex As Exception
            ShowHardwareError($"Hardware inventory could not be loaded: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' Loads the whole stored software inventory; the search box filters it locally.
    ''' </summary>
    Private Async Function LoadSoftwareInventoryAsync(isBackgroundRefresh As Boolean) As Task
        Dim scrollPosition = If(isBackgroundRefresh, CaptureScrollPosition(SoftwareScrollViewer), Nothing)
        If Not isBackgroundRefresh Then
            StatusText.Text = "Loading software inventory..."
        End If

        Try
            Dim response = Await _adminConnection.GetDeviceSoftwareInventoryAsync(_deviceId, String.Empty, _cancellation.Token)
            ApplySoftwareInventory(response)
            UpdateInventoryFreshnessStatus()
            RestoreScrollPosition(SoftwareScrollViewer, scrollPosition)
        Catch ex As OperationCanceledException
        Catch ex As Exception
            ShowSoftwareError($"Software inventory could not be loaded: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' Called by the main window when the server reports a new hardware inventory for this device.
    ''' An older or equal time is ignored; a newer one is noted and loaded when the page shows it.
    ''' </summary>
    Public Sub RefreshHardwareInventoryIfNewer(receivedAtUtc As DateTimeOffset?)
        If Not Dispatcher.CheckAccess() Then
            Dispatcher.BeginInvoke(New Action(Sub() RefreshHardwareInventoryIfNewer(receivedAtUtc)))
            Return
        End If

        If Not IsInventoryReceivedAtNewer(receivedAtUtc, _hardwareInventoryReceivedAtUtc) OrElse
           Not IsInventoryReceivedAtNewer(receivedAtUtc, _pendingHardwareInventoryReceivedAtUtc) Then
            Return
        End If

        _pendingHardwareInventoryReceivedAtUtc = receivedAtUtc
        RefreshPendingHardwareInventoryIfNeeded()
    End Sub

    ''' <summary>
    ''' Reloads the page that shows hardware inventory once a newer one is pending. It waits while
    ''' the summary loads or an inventory refresh is polling, both of which load it anyway, and
    ''' keeps the note while another page is shown.
    ''' </summary>
    Private Async Sub RefreshPendingHardwareInventoryIfNeeded()
        If Not _pendingHardwareInventoryReceivedAtUtc.HasValue OrElse _isLoading OrElse _inventoryRefreshRequestInProgress OrElse _cancellation.IsCancellationRequested Then
            Return
        End If

        If Not IsInventoryReceivedAtNewer(_pendingHardwareInventoryReceivedAtUtc, _hardwareInventoryReceivedAtUtc) Then
            _pendingHardwareInventoryReceivedAtUtc = Nothing
            Return
        End If

        If String.Equals(_selectedSection, "Summary", StringComparison.OrdinalIgnoreCase) Then
            _pendingHardwareInventoryReceivedAtUtc = Nothing
            Await LoadSummaryAsync()
        ElseIf String.Equals(_selectedSection, "Hardware Inventory", StringComparison.OrdinalIgnoreCase) Then
            Await LoadHardwareInventoryAsync(True)
        End If
    End Sub

    ''' <summary>
    ''' The status line's account of how fresh the inventory is, for example "Hardware inventory
    ''' collected 03/05/2025 10:12, received 03/05/2025 10:13." The software part is added once
    ''' the software inventory has been loaded.
    ''' </summary>
    Private Function FormatInventoryFreshnessStatus() As String
        Dim text = If(_hardwareInventoryCollectedAtUtc.HasValue OrElse _hardwareInventoryReceivedAtUtc.HasValue,
                      $"Hardware inventory collected {FormatDateTime(_hardwareInventoryCollectedAtUtc)}, received {FormatDateTime(_hardwareInventoryReceivedAtUtc)}.",
                      "No hardware inventory has been received yet.")
        If _softwareInventoryCollectedAtUtc.HasValue OrElse _softwareInventoryReceivedAtUtc.HasValue Then
            text &= $" Software inventory collected {FormatDateTime(_softwareInventoryCollectedAtUtc)}, received {FormatDateTime(_softwareInventoryReceivedAtUtc)}."
        End If

        Return text
    End Function

    Private Sub ToggleSoftwareInventoryInstallLocationColumn()
        _showSoftwareInstallLocationColumn = Not _showSoftwareInstallLocationColumn
        ApplySoftwareInventoryColumnVisibility()
        SaveSoftwareInventoryColumnSettings()
        RefreshSoftwareSortView()
    End Sub

    Private Sub ToggleSoftwareInventoryRegistryColumn()
        _showSoftwareRegistryColumn = Not _showSoftwareRegistryColumn
        ApplySoftwareInventoryColumnVisibility()
        SaveSoftwareInventoryColumnSettings()
        RefreshSoftwareSortView()
    End Sub

#End Region

#Region "Hardware support links"

    ''' <summary>
    ''' Asks the server for the vendor support pages of this manufacturer, model and serial number
    ''' and turns the matching value boxes into links. Callers start it without waiting; links are
    ''' an extra, so a failure only leaves the boxes as plain text.
    ''' </summary>
    Private Async Function RefreshHardwareSupportLinksAsync(manufacturer As String, model As String, serial As String) As Task
        ClearAllHardwareSupportLinks()
        If _adminConnection Is Nothing OrElse Not _adminConnection.IsAuthenticated OrElse
           (String.IsNullOrWhiteSpace(manufacturer) AndAlso String.IsNullOrWhiteSpace(model) AndAlso String.IsNullOrWhiteSpace(serial)) Then
            Return
        End If

        Try
            Dim response = Await _adminConnection.ResolveHardwareSupportLinksAsync(_deviceId, manufacturer, model, serial, _cancellation.Token)
            ' A later refresh for other values may have started while this one waited; its
            ' result is the one to show.
            If response Is Nothing OrElse
               Not String.Equals(manufacturer, _lastSupportLinkManufacturer, StringComparison.Ordinal) OrElse
               Not String.Equals(model, _lastSupportLinkModel, StringComparison.Ordinal) OrElse
               Not String.Equals(serial, _lastSupportLinkSerial, StringComparison.Ordinal) Then
                Return
            End If

            ApplyHardwareSupportLink(SummaryManufacturerValue, response.ManufacturerUrl)
            ApplyHardwareSupportLink(HardwareManufacturerValue, response.ManufacturerUrl)
            ApplyHardwareSupportLink(SummaryModelValue, response.ModelUrl)
            ApplyHardwareSupportLink(HardwareModelValue, response.ModelUrl)
            ApplyHardwareSupportLink(SummarySerialNumberValue, response.SerialUrl)
            ApplyHardwareSupportLink(HardwareSerialValue, response.SerialUrl)
        Catch ex As OperationCanceledException
        Catch ex As Exception
            Logger.Debug(ex, "Hardware support links could not be resolved. DeviceId={0}", _deviceId)
        End Try
    End Function

#End Region

End Class
End Namespace
