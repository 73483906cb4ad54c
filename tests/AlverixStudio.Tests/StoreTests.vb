Imports System.IO
Imports System.Text.Json
Imports Alverix.Studio.Services

''' <summary>
''' Points the user's local application data at a fresh temporary folder (on Linux .NET reads
''' XDG_DATA_HOME for it) and puts the old value back. Every test that uses it belongs to the
''' "LocalAppData" collection, so no two of them run at once.
''' </summary>
Friend NotInheritable Class TempLocalAppData
    Implements IDisposable

    Private ReadOnly _previous As String = Environment.GetEnvironmentVariable("XDG_DATA_HOME")

    Public ReadOnly Property Folder As String = Directory.CreateTempSubdirectory("alverix-tests-").FullName

    Public Sub New()
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Folder)
        ' Stops here, before anything is written, where the platform ignores XDG_DATA_HOME.
        Assert.Equal(Folder, Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", _previous)
        Directory.Delete(Folder, True)
    End Sub
End Class

<Collection("LocalAppData")>
Public Class StoreTests

    <Fact>
    Public Sub SettingsSaveAndLoadRoundTripUnderLocalAppData()
        Using appData As New TempLocalAppData()
            Dim settings As New StudioSettings With {
                .ServerHost = " admin.lan ", .AdminPort = 50001, .LastUsername = "alice", .RememberCredentials = True,
                .LastDeviceScopeKind = "Group", .LastDeviceGroupId = Guid.NewGuid(), .LastDeviceGroupName = "Lab",
                .ThemeMode = "Dark", .MainWindowWidth = 1280.5, .ConsoleDockState = "Floating",
                .ConsoleFloatingWindow = New StudioWindowPlacement With {.Left = 10, .Width = 600},
                .DeviceGridColumns = New List(Of StudioDeviceGridColumnSetting) From {New StudioDeviceGridColumnSetting With {.Key = "name", .IsVisible = True, .Width = 140}},
                .RecentScanTargets = New List(Of String) From {"192.168.1.0/24"},
                .DashboardVisibleCardKeys = New List(Of String)()}

            Call New StudioSettingsStore().Save(settings)
            Dim loaded = New StudioSettingsStore().Load()

            Assert.True(File.Exists(Path.Combine(appData.Folder, "Dorretix", "Alverix", "Studio", "studio.settings.json")))
            Assert.Equal("admin.lan", loaded.ServerHost)
            Assert.Equal(JsonSerializer.Serialize(settings), JsonSerializer.Serialize(loaded))
        End Using
    End Sub

    <Fact>
    Public Sub SettingsLoadBringsAHandEditedFileBackWithinTheRules()
        Using appData As New TempLocalAppData()
            Dim store As New StudioSettingsStore()
            Directory.CreateDirectory(Path.GetDirectoryName(store.SettingsPath))
            File.WriteAllText(store.SettingsPath, "{ ""adminport"": 0, ""lastModuleName"": null, ""lastDeviceScopeKind"": ""Folder"",
                ""lastDeviceScopeSystemViewKey"": ""online"", ""lastDeviceGroupName"": ""Lab"", ""autoRefreshIntervalSeconds"": 2,
                ""consoleCommandHelpHintDelayMs"": 5000, ""consoleDockState"": ""Sideways"", ""bottomDockHeight"": -4,
                ""deviceGridSortColumnKey"": ""State"", ""deviceGridSortDirection"": ""Up"", ""themeMode"": ""LIGHT"",
                ""deviceGridColumns"": [ { ""key"": ""state"" }, null ],
                ""recentScanTargets"": [ "" a "", ""A"", """", ""b"", ""c"", ""d"", ""e"", ""f"", ""g"", ""h"", ""i"", ""j"", ""k"" ] }")

            Dim loaded = store.Load()

            Assert.Equal(45751, loaded.AdminPort)
            Assert.Equal("Dashboard", loaded.LastModuleName)
            Assert.Equal("SystemView", loaded.LastDeviceScopeKind)
            Assert.Equal("Online", loaded.LastDeviceScopeSystemViewKey)
            Assert.Equal("", loaded.LastDeviceGroupName)
            Assert.Equal(15, loaded.AutoRefreshIntervalSeconds)
            Assert.Equal(150, loaded.ConsoleCommandHelpHintDelayMs)
            Assert.Equal("DockedBottom", loaded.ConsoleDockState)
            Assert.Null(loaded.BottomDockHeight)
            Assert.Equal("status", loaded.DeviceGridSortColumnKey)
            Assert.Equal("", loaded.DeviceGridSortDirection)
            Assert.Equal("Light", loaded.ThemeMode)
            Assert.Equal("status", loaded.DeviceGridColumns(0).Key)
            Assert.Equal({"a", "b", "c", "d", "e", "f", "g", "h", "i", "j"}, loaded.RecentScanTargets)
        End Using
    End Sub

    <Theory>
    <InlineData(Nothing)>
    <InlineData("null")>
    <InlineData("{ ""serverHost"": ")>
    Public Sub SettingsLoadGivesDefaultsForAMissingEmptyOrBrokenFile(fileText As String)
        Using appData As New TempLocalAppData()
            Dim store As New StudioSettingsStore()
            If fileText IsNot Nothing Then
                Directory.CreateDirectory(Path.GetDirectoryName(store.SettingsPath))
                File.WriteAllText(store.SettingsPath, fileText)
            End If

            Assert.Equal(JsonSerializer.Serialize(New StudioSettings()), JsonSerializer.Serialize(store.Load()))
        End Using
    End Sub

    Private Shared Sub FillDraft(draftPath As String, packageJson As String)
        File.WriteAllText(Path.Combine(draftPath, "package.json"), packageJson)
        Directory.CreateDirectory(Path.Combine(draftPath, "content"))
    End Sub

    <Fact>
    Public Sub DraftsAreCreatedListedAndDeleted()
        Using appData As New TempLocalAppData()
            Dim draftPath = PackageDraftStore.CreateDraftRoot()
            FillDraft(draftPath, "{ ""schemaVersion"": 2, ""product"": ""Contoso Tool"", ""version"": ""1.2"", ""architecture"": 64 }")

            Dim listed = Assert.Single(PackageDraftStore.ListDrafts())
            Assert.StartsWith(appData.Folder, draftPath)
            Assert.Equal(Path.GetFileName(draftPath), listed.DraftId)
            Assert.Equal("Contoso Tool", listed.Product)
            Assert.Equal("1.2", listed.Version)
            Assert.Equal("", listed.Architecture)

            Dim message As String = Nothing
            Assert.True(PackageDraftStore.TryDeleteDraft(draftPath, message), message)
            Assert.False(Directory.Exists(draftPath))
            Assert.Empty(PackageDraftStore.ListDrafts())
            Assert.True(PackageDraftStore.TryDeleteDraft(draftPath, message), message)
        End Using
    End Sub

    <Fact>
    Public Sub DraftListingRemovesEmptyDraftsAndQuarantinesOnlyStaleInvalidOnes()
        Using appData As New TempLocalAppData()
            Dim emptyDraft = PackageDraftStore.CreateDraftRoot()
            File.Delete(Path.Combine(emptyDraft, ".draft.json"))
            Dim staleInvalid = PackageDraftStore.CreateDraftRoot()
            FillDraft(staleInvalid, "{ ""schemaVersion"": ""2"" }")
            Directory.SetLastWriteTimeUtc(staleInvalid, DateTime.UtcNow.AddMinutes(-10))
            Dim freshInvalid = PackageDraftStore.CreateDraftRoot()
            Dim fractionalVersion = PackageDraftStore.CreateDraftRoot()
            FillDraft(fractionalVersion, "{ ""schemaVersion"": 2.5 }")

            Assert.Empty(PackageDraftStore.ListDrafts())

            Assert.False(Directory.Exists(emptyDraft))
            Assert.False(Directory.Exists(staleInvalid))
            Assert.True(File.Exists(Path.Combine(PackageDraftStore.CorruptRoot, Path.GetFileName(staleInvalid), "package.json")))
            Assert.True(Directory.Exists(freshInvalid))
            Assert.True(Directory.Exists(fractionalVersion))
        End Using
    End Sub

    <Fact>
    Public Sub DraftDeleteRefusesTheDraftsRootItself()
        Using appData As New TempLocalAppData()
            PackageDraftStore.CreateDraftRoot()

            Dim ex = Assert.Throws(Of IOException)(Sub() PackageDraftStore.DeleteDraft(PackageDraftStore.DraftsRoot))

            Assert.Equal("Draft path is outside the Studio draft folder.", ex.Message)
            Assert.NotEmpty(Directory.EnumerateDirectories(PackageDraftStore.DraftsRoot))
        End Using
    End Sub

End Class
