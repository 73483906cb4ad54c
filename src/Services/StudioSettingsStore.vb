' Loads, repairs and saves the Studio's per-user settings as an indented JSON file under the local
' application data folder. Load and Save both pass the object through Normalize. Normalize clamps
' numbers to their allowed ranges, replaces null strings and lists, maps free-text choices onto
' fixed value sets and renames the old "state" column key to "status", so other code can read any
' setting without null or range checks. Load never throws and falls back to defaults; Save lets
' file errors reach the caller.
Imports System.IO
Imports System.Text.Json
Imports NLog

Namespace Services

Public Class StudioSettingsStore
    Private Shared ReadOnly Logger As Logger = LogManager.GetCurrentClassLogger()
    Private Shared ReadOnly JsonOptions As New JsonSerializerOptions() With {
        .WriteIndented = True,
        .PropertyNameCaseInsensitive = True
    }

    Private _SettingsPath As String
    Public ReadOnly Property SettingsPath As String
        Get
            Return _SettingsPath
        End Get
    End Property

    Public Sub New()
        Dim localAppData = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        ' The path is fixed at construction and is the same for every instance created under the
        ' same Windows user.
        _SettingsPath = Path.Combine(localAppData, "Dorretix", "Alverix", "Studio", "studio.settings.json")
    End Sub

    ''' <summary>
    ''' Returns defaults when the file is missing, when it holds the JSON literal null, or when
    ''' reading or parsing throws, and logs a warning with the path in the last case. A loaded
    ''' object is always normalized before it is returned.
    ''' </summary>
    Public Function Load() As StudioSettings
        If Not File.Exists(SettingsPath) Then
            Return New StudioSettings()
        End If

        Try
            Dim settings = JsonSerializer.Deserialize(Of StudioSettings)(File.ReadAllText(SettingsPath), JsonOptions)
            If settings Is Nothing Then
                Return New StudioSettings()
            End If

            Normalize(settings)
            Return settings
        Catch ex As Exception
            Logger.Warn(ex, "Studio settings could not be loaded; using defaults. Path={0}", SettingsPath)
            Return New StudioSettings()
        End Try
    End Function

    ''' <summary>
    ''' Normalize changes the caller's own object, so after Save that object holds the same repaired
    ''' values that were written. Directory creation and the write are not inside a Try, so IO
    ''' errors reach the caller.
    ''' </summary>
    Public Sub Save(settings As StudioSettings)
        Normalize(settings)

        Dim dir = Path.GetDirectoryName(SettingsPath)
        If Not String.IsNullOrWhiteSpace(dir) Then
            Directory.CreateDirectory(dir)
        End If

        File.WriteAllText(SettingsPath, JsonSerializer.Serialize(settings, JsonOptions))
    End Sub

    ''' <summary>
    ''' Mutates settings in place and assumes the argument itself is not null. The scope block runs
    ''' after the scope kind is settled, so only one of the system-view key or the group fields
    ''' carries data.
    ''' </summary>
    Private Shared Sub Normalize(settings As StudioSettings)
        settings.ServerHost = If(settings.ServerHost, String.Empty).Trim()
        ' Valid TCP ports are 1 to 65535, so 0 and 70000 both become 45751.
        If settings.AdminPort <= 0 OrElse settings.AdminPort > 65535 Then
            settings.AdminPort = 45751
        End If

        If settings.LastUsername Is Nothing Then
            settings.LastUsername = String.Empty
        End If

        If String.IsNullOrWhiteSpace(settings.LastModuleName) Then
            settings.LastModuleName = "Dashboard"
        Else
            settings.LastModuleName = settings.LastModuleName.Trim()
        End If

        If String.IsNullOrWhiteSpace(settings.LastDeviceScopeKind) Then
            settings.LastDeviceScopeKind = "SystemView"
        Else
            settings.LastDeviceScopeKind = settings.LastDeviceScopeKind.Trim()
        End If

        ' Anything other than Group becomes SystemView after trimming. A value of " group "
        ' survives as "group", because only the trim is applied and the casing is kept.
        If Not String.Equals(settings.LastDeviceScopeKind, "Group", StringComparison.OrdinalIgnoreCase) Then
            settings.LastDeviceScopeKind = "SystemView"
        End If

        If settings.LastDeviceScopeSystemViewKey Is Nothing Then
            settings.LastDeviceScopeSystemViewKey = String.Empty
        End If

        If settings.LastDeviceGroupName Is Nothing Then
            settings.LastDeviceGroupName = String.Empty
        Else
            settings.LastDeviceGroupName = settings.LastDeviceGroupName.Trim()
        End If

        ' A Group scope clears the system-view key. A SystemView scope clears the group id and
        ' name and maps the key onto a known view name, so a file never describes both scopes.
        If String.Equals(settings.LastDeviceScopeKind, "Group", StringComparison.OrdinalIgnoreCase) Then
            settings.LastDeviceScopeSystemViewKey = String.Empty
        Else
            settings.LastDeviceScopeSystemViewKey = NormalizeDeviceScopeSystemViewKey(settings.LastDeviceScopeSystemViewKey)
            settings.LastDeviceGroupId = Nothing
            settings.LastDeviceGroupName = String.Empty
        End If

        ' Intervals under five seconds, including zero and negatives, fall back to 15. Values of 5
        ' and above are kept with no upper limit.
        If settings.AutoRefreshIntervalSeconds < 5 Then
            settings.AutoRefreshIntervalSeconds = 15
        End If
        ' The hint delay must lie between 50 and 2000 ms inclusive, so 40 or 2500 both become 150.
        If settings.ConsoleCommandHelpHintDelayMs < 50 OrElse settings.ConsoleCommandHelpHintDelayMs > 2000 Then
            settings.ConsoleCommandHelpHintDelayMs = 150
        End If

        ' Only null is replaced here; any other string is kept as the window state without
        ' checking it.
        If settings.MainWindowState Is Nothing Then
            settings.MainWindowState = "Normal"
        End If

        If settings.MainWindowScreenDeviceName Is Nothing Then
            settings.MainWindowScreenDeviceName = String.Empty
        End If

        ' A zero or negative working-area size is treated as unknown and cleared to Nothing.
        If settings.MainWindowScreenWorkingAreaWidth.HasValue AndAlso settings.MainWindowScreenWorkingAreaWidth.Value <= 0 Then
            settings.MainWindowScreenWorkingAreaWidth = Nothing
        End If

        If settings.MainWindowScreenWorkingAreaHeight.HasValue AndAlso settings.MainWindowScreenWorkingAreaHeight.Value <= 0 Then
            settings.MainWindowScreenWorkingAreaHeight = Nothing
        End If

        NormalizePlacement(settings.ConsoleFloatingWindow)
        NormalizePlacement(settings.ActiveTasksFloatingWindow)

        If String.IsNullOrWhiteSpace(settings.ConsoleDockState) Then
            settings.ConsoleDockState = "DockedBottom"
        End If
        ' Values outside the three allowed dock states, compared without case, fall back to
        ' DockedBottom. Allowed values keep their stored casing.
        If Not String.Equals(settings.ConsoleDockState, "DockedBottom", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(settings.ConsoleDockState, "Floating", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(settings.ConsoleDockState, "Collapsed", StringComparison.OrdinalIgnoreCase) Then
            settings.ConsoleDockState = "DockedBottom"
        End If

        If String.IsNullOrWhiteSpace(settings.ActiveTasksDockState) Then
            settings.ActiveTasksDockState = "DockedBottom"
        End If
        If Not String.Equals(settings.ActiveTasksDockState, "DockedBottom", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(settings.ActiveTasksDockState, "Floating", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(settings.ActiveTasksDockState, "Collapsed", StringComparison.OrdinalIgnoreCase) Then
            settings.ActiveTasksDockState = "DockedBottom"
        End If

        ' Zero or negative sizes become Nothing, which leaves the size unset instead of storing an
        ' unusable value.
        settings.BottomDockHeight = NormalizePositiveSize(settings.BottomDockHeight)
        settings.ActiveTasksDockHeight = NormalizePositiveSize(settings.ActiveTasksDockHeight)
        settings.ConsoleDockHeight = NormalizePositiveSize(settings.ConsoleDockHeight)
        settings.NotificationsPaneWidth = NormalizePositiveSize(settings.NotificationsPaneWidth)

        If settings.DeviceGridSortColumnKey Is Nothing Then
            settings.DeviceGridSortColumnKey = String.Empty
        End If
        ' Maps the former "state" key onto "status"; the loop at the end applies the same rename
        ' to each saved column.
        If String.Equals(settings.DeviceGridSortColumnKey, "state", StringComparison.OrdinalIgnoreCase) Then
            settings.DeviceGridSortColumnKey = "status"
        End If

        If settings.DeviceGridSortDirection Is Nothing Then
            settings.DeviceGridSortDirection = String.Empty
        End If
        ' Any direction other than Ascending or Descending is cleared to an empty string.
        If Not String.Equals(settings.DeviceGridSortDirection, "Ascending", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(settings.DeviceGridSortDirection, "Descending", StringComparison.OrdinalIgnoreCase) Then
            settings.DeviceGridSortDirection = String.Empty
        End If

        ' Keeps the canonical theme value trustworthy before ApplyTheme reads it.
        settings.ThemeMode = StudioThemeManager.NormalizeThemeMode(settings.ThemeMode)

        If settings.DeviceGridColumns Is Nothing Then
            settings.DeviceGridColumns = New List(Of StudioDeviceGridColumnSetting)()
        End If

        If settings.RecentScanTargets Is Nothing Then
            settings.RecentScanTargets = New List(Of String)()
        End If
        ' Drops blank entries, trims the rest, removes duplicates that differ only in case and
        ' keeps at most ten. For example, [" a ", "A", "", "b"] becomes ["a", "b"].
        settings.RecentScanTargets = settings.RecentScanTargets _
                                             .Where(Function(target) Not String.IsNullOrWhiteSpace(target)) _
                                             .Select(Function(target) target.Trim()) _
                                             .Distinct(StringComparer.OrdinalIgnoreCase) _
                                             .Take(10) _
                                             .ToList()

        If settings.LastSuccessfulScanTarget Is Nothing Then
            settings.LastSuccessfulScanTarget = String.Empty
        End If

        ' Unlike the scan targets, a null card list stays null, so null and an empty list remain
        ' distinct after normalizing.
        If settings.DashboardVisibleCardKeys IsNot Nothing Then
            settings.DashboardVisibleCardKeys = settings.DashboardVisibleCardKeys _
                                                         .Where(Function(key) Not String.IsNullOrWhiteSpace(key)) _
                                                         .Select(Function(key) key.Trim()) _
                                                         .Distinct(StringComparer.OrdinalIgnoreCase) _
                                                         .ToList()
        End If
        If settings.DashboardKnownCardKeys IsNot Nothing Then
            settings.DashboardKnownCardKeys = settings.DashboardKnownCardKeys _
                                                      .Where(Function(key) Not String.IsNullOrWhiteSpace(key)) _
                                                      .Select(Function(key) key.Trim()) _
                                                      .Distinct(StringComparer.OrdinalIgnoreCase) _
                                                      .ToList()
        End If

        ' Null entries in the column list are skipped and left in place.
        For Each column In settings.DeviceGridColumns
            If column IsNot Nothing AndAlso column.Key Is Nothing Then
                column.Key = String.Empty
            End If
            If column IsNot Nothing AndAlso String.Equals(column.Key, "state", StringComparison.OrdinalIgnoreCase) Then
                column.Key = "status"
            End If
        Next
    End Sub

    ''' <summary>
    ''' A null placement is left alone. A zero or negative width or height is cleared to Nothing,
    ''' each checked on its own.
    ''' </summary>
    Private Shared Sub NormalizePlacement(placement As StudioWindowPlacement)
        If placement Is Nothing Then
            Return
        End If

        If placement.Width.HasValue AndAlso placement.Width.Value <= 0 Then
            placement.Width = Nothing
        End If

        If placement.Height.HasValue AndAlso placement.Height.Value <= 0 Then
            placement.Height = Nothing
        End If
    End Sub

    Private Shared Function NormalizePositiveSize(value As Double?) As Double?
        If value.HasValue AndAlso value.Value <= 0 Then
            Return Nothing
        End If

        Return value
    End Function

    ''' <summary>
    ''' Trims the key and compares it without case, then returns the canonical spelling of a known
    ''' view. Blank, null or unknown keys map to AllDevices, so " offline " gives "Offline" and
    ''' "Archived" gives "AllDevices".
    ''' </summary>
    Private Shared Function NormalizeDeviceScopeSystemViewKey(value As String) As String
        Dim trimmed = If(value, String.Empty).Trim()
        If String.Equals(trimmed, "Online", StringComparison.OrdinalIgnoreCase) Then
            Return "Online"
        End If
        If String.Equals(trimmed, "Offline", StringComparison.OrdinalIgnoreCase) Then
            Return "Offline"
        End If
        If String.Equals(trimmed, "Watched", StringComparison.OrdinalIgnoreCase) Then
            Return "Watched"
        End If
        If String.Equals(trimmed, "PendingApproval", StringComparison.OrdinalIgnoreCase) Then
            Return "PendingApproval"
        End If
        If String.Equals(trimmed, "Ungrouped", StringComparison.OrdinalIgnoreCase) Then
            Return "Ungrouped"
        End If

        Return "AllDevices"
    End Function
End Class

End Namespace
