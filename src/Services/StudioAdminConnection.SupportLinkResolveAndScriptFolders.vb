Imports System.Text.Json
Imports System.Threading
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin

Namespace Services

    Partial Public Class StudioAdminConnection

#Region "Hardware Support"

        ''' <summary>Resolves hardware-support vendor links for the given manufacturer/model/serial.</summary>
        ''' <param name="deviceId">The device to resolve the links for.</param>
        ''' <param name="manufacturer">The manufacturer to look up.</param>
        ''' <param name="model">The model to look up.</param>
        ''' <param name="serial">The optional serial number.</param>
        ''' <param name="cancellationToken">A token to cancel the request.</param>
        ''' <returns>The resolved link list for the supplied fingerprint.</returns>
        Public Async Function ResolveHardwareSupportLinksAsync(
            deviceId As Guid,
            manufacturer As String,
            model As String,
            serial As String,
            cancellationToken As CancellationToken) As Task(Of HardwareSupportLinkResolveResponseDto)

            ' Runs before the request is built, as in every method of this class.
            EnsureAuthenticated()

            ' Nothing in any of the three strings is replaced with an empty string, so the request
            ' always carries a string value. With System.Text.Json a missing manufacturer is sent
            ' as "" rather than null.
            Return Await SendTypedRequestAsync(Of DeviceHardwareSupportLinksResolveRequestDto, HardwareSupportLinkResolveResponseDto)(
                "Device.HardwareSupportLinks.Resolve",
                New DeviceHardwareSupportLinksResolveRequestDto With {
                    .DeviceId = deviceId,
                    .Manufacturer = If(manufacturer, String.Empty),
                    .Model = If(model, String.Empty),
                    .Serial = If(serial, String.Empty)
                },
                cancellationToken,
                5)
        End Function

        ''' <summary>Builds a preview from an ad-hoc rule draft without persisting it.</summary>
        ''' <param name="rule">The draft rule to preview.</param>
        ''' <param name="manufacturer">The manufacturer to look up.</param>
        ''' <param name="model">The model to look up.</param>
        ''' <param name="serial">The optional serial number.</param>
        ''' <param name="cancellationToken">A token to cancel the request.</param>
        ''' <returns>The response containing the preview.</returns>
        Public Async Function PreviewHardwareSupportLinkAsync(
            rule As HardwareSupportLinkRuleDto,
            manufacturer As String,
            model As String,
            serial As String,
            cancellationToken As CancellationToken) As Task(Of HardwareSupportLinkResolveResponseDto)

            ' Runs before the request DTO is built, so nothing is sent until this call returns.
            EnsureAuthenticated()

            ' The draft rule is passed as given. Only the three lookup strings are coalesced to
            ' empty, the same way as in ResolveHardwareSupportLinksAsync.
            Return Await SendTypedRequestAsync(Of HardwareSupportLinkPreviewRequestDto, HardwareSupportLinkResolveResponseDto)(
                "HardwareSupportLink.Preview",
                New HardwareSupportLinkPreviewRequestDto With {
                    .Rule = rule,
                    .Manufacturer = If(manufacturer, String.Empty),
                    .Model = If(model, String.Empty),
                    .Serial = If(serial, String.Empty)
                },
                cancellationToken,
                5)
        End Function

#End Region

