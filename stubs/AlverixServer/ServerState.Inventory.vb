' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. Estate-wide inventory, computed from the approved devices' current inventories and
' from the inventory changes their agents reported before (a seed section of its own).
Imports System.Globalization
Imports Alverix.Protocol.Admin

Partial Public NotInheritable Class SeedData
    Public Property InventoryChanges As New List(Of InventoryChangeRecord)()
End Class

''' <summary>
''' One change an agent reported: Area Software or Hardware, Change Added, Removed or Changed;
''' for software, Previous and Current are the versions before and after.
''' </summary>
Public Class InventoryChangeRecord
    Public Property EventId As Guid
    Public Property EventUtc As DateTimeOffset
    Public Property DeviceId As Guid
    Public Property Area As String
    Public Property Change As String
    Public Property Item As String
    Public Property Publisher As String
    Public Property Previous As String
    Public Property Current As String
End Class

''' <summary>
''' A time one version of a product was on a device: from StartUtc (Nothing when unknown) to
''' EndUtc (Nothing while it is still installed).
''' </summary>
Public NotInheritable Class SoftwareInterval
    Public Property Device As DeviceRecord
    Public Property Name As String
    Public Property Publisher As String
    Public Property Version As String
    Public Property InstallDate As String
    Public Property StartUtc As DateTimeOffset?
    Public Property EndUtc As DateTimeOffset?

    Public ReadOnly Property IsCurrent As Boolean
        Get
            Return Not EndUtc.HasValue
        End Get
    End Property
End Class

''' <summary>
''' One hardware component of one device, as the hardware views group it.
''' </summary>
Public NotInheritable Class HardwareComponent
    Public Property Device As DeviceRecord
    Public Property ComponentType As String
    Public Property Component As String
    Public Property Manufacturer As String = String.Empty
    Public Property Model As String = String.Empty
    Public Property Value1 As String = String.Empty
    Public Property Value2 As String = String.Empty
End Class

Partial Public NotInheritable Class ServerState

    Public Const SoftwareCurrent As String = "Current"
    Public Const SoftwareRemoved As String = "Removed"

    Public ReadOnly Property InventoryChanges As New List(Of InventoryChangeRecord)()

    Private Sub LoadInventory(seed As SeedData)
        For Each change In If(seed.InventoryChanges, New List(Of InventoryChangeRecord)())
            If change.EventId = Guid.Empty Then change.EventId = Guid.NewGuid()
            InventoryChanges.Add(change)
        Next
    End Sub

    ''' <summary>
    ''' The device's groups as paths, such as "Lab\Bench".
    ''' </summary>
    Public Function GetDeviceGroupPaths(device As DeviceRecord) As String
        Return String.Join(", ", If(device.DirectGroupIds, New List(Of Guid)()).Select(AddressOf FindGroup).Where(Function(g) g IsNot Nothing).Select(AddressOf GetGroupPath))
    End Function

