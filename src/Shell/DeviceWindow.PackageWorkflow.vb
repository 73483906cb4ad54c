' Drives the device window's package grids and fills its summary tab from device details and
' hardware inventory. Each context-menu handler first recomputes the toolbar button states and
' then copies each button's IsEnabled onto the matching menu item, so the menu and toolbar always
' agree. A selected policy row is mapped back to a loaded assignment through its source assignment
' id for editing, or turned into clipboard text for diagnostics. Shared helpers condense
' reconciliation rows and enforcement responses into one-line status messages. ApplySummary writes
' every summary field, updates the current device name, state and agent policy fields, and finally
' starts the hardware support-link refresh.
Imports System.ComponentModel
Imports System.Net
Imports System.Net.Http.Headers
Imports System.Text.Json
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.IO.Compression
Imports System.Net.NetworkInformation
Imports System.Windows.Threading
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Media.Animation
Imports System.Timers
Imports Microsoft.Win32
Imports Alverix.Common
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin

Namespace Shell
Partial Public Class DeviceWindow
    Inherits Window

    ''' <summary>
    ''' Finds the first ListBoxItem whose string Tag matches, ignoring case, and selects it. Items
    ''' that are not ListBoxItems are skipped. A missing list or no match leaves the current
    ''' selection unchanged.
    ''' </summary>
    Private Sub SelectDevicePackageSection(tag As String)
        If DevicePackagesSectionList Is Nothing Then Return
        For Each item In DevicePackagesSectionList.Items
            Dim listItem = TryCast(item, ListBoxItem)
            If listItem IsNot Nothing AndAlso String.Equals(TryCast(listItem.Tag, String), tag, StringComparison.OrdinalIgnoreCase) Then
                DevicePackagesSectionList.SelectedItem = listItem
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Button states are recomputed before they are copied. A missing button leaves its menu item
    ''' disabled, because the AndAlso yields False.
    ''' </summary>
    Private Sub DevicePackageGridContextMenu_Opened(sender As Object, e As RoutedEventArgs)
        UpdateDevicePackageActionButtons()
        If DevicePackageInstallMenuItem IsNot Nothing Then DevicePackageInstallMenuItem.IsEnabled = PackageInstallButton IsNot Nothing AndAlso PackageInstallButton.IsEnabled
        If DevicePackageUninstallMenuItem IsNot Nothing Then DevicePackageUninstallMenuItem.IsEnabled = PackageUninstallButton IsNot Nothing AndAlso PackageUninstallButton.IsEnabled
        If DevicePackageRetryMenuItem IsNot Nothing Then DevicePackageRetryMenuItem.IsEnabled = PackageRetryButton IsNot Nothing AndAlso PackageRetryButton.IsEnabled
        If DevicePackageResetFailureMenuItem IsNot Nothing Then DevicePackageResetFailureMenuItem.IsEnabled = PackageResetFailureButton IsNot Nothing AndAlso PackageResetFailureButton.IsEnabled
    End Sub

    ''' <summary>
    ''' Mirrors the policy toolbar in the same way: refresh the buttons first, then copy each one's
    ''' IsEnabled. A menu item whose button is absent is disabled.
    ''' </summary>
    Private Sub PackagesStateGridContextMenu_Opened(sender As Object, e As RoutedEventArgs)
        UpdatePackagePolicyActionButtons()
        If PackagesEditMenuItem IsNot Nothing Then PackagesEditMenuItem.IsEnabled = PackagesEditButton IsNot Nothing AndAlso PackagesEditButton.IsEnabled
        If PackagesRemoveMenuItem IsNot Nothing Then PackagesRemoveMenuItem.IsEnabled = PackagesRemoveButton IsNot Nothing AndAlso PackagesRemoveButton.IsEnabled
        If PackagesExcludeMenuItem IsNot Nothing Then PackagesExcludeMenuItem.IsEnabled = PackagesExcludeButton IsNot Nothing AndAlso PackagesExcludeButton.IsEnabled
        If PackagesRetryMenuItem IsNot Nothing Then PackagesRetryMenuItem.IsEnabled = PackagesRetryButton IsNot Nothing AndAlso PackagesRetryButton.IsEnabled
        If PackagesResetFailureMenuItem IsNot Nothing Then PackagesResetFailureMenuItem.IsEnabled = PackagesResetFailureButton IsNot Nothing AndAlso PackagesResetFailureButton.IsEnabled
    End Sub

    ''' <summary>
    ''' Selects and focuses the row under a right-click before the context menu opens, so the Opened
    ''' handlers compute button states against the clicked row. A click outside any row, such as on
    ''' a header or empty space, leaves the selection as it was.
    ''' </summary>
    Private Sub PackageGrid_PreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim row = FindVisualParent(Of DataGridRow)(TryCast(e.OriginalSource, DependencyObject))
        If row Is Nothing Then Return
        row.IsSelected = True
        row.Focus()
    End Sub

    ''' <summary>
    ''' Sorts the grid's default collection view ascending by one property and shows the sort arrow
    ''' only on the matching column. Because this is the shared default view, any other control
    ''' bound to the same ItemsSource sees the same order.
    ''' </summary>
    Private Shared Sub ApplyDefaultGridSort(grid As DataGrid, propertyName As String)
        If grid Is Nothing OrElse String.IsNullOrWhiteSpace(propertyName) Then Return

        Dim view = CollectionViewSource.GetDefaultView(grid.ItemsSource)
        If view Is Nothing Then Return

        ' Clearing first keeps the sort to a single key instead of appending to earlier ones.
        view.SortDescriptions.Clear()
        view.SortDescriptions.Add(New SortDescription(propertyName, ListSortDirection.Ascending))

        ' Column paths are compared ignoring case. Every non-matching column, including one with
        ' no SortMemberPath, has its arrow cleared to Nothing.
        For Each column In grid.Columns
            column.SortDirection = If(String.Equals(column.SortMemberPath, propertyName, StringComparison.OrdinalIgnoreCase),
                ListSortDirection.Ascending,
                CType(Nothing, ListSortDirection?))
        Next
    End Sub

    ''' <summary>
    ''' Only rows that came from an assignment are editable. A row with no source id, or one whose
    ''' id is not loaded, does nothing. The async edit is started without being awaited.
    ''' </summary>
    Private Sub PackagesStateGrid_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Dim assignment = GetSelectedSourceAssignment()
        If assignment IsNot Nothing Then
            EditDevicePackagePolicyAsync(assignment)
        End If
    End Sub

    ''' <summary>
    ''' When no row is selected, the details are empty, so nothing is copied and the status text is
    ''' left unchanged.
    ''' </summary>
    Private Sub PackagesCopyDiagnosticsButton_Click(sender As Object, e As RoutedEventArgs)
        Dim details = BuildSelectedPackagePolicyDetails()
        If String.IsNullOrWhiteSpace(details) Then Return
        Clipboard.SetText(details)
        PackagesStatusText.Text = "Selected package diagnostics copied."
    End Sub

    ''' <summary>
    ''' Returns Nothing when there is no selection, the row has no Raw data, Raw has no
    ''' SourceAssignmentId, or no loaded assignment carries that id.
    ''' </summary>
    Private Function GetSelectedSourceAssignment() As PackageAssignmentDto
        Dim row = TryCast(PackagesStateGrid?.SelectedItem, DevicePackagePolicyRow)
        If row?.Raw Is Nothing OrElse Not row.Raw.SourceAssignmentId.HasValue Then Return Nothing
        Return _packageAssignments.FirstOrDefault(Function(candidate) candidate.AssignmentId = row.Raw.SourceAssignmentId.Value)
    End Function

    ''' <summary>
    ''' Produces one "Label: value" line per field. TrimEnd drops the trailing newline left by the
    ''' last AppendLine. Returns an empty string when no row is selected.
    ''' </summary>
    Private Function BuildSelectedPackagePolicyDetails() As String
        Dim row = TryCast(PackagesStateGrid?.SelectedItem, DevicePackagePolicyRow)
        If row Is Nothing Then Return String.Empty
        Dim dto = row.Raw
        ' The "D" format gives the hyphenated GUID form. A missing id is shown as "-", as is a
        ' blank source target.
        Dim sourcePolicyId = If(dto.SourceAssignmentId.HasValue, dto.SourceAssignmentId.Value.ToString("D"), "-")
        Dim sb As New StringBuilder()
        sb.AppendLine($"Product: {row.Product}")
        sb.AppendLine($"Policy: {row.Policy}")
        sb.AppendLine($"Policy version: {row.PolicyVersion}")
        sb.AppendLine($"Installed state: {row.InstalledState}")
        sb.AppendLine($"Installed version: {row.InstalledVersion}")
        sb.AppendLine($"Status: {row.Status}")
        sb.AppendLine($"Retry: {row.RetryStatus}")
        sb.AppendLine($"Attempts: {row.Attempts}")
        sb.AppendLine($"Source: {row.Source}")
        sb.AppendLine($"Explanation: {row.Reason}")
        sb.AppendLine($"Source policy id: {sourcePolicyId}")
        sb.AppendLine($"Source target: {If(String.IsNullOrWhiteSpace(dto.SourceDescription), "-", dto.SourceDescription)}")
        sb.AppendLine($"Reconciliation result: {PackageAssignmentsDialog.FormatPolicyStatus(dto.Decision)}")
        sb.AppendLine($"Task id: {row.Task}")
        Return sb.ToString().TrimEnd()
    End Function

    ''' <summary>
    ''' Counts rows per decision in a fixed order and adds a label only for nonzero counts. For
    ''' example, rows AlreadyCompliant, AlreadyCompliant, InstallPlanned, FailedBlocked give
    ''' "Compliance check complete. 2 compliant, 1 install required, 1 failed/needs attention."
    ''' </summary>
    Private Shared Function BuildComplianceCheckStatus(rows As IReadOnlyList(Of PackageReconciliationRowDto)) As String
        ' A Nothing list is treated as empty, which yields the "no package policy applies"
        ' message.
        Dim effectiveRows = If(rows, New List(Of PackageReconciliationRowDto)())
        If effectiveRows.Count = 0 Then Return "Compliance check complete. No package policy applies to this device."
        Dim parts As New List(Of String)
        AddDecisionCount(parts, effectiveRows, "AlreadyCompliant", "compliant")
        AddDecisionCount(parts, effectiveRows, "InstallPlanned", "install required")
        AddDecisionCount(parts, effectiveRows, "UpgradePlanned", "update required")
        AddDecisionCount(parts, effectiveRows, "UninstallPlanned", "uninstall required")
        AddDecisionCount(parts, effectiveRows, "AlreadyPending", "task already pending")
        AddDecisionCount(parts, effectiveRows, "RetryDeferred", "retry deferred")
        AddDecisionCount(parts, effectiveRows, "NoAction", "no action needed")
        AddDecisionCount(parts, effectiveRows, "Excluded", "excluded")
        ' FailedBlocked and InvalidDesiredState are merged into a single failure count. Decisions
        ' match ignoring case, and Nothing rows are skipped.
        Dim failedCount = Enumerable.Count(effectiveRows, Function(row) row IsNot Nothing AndAlso (String.Equals(row.Decision, "FailedBlocked", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(row.Decision, "InvalidDesiredState", StringComparison.OrdinalIgnoreCase)))
        If failedCount > 0 Then parts.Add($"{failedCount} failed/needs attention")
        ' When no row carries a recognised decision, the message falls back to the total count so
        ' it is never empty. For example, three rows with an unlisted decision give "3 checked".
        ' Nothing rows are included in that total.
        If parts.Count = 0 Then parts.Add($"{effectiveRows.Count} checked")
        Return "Compliance check complete. " & String.Join(", ", parts) & "."
    End Function

    ''' <summary>
    ''' Nothing and unsuccessful responses return early with a failure message. On failure, the
    ''' server message becomes the reason, or a generic rejection text if it is blank.
    ''' </summary>
    Private Shared Function BuildEnforcementStatus(response As PackageReconciliationResponseDto) As String
        If response Is Nothing Then Return "Enforcement failed: no response from server."
        If Not response.Success Then Return "Enforcement failed: " & If(String.IsNullOrWhiteSpace(response.Message), "Server rejected the request.", response.Message)
        Dim parts As New List(Of String)
        If response.CreatedCount > 0 Then parts.Add($"{response.CreatedCount} task(s) created")
        If response.AlreadyCompliantCount > 0 Then parts.Add($"{response.AlreadyCompliantCount} already compliant")
        If response.DeferredCount > 0 Then parts.Add($"{response.DeferredCount} deferred")
        If response.FailedCount > 0 Then parts.Add($"{response.FailedCount} failed/needs attention")
        If response.NoActionCount > 0 Then parts.Add($"{response.NoActionCount} no action needed")
        Dim status As String
        ' Picks the headline. "Deferred" is used only when nothing was created, something was
        ' deferred and nothing failed. For example, Created 0, Deferred 2, NoAction 1 gives
        ' "Enforcement deferred. 2 deferred, 1 no action needed."
        If parts.Count = 0 Then
            status = "Enforcement complete. No action required."
        ElseIf response.CreatedCount = 0 AndAlso response.DeferredCount > 0 AndAlso response.FailedCount = 0 Then
            status = "Enforcement deferred. " & String.Join(", ", parts) & "."
        Else
            status = "Enforcement complete. " & String.Join(", ", parts) & "."
        End If
        ' The Tasks hint appears only when tasks were created. Any non-blank server message is
        ' appended last, even on success.
        If response.CreatedCount > 0 Then status &= " Use Tasks for package task progress."
        If Not String.IsNullOrWhiteSpace(response.Message) Then status &= " " & response.Message
        Return status
    End Function

    ''' <summary>
    ''' Matches the decision ignoring case and skips Nothing rows. A zero count adds nothing, so
    ''' absent decisions leave no "0 ..." parts.
    ''' </summary>
    Private Shared Sub AddDecisionCount(parts As List(Of String), rows As IReadOnlyList(Of PackageReconciliationRowDto), decision As String, label As String)
        Dim count = Enumerable.Count(rows, Function(row) row IsNot Nothing AndAlso String.Equals(row.Decision, decision, StringComparison.OrdinalIgnoreCase))
        If count > 0 Then
            parts.Add($"{count} {label}")
        End If
    End Sub

    ''' <summary>
    ''' The device must be non-Nothing because its members are read directly. hardwareResponse may
    ''' be Nothing, in which case values fall back to the device record throughout.
    ''' </summary>
    Private Sub ApplySummary(device As DeviceDetailsDto, hardwareResponse As DeviceHardwareInventoryResponseDto)
        Dim displayName = If(String.IsNullOrWhiteSpace(device.MachineName), GetDisplayDeviceName(), device.MachineName)
        Dim refreshedAtLocal = DateTimeOffset.Now
        Title = $"{displayName} - Alverix Studio"
        DeviceTitleText.Text = displayName
        _currentDeviceName = displayName
        ' A non-blank State is preferred over Status.
        _currentDeviceState = If(String.IsNullOrWhiteSpace(device.State), device.Status, device.State)
        ' A missing effective policy is replaced by the default, so the stored policy is never
        ' Nothing.
        _currentAgentPolicy = If(device.EffectiveAgentPolicy, AgentPolicy.CreateDefault())
        ApplyPermissionAwareness()
        UpdateStatusOrb(IsLiveState(device.State))
        Dim primaryAdapter = GetPrimaryAdapter(hardwareResponse, device.IpAddress)
        Dim hardwareSummary = hardwareResponse?.Summary
        ' Inventory timestamps prefer the hardware response's own values. They fall back to the
        ' device record when the response is missing or lacks that timestamp.
        _hardwareInventoryCollectedAtUtc = If(hardwareResponse IsNot Nothing AndAlso hardwareResponse.CollectedAtUtc.HasValue, hardwareResponse.CollectedAtUtc, device.LastHardwareInventoryUtc)
        _hardwareInventoryReceivedAtUtc = If(hardwareResponse IsNot Nothing AndAlso hardwareResponse.ReceivedAtUtc.HasValue, hardwareResponse.ReceivedAtUtc, device.LastHardwareInventoryReceivedUtc)
        SummaryDeviceNameValue.Text = FormatSummaryValue(displayName)
        SummaryDeviceTypeValue.Text = FormatDeviceType(device.DeviceType, device.Model)
        SummaryManufacturerValue.Text = FormatSummaryValue(device.Manufacturer)
        SummaryModelValue.Text = FormatSummaryValue(device.Model)
        SummarySerialNumberValue.Text = FormatSummaryValue(device.SerialNumber)
        ' Manufacturer, model and serial are kept in fields and passed to the support-link refresh
        ' at the end of this method.
        _lastSupportLinkManufacturer = device.Manufacturer
        _lastSupportLinkModel = device.Model
        _lastSupportLinkSerial = device.SerialNumber
        SummaryAssetTagValue.Text = "Not collected yet"
        SummaryBiosLabelText.Text = "BIOS"
        SummaryBiosValue.Text = FormatCollectedValue(device.BiosVersion)
        SummaryLastKnownUserValue.Text = FormatSummaryValue(device.CurrentUser)
        SummaryFullNameValue.Text = FormatSummaryValue(device.CurrentUserDisplayName)
        SummaryLocationValue.Text = "TBC"
        SummaryAlverixIpAddressValue.Text = FormatSummaryValue(GetSummaryIpAddress(primaryAdapter, device.IpAddress))
        ' Without a primary adapter, the network fields show "Unknown". The MAC field is the
        ' exception: it falls back to the device's own MAC address list.
        SummarySubnetValue.Text = If(primaryAdapter Is Nothing, "Unknown", FormatList(primaryAdapter.Ipv4SubnetMasks, "Unknown"))
        SummaryDefaultGatewayValue.Text = If(primaryAdapter Is Nothing, "Unknown", FormatList(primaryAdapter.DefaultGateways, "Unknown"))
        SummaryDnsServersValue.Text = If(primaryAdapter Is Nothing, "Unknown", FormatList(primaryAdapter.DnsServers, "Unknown"))
        SummaryDhcpServerValue.Text = If(primaryAdapter Is Nothing, "Unknown", FormatList(primaryAdapter.DhcpServers, "Unknown"))
        SummaryMacAddressValue.Text = If(primaryAdapter Is Nothing, FormatList(device.MacAddresses, "Unknown"), FormatSummaryValue(primaryAdapter.MacAddress))
        SummaryAdapterNameValue.Text = If(primaryAdapter Is Nothing, "Unknown", FormatSummaryValue(primaryAdapter.Name))
        SummaryWifiNameValue.Text = FormatSummaryValue(GetSummaryWifiName(primaryAdapter, hardwareResponse))
        ApplyMalwareSummary(hardwareSummary)
        SummaryFirewallValue.Text = "TBC"
        SummaryFirewallValue.ClearValue(Control.ForegroundProperty)
        ' Uptime uses this live flag, so a non-live device's uptime is formatted differently from
        ' a live one.
        Dim summaryIsLiveState = IsLiveState(device.State)
        SummaryLastBootLabelText.Text = "Last known boot"
        SummaryLastBootValue.Text = FormatDateTime(device.LastBootUtc, "Unknown")
        SummaryUptimeValue.Text = FormatUptime(device.LastBootUtc, summaryIsLiveState)
        ' The OS name comes from the hardware summary when one exists. If the formatted text is
        ' exactly "Unknown", ignoring case, a friendly name is derived from the raw OS string
        ' instead.
        SummaryOsNameValue.Text = FormatSummaryValue(If(hardwareSummary Is Nothing, device.OperatingSystemDisplayName, hardwareSummary.OperatingSystemDisplayName))
        If String.Equals(SummaryOsNameValue.Text, "Unknown", StringComparison.OrdinalIgnoreCase) Then
            SummaryOsNameValue.Text = FormatFriendlyOsName(If(hardwareSummary Is Nothing, device.OperatingSystem, hardwareSummary.OperatingSystem))
        End If
        SummaryOsVersionValue.Text = FormatSummaryValue(If(hardwareSummary Is Nothing, device.OsVersion, hardwareSummary.OsVersion))
        SummaryOsBuildValue.Text = FormatSummaryValue(If(hardwareSummary Is Nothing, device.OsBuild, hardwareSummary.OsBuild))
        SummaryOsArchitectureValue.Text = FormatSummaryValue(If(hardwareSummary Is Nothing, device.Architecture, hardwareSummary.Architecture))
        ' The install date is available only from the hardware summary. Without one, Nothing is
        ' passed and "Unknown" is shown.
        SummaryOsInstallDateValue.Text = FormatDateTime(If(hardwareSummary Is Nothing, Nothing, hardwareSummary.WindowsInstallDateUtc), "Unknown")
        SummaryDeviceIdValue.Text = device.DeviceId.ToString("D")
        SummaryApprovalStatusValue.Text = If(device.IsApproved, "Approved", "Not approved")
        SummaryFirstSeenValue.Text = FormatDateTime(device.FirstSeenUtc, "Unknown")
        SummaryLastSeenValue.Text = FormatDateTime(device.LastSeenUtc, "Unknown")
        ' Joins the client version with the identity summary, skipping blank parts. When the
        ' identity state is blank, only the version remains.
        SummaryClientVersionValue.Text = FormatSummaryValue(JoinNonBlank(" / ", device.ClientVersion, FormatIdentitySummary(device)))
        ApplyClientIdentitySummary(device)
        SummaryInventoryCollectedValue.Text = FormatDateTime(device.LastHardwareInventoryUtc, "Not collected yet")
        SummaryInventoryReceivedValue.Text = FormatDateTime(device.LastHardwareInventoryReceivedUtc, "Not collected yet")
        ' "g" is the culture's short date plus short time.
        SummaryStudioRefreshedValue.Text = refreshedAtLocal.ToLocalTime().ToString("g")
        SummaryGroupsValue.Text = FormatList(If(device.DirectGroups, New List(Of String)()), "No groups")
        ApplySummaryUserDefinedFields(device.UserDefinedFields, hardwareSummary?.UserDefinedFields)
        ' Branding reads the OS text already written above, so it must run after the OS name,
        ' version and build fields are set.
        ApplyBrandingBadges(If(hardwareSummary Is Nothing, device.Manufacturer, hardwareSummary.Manufacturer), SummaryOsNameValue.Text, SummaryOsVersionValue.Text, SummaryOsBuildValue.Text)
        ApplySummaryDiskUsage(hardwareResponse)
        ' Runs last and is not awaited, so the summary fields are already filled before any link
        ' lookup finishes.
        RefreshHardwareSupportLinksAsync(_lastSupportLinkManufacturer, _lastSupportLinkModel, _lastSupportLinkSerial)
    End Sub

    ''' <summary>
    ''' A Nothing device returns early and leaves the previous identity values displayed. The method
    ''' ends by re-applying the permission gate to the identity buttons.
    ''' </summary>
    Private Sub ApplyClientIdentitySummary(device As DeviceDetailsDto)
        If device Is Nothing Then Return
        SummaryIdentityStateValue.Text = FormatSummaryValue(device.IdentityState)
        SummaryIdentityRequiredValue.Text = FormatBoolean(device.DeviceSecretRequired)
        SummaryIdentityCapableValue.Text = FormatBoolean(device.IdentitySecretCapable)
        SummaryIdentityProtocolValue.Text = FormatSummaryValue(device.IdentityProtocolVersion)
        ' An empty fallback for the time means a missing timestamp leaves just the state, with no
        ' dangling separator.
        SummaryIdentityLastStateValue.Text = FormatSummaryValue(JoinNonBlank(" / ", device.LastIdentityState, FormatDateTime(device.LastIdentityStateUtc, String.Empty)))
        SummaryIdentityLastVerifiedValue.Text = FormatDateTime(device.DeviceSecretLastVerifiedUtc, "Not verified")
        UpdateClientIdentityActionButtons()
    End Sub

    ''' <summary>
    ''' One permission check drives the panel visibility, the explanatory text and all four buttons,
    ''' so they cannot disagree.
    ''' </summary>
    Private Sub UpdateClientIdentityActionButtons()
        Dim canManage = CanManageClientIdentity()
        If ClientIdentityActionsPanel IsNot Nothing Then
            ClientIdentityActionsPanel.Visibility = If(canManage, Visibility.Visible, Visibility.Collapsed)
        End If
        If ClientIdentityStatusText IsNot Nothing Then
            ClientIdentityStatusText.Text = If(canManage,
                "Advanced recovery controls. Normal installs, reconnects, rebuilds, and reassociation should remain automatic.",
                "Client identity management requires the devices.manage permission.")
        End If
        If RequireIdentitySecretButton IsNot Nothing Then RequireIdentitySecretButton.IsEnabled = canManage
        If MakeIdentityOptionalButton IsNot Nothing Then MakeIdentityOptionalButton.IsEnabled = canManage
        If ResetIdentitySecretButton IsNot Nothing Then ResetIdentitySecretButton.IsEnabled = canManage
        If AllowIdentityRebindButton IsNot Nothing Then AllowIdentityRebindButton.IsEnabled = canManage
    End Sub

    ''' <summary>
    ''' Device fields are preferred. If they exist but are all empty while the hardware fields have
    ''' values, the hardware fields are used instead. For example, blank device fields and a
    ''' hardware UserDef03 of "X" yield a single "UserDef03" row.
    ''' </summary>
    Private Sub ApplySummaryUserDefinedFields(deviceFields As UserDefinedInventoryFields, hardwareFields As UserDefinedInventoryFields)
        Dim source = If(deviceFields, hardwareFields)
        If source IsNot Nothing AndAlso Not source.HasAnyValue() AndAlso hardwareFields IsNot Nothing AndAlso hardwareFields.HasAnyValue() Then source = hardwareFields
        Dim rows As New List(Of SummaryUserDefinedFieldRow)()
        ' Covers fields 1 to 15 and skips blank values, so only populated fields become rows.
        For fieldNumber = 1 To 15
            Dim value = If(source Is Nothing, String.Empty, source.GetValue(fieldNumber))
            If String.IsNullOrWhiteSpace(value) Then Continue For
            Dim formatted = FormatValue(value)
            ' The name is zero-padded to two digits, so field 7 becomes "UserDef07". The display
            ' and full values are the same formatted text.
            rows.Add(New SummaryUserDefinedFieldRow() With {
                .Name = $"UserDef{fieldNumber:00}",
                .DisplayValue = formatted,
                .FullValue = formatted
            })
        Next
        SummaryUserDefinedFieldsItems.ItemsSource = rows
        ' The section is hidden when no field has a value.
        UserDefinedFieldsSection.Visibility = If(rows.Count = 0, Visibility.Collapsed, Visibility.Visible)
    End Sub

    ''' <summary>
    ''' Returns an empty string when the identity state is blank, which lets JoinNonBlank drop it
    ''' from the version line. For example, state "Bound", capable, protocol "2", last "Pending" and
    ''' required give "Identity Bound, capable, protocol 2, last Pending, required".
    ''' </summary>
    Private Shared Function FormatIdentitySummary(device As DeviceDetailsDto) As String
        If device Is Nothing Then Return String.Empty
        Dim state = (If(device.IdentityState, String.Empty)).Trim()
        If String.IsNullOrWhiteSpace(state) Then Return String.Empty
        Dim parts As New List(Of String)() From {$"Identity {state}"}
        If device.IdentitySecretCapable Then parts.Add("capable")
        Dim protocolVersion = (If(device.IdentityProtocolVersion, String.Empty)).Trim()
        If Not String.IsNullOrWhiteSpace(protocolVersion) Then parts.Add($"protocol {protocolVersion}")
        Dim lastState = (If(device.LastIdentityState, String.Empty)).Trim()
        ' The last state is omitted when it equals the current state, ignoring case, to avoid
        ' repeating it.
        If Not String.IsNullOrWhiteSpace(lastState) AndAlso Not String.Equals(lastState, state, StringComparison.OrdinalIgnoreCase) Then parts.Add($"last {lastState}")
        If device.DeviceSecretRequired Then parts.Add("required")
        Return String.Join(", ", parts)
    End Function
End Class
End Namespace