#Region "Script Repository"

        ''' <summary>Enumerates the script folders.</summary>
        ''' <param name="cancellationToken">A token to cancel the request.</param>
        ''' <returns>The list of script folders.</returns>
        Public Async Function GetScriptFoldersAsync(cancellationToken As CancellationToken) As Task(Of ScriptFolderListResponseDto)
            EnsureAuthenticated()

            ' The list request has no fields set, so every call sends the same payload.
            Return Await SendTypedRequestAsync(Of ScriptFolderListRequestDto, ScriptFolderListResponseDto)(
                "ScriptRepository.Folder.List",
                New ScriptFolderListRequestDto(),
                cancellationToken,
                5)
        End Function

        ''' <summary>Creates a new script folder under the optional parent.</summary>
        ''' <param name="parentFolderId">The parent folder, or <see langword="Nothing"/> to create at the repository root.</param>
        ''' <param name="name">The display name for the new folder.</param>
        ''' <param name="cancellationToken">A token to cancel the request.</param>
        ''' <returns>The mutation response.</returns>
        Public Async Function CreateScriptFolderAsync(
            parentFolderId As Guid?,
            name As String,
            cancellationToken As CancellationToken) As Task(Of ScriptFolderMutationResponseDto)

            EnsureAuthenticated()

            ' ParentFolderId left as Nothing means the folder is created at the repository root.
            ' Name is passed as given and, unlike the hardware strings, is not coalesced.
            Return Await SendTypedRequestAsync(Of ScriptFolderMutationRequestDto, ScriptFolderMutationResponseDto)(
                "ScriptRepository.Folder.Create",
                New ScriptFolderMutationRequestDto With {.ParentFolderId = parentFolderId, .Name = name},
                cancellationToken,
                5)
        End Function

        ''' <summary>Renames an existing script folder.</summary>
        ''' <param name="folderId">The target folder identifier.</param>
        ''' <param name="name">The new folder display name.</param>
        ''' <param name="cancellationToken">A token to cancel the request.</param>
        ''' <returns>The mutation response.</returns>
        Public Async Function RenameScriptFolderAsync(
            folderId As Guid,
            name As String,
            cancellationToken As CancellationToken) As Task(Of ScriptFolderMutationResponseDto)

            EnsureAuthenticated()

            ' This uses the same DTO type as Create and Move. Only FolderId and Name are set here,
            ' so ParentFolderId keeps its default of Nothing.
            Return Await SendTypedRequestAsync(Of ScriptFolderMutationRequestDto, ScriptFolderMutationResponseDto)(
                "ScriptRepository.Folder.Rename",
                New ScriptFolderMutationRequestDto With {.FolderId = folderId, .Name = name},
                cancellationToken,
                5)
        End Function

        ''' <summary>Reparents an existing script folder.</summary>
        ''' <param name="folderId">The target folder identifier.</param>
        ''' <param name="parentFolderId">The new parent folder, or <see langword="Nothing"/> to move the folder to the root level.</param>
        ''' <param name="cancellationToken">A token to cancel the request.</param>
        ''' <returns>The mutation response.</returns>
        Public Async Function MoveScriptFolderAsync(
            folderId As Guid,
            parentFolderId As Guid?,
            cancellationToken As CancellationToken) As Task(Of ScriptFolderMutationResponseDto)

            EnsureAuthenticated()

            ' Name is not set here. A ParentFolderId of Nothing means the folder moves to the root
            ' level.
            Return Await SendTypedRequestAsync(Of ScriptFolderMutationRequestDto, ScriptFolderMutationResponseDto)(
                "ScriptRepository.Folder.Move",
                New ScriptFolderMutationRequestDto With {.FolderId = folderId, .ParentFolderId = parentFolderId},
                cancellationToken,
                5)
        End Function

        ''' <summary>Deletes a script folder.</summary>
        ''' <param name="folderId">The target folder identifier.</param>
        ''' <param name="cancellationToken">A token to cancel the request.</param>
        ''' <returns>The mutation response.</returns>
        Public Async Function DeleteScriptFolderAsync(
            folderId As Guid,
            cancellationToken As CancellationToken) As Task(Of ScriptRepositoryMutationResponseDto)

            EnsureAuthenticated()

            ' Delete returns ScriptRepositoryMutationResponseDto, not the
            ' ScriptFolderMutationResponseDto that the other folder mutations return. Callers need
            ' to handle that type.
            Return Await SendTypedRequestAsync(Of ScriptFolderDeleteRequestDto, ScriptRepositoryMutationResponseDto)(
                "ScriptRepository.Folder.Delete",
                New ScriptFolderDeleteRequestDto With {.FolderId = folderId},
                cancellationToken,
                5)
        End Function

#End Region

    End Class

End Namespace
