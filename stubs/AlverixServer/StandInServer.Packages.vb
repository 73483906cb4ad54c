' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. The package library: import from an uploaded zip, list, metadata, content, download,
' approval, rename and delete.
Imports Alverix.Protocol.Admin

Partial Public NotInheritable Class StandInServer

    Private Const MaxDownloadChunkBytes As Integer = 1024 * 1024

    ''' <summary>
    ''' The rights that let Studio show the package library (MainWindow.CanViewPackages).
    ''' </summary>
    Private Shared ReadOnly ViewPackagePermissions As String() = {"studio.module.packages", "packages.view", "packages.author", "packages.publish", "packages.delete", "package.policy.view", "package.policy.check", "deployments.view"}

    ''' <summary>
    ''' Registers the kinds of packages, package deployment, uploads and the file cache, file
    ''' sending, the script repository and remote execute.
    ''' </summary>
    Private Sub RegisterPackageKinds()
        Register(Of PackageListRequestDto)("Package.List", AddressOf ListPackages, ViewPackagePermissions)
        Register(Of PackageGetRequestDto)("Package.Get", AddressOf GetPackage, ViewPackagePermissions)
        Register(Of PackageContentListRequestDto)("Package.Content.List", AddressOf ListPackageContent, ViewPackagePermissions)
        Register(Of PackageDownloadChunkRequestDto)("Package.DownloadChunk", AddressOf DownloadPackageChunk, ViewPackagePermissions)
        Register(Of PackageAddFromPayloadRequestDto)("Package.AddFromPayload", AddressOf AddPackageFromPayload, "packages.author", "packages.publish")
        Register(Of PackageMetadataUpdateRequestDto)("Package.Metadata.Update", AddressOf UpdatePackageMetadata, "packages.author", "packages.publish")
        Register(Of PackageApprovalStateSetRequestDto)("Package.ApprovalState.Set", AddressOf SetPackageApprovalState, "package.version.approve", "package.version.retire", "package.version.block")
        Register(Of PackageRenameProductRequestDto)("Package.Product.Rename", AddressOf RenamePackageProduct, "packages.publish", "packages.delete")
        Register(Of PackageDeleteVersionRequestDto)("Package.DeleteVersion", AddressOf DeletePackageVersion, "packages.delete")
        Register(Of PackageDeleteProductRequestDto)("Package.DeleteProduct", AddressOf DeletePackageProduct, "packages.delete")
        RegisterPackageDeploymentKinds()
        RegisterUploadKinds()
        RegisterScriptKinds()
        RegisterRemoteExecuteKinds()
    End Sub

    Private Function ListPackages(session As AdminSession, request As PackageListRequestDto) As AdminResponseEnvelope
        Dim packages = State.GetProducts().Select(Function(product) New PackageSummaryDto With {
            .Product = product,
            .PackageId = product,
            .LatestApprovedVersion = State.GetLatestApprovedVersion(product),
            .Versions = State.GetProductVersions(product).Select(Function(p) New PackageVersionSummaryDto With {
                .Version = p.Metadata.Version,
                .ApprovalState = p.Metadata.ApprovalState,
                .PackageType = p.Metadata.PackageType,
                .Architecture = p.Metadata.Architecture
            }).ToList()
        }).ToList()
        Return Ok(New PackageListResponseDto With {
            .Packages = packages,
            .PackageCount = packages.Count,
            .VersionCount = State.PackageVersions.Count,
            .StatusMessage = $"{packages.Count} package(s), {State.PackageVersions.Count} version(s)."
        })
    End Function

    Private Function GetPackage(session As AdminSession, request As PackageGetRequestDto) As AdminResponseEnvelope
        Dim record = State.FindPackage(If(request?.Product, request?.PackageId), request?.Version)
        If record Is Nothing Then Return PackageNotFound(request?.Product, request?.Version)
        Return Ok(New PackageGetResponseDto With {.Success = True, .Package = record.Metadata})
    End Function

    Private Function ListPackageContent(session As AdminSession, request As PackageContentListRequestDto) As AdminResponseEnvelope
        Dim record = State.FindPackage(If(request?.Product, request?.PackageId), request?.Version)
        If record Is Nothing Then Return PackageNotFound(request?.Product, request?.Version)
        Return Ok(New PackageContentListResponseDto With {
            .Success = True,
            .Entries = ServerState.ListPackageContent(record).Select(Function(path) New PackageContentEntryDto With {.RelativePath = path}).ToList()
        })
    End Function

    Private Function DownloadPackageChunk(session As AdminSession, request As PackageDownloadChunkRequestDto) As AdminResponseEnvelope
        Dim record = State.FindPackage(If(request?.Product, request?.PackageId), request?.Version)
        If record Is Nothing Then Return PackageNotFound(request?.Product, request?.Version)
        Dim size = record.ZipBytes.LongLength
        If request.Offset < 0 OrElse request.Offset > size Then
            Return Fail("InvalidOffset", $"Offset {request.Offset} is outside the {size}-byte package.")
        End If
        Dim count = CInt(Math.Min(size - request.Offset, If(request.MaxBytes > 0, Math.Min(request.MaxBytes, MaxDownloadChunkBytes), MaxDownloadChunkBytes)))
        Return Ok(New PackageDownloadChunkResponseDto With {
            .Success = True,
            .Offset = request.Offset,
            .SizeBytes = size,
            .Sha256 = record.Sha256,
            .ChunkBytes = record.ZipBytes.AsSpan(CInt(request.Offset), count).ToArray(),
            .IsLastChunk = request.Offset + count >= size
        })
    End Function

    ''' <summary>
    ''' Imports an uploaded zip. Product and version come from its package.json; a version that
    ''' exists is replaced only when the request says to overwrite, and starts again as Imported.
    ''' </summary>
    Private Function AddPackageFromPayload(session As AdminSession, request As PackageAddFromPayloadRequestDto) As AdminResponseEnvelope
        Dim payload = State.FindPayload(If(request?.PayloadId, Guid.Empty))
        If payload Is Nothing Then Return Ok(ImportRefused("PayloadNotFound", "The uploaded package was not found on the Server. Upload it again."))
        Dim readError As String = Nothing
        Dim record = ServerState.ReadPackageZip(payload.Bytes, readError)
        If record Is Nothing Then Return Ok(ImportRefused("InvalidPackage", readError))
        Dim metadata = record.Metadata
        If Not String.IsNullOrWhiteSpace(request.Product) AndAlso Not ServerState.SameText(request.Product, metadata.Product) OrElse
           Not String.IsNullOrWhiteSpace(request.Version) AndAlso Not ServerState.SameText(request.Version, metadata.Version) Then
            Return Ok(ImportRefused("IdentityMismatch", $"The zip holds {metadata.Product} {metadata.Version}, not {request.Product} {request.Version}."))
        End If

        Dim existing = State.FindPackage(metadata.Product, metadata.Version)
        If existing IsNot Nothing Then
            If Not request.OverwriteExisting Then
                Return Ok(ImportRefused("AlreadyExists", $"{metadata.Product} {metadata.Version} already exists on the Server."))
            End If
            metadata.CreatedUtc = existing.Metadata.CreatedUtc
            State.PackageVersions.Remove(existing)
        End If
        State.PackageVersions.Add(record)
        ServerState.TouchPayload(payload, $"Imported as package {metadata.Product} {metadata.Version}")
        NotifyPackageListChanged(metadata.Product, metadata.Version)
        Return Ok(New PackageAddFromPayloadResponseDto With {
            .Success = True,
            .Status = If(existing Is Nothing, "Imported", "Overwritten"),
            .Message = $"Imported {metadata.Product} {metadata.Version}; it is {metadata.ApprovalState} until a version is approved.",
            .PayloadId = payload.PayloadId,
            .Product = metadata.Product,
            .PackageId = metadata.PackageId,
            .Name = metadata.Name,
            .Notes = metadata.Notes,
            .Version = metadata.Version,
            .PackageType = metadata.PackageType,
            .Architecture = metadata.Architecture,
            .Sha256 = record.Sha256,
            .SizeBytes = record.ZipBytes.LongLength
        })
    End Function

    ''' <summary>
    ''' Replaces what the metadata editor edits; identity, approval state and content stay. A
    ''' changed version is saved as a new version beside the original, which is kept: a copy of its
    ''' content that starts Imported.
    ''' </summary>
    Private Function UpdatePackageMetadata(session As AdminSession, request As PackageMetadataUpdateRequestDto) As AdminResponseEnvelope
        Dim record = State.FindPackage(If(request?.OriginalProduct, request?.OriginalPackageId), request?.OriginalVersion)
        If record Is Nothing Then Return PackageNotFound(request?.OriginalProduct, request?.OriginalVersion)
        Dim updated = request.Metadata
        If updated Is Nothing OrElse String.IsNullOrWhiteSpace(updated.Version) Then
            Return Ok(New PackageMetadataUpdateResponseDto With {.Message = "The metadata and its version are required."})
        End If
        Dim clash = State.FindPackage(record.Metadata.Product, updated.Version)
        If clash IsNot Nothing AndAlso clash IsNot record Then
            Return Ok(New PackageMetadataUpdateResponseDto With {.Message = $"{record.Metadata.Product} {updated.Version.Trim()} already exists."})
        End If

        If clash Is Nothing Then
            record = ServerState.ReadPackageZip(record.ZipBytes, Nothing)
            State.PackageVersions.Add(record)
        End If
        Dim m = record.Metadata
        m.Version = updated.Version.Trim()
        m.Name = updated.Name
        m.Notes = updated.Notes
        m.Description = updated.Description
        m.Publisher = updated.Publisher
        m.PackageType = updated.PackageType
        m.Architecture = updated.Architecture
        m.InstallCommand = updated.InstallCommand
        m.InstallExpectedExitCodes = If(updated.InstallExpectedExitCodes, New List(Of Integer)())
        m.UninstallCommand = updated.UninstallCommand
        m.UninstallExpectedExitCodes = If(updated.UninstallExpectedExitCodes, New List(Of Integer)())
        m.DetectionJson = updated.DetectionJson
        m.RebootJson = updated.RebootJson
        m.DeliveryJson = If(updated.DeliveryJson, m.DeliveryJson)
        m.DependenciesJson = updated.DependenciesJson
        m.UpdatedUtc = DateTimeOffset.UtcNow
        ServerState.RewritePackageManifest(record)
        NotifyPackageListChanged(m.Product, m.Version)
        Return Ok(New PackageMetadataUpdateResponseDto With {
            .Success = True,
            .Message = $"Saved the metadata of {m.Product} {m.Version}.",
            .Product = m.Product,
            .PackageId = m.PackageId,
            .Version = m.Version,
            .Package = record.Metadata
        })
    End Function

    ''' <summary>
    ''' Approved (or back to Imported), Retired and Blocked each need their own right.
    ''' </summary>
    Private Function SetPackageApprovalState(session As AdminSession, request As PackageApprovalStateSetRequestDto) As AdminResponseEnvelope
        Dim record = State.FindPackage(If(request?.Product, request?.PackageId), request?.Version)
        If record Is Nothing Then Return PackageNotFound(request?.Product, request?.Version)
        Dim permissions As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {ServerState.PackageApproved, "package.version.approve"},
            {ServerState.PackageImported, "package.version.approve"},
            {"Retired", "package.version.retire"},
            {"Blocked", "package.version.block"}
        }
        Dim permission As String = Nothing
        If Not permissions.TryGetValue(If(request.ApprovalState, String.Empty).Trim(), permission) Then
            Return Fail("InvalidApprovalState", $"'{request.ApprovalState}' is not Approved, Retired, Blocked or Imported.")
        End If
        If Not State.HasAnyPermission(session.User, {permission}) Then
            Return Fail("AccessDenied", $"Setting a package version to {request.ApprovalState} needs the permission {permission}.")
        End If

        Dim newState = permissions.Keys.First(Function(k) ServerState.SameText(k, request.ApprovalState))
        record.Metadata.ApprovalState = newState
        record.Metadata.UpdatedUtc = DateTimeOffset.UtcNow
        NotifyPackageListChanged(record.Metadata.Product, record.Metadata.Version)
        Return Ok(New PackageApprovalStateSetResponseDto With {
            .Success = True,
            .Message = $"{record.Metadata.Product} {record.Metadata.Version} is now {newState}.",
            .NewApprovalState = newState,
            .Package = record.Metadata
        })
    End Function

    ''' <summary>
    ''' Renames every version of a product, with its policy and device records.
    ''' </summary>
    Private Function RenamePackageProduct(session As AdminSession, request As PackageRenameProductRequestDto) As AdminResponseEnvelope
        Dim oldProduct = If(request?.OldProduct, request?.OldPackageId)
        Dim newProduct = If(request?.NewProduct, request?.NewPackageId)?.Trim()
        Dim versions = State.GetProductVersions(oldProduct)
        If versions.Count = 0 Then Return PackageNotFound(oldProduct, Nothing)
        If String.IsNullOrWhiteSpace(newProduct) Then Return Ok(New PackageRenameProductResponseDto With {.Message = "A new product name is required."})
        If Not ServerState.SameText(oldProduct, newProduct) AndAlso State.GetProductVersions(newProduct).Count > 0 Then
            Return Ok(New PackageRenameProductResponseDto With {.Message = $"A product named {newProduct} already exists."})
        End If

        For Each record In versions
            record.Metadata.Product = newProduct
            record.Metadata.PackageId = newProduct
            ServerState.RewritePackageManifest(record)
        Next
        For Each assignment In State.PackageAssignments.Where(Function(a) ServerState.SameText(a.PackageId, oldProduct))
            assignment.PackageId = newProduct
        Next
        For Each devicePackage In State.DevicePackages.Where(Function(d) ServerState.SameText(d.Product, oldProduct))
            devicePackage.Product = newProduct
        Next
        NotifyPackageListChanged(newProduct, Nothing)
        Return Ok(New PackageRenameProductResponseDto With {.Success = True, .Message = $"Renamed {oldProduct} to {newProduct}."})
    End Function

    ''' <summary>
    ''' Without Force, a version that a policy pins is kept.
    ''' </summary>
    Private Function DeletePackageVersion(session As AdminSession, request As PackageDeleteVersionRequestDto) As AdminResponseEnvelope
        Dim record = State.FindPackage(If(request?.Product, request?.PackageId), request?.Version)
        If record Is Nothing Then Return PackageNotFound(request?.Product, request?.Version)
        Dim pinned = State.PackageAssignments.Any(Function(a) ServerState.SameText(a.PackageId, record.Metadata.Product) AndAlso
                                                              ServerState.SameText(a.VersionMode, "FixedVersion") AndAlso
                                                              ServerState.SameText(a.PackageVersion, record.Metadata.Version))
        If pinned AndAlso Not request.Force Then
            Return Ok(New PackageDeleteVersionResponseDto With {.Message = $"A package policy pins {record.Metadata.Product} {record.Metadata.Version}; change the policy first."})
        End If
        State.PackageVersions.Remove(record)
        NotifyPackageListChanged(record.Metadata.Product, record.Metadata.Version)
        Return Ok(New PackageDeleteVersionResponseDto With {.Success = True, .Message = $"Deleted {record.Metadata.Product} {record.Metadata.Version}."})
    End Function

    ''' <summary>
    ''' Without Force, a product that any policy names is kept.
    ''' </summary>
    Private Function DeletePackageProduct(session As AdminSession, request As PackageDeleteProductRequestDto) As AdminResponseEnvelope
        Dim product = If(request?.Product, request?.PackageId)
        Dim versions = State.GetProductVersions(product)
        If versions.Count = 0 Then Return PackageNotFound(product, Nothing)
        If Not request.Force AndAlso State.PackageAssignments.Any(Function(a) ServerState.SameText(a.PackageId, product)) Then
            Return Ok(New PackageDeleteProductResponseDto With {.Message = $"Package policies still name {product}; remove them first."})
        End If
        State.PackageVersions.RemoveAll(Function(p) versions.Contains(p))
        NotifyPackageListChanged(product, Nothing)
        Return Ok(New PackageDeleteProductResponseDto With {.Success = True, .Message = $"Deleted {product} and its {versions.Count} version(s)."})
    End Function

    Private Sub NotifyPackageListChanged(product As String, version As String)
        BroadcastEventAsync("PackageListChanged", New PackageListChangedAdminEventDto With {.Product = product, .Version = version})
    End Sub

    Private Shared Function PackageNotFound(product As String, version As String) As AdminResponseEnvelope
        Return Fail("PackageNotFound", $"The package {product} {version} is not in the library.".Replace("  ", " "))
    End Function

    Private Shared Function ImportRefused(status As String, message As String) As PackageAddFromPayloadResponseDto
        Return New PackageAddFromPayloadResponseDto With {.Success = False, .Status = status, .Message = message}
    End Function

End Class
