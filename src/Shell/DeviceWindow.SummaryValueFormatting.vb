' Turns device inventory DTOs into display text and WPF elements for the device window's summary,
' hardware and software views. ApplySummaryDiskUsage maps each reported disk to a row through
' CreateVolumeRow, then builds a bordered grid for it in code. The shared Format helpers turn
' blank or noisy values into fixed placeholders such as "-", "Unknown" or an empty string, and
' shorten vendor and OS strings. GetPrimaryAdapter picks one network adapter through a chain of
' fallbacks. The error helpers copy the same message into StatusText so the status bar matches the
' section that failed.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin

Namespace Shell
Partial Public Class DeviceWindow
    Inherits Window

    ''' <summary>
    ''' Rebuilds the disk rows from scratch on each call. Any exception while building them falls to
    ''' the Catch, which clears partial rows and shows a failure message in place of the panel.
    ''' </summary>
    Private Sub ApplySummaryDiskUsage(response As DeviceHardwareInventoryResponseDto)
        Try
            ' A null response or null Disks list becomes an empty list, so the empty-state text is
            ' shown instead of throwing.
            Dim disks As List(Of DeviceDiskInventoryDto) = If(response?.Disks, New List(Of DeviceDiskInventoryDto)())
            Dim diskRows = disks _
                .Where(Function(disk) disk IsNot Nothing) _
                .Select(AddressOf CreateVolumeRow) _
                .ToList()

            SummaryDiskUsagePanel.Children.Clear()
            For Each diskRow In diskRows
                SummaryDiskUsagePanel.Children.Add(CreateSummaryDiskUsageElement(diskRow))
            Next

            SummaryDiskUsagePanel.Visibility = If(diskRows.Count = 0, Visibility.Collapsed, Visibility.Visible)
            ' The text is set again on every success because the Catch branch replaces it with the
            ' failure message.
            SummaryDiskEmptyText.Text = "No disk usage data reported."
            SummaryDiskEmptyText.Visibility = If(diskRows.Count = 0, Visibility.Visible, Visibility.Collapsed)
        Catch ex As Exception
            SummaryDiskUsagePanel.Children.Clear()
            SummaryDiskUsagePanel.Visibility = Visibility.Collapsed
            SummaryDiskEmptyText.Text = "Disk usage could not be displayed."
            SummaryDiskEmptyText.Visibility = Visibility.Visible
        End Try
    End Sub

    ''' <summary>
    ''' Builds one row: a 70-pixel column with the disk name over its file system, and a star column
    ''' with a usage bar over a wrapping detail line.
    ''' </summary>
    Private Function CreateSummaryDiskUsageElement(diskRow As HardwareDiskRow) As UIElement
        ' Only the top edge is drawn, so stacked rows are divided by a single line each.
        Dim border As New Border() With {
            .BorderThickness = New Thickness(0, 1, 0, 0),
            .Padding = New Thickness(0, 9, 0, 9)
        }
        ' SetResourceReference acts like a DynamicResource, so the brush follows later changes to
        ' the "BorderBrush" resource.
        border.SetResourceReference(Border.BorderBrushProperty, "BorderBrush")

        Dim grid As New Grid()
        grid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(70)})
        grid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})

        Dim namePanel As New StackPanel() With {.Margin = New Thickness(0, 0, 12, 0)}
        namePanel.Children.Add(CreateSummaryDiskText(diskRow.Name, semiBold:=True, fontSize:=12, foregroundResource:="PrimaryTextBrush"))
        namePanel.Children.Add(CreateSummaryDiskText(diskRow.FileSystem, semiBold:=False, fontSize:=11, foregroundResource:="SecondaryTextBrush"))
        Grid.SetColumn(namePanel, 0)
        grid.Children.Add(namePanel)

        Dim usagePanel As New StackPanel()
        Dim usageTrack As New Grid() With {.Height = 22}
        ' The bar's range is 0 to 100, so UsagePercent is read as a percentage. WPF coerces
        ' out-of-range values to the nearest end, so 130 draws as a full bar.
        Dim progress As New ProgressBar() With {
            .Minimum = 0,
            .Maximum = 100,
            .Value = diskRow.UsagePercent,
            .Foreground = diskRow.UsageBrush
        }
        progress.SetResourceReference(Control.BackgroundProperty, "PanelAltBackgroundBrush")
        usageTrack.Children.Add(progress)

        Dim usageText = CreateSummaryDiskText(diskRow.UsageText, semiBold:=False, fontSize:=11, foregroundResource:="PrimaryTextBrush")
        usageText.HorizontalAlignment = HorizontalAlignment.Center
        usageText.VerticalAlignment = VerticalAlignment.Center
        ' The text goes in the same grid cell as the bar and is centred over it, so the label
        ' appears on top of the bar.
        usageTrack.Children.Add(usageText)
        usagePanel.Children.Add(usageTrack)

        Dim detailText = CreateSummaryDiskText(diskRow.DetailText, semiBold:=False, fontSize:=12, foregroundResource:="SecondaryTextBrush")
        detailText.Margin = New Thickness(0, 4, 0, 0)
        detailText.TextWrapping = TextWrapping.Wrap
        usagePanel.Children.Add(detailText)
        Grid.SetColumn(usagePanel, 1)
        grid.Children.Add(usagePanel)

        border.Child = grid
        Return border
    End Function

    ''' <summary>
    ''' Shared by every text in a disk row. The foreground is a resource key, not a brush, so each
    ''' label follows theme changes the same way the border does.
    ''' </summary>
    Private Function CreateSummaryDiskText(text As String, semiBold As Boolean, fontSize As Double, foregroundResource As String) As TextBlock
        Dim value As New TextBlock() With {
            .Text = text,
            .FontSize = fontSize
        }
        If semiBold Then
            value.FontWeight = FontWeights.SemiBold
        End If
        value.SetResourceReference(TextBlock.ForegroundProperty, foregroundResource)
        Return value
    End Function


    Private Sub UpdateInventoryFreshnessStatus()
        StatusText.Text = FormatInventoryFreshnessStatus()
    End Sub

    Private Sub ShowError(message As String)
        StatusText.Text = message
    End Sub

    ''' <summary>
    ''' Hides the hardware content and shows the message in both the section's empty text and the
    ''' status bar.
    ''' </summary>
    Private Sub ShowHardwareError(message As String)
        HardwareContent.Visibility = Visibility.Collapsed
        HardwareEmptyText.Text = message
        HardwareEmptyText.Visibility = Visibility.Visible
        StatusText.Text = message
    End Sub

    ''' <summary>
    ''' Also collapses the filtered-empty text so it never shows alongside the error message.
    ''' </summary>
    Private Sub ShowSoftwareError(message As String)
        SoftwareContent.Visibility = Visibility.Collapsed
        SoftwareEmptyText.Text = message
        SoftwareEmptyText.Visibility = Visibility.Visible
        SoftwareFilteredEmptyText.Visibility = Visibility.Collapsed
        StatusText.Text = message
    End Sub


    ''' <summary>
    ''' Falls back in order: the initial name if it is not blank, then the device id in hyphenated
    ''' "D" form if it is not empty, then the literal "Device".
    ''' </summary>
    Private Function GetDisplayDeviceName() As String
        If Not String.IsNullOrWhiteSpace(_initialDeviceName) Then
            Return _initialDeviceName
        End If

        If _deviceId <> Guid.Empty Then
            Return _deviceId.ToString("D")
        End If

        Return "Device"
    End Function

    ''' <summary>
    ''' Unlike FormatSummaryValue, a non-blank value is returned as is, without trimming.
    ''' </summary>
    Private Shared Function FormatValue(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return "-"
        End If

        Return value
    End Function

    Private Shared Function FormatSummaryValue(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return "Unknown"
        End If

        Return value.Trim()
    End Function

    Private Shared Function FormatCollectedValue(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return "Not collected yet"
        End If

        Return value.Trim()
    End Function

    ''' <summary>
    ''' A type equal to the model, ignoring case and surrounding spaces, is not treated as a real
    ''' type. For example, type " Latitude " with model "latitude" gives "Unknown".
    ''' </summary>
    Private Shared Function FormatDeviceType(deviceType As String, model As String) As String
        If String.IsNullOrWhiteSpace(deviceType) Then
            Return "Unknown"
        End If

        If Not String.IsNullOrWhiteSpace(model) AndAlso String.Equals(deviceType.Trim(), model.Trim(), StringComparison.OrdinalIgnoreCase) Then
            Return "Unknown"
        End If

        Return deviceType.Trim()
    End Function

    ''' <summary>
    ''' Returns an empty string for blank input and for the three placeholder strings, so callers
    ''' can show nothing rather than a meaningless vendor.
    ''' </summary>
    Private Shared Function FormatManufacturerName(manufacturer As String) As String
        If String.IsNullOrWhiteSpace(manufacturer) Then
            Return String.Empty
        End If

        Dim value = manufacturer.Trim()
        If String.Equals(value, "To Be Filled By O.E.M.", StringComparison.OrdinalIgnoreCase) _
           OrElse String.Equals(value, "System manufacturer", StringComparison.OrdinalIgnoreCase) _
           OrElse String.Equals(value, "Default string", StringComparison.OrdinalIgnoreCase) Then
            Return String.Empty
        End If

        ' The checks run in order and the first match wins. A value containing both "Dell" and
        ' "Lenovo" therefore gives "Dell", and anything unmatched is returned trimmed.
        If ContainsText(value, "Dell") Then
            Return "Dell"
        End If

        ' The trailing space in "HP " and the exact match on "HP" let "HP Inc." match while other
        ' words that merely contain the letters HP do not.
        If ContainsText(value, "Hewlett-Packard") OrElse ContainsText(value, "HP ") OrElse String.Equals(value, "HP", StringComparison.OrdinalIgnoreCase) Then
            Return "HP"
        End If

        If ContainsText(value, "Lenovo") Then
            Return "Lenovo"
        End If

        If ContainsText(value, "Microsoft") Then
            Return "Microsoft"
        End If

        If ContainsText(value, "ASUSTeK") OrElse ContainsText(value, "ASUS") Then
            Return "ASUS"
        End If

        If ContainsText(value, "Acer") Then
            Return "Acer"
        End If

        If ContainsText(value, "VMware") Then
            Return "VMware"
        End If

        Return value
    End Function

    ''' <summary>
    ''' Windows 11 is checked before Windows 10. Otherwise the "Microsoft " prefix and everything
    ''' from " 10.0." on are removed. For example, "Microsoft Windows Server 2019 Datacenter
    ''' 10.0.17763" becomes "Windows Server 2019 Datacenter".
    ''' </summary>
    Private Shared Function FormatFriendlyOsName(operatingSystem As String) As String
        If String.IsNullOrWhiteSpace(operatingSystem) Then
            Return "Unknown"
        End If

        Dim value = operatingSystem.Trim()
        If ContainsText(value, "Windows 11") Then
            Return "Windows 11"
        End If

        If ContainsText(value, "Windows 10") Then
            Return "Windows 10"
        End If

        If value.StartsWith("Microsoft ", StringComparison.OrdinalIgnoreCase) Then
            value = value.Substring("Microsoft ".Length).Trim()
        End If

        Dim buildMarkerIndex = value.IndexOf(" 10.0.", StringComparison.OrdinalIgnoreCase)
        If buildMarkerIndex > 0 Then
            value = value.Substring(0, buildMarkerIndex).Trim()
        End If

        ' Stripping can leave nothing, for example when the input was just "Microsoft ", so the
        ' result is checked again.
        Return If(String.IsNullOrWhiteSpace(value), "Unknown", value)
    End Function

    ''' <summary>
    ''' Searches the three inputs joined with spaces, so a marker in any of them counts and null
    ''' parts add nothing. Without "Windows" anywhere the result is empty. Version checks come
    ''' before the Server check.
    ''' </summary>
    Private Shared Function FormatWindowsBadgeName(osName As String, osVersion As String, osBuild As String) As String
        Dim value = $"{osName} {osVersion} {osBuild}"
        If Not ContainsText(value, "Windows") Then
            Return String.Empty
        End If

        If ContainsText(value, "Windows 11") Then
            Return "Windows 11"
        End If

        If ContainsText(value, "Windows 10") Then
            Return "Windows 10"
        End If

        If ContainsText(value, "Server") Then
            Return "Windows Server"
        End If

        Return "Windows"
    End Function
    ''' <summary>
    ''' Clears both foregrounds first, so a red "Inactive" from an earlier call does not carry over
    ''' to a later "Active" or "Unknown".
    ''' </summary>
    Private Sub ApplyMalwareSummary(summary As DeviceHardwareSummaryDto)
        SummaryMalwareProtectionValue.ClearValue(Control.ForegroundProperty)
        SummaryProductNameValue.ClearValue(Control.ForegroundProperty)

        ' A null summary or a null active flag both give "Unknown". The product name is still
        ' shown when present, or "Unknown" when it is blank.
        If summary Is Nothing OrElse Not summary.MalwareProtectionActive.HasValue Then
            SummaryMalwareProtectionValue.Text = "Unknown"
            SummaryProductNameValue.Text = FormatSummaryValue(If(summary Is Nothing, String.Empty, summary.MalwareProtectionProductName))
            Return
        End If

        If summary.MalwareProtectionActive.Value Then
            SummaryMalwareProtectionValue.Text = "Active"
        Else
            SummaryMalwareProtectionValue.Text = "Inactive"
            SummaryMalwareProtectionValue.Foreground = Brushes.Firebrick
        End If

        SummaryProductNameValue.Text = FormatSummaryValue(summary.MalwareProtectionProductName)
    End Sub

    ''' <summary>
    ''' Blank entries are dropped. The rest are joined with comma and space, keeping their order,
    ''' spacing and any duplicates. A null or all-blank input gives emptyText.
    ''' </summary>
    Private Shared Function FormatList(values As IEnumerable(Of String), Optional emptyText As String = "-") As String
        If values Is Nothing Then
            Return emptyText
        End If

        Dim filtered = values.Where(Function(value) Not String.IsNullOrWhiteSpace(value)).ToList()
        If filtered.Count = 0 Then
            Return emptyText
        End If

        Return String.Join(", ", filtered)
    End Function

    ''' <summary>
    ''' Any value the parser cannot read is shown as "-". Otherwise the date is shown in the current
    ''' culture's short date form, with no time.
    ''' </summary>
    Private Shared Function FormatSoftwareInstallDate(value As String) As String
        Dim parsed = ParseSoftwareInstallDate(value)
        If Not parsed.HasValue Then
            Return "-"
        End If

        Return parsed.Value.ToString("d", CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' The compact eight-digit year-month-day form is tried first with an exact pattern. Then the
    ''' current culture is tried, so an ambiguous day/month string follows the user's locale. The
    ''' invariant culture is the last try. Every success drops the time part.
    ''' </summary>
    Private Shared Function ParseSoftwareInstallDate(value As String) As DateTime?
        If String.IsNullOrWhiteSpace(value) Then
            Return Nothing
        End If

        Dim normalized = value.Trim()
        Dim parsed As Date
        If Date.TryParseExact(normalized, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, parsed) Then
            Return parsed.Date
        End If

        If Date.TryParse(normalized, CultureInfo.CurrentCulture, DateTimeStyles.AssumeLocal, parsed) Then
            Return parsed.Date
        End If

        If Date.TryParse(normalized, CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, parsed) Then
            Return parsed.Date
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' The registry key takes priority over Source. Both are trimmed, and "-" is returned when the
    ''' item is null or both are blank.
    ''' </summary>
    Private Shared Function FormatSoftwareSourceLocation(item As DeviceSoftwareInventoryItemDto) As String
        If item Is Nothing Then
            Return "-"
        End If

        If Not String.IsNullOrWhiteSpace(item.RegistryKey) Then
            Return item.RegistryKey.Trim()
        End If

        If Not String.IsNullOrWhiteSpace(item.Source) Then
            Return item.Source.Trim()
        End If

        Return "-"
    End Function

    ''' <summary>
    ''' Same filtering as FormatList, but each value goes on its own line, and the empty result is
    ''' always "-".
    ''' </summary>
    Private Shared Function FormatMultilineList(values As IEnumerable(Of String)) As String
        If values Is Nothing Then
            Return "-"
        End If

        Dim filtered = values.Where(Function(value) Not String.IsNullOrWhiteSpace(value)).ToList()
        If filtered.Count = 0 Then
            Return "-"
        End If

        Return String.Join(Environment.NewLine, filtered)
    End Function

    ''' <summary>
    ''' Converts to the machine's local time and uses the current culture's general short
    ''' date-and-time form.
    ''' </summary>
    Private Shared Function FormatDateTime(value As DateTimeOffset?, Optional emptyText As String = "-") As String
        If Not value.HasValue Then
            Return emptyText
        End If

        Return value.Value.ToLocalTime().ToString("g")
    End Function

    Private Shared Function FormatBoolean(value As Boolean) As String
        Return If(value, "Yes", "No")
    End Function

    ''' <summary>
    ''' A missing boot time gives "Unknown" even when the device is offline. An offline device never
    ''' shows a duration, because the elapsed time would not be current.
    ''' </summary>
    Private Shared Function FormatUptime(lastBootUtc As DateTimeOffset?, isLive As Boolean) As String
        If Not lastBootUtc.HasValue Then
            Return "Unknown"
        End If

        If Not isLive Then
            Return "Device offline"
        End If

        ' A boot time later than now makes the span negative, so it falls into the "Less than 1
        ' minute" branch.
        Dim uptime = DateTimeOffset.UtcNow - lastBootUtc.Value.ToUniversalTime()
        If uptime.TotalMinutes < 1 Then
            Return "Less than 1 minute"
        End If

        ' Minutes are dropped once at least one day has passed. For example, 2 days 3 hours 15
        ' minutes gives "2 days, 3 hours", while 0 days 1 hour 1 minute gives "1 hour, 1 minute".
        ' Zero hours are omitted, so exactly 1 day 0 hours gives "1 day".
        Dim days = CInt(Math.Floor(uptime.TotalDays))
        Dim hours = uptime.Hours
        Dim minutes = uptime.Minutes
        Dim parts As New List(Of String)

        If days > 0 Then
            parts.Add($"{days} day{If(days = 1, String.Empty, "s")}")
        End If

        If hours > 0 Then
            parts.Add($"{hours} hour{If(hours = 1, String.Empty, "s")}")
        End If

        If days = 0 AndAlso minutes > 0 Then
            parts.Add($"{minutes} minute{If(minutes = 1, String.Empty, "s")}")
        End If

        If parts.Count = 0 Then
            Return "Less than 1 minute"
        End If

        Return String.Join(", ", parts)
    End Function

    ''' <summary>
    ''' Only "Online" in any letter case counts as live. Null or any other state is treated as
    ''' offline.
    ''' </summary>
    Private Shared Function IsLiveState(state As String) As Boolean
        Return String.Equals(state, "Online", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns without doing anything if the orb element is not available. Otherwise it fills the
    ''' orb with one fixed colour when online and another when offline.
    ''' </summary>
    Private Sub UpdateStatusOrb(isOnline As Boolean)
        If DeviceStatusOrb Is Nothing Then
            Return
        End If

        DeviceStatusOrb.Fill = If(isOnline, New SolidColorBrush(Color.FromRgb(&H10, &H7C, &H10)), New SolidColorBrush(Color.FromRgb(&H8A, &H94, &HA3)))
    End Sub

    ''' <summary>
    ''' Returns Nothing when there is no inventory or no adapters. Otherwise it tries ordered tiers
    ''' and returns the first adapter, in list order, that passes a tier.
    ''' </summary>
    Private Shared Function GetPrimaryAdapter(response As DeviceHardwareInventoryResponseDto, alverixIpAddress As String) As DeviceNetworkAdapterDto
        If response Is Nothing OrElse Not response.HasInventory OrElse response.NetworkAdapters Is Nothing Then
            Return Nothing
        End If

        Dim adapters = response.NetworkAdapters _
            .Where(Function(adapter) adapter IsNot Nothing) _
            .ToList()

        If adapters.Count = 0 Then
            Return Nothing
        End If

        ' The strongest candidate is up, has a normal IPv4 address, has at least one non-blank
        ' default gateway, and is not excluded from the summary. It is computed before the Alverix
        ' check because that check needs it.
        Dim primaryUpAdapter = adapters.FirstOrDefault(Function(adapter)
                                                           Return IsAdapterUp(adapter) _
                                                           AndAlso HasNormalIpv4Address(adapter) _
                                                           AndAlso adapter.DefaultGateways IsNot Nothing _
                                                           AndAlso adapter.DefaultGateways.Any(Function(address) Not String.IsNullOrWhiteSpace(address)) _
                                                           AndAlso Not IsExcludedSummaryAdapter(adapter)
                                                       End Function)

        If Not String.IsNullOrWhiteSpace(alverixIpAddress) Then
            Dim alverixAdapter = adapters.FirstOrDefault(Function(adapter) AdapterContainsIpAddress(adapter, alverixIpAddress))
            ' The adapter holding the address Alverix knows wins. The exception is a link-local
            ' address while a gateway adapter also exists; then the gateway adapter is preferred.
            If alverixAdapter IsNot Nothing AndAlso (Not IsLinkLocalIpv4(alverixIpAddress) OrElse primaryUpAdapter Is Nothing) Then
                Return alverixAdapter
            End If
        End If

        ' No known address was given, none of the adapters holds it, or it is link-local while a
        ' gateway adapter exists: fall back to the gateway adapter.
        If primaryUpAdapter IsNot Nothing Then
            Return primaryUpAdapter
        End If

        ' Despite the variable name, this tier does not check whether the adapter is up. It
        ' accepts a normal IPv4 address plus any non-blank DNS or DHCP server.
        Dim gatewayUpAdapter = adapters.FirstOrDefault(Function(adapter)
                                                           Return HasNormalIpv4Address(adapter) _
                                                           AndAlso Not IsExcludedSummaryAdapter(adapter) _
                                                           AndAlso (
                                                               (adapter.DnsServers IsNot Nothing AndAlso adapter.DnsServers.Any(Function(address) Not String.IsNullOrWhiteSpace(address))) _
                                                               OrElse (adapter.DhcpServers IsNot Nothing AndAlso adapter.DhcpServers.Any(Function(address) Not String.IsNullOrWhiteSpace(address)))
                                                           )
                                                       End Function)
        If gatewayUpAdapter IsNot Nothing Then
            Return gatewayUpAdapter
        End If

        ' Up with a normal IPv4 address is enough here, even with no gateway, DNS or DHCP server.
        Dim upAdapter = adapters.FirstOrDefault(Function(adapter) IsAdapterUp(adapter) AndAlso HasNormalIpv4Address(adapter) AndAlso Not IsExcludedSummaryAdapter(adapter))
        If upAdapter IsNot Nothing Then
            Return upAdapter
        End If

        ' Last resort: this ignores both the up state and the summary exclusion, and skips only
        ' Bluetooth adapters. It can still return Nothing.
        Return adapters.FirstOrDefault(Function(adapter) HasNormalIpv4Address(adapter) AndAlso Not IsBluetoothAdapter(adapter))
    End Function

    Private Shared Function GetAdapterIpAddresses(adapter As DeviceNetworkAdapterDto) As List(Of String)
        Dim addresses As New List(Of String)

        If adapter Is Nothing Then
            Return addresses
        End If

        If adapter.IpAddresses IsNot Nothing Then
            addresses.AddRange(adapter.IpAddresses)
        End If

        If adapter.Ipv4Addresses IsNot Nothing Then
            addresses.AddRange(adapter.Ipv4Addresses)
        End If

        Return addresses _
            .Where(Function(address) Not String.IsNullOrWhiteSpace(address)) _
            .Select(Function(address) address.Trim()) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .ToList()
    End Function

End Class
End Namespace
