' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. The dashboard summary, counted from the state the other areas keep: devices, tasks,
' monitors and their alerts, inventories, client identity and the watched objects.
Imports Alverix.Protocol.Admin

Partial Public NotInheritable Class StandInServer

    Private Const LostAfterSecondsKey As String = "config.lostafterseconds"
    Private Const InventoryStaleDays As Integer = 30

    ''' <summary>
    ''' The program shows its dashboard to every signed-in user.
    ''' </summary>
    Private Sub RegisterDashboardKinds()
        Register(Of Object)("Dashboard.Summary.Get", AddressOf GetDashboardSummary)
    End Sub

    ''' <summary>
    ''' The estate is the approved devices, as the device views count it; pending devices wait
    ''' outside it. The stand-in runs no network scans, so the scan section stays empty.
    ''' </summary>
    Private Function GetDashboardSummary(session As AdminSession, request As Object) As AdminResponseEnvelope
        Dim now = DateTimeOffset.UtcNow
        Dim devices = State.ApprovedDevices().ToList()
        Return Ok(New DashboardSummaryDto With {
            .GeneratedAtUtc = now,
            .DeviceSummary = BuildDeviceDashboard(devices, now),
            .MonitorSummary = BuildMonitorDashboard(now),
            .AlertSummary = BuildAlertDashboard(),
            .TaskSummary = BuildTaskDashboard(now),
            .InventorySummary = BuildInventoryDashboard(devices, now),
            .WatchedObjectsSummary = BuildWatchedDashboard(devices),
            .ClientIdentitySummary = New ClientIdentityDashboardSummaryDto With {
                .ApprovedDevices = devices.Count,
                .BoundDevices = devices.Where(Function(d) d.DeviceSecretBound).Count(),
                .LegacyOrUnboundDevices = devices.Where(Function(d) Not d.DeviceSecretBound).Count(),
                .RequiredDevices = devices.Where(Function(d) d.DeviceSecretRequired).Count(),
                .RecentVerificationFailures = devices.Where(Function(d) If(d.IdentityState, String.Empty).Contains("Fail", StringComparison.OrdinalIgnoreCase)).Count()
            },
            .EstateInsights = BuildEstateInsights(devices)
        })
    End Function

    ''' <summary>
    ''' Online and offline follow the status; an offline device silent for longer than the "lost
    ''' after" setting is stale instead, and any other status, or no contact at all, is unknown.
    ''' </summary>
    Private Function BuildDeviceDashboard(devices As List(Of DeviceRecord), now As DateTimeOffset) As DeviceDashboardSummaryDto
        Dim lostBefore = now.AddSeconds(-State.GetSettingInteger(LostAfterSecondsKey))
        Dim offline = devices.Where(Function(d) String.Equals(d.Status, ServerState.DeviceOffline, StringComparison.OrdinalIgnoreCase) AndAlso d.LastSeenUtc.HasValue).ToList()
        Dim online = devices.Where(Function(d) d.IsOnline).Count()
        Dim stale = offline.Where(Function(d) d.LastSeenUtc.Value < lostBefore).Count()
        Return New DeviceDashboardSummaryDto With {
            .Total = devices.Count,
            .Online = online,
            .Offline = offline.Count - stale,
            .Stale = stale,
            .Unknown = devices.Count - online - offline.Count,
            .RecentlySeen24h = devices.Where(Function(d) d.LastSeenUtc.HasValue AndAlso d.LastSeenUtc.Value >= now.AddDays(-1)).Count()
        }
    End Function

    ''' <summary>
    ''' Counts by status as the monitor list shows it; the availability is the average of the
    ''' monitors' checks of the last 24 hours, none when no monitor was checked.
    ''' </summary>
    Private Function BuildMonitorDashboard(now As DateTimeOffset) As MonitorDashboardSummaryDto
        Dim statuses = State.Monitors.Select(Function(m) ToMonitorDto(m).CurrentStatus).ToList()
        Dim count = Function(status As String) statuses.Where(Function(s) String.Equals(s, status, StringComparison.OrdinalIgnoreCase)).Count()
        Dim availabilities = State.Monitors.
            Select(Function(m) m.History.Where(Function(p) p.CheckedUtc >= now.AddDays(-1)).ToList()).
            Where(Function(points) points.Count > 0).
            Select(Function(points) 100.0 * points.Where(Function(p) p.Success).Count() / points.Count).ToList()
        Return New MonitorDashboardSummaryDto With {
            .Total = statuses.Count,
            .Up = count("Up"),
            .Warning = count("Warning"),
            .Down = count("Down"),
            .Paused = count(ServerState.MonitorPaused),
            .AverageAvailability24h = If(availabilities.Count = 0, CType(Nothing, Double?), Math.Round(availabilities.Average(), 2))
        }
    End Function

    ''' <summary>
    ''' An alert is active while its monitor is enabled and still Down or Warning.
    ''' </summary>
    Private Function BuildAlertDashboard() As AlertDashboardSummaryDto
        Dim active = State.Monitors.
            Where(Function(m) m.IsEnabled AndAlso {"Down", "Warning"}.Contains(m.CurrentStatus, StringComparer.OrdinalIgnoreCase)).
            SelectMany(Function(m) m.Alerts).ToList()
        Return New AlertDashboardSummaryDto With {
            .Active = active.Count,
            .Unacknowledged = active.Where(Function(a) Not a.IsAcknowledged).Count(),
            .Warning = active.Where(Function(a) String.Equals(a.Severity, "Warning", StringComparison.OrdinalIgnoreCase)).Count(),
            .DownOrCritical = active.Where(Function(a) {"Critical", "Down"}.Contains(a.Severity, StringComparer.OrdinalIgnoreCase)).Count()
        }
    End Function

    ''' <summary>
    ''' Running and waiting tasks now, and the tasks that ended in the last 24 hours; the success
    ''' rate is over the completed and failed ones.
    ''' </summary>
    Private Function BuildTaskDashboard(now As DateTimeOffset) As TaskDashboardSummaryDto
        Dim ended = State.ActiveTasks.Where(Function(t) t.CompletedAtUtc.HasValue AndAlso t.CompletedAtUtc.Value >= now.AddDays(-1)).ToList()
        Dim succeeded = ended.Where(Function(t) t.IsCompleted AndAlso Not t.IsFailed).Count()
        Dim failed = ended.Where(Function(t) t.IsFailed).Count()
        Return New TaskDashboardSummaryDto With {
            .Running = State.ActiveTasks.Where(Function(t) t.IsActive AndAlso Not t.IsWaiting).Count(),
            .Pending = State.ActiveTasks.Where(Function(t) t.IsWaiting).Count(),
            .Successful24h = succeeded,
            .Failed24h = failed,
            .Cancelled24h = ended.Where(Function(t) String.Equals(t.Status, "Cancelled", StringComparison.OrdinalIgnoreCase)).Count(),
            .SuccessRate24h = If(succeeded + failed = 0, CType(Nothing, Double?), Math.Round(100.0 * succeeded / (succeeded + failed), 2))
        }
    End Function

    ''' <summary>
    ''' Coverage is the share of approved devices whose agent reported that inventory; an
    ''' inventory older than InventoryStaleDays is stale.
    ''' </summary>
    Private Shared Function BuildInventoryDashboard(devices As List(Of DeviceRecord), now As DateTimeOffset) As InventoryDashboardSummaryDto
        Dim staleBefore = now.AddDays(-InventoryStaleDays)
        Dim hardware = devices.Where(Function(d) d.HardwareInventory IsNot Nothing).Select(Function(d) If(d.HardwareInventory.CollectedAtUtc, d.HardwareInventoryCollectedAtUtc)).ToList()
        Dim software = devices.Where(Function(d) d.SoftwareInventoryCollectedAtUtc.HasValue).Select(Function(d) d.SoftwareInventoryCollectedAtUtc).ToList()
        Dim coverage = Function(covered As Integer) If(devices.Count = 0, CType(Nothing, Double?), Math.Round(100.0 * covered / devices.Count, 2))
        Return New InventoryDashboardSummaryDto With {
            .HardwareCoveragePercent = coverage(hardware.Count),
            .SoftwareCoveragePercent = coverage(software.Count),
            .DevicesMissingHardwareInventory = devices.Count - hardware.Count,
            .DevicesMissingSoftwareInventory = devices.Count - software.Count,
            .StaleHardwareInventory = hardware.Where(Function(t) Not t.HasValue OrElse t.Value < staleBefore).Count(),
            .StaleSoftwareInventory = software.Where(Function(t) t.Value < staleBefore).Count()
        }
    End Function

    ''' <summary>
    ''' Watched devices are the approved devices so marked; a watched user is online while logged
    ''' on to an online device.
    ''' </summary>
    Private Function BuildWatchedDashboard(devices As List(Of DeviceRecord)) As WatchedObjectsDashboardSummaryDto
        Dim watchedDevices = devices.Where(Function(d) d.IsWatched).ToList()
        Dim watchedUsers = State.WatchedUsers.Where(Function(u) u.IsEnabled).ToList()
        Dim usersOnline = watchedUsers.Where(Function(u) State.Devices.Any(Function(d) d.IsOnline AndAlso String.Equals(d.CurrentUser, u.UserKey, StringComparison.OrdinalIgnoreCase))).Count()
        Return New WatchedObjectsDashboardSummaryDto With {
            .WatchedDevicesTotal = watchedDevices.Count,
            .WatchedDevicesOnline = watchedDevices.Where(Function(d) d.IsOnline).Count(),
            .WatchedDevicesOfflineOrNotSeen = watchedDevices.Where(Function(d) Not d.IsOnline).Count(),
            .WatchedUsersTotal = watchedUsers.Count,
            .WatchedUsersOnline = usersOnline,
            .WatchedUsersNotSeen = watchedUsers.Count - usersOnline
        }
    End Function

