Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports Alverix.Studio.Services

''' <summary>
''' Reading an MSIX identity from a package the test builds. The last step, building the full
''' name, calls kernel32 on Windows; these tests check every path that ends before it.
''' </summary>
Public Class MsixTests

    Private Shared Function Zip(entries As IEnumerable(Of KeyValuePair(Of String, Byte()))) As Byte()
        Using buffer As New MemoryStream()
            Using archive As New ZipArchive(buffer, ZipArchiveMode.Create, True)
                For Each item In entries
                    Using entryStream = archive.CreateEntry(item.Key).Open()
                        entryStream.Write(item.Value, 0, item.Value.Length)
                    End Using
                Next
            End Using
            Return buffer.ToArray()
        End Using
    End Function

    ''' <summary>A package whose root manifest has the given Identity attributes; Nothing leaves the manifest out.</summary>
    Private Shared Function Package(identityAttributes As String) As Byte()
        Dim entries As New Dictionary(Of String, Byte()) From {{"Assets/logo.png", {1, 2, 3}}}
        If identityAttributes IsNot Nothing Then
            entries("AppxManifest.xml") = Encoding.UTF8.GetBytes(
                $"<?xml version=""1.0"" encoding=""utf-8""?><Package xmlns=""http://schemas.microsoft.com/appx/manifest/foundation/windows10""><Identity {identityAttributes} /></Package>")
        End If
        Return Zip(entries)
    End Function

    Private Shared Function ReadName(fileName As String, content As Byte(), preferredArchitecture As String) As String
        Dim folder = Directory.CreateTempSubdirectory("alverix-msix-").FullName
        Try
            Dim packagePath = Path.Combine(folder, fileName)
            If content IsNot Nothing Then File.WriteAllBytes(packagePath, content)
            Dim packageName As String = Nothing
            Dim message As String = Nothing
            Assert.False(MsixPackageIdentityHelper.TryGetProvisionedPackageName(packagePath, preferredArchitecture, packageName, message))
            Assert.Equal("", packageName)
            Return message
        Finally
            Directory.Delete(folder, True)
        End Try
    End Function

    <Theory>
    <InlineData(Nothing, "AppxManifest.xml was not found.")>
    <InlineData("Name=""Contoso.App"" Version=""1.2.3.4"" ProcessorArchitecture=""x64""", "Manifest identity is incomplete.")>
    <InlineData("name=""Contoso.App"" version=""1.2.3"" publisher=""CN=Contoso"" processorArchitecture=""x64""", "Package version could not be parsed.")>
    <InlineData("Name=""Contoso.App"" Version=""1.2.3.4"" Publisher=""CN=Contoso"" ProcessorArchitecture=""mips""", "Processor architecture 'mips' is not supported for identity detection.")>
    Public Sub SinglePackageIdentityIsReadFromTheRootManifest(identityAttributes As String, expectedMessage As String)
        Assert.Equal(expectedMessage, ReadName("app.msix", Package(identityAttributes), "x64"))
    End Sub

    <Theory>
    <InlineData("x64:1.0.0.0, x64:2.0.0.0", "x64", "Bundle contains multiple x64 package identities.")>
    <InlineData("x64:1.0.0.0, arm64:1.0.0.0", "arm", "Bundle contains no single neutral package identity to select.")>
    <InlineData("x86:1.0.0.0, x64:1.0", "X64", "Package version could not be parsed.")>
    <InlineData("", "x64", "No package identities were found inside the bundle.")>
    Public Sub BundleSelectsExactlyOneInnerPackageForTheArchitecture(innerPackages As String, preferredArchitecture As String, expectedMessage As String)
        Dim entries As New Dictionary(Of String, Byte()) From {{"AppxMetadata/AppxBundleManifest.xml", Encoding.UTF8.GetBytes("<Bundle />")}}
        For Each inner In innerPackages.Split(","c, StringSplitOptions.RemoveEmptyEntries Or StringSplitOptions.TrimEntries)
            Dim parts = inner.Split(":"c)
            entries($"Packages/app_{parts(0)}_{entries.Count}.msix") = Package($"Name=""Contoso.App"" Version=""{parts(1)}"" Publisher=""CN=Contoso"" ProcessorArchitecture=""{parts(0)}""")
        Next

        Assert.Equal(expectedMessage, ReadName("app.msixbundle", Zip(entries), preferredArchitecture))
    End Sub

    <Fact>
    Public Sub MissingOrCorruptPackagesAreReportedNotThrown()
        Assert.Equal("Selected package file is not available locally for identity detection.", ReadName("app.msix", Nothing, "x64"))
        Assert.StartsWith("Package identity could not be read.", ReadName("app.appx", Encoding.UTF8.GetBytes("not a zip"), "x64"))
    End Sub

End Class
