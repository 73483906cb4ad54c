' Works out the Windows package full name for a local .msix or .appx package, or a .msixbundle or
' .appxbundle bundle. It reads the Identity element of AppxManifest.xml inside the zip archive and
' passes its values to the Windows PackageFullNameFromId function. TryGetProvisionedPackageName is
' the entry point: it checks the path, then sends bundles through TryReadBundlePackageName, which
' reads every inner package and picks one by architecture, and other files through
' TryReadSinglePackageName. Both routes end in TryBuildPackageFullName, which turns the version
' and architecture text into the native PACKAGE_ID layout. Failures come back as a False result
' with a readable text in the ByRef message argument.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.IO.Compression
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Xml.Linq

Namespace Services
    ''' <summary>
    ''' Derives the exact Windows MSIX package full name from package identity metadata.
    ''' </summary>
    Friend NotInheritable Class MsixPackageIdentityHelper
        ''' <summary>
        ''' Win32 ERROR_INSUFFICIENT_BUFFER. The first, sizing call to PackageFullNameFromId must
        ''' return this before the name can be built.
        ''' </summary>
        Private Const ErrorInsufficientBuffer As Integer = 122

        ''' <summary>
        ''' Mirrors the native PACKAGE_ID structure. Sequential layout marshals the fields in
        ''' declaration order, so their order and widths must not change. Strings go across as
        ''' wide-character pointers, and a Nothing string becomes a null pointer.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
        Private Structure PACKAGE_ID
            Public reserved As UInteger
            Public processorArchitecture As UInteger
            Public version As ULong
            <MarshalAs(UnmanagedType.LPWStr)>
            Public name As String
            <MarshalAs(UnmanagedType.LPWStr)>
            Public publisher As String
            <MarshalAs(UnmanagedType.LPWStr)>
            Public resourceId As String
            <MarshalAs(UnmanagedType.LPWStr)>
            Public publisherId As String
        End Structure

        Private Sub New()
        End Sub

        <DllImport("kernel32.dll", CharSet:=CharSet.Unicode)>
        Private Shared Function PackageFullNameFromId(ByRef packageId As PACKAGE_ID,
                                                      ByRef packageFullNameLength As UInteger,
                                                      packageFullName As StringBuilder) As Integer
        End Function

        ''' <summary>
        ''' Returns True with packageName set to the full name, or False with message saying why.
        ''' Both outputs are cleared first, so a failed call never leaves stale values. The bundle
        ''' route is chosen from the file extension alone, and any other extension is read as a
        ''' single package. preferredArchitecture matters only for bundles.
        ''' </summary>
        Public Shared Function TryGetProvisionedPackageName(packagePath As String,
                                                            preferredArchitecture As String,
                                                            ByRef packageName As String,
                                                            ByRef message As String) As Boolean
            packageName = String.Empty
            message = String.Empty

            If String.IsNullOrWhiteSpace(packagePath) Then
                message = "No package file is selected."
                Return False
            End If

            If Not File.Exists(packagePath) Then
                message = "Selected package file is not available locally for identity detection."
                Return False
            End If

            ' Bad zip data, I/O errors and denied access while reading become a False result, with
            ' the exception text appended to the message.
            Try
                If IsBundleExtension(Path.GetExtension(packagePath)) Then
                    Return TryReadBundlePackageName(packagePath, preferredArchitecture, packageName, message)
                End If

                Using stream = File.OpenRead(packagePath)
                    Return TryReadSinglePackageName(stream, packageName, message)
                End Using
            Catch ex As InvalidDataException
                message = $"Package identity could not be read. {ex.Message}"
                Return False
            Catch ex As IOException
                message = $"Package identity could not be read. {ex.Message}"
                Return False
            Catch ex As UnauthorizedAccessException
                message = $"Package identity could not be read. {ex.Message}"
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Collects the identity of every .msix or .appx entry in the bundle, then lets
        ''' SelectBundleCandidate choose one. Entries whose manifest is missing or incomplete are
        ''' skipped without touching message. The call fails only when no entry yields an identity,
        ''' the selection is not unique, or the full name cannot be built.
        ''' </summary>
        Private Shared Function TryReadBundlePackageName(packagePath As String,
                                                         preferredArchitecture As String,
                                                         ByRef packageName As String,
                                                         ByRef message As String) As Boolean
            Dim candidates As New List(Of PackageIdentity)

            Using bundleArchive = ZipFile.OpenRead(packagePath)
                For Each entry In bundleArchive.Entries
                    If Not IsPackageExtension(Path.GetExtension(entry.FullName)) Then Continue For

                    ' Each inner package is copied into a MemoryStream and rewound to the start,
                    ' so TryReadPackageIdentity can open it as an archive of its own.
                    Using entryStream = entry.Open()
                        Using packageStream As New MemoryStream()
                            entryStream.CopyTo(packageStream)
                            packageStream.Position = 0

                            Dim entryIdentity As PackageIdentity = Nothing
                            Dim ignored = String.Empty

                            If TryReadPackageIdentity(packageStream, entryIdentity, ignored) Then
                                candidates.Add(entryIdentity)
                            End If
                        End Using
                    End Using
                Next
            End Using

            If candidates.Count = 0 Then
                message = "No package identities were found inside the bundle."
                Return False
            End If

            ' When SelectBundleCandidate returns Nothing it has already written the reason into
            ' message.
            Dim identity = SelectBundleCandidate(candidates, preferredArchitecture, message)

            If identity Is Nothing Then Return False

            Return TryBuildPackageFullName(identity, packageName, message)
        End Function

        ''' <summary>
        ''' Reads the manifest identity from an already open package stream and builds the full
        ''' name. The caller owns and disposes the stream.
        ''' </summary>
        Private Shared Function TryReadSinglePackageName(stream As Stream,
                                                         ByRef packageName As String,
                                                         ByRef message As String) As Boolean
            Dim identity As PackageIdentity = Nothing

            If Not TryReadPackageIdentity(stream, identity, message) Then Return False

            Return TryBuildPackageFullName(identity, packageName, message)
        End Function

        ''' <summary>
        ''' Opens the stream as a zip with leaveOpen set to True, so disposing the archive leaves
        ''' the caller's stream for its own Using block to close. Name, Version, Publisher and
        ''' ProcessorArchitecture are required. ResourceId is optional and becomes an empty string
        ''' when absent.
        ''' </summary>
        Private Shared Function TryReadPackageIdentity(stream As Stream,
                                                       ByRef identity As PackageIdentity,
                                                       ByRef message As String) As Boolean
            identity = Nothing
            message = String.Empty

            Using archive As New ZipArchive(stream, ZipArchiveMode.Read, True)
                Dim manifestEntry = archive.GetEntry("AppxManifest.xml")

                If manifestEntry Is Nothing Then
                    message = "AppxManifest.xml was not found."
                    Return False
                End If

                Using manifestStream = manifestEntry.Open()
                    Dim manifest = XDocument.Load(manifestStream)
                    ' Takes the first child of the root whose local name is Identity, in any
                    ' letter case. The XML namespace is ignored, so manifests with different
                    ' schema namespaces match alike.
                    Dim identityElement = manifest.Root?.Elements().
                        FirstOrDefault(Function(element) String.Equals(element.Name.LocalName, "Identity", StringComparison.OrdinalIgnoreCase))

                    If identityElement Is Nothing Then
                        message = "Manifest identity was not found."
                        Return False
                    End If

                    Dim name = ReadAttribute(identityElement, "Name")
                    Dim version = ReadAttribute(identityElement, "Version")
                    Dim publisher = ReadAttribute(identityElement, "Publisher")
                    Dim architecture = ReadAttribute(identityElement, "ProcessorArchitecture")
                    Dim resourceId = ReadAttribute(identityElement, "ResourceId")

                    ' Whitespace-only values count as missing, as do attributes that ReadAttribute
                    ' did not find.
                    If String.IsNullOrWhiteSpace(name) OrElse
                       String.IsNullOrWhiteSpace(version) OrElse
                       String.IsNullOrWhiteSpace(publisher) OrElse
                       String.IsNullOrWhiteSpace(architecture) Then
                        message = "Manifest identity is incomplete."
                        Return False
                    End If

                    ' Values are trimmed so stray spaces in the manifest never reach the version
                    ' parser or the native call.
                    identity = New PackageIdentity With {
                        .Name = name.Trim(),
                        .Publisher = publisher.Trim(),
                        .Version = version.Trim(),
                        .ProcessorArchitecture = architecture.Trim(),
                        .ResourceId = If(resourceId, String.Empty).Trim()
                    }

                    Return True
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Returns the one identity whose ProcessorArchitecture matches the normalised preference,
        ''' compared without case. A preference that normalises to neutral needs exactly one neutral
        ''' entry. For example, a bundle with x64 and arm64 packages and a preference of "arm" looks
        ''' for neutral, finds none and fails. Zero or several matches set message and return
        ''' Nothing.
        ''' </summary>
        Private Shared Function SelectBundleCandidate(candidates As List(Of PackageIdentity),
                                                      preferredArchitecture As String,
                                                      ByRef message As String) As PackageIdentity
            Dim architecturePreference = NormaliseArchitecturePreference(preferredArchitecture)

            If String.Equals(architecturePreference, "neutral", StringComparison.OrdinalIgnoreCase) Then
                Dim neutralCandidates = candidates.Where(Function(candidate) String.Equals(candidate.ProcessorArchitecture, "neutral", StringComparison.OrdinalIgnoreCase)).ToList()

                If neutralCandidates.Count = 1 Then Return neutralCandidates(0)

                message = "Bundle contains no single neutral package identity to select."
                Return Nothing
            End If

            Dim selected = candidates.Where(Function(candidate) String.Equals(candidate.ProcessorArchitecture, architecturePreference, StringComparison.OrdinalIgnoreCase)).ToList()

            If selected.Count = 1 Then Return selected(0)

            If selected.Count = 0 Then
                message = $"Bundle contains no {architecturePreference} package identity."
            Else
                message = $"Bundle contains multiple {architecturePreference} package identities."
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Converts the string identity into PACKAGE_ID and asks Windows for the full name in two
        ''' calls. The first passes no buffer so Windows reports the required length, and the second
        ''' fills a buffer of that size.
        ''' </summary>
        Private Shared Function TryBuildPackageFullName(identity As PackageIdentity,
                                                        ByRef packageName As String,
                                                        ByRef message As String) As Boolean
            Dim packageVersion As ULong
            Dim architecture As UInteger

            If Not TryParsePackageVersion(identity.Version, packageVersion) Then
                message = "Package version could not be parsed."
                Return False
            End If

            If Not TryMapProcessorArchitecture(identity.ProcessorArchitecture, architecture) Then
                message = $"Processor architecture '{identity.ProcessorArchitecture}' is not supported for identity detection."
                Return False
            End If

            ' A blank ResourceId is sent as Nothing, which marshals as a null pointer, rather than
            ' as an empty string. publisherId is always left as Nothing.
            Dim packageId = New PACKAGE_ID With {
                .reserved = 0UI,
                .processorArchitecture = architecture,
                .version = packageVersion,
                .name = identity.Name,
                .publisher = identity.Publisher,
                .resourceId = If(String.IsNullOrWhiteSpace(identity.ResourceId), Nothing, identity.ResourceId),
                .publisherId = Nothing
            }

            Dim requiredLength As UInteger = 0
            Dim result = PackageFullNameFromId(packageId, requiredLength, Nothing)

            ' Any other result from the sizing call, including success, or a reported length of
            ' zero, counts as failure, and the Windows error code goes into the message.
            If result <> ErrorInsufficientBuffer OrElse requiredLength = 0 Then
                message = $"Windows could not build the package full name. Error={result}."
                Return False
            End If

            ' The buffer capacity is the length Windows reported, so the second call has exactly
            ' the room it asked for.
            Dim buffer = New StringBuilder(CInt(requiredLength))
            result = PackageFullNameFromId(packageId, requiredLength, buffer)

            If result <> 0 Then
                message = $"Windows could not build the package full name. Error={result}."
                Return False
            End If

            ' Trailing null characters are stripped before the result is checked for emptiness.
            packageName = buffer.ToString().TrimEnd(ChrW(0))

            If String.IsNullOrWhiteSpace(packageName) Then
                message = "Windows returned an empty package full name."
                Return False
            End If

            Return True
        End Function

        Private Shared Function TryParsePackageVersion(value As String, ByRef version As ULong) As Boolean
            version = 0UL

            Dim components = (If(value, String.Empty)).Split("."c, StringSplitOptions.None)

            If components.Length <> 4 Then Return False

            Dim values(3) As UShort

            For index = 0 To components.Length - 1
                If Not UShort.TryParse(components(index), values(index)) Then Return False
            Next

            version =
                (CULng(values(0)) << 48) Or
                (CULng(values(1)) << 32) Or
                (CULng(values(2)) << 16) Or
                values(3)

            Return True
        End Function

        ''' <summary>
        ''' Maps the manifest architecture text, ignoring case and surrounding spaces, to the
        ''' numeric code PACKAGE_ID carries. "neutral" and "any" share one code. Unlisted names
        ''' return False, which TryBuildPackageFullName reports as unsupported.
        ''' </summary>
        Private Shared Function TryMapProcessorArchitecture(value As String, ByRef architecture As UInteger) As Boolean
            Select Case (If(value, String.Empty)).Trim().ToLowerInvariant()
                Case "x86"
                    architecture = 0UI
                    Return True
                Case "arm"
                    architecture = 5UI
                    Return True
                Case "x64"
                    architecture = 9UI
                    Return True
                Case "neutral", "any"
                    architecture = 11UI
                    Return True
                Case "arm64"
                    architecture = 12UI
                    Return True
                Case Else
                    architecture = 0UI
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Only x86, x64 and arm64 are kept. Null, blank and every other value, arm included,
        ''' become neutral, so an arm preference is handled as neutral in SelectBundleCandidate.
        ''' </summary>
        Private Shared Function NormaliseArchitecturePreference(value As String) As String
            Select Case (If(value, String.Empty)).Trim().ToLowerInvariant()
                Case "x86"
                    Return "x86"
                Case "x64"
                    Return "x64"
                Case "arm64"
                    Return "arm64"
                Case Else
                    Return "neutral"
            End Select
        End Function

        ''' <summary>
        ''' Matches the attribute by local name without case. A missing attribute yields an empty
        ''' string, never Nothing.
        ''' </summary>
        Private Shared Function ReadAttribute(element As XElement, attributeName As String) As String
            Dim attribute = element.Attributes().
                FirstOrDefault(Function(candidate) String.Equals(candidate.Name.LocalName, attributeName, StringComparison.OrdinalIgnoreCase))

            Return If(attribute?.Value, String.Empty)
        End Function

        ''' <summary>
        ''' Path.GetExtension returns the extension with its leading dot, and the comparisons here
        ''' and in IsBundleExtension ignore case.
        ''' </summary>
        Private Shared Function IsPackageExtension(extension As String) As Boolean
            Return String.Equals(extension, ".msix", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(extension, ".appx", StringComparison.OrdinalIgnoreCase)
        End Function

        Private Shared Function IsBundleExtension(extension As String) As Boolean
            Return String.Equals(extension, ".msixbundle", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(extension, ".appxbundle", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Holds the trimmed identity strings read from one manifest. Every property defaults to an
        ''' empty string.
        ''' </summary>
        Private NotInheritable Class PackageIdentity
            Public Property Name As String = String.Empty
            Public Property Publisher As String = String.Empty
            Public Property Version As String = String.Empty
            Public Property ProcessorArchitecture As String = String.Empty
            Public Property ResourceId As String = String.Empty
        End Class
    End Class
End Namespace
