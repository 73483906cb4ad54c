' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. Estate-wide inventory requests: software and hardware aggregates with their device
' lists, inventory changes, software exposure lookup and CSV export.
Imports System.Text
Imports Alverix.Protocol.Admin

Partial Public NotInheritable Class StandInServer

    Private Const InventoryViewPermission As String = "inventory.view"

    Private Sub RegisterInventoryKinds()
        Register(Of InventorySoftwareAggregateRequestDto)("Inventory.Software.Aggregate.Get", Function(s, r) Ok(New InventorySoftwareAggregateResponseDto With {.Items = State.BuildSoftwareAggregate(r)}), InventoryViewPermission)
        Register(Of InventorySoftwareDevicesRequestDto)("Inventory.Software.Devices.Get", Function(s, r) Ok(New InventorySoftwareDevicesResponseDto With {.Items = State.GetSoftwareDevices(r)}), InventoryViewPermission)
        Register(Of InventoryHardwareAggregateRequestDto)("Inventory.Hardware.Aggregate.Get", Function(s, r) Ok(New InventoryHardwareAggregateResponseDto With {.Items = State.BuildHardwareAggregate(r)}), InventoryViewPermission)
        Register(Of InventoryHardwareDevicesRequestDto)("Inventory.Hardware.Devices.Get", Function(s, r) Ok(New InventoryHardwareDevicesResponseDto With {.Items = State.GetHardwareDevices(If(r, New InventoryHardwareDevicesRequestDto()))}), InventoryViewPermission)
        Register(Of InventoryChangesRequestDto)("Inventory.Changes.Get", Function(s, r) Ok(New InventoryChangesResponseDto With {.Items = State.GetInventoryChanges(r)}), InventoryViewPermission)
        Register(Of InventoryExposureLookupRequestDto)("Inventory.Exposure.Lookup", AddressOf LookupInventoryExposure, InventoryViewPermission)
        Register(Of InventoryCsvExportRequestDto)("Inventory.Export.Csv", AddressOf ExportInventoryCsv, "inventory.export")
    End Sub

    Private Function LookupInventoryExposure(session As AdminSession, request As InventoryExposureLookupRequestDto) As AdminResponseEnvelope
        If request Is Nothing OrElse request.ToUtc < request.FromUtc Then Return Fail("InvalidRequest", "The time range ends before it starts.")
        Return Ok(New InventoryExposureLookupResponseDto With {.Items = State.LookupExposure(request)})
    End Function

    ''' <summary>
    ''' The device list of one software or hardware row as CSV, with the columns Studio shows.
    ''' </summary>
    Private Function ExportInventoryCsv(session As AdminSession, request As InventoryCsvExportRequestDto) As AdminResponseEnvelope
        Dim csv As New StringBuilder()
        Dim rows As Integer
        Dim subject As String
        Select Case If(request?.ExportKind, String.Empty).Trim().ToLowerInvariant()
            Case "software-devices"
                Dim items = State.GetSoftwareDevices(If(request.SoftwareDevicesRequest, New InventorySoftwareDevicesRequestDto()))
                csv.AppendLine(ServerState.CsvLine({"Device", "Group", "Version", "InstallDate", "Status", "LastSeenUtc"}))
                For Each item In items
                    csv.AppendLine(ServerState.CsvLine({item.Device, item.Group, item.Version, item.InstallDate, item.Status, item.LastSeenUtc?.ToString("o")}))
                Next
                rows = items.Count
                subject = request.SoftwareDevicesRequest?.Software
            Case "hardware-devices"
                Dim items = State.GetHardwareDevices(If(request.HardwareDevicesRequest, New InventoryHardwareDevicesRequestDto()))
                csv.AppendLine(ServerState.CsvLine({"Device", "Group", "Manufacturer", "Model", "OperatingSystem", "Component", "Value1", "Value2", "LastSeenUtc"}))
                For Each item In items
                    csv.AppendLine(ServerState.CsvLine({item.Device, item.Group, item.Manufacturer, item.Model, item.OperatingSystem, item.Component, item.Value1, item.Value2, item.LastSeenUtc?.ToString("o")}))
                Next
                rows = items.Count
                subject = request.HardwareDevicesRequest?.Component
            Case Else
                Return Fail("InvalidRequest", $"Unknown inventory export '{request?.ExportKind}'; use software-devices or hardware-devices.")
        End Select
        Dim safeSubject = New String(If(subject, "devices").Select(Function(c) If(Char.IsLetterOrDigit(c), c, "-"c)).ToArray())
        Return Ok(New InventoryCsvExportResponseDto With {
            .FileName = $"{request.ExportKind.Trim().ToLowerInvariant()}-{safeSubject}.csv",
            .CsvText = csv.ToString(),
            .TotalRows = rows
        })
    End Function

End Class
