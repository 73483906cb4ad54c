Imports Alverix.Protocol.Admin

''' <summary>
''' Estate-wide inventory and security posture through StudioAdminConnection against the
''' stand-in server, computed from the seeded devices: LAB-PC-01 (Dell, Chrome 130 replaced by
''' 131, Acrobat removed and memory changed in the seed's last 30 days, one High and one Info
''' finding) and FIN-PC-02 (LENOVO, no posture data); localhost (HP, healthy posture) is there for
''' Remote View. The stand-in moves the seed's times so that its newest lies just before start.
''' </summary>
<Collection("LocalAppData")>
Public Class AdministrationInventoryTests
    Inherits StandInServerTestBase

    Private Function SoftwareAsync(status As String, viewMode As String, Optional search As String = "") As Task(Of InventorySoftwareAggregateResponseDto)
        Return _connection.GetInventorySoftwareAggregateAsync(New InventorySoftwareAggregateRequestDto With {.StatusFilter = status, .ViewMode = viewMode, .SearchText = search}, _none)
    End Function


#Region "Inventory"

    <Fact>
    Public Async Function SoftwareAggregateListsCurrentProductsWithTheirDevices() As Task
        Await SignInAsync()

        Dim chrome = Assert.Single((Await SoftwareAsync("Current", "Products", "chrome")).Items)
        Assert.Equal(1, chrome.Devices)
        Assert.Equal("Current", chrome.Status)

        Dim devices = Await _connection.GetInventorySoftwareDevicesAsync(New InventorySoftwareDevicesRequestDto With {.Software = "Google Chrome", .Publisher = "Google LLC", .Version = "131.0.6778.265", .StatusFilter = "Current"}, _none)
        Dim lab = Assert.Single(devices.Items)
        Assert.Equal("LAB-PC-01", lab.Device)
        Assert.Equal("Lab\Bench", lab.Group)
    End Function

    <Fact>
    Public Async Function HardwareAggregateGroupsComponentsAndListsTheirDevices() As Task
        Await SignInAsync()

        Dim models = (Await _connection.GetInventoryHardwareAggregateAsync(New InventoryHardwareAggregateRequestDto With {.ComponentType = "Manufacturer/Model"}, _none)).Items
        Assert.Equal({"Dell Inc.", "HP", "LENOVO"}, models.Select(Function(m) m.Component).OrderBy(Function(c) c))
        Dim dell = models.Single(Function(m) m.Component = "Dell Inc.")
        Assert.Equal("OptiPlex 7010", dell.Value1)

        Dim devices = Await _connection.GetInventoryHardwareDevicesAsync(New InventoryHardwareDevicesRequestDto With {
            .ComponentType = dell.ComponentType, .Component = dell.Component, .Manufacturer = dell.Manufacturer, .Model = dell.Model, .Value1 = dell.Value1, .Value2 = dell.Value2}, _none)
        Assert.Equal(LabPc, Assert.Single(devices.Items).DeviceId)
    End Function

    <Fact>
    Public Async Function InventoryChangesOfTheLastThirtyDaysAreListed() As Task
        Await SignInAsync()
        ' The widest range the Changes view offers.
        Dim month As New InventoryChangesRequestDto With {.FromUtc = DateTimeOffset.UtcNow.AddDays(-30), .ToUtc = DateTimeOffset.UtcNow, .Area = "All", .ChangeType = "All"}

        Dim all = (Await _connection.GetInventoryChangesAsync(month, _none)).Items

        Assert.Equal({"Memory", "Google Chrome", "Adobe Acrobat Reader DC"}, all.Select(Function(c) c.Item))
    End Function

    <Fact>
    Public Async Function ExposureLookupFindsWhoHadAVersionDuringTheRange() As Task
        Await SignInAsync()
        Dim request As New InventoryExposureLookupRequestDto With {
            .SoftwareContains = "chrome", .VersionText = "130.", .VersionMatchMode = "Starts with",
            .FromUtc = DateTimeOffset.UtcNow.AddDays(-30), .ToUtc = DateTimeOffset.UtcNow, .IncludeCurrent = True, .IncludeRemoved = True}

        Dim exposed = Assert.Single((Await _connection.LookupInventoryExposureAsync(request, _none)).Items)
        Assert.Equal("LAB-PC-01", exposed.Device)
        Assert.Equal("Removed", exposed.ExposureStatus)
    End Function

    <Fact>
    Public Async Function InventoryCsvExportHoldsTheRowsDeviceList() As Task
        Await SignInAsync()

        Dim export = Await _connection.ExportInventoryCsvAsync(New InventoryCsvExportRequestDto With {
            .ExportKind = "software-devices",
            .SoftwareDevicesRequest = New InventorySoftwareDevicesRequestDto With {.Software = "7-Zip 23.01 (x64)", .Publisher = "Igor Pavlov", .StatusFilter = "Current"}}, _none)

        Assert.Equal(1, export.TotalRows)
        Assert.EndsWith(".csv", export.FileName)
        Dim lines = export.CsvText.Split(Environment.NewLine, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal("Device,Group,Version,InstallDate,Status,LastSeenUtc", lines(0))
        Assert.StartsWith("LAB-PC-01,Lab\Bench,23.01,20240603,Current,", lines(1))
    End Function

#End Region

#Region "Security posture"

    <Fact>
    Public Async Function PostureSummaryCountsDevicesAndFindings() As Task
        Await SignInAsync()

        Dim summary = Await _connection.GetSecurityPostureSummaryAsync(_none)

        Assert.Equal(3, summary.TotalDevices)
        Assert.Equal(1, summary.AtRiskDevices)
        Assert.Equal(1, summary.UnknownDevices)
        Assert.Equal(2, summary.ActiveFindingsTotal)
        Assert.Equal(1, summary.HighFindings)
    End Function

    <Fact>
    Public Async Function PostureSearchesFindFindingsAndDevices() As Task
        Await SignInAsync()

        Dim high = Assert.Single((Await _connection.SearchSecurityPostureFindingsAsync(New SecurityPostureFindingsSearchRequestDto With {.Severity = "High", .Limit = 50}, _none)).Findings)
        Assert.Equal("Public firewall profile is off", high.Title)
        Assert.Equal(1, high.AffectedDeviceCount)

        Dim known = (Await _connection.SearchSecurityPostureDevicesAsync(New SecurityPostureDevicesSearchRequestDto With {.Limit = 100}, _none)).Devices
        Assert.Equal({LabPc, LocalhostPc}, known.Select(Function(d) d.DeviceId))
        Assert.Equal("AtRisk", known(0).PostureStatus)
    End Function

    <Fact>
    Public Async Function PostureDrilldownListsACategorysDevices() As Task
        Await SignInAsync()

        Dim category = Await _connection.GetSecurityPostureDrilldownAsync(New SecurityPostureDrilldownGetRequestDto With {.ContextKind = "Category", .Category = "Firewall"}, _none)

        Assert.Equal("High", category.Severity)
        Assert.Equal(LabPc, Assert.Single(category.Devices).DeviceId)
    End Function

#End Region

End Class
