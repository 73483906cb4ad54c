' Fills the device window's hardware and software inventory panels from server response objects.
' ApplyHardwareInventory records the collection timestamps and switches between empty text and
' content. It writes the summary fields and passes malware status to ApplyHardwareMalware. It
' starts a support-link refresh from the remembered manufacturer, model and serial, then maps each
' inventory collection to display rows bound to a grid that has its own empty-state text.
' ApplySoftwareInventory builds the full row list in _allSoftwareRows, and
' ApplySoftwareInventoryFilter derives the searched, sorted subset that the grid actually shows.
Imports System.ComponentModel
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Alverix.Core
Imports Alverix.Core.Models.Cisco
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin

Namespace Shell
Partial Public Class DeviceWindow
    Inherits Window

    Private Sub ApplyHardwareInventory(response As DeviceHardwareInventoryResponseDto)
        ' The timestamps are stored before the empty check, so even an empty or missing response
        ' replaces values from an earlier load; a Nothing response leaves both fields Nothing.
        _hardwareInventoryCollectedAtUtc = response?.CollectedAtUtc
        _hardwareInventoryReceivedAtUtc = response?.ReceivedAtUtc

        ' A missing Summary counts as no inventory even when HasInventory is True, because every
        ' summary field below reads from it.
        If response Is Nothing OrElse Not response.HasInventory OrElse response.Summary Is Nothing Then
            HardwareContent.Visibility = Visibility.Collapsed
            ' A non-blank StatusMessage from the response is shown in place of the generic
            ' message, so the server can explain why nothing is available.
            HardwareEmptyText.Text = If(response Is Nothing OrElse String.IsNullOrWhiteSpace(response.StatusMessage),
                                        "No persisted hardware inventory is available for this device.",
                                        response.StatusMessage)
            HardwareEmptyText.Visibility = Visibility.Visible
            ' The grids are emptied so rows from a previous response are not left bound behind the
            ' collapsed content.
            ClearHardwareInventoryLists()
            Return
        End If

        HardwareEmptyText.Visibility = Visibility.Collapsed
        HardwareContent.Visibility = Visibility.Visible

        Dim summary = response.Summary
        HardwareCollectedValue.Text = FormatDateTime(response.CollectedAtUtc, "-")
        HardwareReceivedValue.Text = FormatDateTime(response.ReceivedAtUtc, "-")
        HardwareMachineNameValue.Text = FormatValue(response.MachineName)
        HardwareManufacturerValue.Text = FormatValue(summary.Manufacturer)
        HardwareModelValue.Text = FormatValue(summary.Model)
        HardwareSerialValue.Text = FormatValue(summary.SerialNumber)
        ' The raw summary values are kept, not the formatted text, so the support-link refresh
        ' receives the original strings rather than display placeholders.
        _lastSupportLinkManufacturer = summary.Manufacturer
        _lastSupportLinkModel = summary.Model
        _lastSupportLinkSerial = summary.SerialNumber
        HardwareBiosValue.Text = FormatValue(summary.BiosVersion)
        ' The display name wins when present; only a blank display name falls back to the plain
        ' OperatingSystem value.
        HardwareOsValue.Text = FormatValue(If(String.IsNullOrWhiteSpace(summary.OperatingSystemDisplayName),
                                              summary.OperatingSystem,
                                              summary.OperatingSystemDisplayName))
        HardwareOsVersionValue.Text = FormatValue(JoinNonBlank(" / ", {summary.OsVersion, summary.OsBuild}))
        HardwareArchitectureValue.Text = FormatValue(summary.Architecture)
        HardwareInstallDateValue.Text = FormatDateTime(summary.WindowsInstallDateUtc, "-")
        HardwareLastBootValue.Text = FormatDateTime(summary.LastBootUtc, "-")
        HardwareCpuValue.Text = FormatValue(summary.CpuSummary)
        HardwareRamValue.Text = FormatValue(JoinNonBlank(" / ", {summary.RamSummary, FormatBytes(summary.RamBytes)}))
        ApplyHardwareMalware(response)
        ' The refresh is not awaited here, so the grid filling below goes ahead without waiting on
        ' it.
        RefreshHardwareSupportLinksAsync(_lastSupportLinkManufacturer, _lastSupportLinkModel, _lastSupportLinkSerial)

        ' A Nothing collection is treated as an empty list, which yields zero rows and shows the
        ' empty text. Every cell is preformatted, and brushes are precomputed, so the grid binds
        ' to plain values. WifiName stays an empty string when the SSID is blank and is trimmed
        ' otherwise.
        Dim networkRows = If(response.NetworkAdapters, New List(Of DeviceNetworkAdapterDto)()).
            Select(Function(adapter) New HardwareNetworkAdapterRow() With {
                .Name = FormatValue(adapter.Name),
                .Description = FormatValue(adapter.Description),
                .MacAddress = FormatValue(adapter.MacAddress),
                .State = GetAdapterState(adapter),
                .AdapterType = GetAdapterType(adapter),
                .TypeDisplay = GetAdapterTypeDisplay(adapter),
                .TypeBrush = GetAdapterTypeBrush(adapter),
                .StateDisplay = GetAdapterStateDisplay(adapter),
                .StateBrush = GetAdapterStateBrush(adapter),
                .LinkSpeed = FormatLinkSpeed(adapter.LinkSpeedBitsPerSecond),
                .WifiName = If(String.IsNullOrWhiteSpace(adapter.WifiSsid), String.Empty, adapter.WifiSsid.Trim()),
                .DhcpEnabled = FormatNullableBoolean(adapter.DhcpEnabled),
                .Ipv4Addresses = FormatList(adapter.Ipv4Addresses, "-"),
                .Ipv4SubnetMasks = FormatList(adapter.Ipv4SubnetMasks, "-"),
                .Ipv6Addresses = FormatList(adapter.Ipv6Addresses, "-"),
                .Gateways = FormatList(adapter.DefaultGateways, "-"),
                .DnsServers = FormatList(adapter.DnsServers, "-"),
                .DhcpServers = FormatList(adapter.DhcpServers, "-")
            }).ToList()
        HardwareNetworkGrid.ItemsSource = networkRows
        ' The empty-state text appears only when no rows were produced. The same pattern repeats
        ' for each grid below.
        HardwareNetworkEmptyText.Visibility = If(networkRows.Count = 0, Visibility.Visible, Visibility.Collapsed)

        Dim volumeItems = If(response.Disks, New List(Of DeviceDiskInventoryDto)())
        ' Used, free and percentage values for each volume are derived in CreateVolumeRow, not
        ' taken from the DTO.
        Dim volumeRows = volumeItems.Select(Function(disk) CreateVolumeRow(disk)).ToList()
        HardwareDiskGrid.ItemsSource = volumeRows
        HardwareVolumesEmptyText.Visibility = If(volumeRows.Count = 0, Visibility.Visible, Visibility.Collapsed)

        ' A missing speed shows "Unknown"; for example, a SpeedMHz of 3200 becomes "3200 MHz".
        Dim memoryRows = If(response.MemoryModules, New List(Of DeviceMemoryModuleDto)()).
            Select(Function(item) New HardwareMemoryModuleRow() With {
                .Slot = FormatValue(item.Slot),
                .Capacity = FormatBytes(item.CapacityBytes),
                .Speed = If(item.SpeedMHz.HasValue, $"{item.SpeedMHz.Value} MHz", "Unknown"),
                .Manufacturer = FormatValue(item.Manufacturer),
                .Part = FormatValue(item.PartNumber)
            }).ToList()
        HardwareMemoryModulesGrid.ItemsSource = memoryRows
        HardwareMemoryModulesEmptyText.Visibility = If(memoryRows.Count = 0, Visibility.Visible, Visibility.Collapsed)

        Dim physicalDiskRows = If(response.PhysicalDisks, New List(Of DevicePhysicalDiskDto)()).
            Select(Function(item) New HardwarePhysicalDiskRow() With {
                .Model = FormatValue(item.Model),
                .Size = FormatBytes(item.SizeBytes),
                .Media = FormatValue(item.MediaType),
                .Bus = FormatValue(item.BusType),
                .Status = FormatValue(item.Status),
                .Serial = FormatValue(item.SerialNumber)
            }).ToList()
        HardwarePhysicalDisksGrid.ItemsSource = physicalDiskRows
        HardwarePhysicalDisksEmptyText.Visibility = If(physicalDiskRows.Count = 0, Visibility.Visible, Visibility.Collapsed)

        Dim videoRows = If(response.VideoCards, New List(Of DeviceVideoCardDto)()).
            Select(Function(item) New HardwareVideoCardRow() With {
                .Name = FormatValue(item.Name),
                .Ram = FormatBytes(item.RamBytes),
                .Driver = FormatValue(item.DriverVersion),
                .Resolution = FormatValue(item.Resolution)
            }).ToList()
        HardwareVideoCardsGrid.ItemsSource = videoRows
        HardwareVideoCardsEmptyText.Visibility = If(videoRows.Count = 0, Visibility.Visible, Visibility.Collapsed)

        ' The refresh rate follows the same rule as memory speed: 60 becomes "60 Hz", and no value
        ' becomes "Unknown".
        Dim monitorRows = If(response.Monitors, New List(Of DeviceMonitorDto)()).
            Select(Function(item) New HardwareMonitorRow() With {
                .Name = FormatValue(item.Name),
                .Manufacturer = FormatValue(item.Manufacturer),
                .Model = FormatValue(item.Model),
                .Resolution = FormatValue(item.Resolution),
                .Refresh = If(item.RefreshRateHz.HasValue, $"{item.RefreshRateHz.Value} Hz", "Unknown")
            }).ToList()
        HardwareMonitorsGrid.ItemsSource = monitorRows
        HardwareMonitorsEmptyText.Visibility = If(monitorRows.Count = 0, Visibility.Visible, Visibility.Collapsed)

        ' IsDefault and IsNetwork are nullable, so they go through FormatNullableBoolean rather
        ' than a plain True/False conversion.
        Dim printerRows = If(response.Printers, New List(Of DevicePrinterDto)()).
            Select(Function(item) New HardwarePrinterRow() With {
                .Name = FormatValue(item.Name),
                .DefaultPrinter = FormatNullableBoolean(item.IsDefault),
                .Network = FormatNullableBoolean(item.IsNetwork),
                .Driver = FormatValue(item.DriverName),
                .Port = FormatValue(item.PortName)
            }).ToList()
        HardwarePrintersGrid.ItemsSource = printerRows
        HardwarePrintersEmptyText.Visibility = If(printerRows.Count = 0, Visibility.Visible, Visibility.Collapsed)

        ' Charge and health are percentages, while design and full-charge capacity are energy
        ' values in mWh, each with its own formatter.
        Dim batteryRows = If(response.Batteries, New List(Of DeviceBatteryDto)()).
            Select(Function(item) New HardwareBatteryRow() With {
                .Status = FormatValue(item.Status),
                .Charge = FormatPercent(item.ChargePercent),
                .Health = FormatPercent(item.HealthPercent),
                .Design = FormatMWh(item.DesignCapacityMWh),
                .Full = FormatMWh(item.FullChargeCapacityMWh)
            }).ToList()
        HardwareBatteryGrid.ItemsSource = batteryRows
        HardwareBatteryEmptyText.Visibility = If(batteryRows.Count = 0, Visibility.Visible, Visibility.Collapsed)

        ' Each warning keeps its name in one column; all other detail is folded into one string by
        ' FormatDriverWarningDetails.
        Dim warningRows = If(response.DriverWarnings, New List(Of DeviceDriverWarningDto)()).
            Select(Function(item) New HardwareDriverWarningRow() With {
                .Name = FormatValue(item.Name),
                .Details = FormatDriverWarningDetails(item)
            }).ToList()
        HardwareDriverWarningsGrid.ItemsSource = warningRows
        HardwareDriverWarningsEmptyText.Visibility = If(warningRows.Count = 0, Visibility.Visible, Visibility.Collapsed)
    End Sub

    ''' <summary>
    ''' Only ItemsSource is reset here. The summary text fields and per-grid empty texts keep their
    ''' old values, but they sit inside the collapsed content.
    ''' </summary>
    Private Sub ClearHardwareInventoryLists()
        HardwareNetworkGrid.ItemsSource = Nothing
        HardwareDiskGrid.ItemsSource = Nothing
        HardwareMemoryModulesGrid.ItemsSource = Nothing
        HardwarePhysicalDisksGrid.ItemsSource = Nothing
        HardwareVideoCardsGrid.ItemsSource = Nothing
        HardwareMonitorsGrid.ItemsSource = Nothing
        HardwarePrintersGrid.ItemsSource = Nothing
        HardwareBatteryGrid.ItemsSource = Nothing
        HardwareDriverWarningsGrid.ItemsSource = Nothing
    End Sub

    Private Sub ApplyHardwareMalware(response As DeviceHardwareInventoryResponseDto)
        ' ClearValue removes any Foreground set locally by an earlier call, such as the Firebrick
        ' for an inactive result, so the style's colour applies again before the new status is
        ' written.
        HardwareMalwareProtectionValue.ClearValue(Control.ForegroundProperty)
        HardwareMalwareProductsValue.ClearValue(Control.ForegroundProperty)

        Dim summary = response?.Summary
        ' The value is tri-state: no value shows "Unknown", and only an explicit False is shown as
        ' "Inactive" in red.
        If summary Is Nothing OrElse Not summary.MalwareProtectionActive.HasValue Then
            HardwareMalwareProtectionValue.Text = "Unknown"
        ElseIf summary.MalwareProtectionActive.Value Then
            HardwareMalwareProtectionValue.Text = "Active"
        Else
            HardwareMalwareProtectionValue.Text = "Inactive"
            HardwareMalwareProtectionValue.Foreground = Brushes.Firebrick
        End If

        ' When Summary is missing, the product name is formatted from an empty string instead of
        ' dereferencing Nothing.
        HardwareMalwareProductsValue.Text = FormatValue(If(summary Is Nothing, String.Empty, summary.MalwareProtectionProductName))
    End Sub

    ''' <summary>
    ''' Builds one volume row, deriving used space and a 0–100 usage percentage from total and free
    ''' bytes; a Nothing disk yields a row with unknown sizes.
    ''' </summary>
    Private Shared Function CreateVolumeRow(disk As DeviceDiskInventoryDto) As HardwareDiskRow
        Dim totalBytes = If(disk Is Nothing, CType(Nothing, Long?), disk.SizeBytes)
        Dim freeBytes = If(disk Is Nothing, CType(Nothing, Long?), disk.FreeBytes)
        Dim usedBytes As Long? = Nothing
        Dim usagePercent = 0.0
        ' Usage is computed only when both sizes are known and the total is positive, which rules
        ' out division by zero. Otherwise usedBytes stays Nothing and the percentage stays 0.
        If totalBytes.HasValue AndAlso freeBytes.HasValue AndAlso totalBytes.Value > 0L Then
            ' Used space is clamped at zero in case free exceeds total. For example, a total of
            ' 500 GB with 120 GB free gives 380 GB used.
            usedBytes = Math.Max(0L, totalBytes.Value - freeBytes.Value)
            ' Continuing that example, 380 / 500 * 100 gives 76. The Min/Max clamp keeps the value
            ' between 0 and 100 for the bar and the brush.
            usagePercent = Math.Max(0.0, Math.Min(100.0, CDbl(usedBytes.Value) / CDbl(totalBytes.Value) * 100.0))
        End If

        ' UsageText rounds with the "0" format, so 76.4 shows as "76%". Rows with unknown usage
        ' get "Unknown" and "Usage unknown", and the brush is chosen for 0.
        Return New HardwareDiskRow() With {
            .Name = FormatValue(If(disk Is Nothing, String.Empty, disk.Name)),
            .FileSystem = FormatValue(If(disk Is Nothing, String.Empty, disk.FileSystem)),
            .Total = FormatBytes(totalBytes),
            .Free = FormatBytes(freeBytes),
            .Used = FormatBytes(usedBytes),
            .UsagePercent = usagePercent,
            .UsageText = If(usedBytes.HasValue, $"{usagePercent:0}%", "Unknown"),
            .DetailText = If(usedBytes.HasValue,
                             $"{FormatBytes(usedBytes)} used of {FormatBytes(totalBytes)} | {FormatBytes(freeBytes)} free",
                             "Usage unknown"),
            .UsageBrush = GetUsageBrush(usagePercent)
        }
    End Function

    Private Sub ApplySoftwareInventory(response As DeviceSoftwareInventoryResponseDto)
        ' The row list is reset first, so a later filter pass never shows rows from a previous
        ' response, even when this one is empty.
        _allSoftwareRows = New List(Of SoftwareInventoryRow)()
        _softwareInventoryCollectedAtUtc = response?.CollectedAtUtc
        _softwareInventoryReceivedAtUtc = response?.ReceivedAtUtc

        If response Is Nothing OrElse Not response.HasInventory Then
            SoftwareContent.Visibility = Visibility.Collapsed
            SoftwareEmptyText.Text = "No software inventory available."
            SoftwareEmptyText.Visibility = Visibility.Visible
            SoftwareInventoryGrid.ItemsSource = Nothing
            SoftwareFilteredEmptyText.Visibility = Visibility.Collapsed
            Return
        End If

        SoftwareEmptyText.Visibility = Visibility.Collapsed
        SoftwareContent.Visibility = Visibility.Visible
        ' The count comes from TotalCount as reported by the response, not from the number of rows
        ' built from Items.
        SoftwareCountValue.Text = $"{response.TotalCount} installed item(s)"

        ' Each item carries both a display date and a separately parsed InstallDateSortKey, so
        ' sorting by install date does not compare the formatted text.
        _allSoftwareRows = If(response.Items, New List(Of DeviceSoftwareInventoryItemDto)()).
            Select(Function(item) New SoftwareInventoryRow() With {
                .Name = FormatValue(item.Name),
                .Publisher = FormatValue(item.Publisher),
                .Version = FormatValue(item.Version),
                .InstallDate = FormatSoftwareInstallDate(item.InstallDate),
                .InstallDateSortKey = ParseSoftwareInstallDate(item.InstallDate),
                .InstallLocation = FormatValue(item.InstallLocation),
                .UninstallString = FormatValue(item.UninstallString),
                .RegistryKey = FormatValue(item.RegistryKey),
                .Architecture = FormatValue(item.Architecture),
                .Source = FormatValue(item.Source),
                .SourceLocation = FormatSoftwareSourceLocation(item)
            }).ToList()
        ' The filter call below updates the indicators again after the rows are bound.
        UpdateSoftwareSortIndicators()

        ApplySoftwareInventoryFilter()
    End Sub

    Private Sub ApplySoftwareInventoryFilter()
        ' Returns early while the grid or its filtered-empty text is not available, so the method
        ' can be called from any handler without a null check.
        If SoftwareInventoryGrid Is Nothing OrElse SoftwareFilteredEmptyText Is Nothing Then
            Return
        End If

        ' A missing search box counts as an empty search. Trimming means a search made only of
        ' whitespace shows every row.
        Dim searchText = If(SoftwareSearchBox?.Text, String.Empty).Trim()
        Dim visibleRows = _allSoftwareRows
        ' Rows match when any of the listed text columns contains the search text. InstallDate and
        ' RegistryKey are not searched.
        If Not String.IsNullOrWhiteSpace(searchText) Then
            visibleRows = _allSoftwareRows _
                .Where(Function(item) ContainsSearchValue(item.Name, searchText) _
                    OrElse ContainsSearchValue(item.Publisher, searchText) _
                    OrElse ContainsSearchValue(item.Version, searchText) _
                    OrElse ContainsSearchValue(item.Architecture, searchText) _
                    OrElse ContainsSearchValue(item.Source, searchText) _
                    OrElse ContainsSearchValue(item.SourceLocation, searchText) _
                    OrElse ContainsSearchValue(item.InstallLocation, searchText) _
                    OrElse ContainsSearchValue(item.UninstallString, searchText)) _
                .ToList()
        End If

        ' Sorting runs on the filtered subset, so the current sort order is kept while the search
        ' text changes.
        visibleRows = ApplySoftwareSort(visibleRows)
        SoftwareInventoryGrid.ItemsSource = visibleRows
        UpdateSoftwareSortIndicators()
        ' This text is separate from SoftwareEmptyText. It appears only when inventory rows exist
        ' but the search hides all of them.
        SoftwareFilteredEmptyText.Visibility = If(_allSoftwareRows.Count > 0 AndAlso visibleRows.Count = 0,
                                                  Visibility.Visible,
                                                  Visibility.Collapsed)
        ' The indicator and horizontal scrollbar updates are queued on the dispatcher so they run
        ' again after the current work has finished and the grid has taken the new ItemsSource.
        Dispatcher.BeginInvoke(New Action(Sub()
                                              UpdateSoftwareSortIndicators()
                                              UpdateSoftwareHorizontalScrollBar()
                                          End Sub))
    End Sub

End Class
End Namespace