#Region "Estate insights"

    ''' <summary>
    ''' Each card counts the approved devices by one reported value; devices that did not report
    ''' it are left out of that card. The categories are those the program searches the device
    ''' list by.
    ''' </summary>
    Private Shared Function BuildEstateInsights(devices As List(Of DeviceRecord)) As EstateInsightsDashboardDto
        Dim windows = devices.Where(Function(d) If(d.OperatingSystem, String.Empty).StartsWith("Windows", StringComparison.OrdinalIgnoreCase)).ToList()
        Return New EstateInsightsDashboardDto With {
            .OperatingSystems = CountBuckets(devices, Function(d) If(String.IsNullOrWhiteSpace(d.OperatingSystemDisplayName), d.OperatingSystem, d.OperatingSystemDisplayName), "OperatingSystem"),
            .WindowsVersions = CountBuckets(windows, Function(d) d.OsVersion, "WindowsVersion"),
            .WindowsBuilds = CountBuckets(windows, Function(d) d.OsBuild, "WindowsBuild"),
            .CpuModels = CountBuckets(devices, Function(d) d.CpuSummary, "CpuModel"),
            .RamBuckets = CountBuckets(devices, AddressOf RamBucket, "Ram"),
            .DeviceManufacturers = CountBuckets(devices, Function(d) d.Manufacturer, "DeviceManufacturer"),
            .DeviceModels = CountBuckets(devices, Function(d) d.Model, "DeviceModel"),
            .DiskFreeSpaceBuckets = CountBuckets(devices, AddressOf DiskFreeSpaceBucket, "DiskFreeSpace")
        }
    End Function

    Private Shared Function CountBuckets(devices As List(Of DeviceRecord), valueOf As Func(Of DeviceRecord, String), category As String) As List(Of DashboardMetricBucketDto)
        Dim values = devices.Select(Function(d) If(valueOf(d), String.Empty).Trim()).Where(Function(v) v.Length > 0).ToList()
        Return values.GroupBy(Function(v) v, StringComparer.OrdinalIgnoreCase).
            Select(Function(g) New DashboardMetricBucketDto With {
                .Label = g.First(),
                .Count = g.Count(),
                .Percent = Math.Round(100.0 * g.Count() / values.Count, 2),
                .Category = category
            }).OrderByDescending(Function(b) b.Count).ThenBy(Function(b) b.Label, StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    Private Shared Function RamBucket(device As DeviceRecord) As String
        If Not device.RamBytes.HasValue OrElse device.RamBytes.Value <= 0 Then Return Nothing
        Dim gigabytes = device.RamBytes.Value / 1024.0 / 1024.0 / 1024.0
        If gigabytes <= 4 Then Return "4 GB or less"
        If gigabytes <= 8 Then Return "Up to 8 GB"
        If gigabytes <= 16 Then Return "Up to 16 GB"
        If gigabytes <= 32 Then Return "Up to 32 GB"
        Return "More than 32 GB"
    End Function

    ''' <summary>
    ''' The free share of the fullest disk the device reported.
    ''' </summary>
    Private Shared Function DiskFreeSpaceBucket(device As DeviceRecord) As String
        Dim shares = If(device.HardwareInventory?.Disks, New List(Of DeviceDiskInventoryDto)()).
            Where(Function(disk) disk.SizeBytes.GetValueOrDefault() > 0 AndAlso disk.FreeBytes.HasValue).
            Select(Function(disk) 100.0 * disk.FreeBytes.Value / disk.SizeBytes.Value).ToList()
        If shares.Count = 0 Then Return Nothing
        Dim free = shares.Min()
        If free < 10 Then Return "Under 10% free"
        If free < 25 Then Return "10-25% free"
        If free < 50 Then Return "25-50% free"
        Return "50% or more free"
    End Function

#End Region

End Class
