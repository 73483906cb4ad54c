' Downloads one server package version to a local file in chunks, reports whole-number percent
' progress, and then checks the file's length and SHA-256 digest against the values the server
' reported. It can also check whether a product version is listed on the server, and it opens a
' metadata editor for the selected package row. A double-click on the list and the menu item both
' go through one editor opener. That opener checks the row kind, the connection state and the
' user's permissions before it loads metadata. All server calls use the shared admin connection,
' and the lookup and the editor use the window's connection cancellation token.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Windows
Imports System.Windows.Input
Imports Alverix.Studio.Models
Imports Alverix.Protocol.Admin

Namespace Shell
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Each request asks for data at the current transferredBytes offset, so chunks are written
    ''' strictly in order. A failed response, a missing response or an offset mismatch stops the
    ''' download with an exception, and the partly written file stays on disk.
    ''' </summary>
    Private Async Function DownloadPackageZipAsync(product As String,
                                                  version As String,
                                                  destinationPath As String,
                                                  progress As IProgress(Of Integer),
                                                  cancellationToken As System.Threading.CancellationToken) As Task
        Dim transferredBytes As Long = 0
        ' This value is replaced by the size in every response. If the server reports a negative
        ' size, the length check after the loop is skipped.
        Dim sizeBytes As Long = -1
        Dim expectedSha256 As String = String.Empty
        ' Starting at -1 means the first computed percent is reported, even when it is 0.
        Dim lastReportedPercent As Integer = -1

        ' FileMode.Create truncates any existing file. FileShare.None blocks other access while
        ' chunks are written asynchronously.
        Using stream = New FileStream(destinationPath, FileMode.Create, FileAccess.Write, FileShare.None, 512 * 1024, True)
            Do
                cancellationToken.ThrowIfCancellationRequested()

                Dim response = Await _adminConnection.DownloadPackageChunkAsync(
                    New PackageDownloadChunkRequestDto With {
                        .Product = product,
                        .PackageId = product,
                        .Version = version,
                        .Offset = transferredBytes,
                        .MaxBytes = 512 * 1024
                    },
                    cancellationToken)

                If response Is Nothing OrElse Not response.Success Then
                    Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response?.Message), "Package download failed.", response.Message))
                End If

                ' A mismatched offset would place data at the wrong position or duplicate it, so
                ' the download is rejected instead.
                If response.Offset <> transferredBytes Then
                    Throw New IOException("Package download returned an unexpected chunk offset.")
                End If

                sizeBytes = response.SizeBytes
                ' Only the first non-blank checksum is kept, so later chunks cannot change the
                ' expected digest.
                If String.IsNullOrWhiteSpace(expectedSha256) Then
                    expectedSha256 = If(response.Sha256, String.Empty).Trim()
                End If

                Dim chunkBytes = If(response.ChunkBytes, Array.Empty(Of Byte)())
                If chunkBytes.Length > 0 Then
                    Await stream.WriteAsync(chunkBytes.AsMemory(0, chunkBytes.Length), cancellationToken)
                    transferredBytes += chunkBytes.Length
                End If

                If sizeBytes > 0 Then
                    ' For example, 1,572,864 of 5,000,000 bytes is 31.457, which CInt rounds to
                    ' 31. Math.Min keeps the value at 100 even if more bytes arrive than the
                    ' reported size.
                    Dim percent = Math.Min(100, CInt(CDbl(transferredBytes) / CDbl(sizeBytes) * 100.0R))
                    If percent <> lastReportedPercent Then
                        lastReportedPercent = percent
                        progress?.Report(percent)
                    End If
                End If
                ' A final chunk ends the loop even when it carries no bytes. An empty chunk that
                ' is not final would request the same offset forever, so the next check throws.
                If response.IsLastChunk Then
                    Exit Do
                End If
                If chunkBytes.Length = 0 Then
                    Throw New IOException("Package download stopped before the final chunk.")
                End If
            Loop
        End Using

        ' The length is read after the Using block has closed the stream, so every written byte is
        ' counted.
        If sizeBytes >= 0 AndAlso New FileInfo(destinationPath).Length <> sizeBytes Then
            Throw New IOException("Downloaded package size did not match the Server package size.")
        End If

        ' If no checksum was reported, hash verification is skipped and only the size check
        ' applies.
        If Not String.IsNullOrWhiteSpace(expectedSha256) Then
            Dim actualSha256 = Await CalculateFileSha256Async(destinationPath, cancellationToken)
            If Not String.Equals(actualSha256, expectedSha256, StringComparison.OrdinalIgnoreCase) Then
                Throw New IOException($"Downloaded package SHA-256 did not match the Server package checksum. Expected={expectedSha256}; Actual={actualSha256}.")
            End If
        End If
    End Function

    ''' <summary>
    ''' Hashes the file in 1 MiB blocks. Convert.ToHexString returns uppercase hex, which is why the
    ''' caller compares the digest without regard to case.
    ''' </summary>
    Private Shared Async Function CalculateFileSha256Async(path As String, cancellationToken As System.Threading.CancellationToken) As Task(Of String)
        Dim buffer(1024 * 1024 - 1) As Byte
        Using stream = File.OpenRead(path)
            Using hashAlgorithm = SHA256.Create()
                Do
                    Dim bytesRead = Await stream.ReadAsync(buffer.AsMemory(0, buffer.Length), cancellationToken)
                    If bytesRead > 0 Then
                        hashAlgorithm.TransformBlock(buffer, 0, bytesRead, Nothing, 0)
                    End If
                    If bytesRead <= 0 Then
                        Exit Do
                    End If
                Loop
                ' The empty final block completes the hash. Hash is not available until this call
                ' has been made.
                hashAlgorithm.TransformFinalBlock(Array.Empty(Of Byte)(), 0, 0)
                Return Convert.ToHexString(hashAlgorithm.Hash)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns False, rather than throwing, when the response or its package list is null. Product
    ''' and version match without regard to case, and a null Versions list counts as empty.
    ''' </summary>
    Private Async Function ServerPackageVersionExistsAsync(product As String, version As String) As Task(Of Boolean)
        Dim response = Await _adminConnection.GetPackagesAsync(_connectionCancellation.Token)
        If response Is Nothing OrElse response.Packages Is Nothing Then
            Return False
        End If

        Return response.Packages.Any(Function(package) _
            String.Equals(package.Product, product, StringComparison.OrdinalIgnoreCase) AndAlso
            If(package.Versions, New List(Of PackageVersionSummaryDto)()).Any(Function(item) String.Equals(item?.Version, version, StringComparison.OrdinalIgnoreCase)))
    End Function

    ''' <summary>
    ''' Section and package header rows only expand or collapse and mark the event handled. Any
    ''' other selection, including no selection, goes to the editor opener, which shows a status
    ''' message when it cannot proceed.
    ''' </summary>
    Private Async Sub PackageList_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Dim row = TryCast(PackageList.SelectedItem, PackageBrowserRow)
        If row IsNot Nothing AndAlso row.IsSectionHeader Then
            TogglePackageSection(row.SectionKey)
            e.Handled = True
            Return
        End If

        If row IsNot Nothing AndAlso row.IsPackageHeader Then
            TogglePackageProduct(row.SectionKey, row.Product, row.Product, String.Empty)
            e.Handled = True
            Return
        End If

        Await OpenSelectedPackageEditorAsync()
    End Sub

    Private Async Sub PackageEditMetadataMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Await OpenSelectedPackageEditorAsync()
    End Sub

    Private Async Function OpenSelectedPackageEditorAsync() As System.Threading.Tasks.Task
        Dim row = TryCast(PackageList.SelectedItem, PackageBrowserRow)
        ' Draft rows open the local draft editor before any connection or permission check is
        ' made.
        If row IsNot Nothing AndAlso row.IsDraftRow Then
            OpenPackageDraftEditor(row.DraftPath)
            Return
        End If

        ' Only server rows that represent a specific version can be edited here.
        If row Is Nothing OrElse Not row.IsVersionRow OrElse Not row.IsServerRow Then
            PackageStatusText.Text = "Select a package version before editing metadata."
            Return
        End If

        ' The window's recorded state and the connection's own flag must both show that the
        ' connection is authenticated.
        If _connectionState <> StudioAdminConnectionState.Authenticated OrElse Not _adminConnection.IsAuthenticated Then
            PackageStatusText.Text = "Connect to Alverix Server before editing package metadata."
            Return
        End If

        If Not HasAnyPermission("packages.author", "packages.publish") Then
            PackageStatusText.Text = "Permission denied."
            Return
        End If

        Try
            PackageStatusText.Text = "Loading package metadata for editor..."
            Dim response = Await _adminConnection.GetPackageAsync(row.Product, row.Version, _connectionCancellation.Token)
            If response Is Nothing OrElse Not response.Success OrElse response.Package Is Nothing Then
                PackageStatusText.Text = If(response Is Nothing OrElse String.IsNullOrWhiteSpace(response.Message), "Package metadata could not be loaded.", response.Message)
                Return
            End If

            ' The editor is not modal and receives the loaded package with the window's
            ' cancellation token. Its handlers are attached and the window is recorded in
            ' _packageEditorWindows before Show is called.
            Dim editor = New PackageMetadataEditorWindow(_adminConnection, response.Package, _connectionCancellation.Token) With {
                .Owner = Me,
                .WindowStartupLocation = WindowStartupLocation.CenterOwner
            }
            AddHandler editor.MetadataSaved, AddressOf PackageEditor_MetadataSaved
            AddHandler editor.Closed, AddressOf PackageEditor_Closed
            _packageEditorWindows.Add(editor)
            editor.Show()
            PackageStatusText.Text = "Package metadata editor opened."
        Catch ex As OperationCanceledException
            PackageStatusText.Text = "Package metadata editor load was cancelled."
        Catch ex As Exception
            PackageStatusText.Text = $"Unable to open package metadata editor. {ex.Message}"
        End Try
    End Function

End Class
End Namespace