#Region "Software"

    ''' <summary>
    ''' Every version of every product on the approved devices, past and present: the software
    ''' changes replayed in time order, then the current inventory, whose items take the start of
    ''' their open interval (or their install date).
    ''' </summary>
    Public Function GetSoftwareIntervals() As List(Of SoftwareInterval)
        Dim result As New List(Of SoftwareInterval)()
        For Each device In ApprovedDevices()
            Dim open As New List(Of SoftwareInterval)()
            For Each change In InventoryChanges.Where(Function(c) c.DeviceId = device.DeviceId AndAlso String.Equals(c.Area, "Software", StringComparison.OrdinalIgnoreCase)).OrderBy(Function(c) c.EventUtc)
                If Not String.Equals(change.Change, "Added", StringComparison.OrdinalIgnoreCase) Then
                    Dim ended = open.FirstOrDefault(Function(i) SameProduct(i, change.Item, change.Previous))
                    If ended Is Nothing Then
                        ended = New SoftwareInterval With {.Device = device, .Name = change.Item, .Publisher = change.Publisher, .Version = change.Previous}
                    Else
                        open.Remove(ended)
                    End If
                    ended.EndUtc = change.EventUtc
                    result.Add(ended)
                End If
                If Not String.Equals(change.Change, "Removed", StringComparison.OrdinalIgnoreCase) Then
                    open.Add(New SoftwareInterval With {.Device = device, .Name = change.Item, .Publisher = change.Publisher, .Version = change.Current, .StartUtc = change.EventUtc})
                End If
            Next
            For Each item In device.SoftwareInventory
                Dim opened = open.FirstOrDefault(Function(i) SameProduct(i, item.Name, item.Version))
                result.Add(New SoftwareInterval With {
                    .Device = device,
                    .Name = item.Name,
                    .Publisher = item.Publisher,
                    .Version = item.Version,
                    .InstallDate = item.InstallDate,
                    .StartUtc = If(opened?.StartUtc, ParseInstallDate(item.InstallDate))
                })
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' One row per device and product (or product version, with byVersion): Current while the
    ''' device has it, Removed when it only had it. Blank or unknown status filters mean Current.
    ''' </summary>
    Private Function GetSoftwareDeviceEntries(statusFilter As String, byVersion As Boolean) As List(Of SoftwareDeviceEntry)
        Dim status = If(String.IsNullOrWhiteSpace(statusFilter), SoftwareCurrent, statusFilter.Trim())
        Dim entries As New List(Of SoftwareDeviceEntry)()
        For Each group In GetSoftwareIntervals().GroupBy(Function(i) (i.Device.DeviceId, SoftwareKey(i, byVersion)))
            Dim current = group.FirstOrDefault(Function(i) i.IsCurrent)
            Dim shown = If(current, group.OrderByDescending(Function(i) i.EndUtc).First())
            Dim entryStatus = If(current Is Nothing, SoftwareRemoved, SoftwareCurrent)
            If Not String.Equals(status, "All", StringComparison.OrdinalIgnoreCase) AndAlso
               Not String.Equals(status, entryStatus, StringComparison.OrdinalIgnoreCase) Then Continue For
            entries.Add(New SoftwareDeviceEntry With {
                .DeviceId = shown.Device.DeviceId,
                .Device = shown.Device.MachineName,
                .Group = GetDeviceGroupPaths(shown.Device),
                .Software = shown.Name,
                .Publisher = shown.Publisher,
                .Version = shown.Version,
                .InstallDate = shown.InstallDate,
                .Status = entryStatus,
                .LastSeenUtc = If(current Is Nothing, shown.EndUtc, shown.Device.SoftwareInventoryCollectedAtUtc)
            })
        Next
        Return entries
    End Function

    Public Function BuildSoftwareAggregate(request As InventorySoftwareAggregateRequestDto) As List(Of InventorySoftwareAggregateItemDto)
        Dim byVersion = String.Equals(If(request?.ViewMode, String.Empty).Trim(), "Product versions", StringComparison.OrdinalIgnoreCase)
        Return GetSoftwareDeviceEntries(request?.StatusFilter, byVersion).
            Where(Function(e) Matches(request?.SearchText, e.Software, e.Publisher)).
            GroupBy(Function(e) $"{e.Software}|{e.Publisher}|{If(byVersion, e.Version, String.Empty)}", StringComparer.OrdinalIgnoreCase).
            Select(Function(g)
                       Dim versions = g.Select(Function(e) e.Version).Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(Function(v) v, StringComparer.OrdinalIgnoreCase).ToList()
                       Return New InventorySoftwareAggregateItemDto With {
                           .Software = g.First().Software,
                           .Publisher = g.First().Publisher,
                           .Version = If(versions.Count = 1, versions(0), String.Empty),
                           .Versions = String.Join(", ", versions),
                           .VersionCount = versions.Count,
                           .Devices = g.Select(Function(e) e.DeviceId).Distinct().Count(),
                           .LastSeenUtc = g.Max(Function(e) e.LastSeenUtc),
                           .Status = If(g.Any(Function(e) e.Status = SoftwareCurrent), SoftwareCurrent, SoftwareRemoved)
                       }
                   End Function).
            OrderBy(Function(i) i.Software, StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ''' <summary>
    ''' The devices of one aggregate row: the same product and publisher, and the same version
    ''' when one is given.
    ''' </summary>
    Public Function GetSoftwareDevices(request As InventorySoftwareDevicesRequestDto) As List(Of InventorySoftwareDeviceItemDto)
        Dim byVersion = Not String.IsNullOrWhiteSpace(request?.Version)
        Return GetSoftwareDeviceEntries(request?.StatusFilter, byVersion).
            Where(Function(e) SameText(e.Software, request?.Software) AndAlso SameText(e.Publisher, request?.Publisher) AndAlso
                              (Not byVersion OrElse SameText(e.Version, request.Version))).
            OrderBy(Function(e) e.Device, StringComparer.OrdinalIgnoreCase).
            Cast(Of InventorySoftwareDeviceItemDto)().ToList()
    End Function

    ''' <summary>
    ''' The device entry with the product it is for, which the device list itself leaves out.
    ''' </summary>
    Private NotInheritable Class SoftwareDeviceEntry
        Inherits InventorySoftwareDeviceItemDto
        Public Property Software As String
        Public Property Publisher As String
    End Class

    ''' <summary>
    ''' Who had matching software during the time range: installed intervals that overlap it,
    ''' as far as IncludeCurrent and IncludeRemoved allow.
    ''' </summary>
    Public Function LookupExposure(request As InventoryExposureLookupRequestDto) As List(Of InventoryExposureLookupItemDto)
        Return GetSoftwareIntervals().
            Where(Function(i) If(i.IsCurrent, request.IncludeCurrent, request.IncludeRemoved) AndAlso
                              Matches(request.SoftwareContains, i.Name) AndAlso
                              Matches(request.PublisherContains, i.Publisher) AndAlso
                              VersionMatches(i.Version, request.VersionText, request.VersionMatchMode) AndAlso
                              Matches(request.GroupContains, GetDeviceGroupPaths(i.Device)) AndAlso
                              (Not i.StartUtc.HasValue OrElse i.StartUtc.Value <= request.ToUtc) AndAlso
                              (i.IsCurrent OrElse i.EndUtc.Value >= request.FromUtc)).
            Select(Function(i) New InventoryExposureLookupItemDto With {
                .DeviceId = i.Device.DeviceId,
                .Device = i.Device.MachineName,
                .Group = GetDeviceGroupPaths(i.Device),
                .Software = i.Name,
                .Publisher = i.Publisher,
                .Version = i.Version,
                .ExposureStartUtc = i.StartUtc,
                .ExposureEndUtc = i.EndUtc,
                .FirstSeenUtc = i.StartUtc,
                .LastSeenUtc = If(i.EndUtc, i.Device.SoftwareInventoryCollectedAtUtc),
                .RemovedUtc = i.EndUtc,
                .ExposureStatus = If(i.IsCurrent, "Installed", SoftwareRemoved)
            }).
            OrderBy(Function(i) i.Device, StringComparer.OrdinalIgnoreCase).ThenBy(Function(i) i.Software, StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ''' <summary>
    ''' Exact (the default), Contains or Starts with, without case; a blank version matches all.
    ''' </summary>
    Public Shared Function VersionMatches(version As String, text As String, mode As String) As Boolean
        If String.IsNullOrWhiteSpace(text) Then Return True
        Dim value = If(version, String.Empty)
        Select Case If(mode, String.Empty).Trim().ToLowerInvariant()
            Case "contains" : Return value.Contains(text.Trim(), StringComparison.OrdinalIgnoreCase)
            Case "starts with" : Return value.StartsWith(text.Trim(), StringComparison.OrdinalIgnoreCase)
            Case Else : Return String.Equals(value, text.Trim(), StringComparison.OrdinalIgnoreCase)
        End Select
    End Function

    Private Shared Function SameProduct(interval As SoftwareInterval, name As String, version As String) As Boolean
        Return SameText(interval.Name, name) AndAlso SameText(interval.Version, version)
    End Function

    Private Shared Function SoftwareKey(interval As SoftwareInterval, byVersion As Boolean) As String
        Return $"{interval.Name}|{interval.Publisher}|{If(byVersion, interval.Version, String.Empty)}".ToUpperInvariant()
    End Function

    ''' <summary>
    ''' The registry's install date (yyyyMMdd) as midnight UTC; Nothing when it isn't one.
    ''' </summary>
    Private Shared Function ParseInstallDate(text As String) As DateTimeOffset?
        Dim value As DateTime
        If DateTime.TryParseExact(If(text, String.Empty).Trim(), "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal, value) Then
            Return New DateTimeOffset(value, TimeSpan.Zero)
        End If
        Return Nothing
    End Function

#End Region

#Region "Hardware"

    ''' <summary>
    ''' The components of one type on every approved device, from the device summary, its
    ''' hardware inventory and, for the TPM, its security posture. Types are named as Studio's
    ''' component list names them.
    ''' </summary>
    Public Function GetHardwareComponents(componentType As String) As List(Of HardwareComponent)
        Dim type = NormalizeComponentType(componentType)
        Dim result As New List(Of HardwareComponent)()
        For Each device In ApprovedDevices()
            Dim inventory = device.HardwareInventory
            Dim summary = inventory?.Summary
            Dim add = Sub(component As String, manufacturer As String, model As String, value1 As String, value2 As String)
                          If String.IsNullOrWhiteSpace(component) Then Return
                          result.Add(New HardwareComponent With {.Device = device, .ComponentType = type, .Component = component,
                                                                 .Manufacturer = If(manufacturer, String.Empty), .Model = If(model, String.Empty),
                                                                 .Value1 = If(value1, String.Empty), .Value2 = If(value2, String.Empty)})
                      End Sub
            Dim manufacturerName = FirstText(summary?.Manufacturer, device.Manufacturer)
            Dim modelName = FirstText(summary?.Model, device.Model)
            Select Case type
                Case "Processor"
                    Dim cpu = FirstText(summary?.CpuSummary, device.CpuSummary)
                    add(cpu, If(cpu, String.Empty).Split(" "c)(0), String.Empty, FirstText(summary?.Architecture, device.Architecture), String.Empty)
                Case "Memory"
                    add(FirstText(summary?.RamSummary, device.RamSummary), String.Empty, String.Empty, String.Empty, String.Empty)
                Case "Storage"
                    For Each disk In If(inventory?.PhysicalDisks, New List(Of DevicePhysicalDiskDto)())
                        add(disk.Model, String.Empty, disk.Model, disk.MediaType, disk.BusType)
                    Next
                Case "OS"
                    add(FirstText(summary?.OperatingSystemDisplayName, device.OperatingSystemDisplayName), String.Empty, String.Empty,
                        FirstText(summary?.OsVersion, device.OsVersion), FirstText(summary?.OsBuild, device.OsBuild))
                Case "BIOS/Firmware"
                    add(FirstText(summary?.BiosVersion, device.BiosVersion), manufacturerName, modelName, String.Empty, String.Empty)
                Case "TPM"
                    Dim posture = device.SecurityPosture
                    If posture IsNot Nothing AndAlso posture.TpmPresent.HasValue Then
                        add(If(posture.TpmPresent.Value, If(posture.TpmReady.GetValueOrDefault(), "Present, ready", "Present, not ready"), "Not present"), String.Empty, String.Empty, String.Empty, String.Empty)
                    End If
                Case "Manufacturer/Model"
                    add(manufacturerName, manufacturerName, modelName, modelName, String.Empty)
                Case "Network Adapter"
                    For Each adapter In If(inventory?.NetworkAdapters, New List(Of DeviceNetworkAdapterDto)())
                        add(FirstText(adapter.Description, adapter.Name), String.Empty, String.Empty, adapter.AdapterType, String.Empty)
                    Next
                Case "Graphics Adapter"
                    For Each card In If(inventory?.VideoCards, New List(Of DeviceVideoCardDto)())
                        add(card.Name, String.Empty, String.Empty, card.DriverVersion, String.Empty)
                    Next
            End Select
        Next
        Return result
    End Function

    Public Function BuildHardwareAggregate(request As InventoryHardwareAggregateRequestDto) As List(Of InventoryHardwareAggregateItemDto)
        Return GetHardwareComponents(request?.ComponentType).
            Where(Function(c) Matches(request?.SearchText, c.Component, c.Manufacturer, c.Model, c.Value1, c.Value2)).
            GroupBy(Function(c) $"{c.Component}|{c.Manufacturer}|{c.Model}|{c.Value1}|{c.Value2}", StringComparer.OrdinalIgnoreCase).
            Select(Function(g) New InventoryHardwareAggregateItemDto With {
                .ComponentType = g.First().ComponentType,
                .Component = g.First().Component,
                .Manufacturer = g.First().Manufacturer,
                .Model = g.First().Model,
                .Value1 = g.First().Value1,
                .Value2 = g.First().Value2,
                .Devices = g.Select(Function(c) c.Device).Distinct().Count(),
                .LastSeenUtc = g.Max(Function(c) HardwareSeenUtc(c.Device))
            }).
            OrderByDescending(Function(i) i.Devices).ThenBy(Function(i) i.Component, StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ''' <summary>
    ''' The devices of one aggregate row: every field of the component equal, without case.
    ''' </summary>
    Public Function GetHardwareDevices(request As InventoryHardwareDevicesRequestDto) As List(Of InventoryHardwareDeviceItemDto)
        Return GetHardwareComponents(request?.ComponentType).
            Where(Function(c) SameText(c.Component, request.Component) AndAlso SameText(c.Manufacturer, request.Manufacturer) AndAlso
                              SameText(c.Model, request.Model) AndAlso SameText(c.Value1, request.Value1) AndAlso SameText(c.Value2, request.Value2)).
            Select(Function(c) New InventoryHardwareDeviceItemDto With {
                .DeviceId = c.Device.DeviceId,
                .Device = c.Device.MachineName,
                .Group = GetDeviceGroupPaths(c.Device),
                .Manufacturer = FirstText(c.Device.HardwareInventory?.Summary?.Manufacturer, c.Device.Manufacturer),
                .Model = FirstText(c.Device.HardwareInventory?.Summary?.Model, c.Device.Model),
                .OperatingSystem = c.Device.OperatingSystemDisplayName,
                .Component = c.Component,
                .Value1 = c.Value1,
                .Value2 = c.Value2,
                .LastSeenUtc = HardwareSeenUtc(c.Device)
            }).
            OrderBy(Function(d) d.Device, StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ''' <summary>
    ''' Studio's component names; anything else is a processor, as Studio treats it.
    ''' </summary>
    Public Shared Function NormalizeComponentType(value As String) As String
        Select Case If(value, String.Empty).Trim().ToLowerInvariant()
            Case "memory" : Return "Memory"
            Case "storage" : Return "Storage"
            Case "os", "operating system" : Return "OS"
            Case "bios/firmware", "bios", "firmware" : Return "BIOS/Firmware"
            Case "tpm" : Return "TPM"
            Case "manufacturer/model" : Return "Manufacturer/Model"
            Case "network adapter" : Return "Network Adapter"
            Case "graphics adapter" : Return "Graphics Adapter"
            Case Else : Return "Processor"
        End Select
    End Function

    Private Shared Function HardwareSeenUtc(device As DeviceRecord) As DateTimeOffset?
        Return If(device.HardwareInventoryCollectedAtUtc, device.LastSeenUtc)
    End Function

    Private Shared Function FirstText(ParamArray values As String()) As String
        Return values.FirstOrDefault(Function(v) Not String.IsNullOrWhiteSpace(v))
    End Function

#End Region

#Region "Changes"

    Public Function GetInventoryChanges(request As InventoryChangesRequestDto) As List(Of InventoryChangeItemDto)
        request = If(request, New InventoryChangesRequestDto())
        Dim area = If(request.Area, String.Empty).Trim()
        Dim changeType = If(request.ChangeType, String.Empty).Trim()
        Return InventoryChanges.
            Select(Function(c) (Change:=c, Device:=FindDevice(c.DeviceId))).
            Where(Function(x) x.Device IsNot Nothing AndAlso
                              (Not request.FromUtc.HasValue OrElse x.Change.EventUtc >= request.FromUtc.Value) AndAlso
                              (Not request.ToUtc.HasValue OrElse x.Change.EventUtc <= request.ToUtc.Value) AndAlso
                              (area.Length = 0 OrElse area.Equals("All", StringComparison.OrdinalIgnoreCase) OrElse area.Equals(x.Change.Area, StringComparison.OrdinalIgnoreCase)) AndAlso
                              (changeType.Length = 0 OrElse changeType.Equals("All", StringComparison.OrdinalIgnoreCase) OrElse changeType.Equals(x.Change.Change, StringComparison.OrdinalIgnoreCase)) AndAlso
                              Matches(request.SearchText, x.Device.MachineName, x.Change.Item)).
            OrderByDescending(Function(x) x.Change.EventUtc).
            Select(Function(x) New InventoryChangeItemDto With {
                .EventId = x.Change.EventId,
                .EventUtc = x.Change.EventUtc,
                .DeviceId = x.Device.DeviceId,
                .Device = x.Device.MachineName,
                .Group = GetDeviceGroupPaths(x.Device),
                .Area = x.Change.Area,
                .Change = x.Change.Change,
                .Item = x.Change.Item,
                .Previous = x.Change.Previous,
                .Current = x.Change.Current
            }).ToList()
    End Function

#End Region

End Class
