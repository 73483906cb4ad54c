' Turns a "package.add" command into a file upload followed by a server-side package import, and
' keeps the signed-in user's identity and permissions. UploadAndImportAsync parses the command,
' resolves the local path and checks that the file exists, uploads it through the upload service,
' then sends the returned payload id, the original command text and the reason to the admin
' connection. It copies the server's reply into a StudioPackageImportResult. Parse, path and
' upload failures come back as a result with Success False instead of an exception.
' StudioPermissionService is filled by SetCurrentUser and emptied by Clear. Its checks pass for
' full admins or the full-control permission, and otherwise compare alias-normalized names without
' regard to case.
Imports Alverix.Protocol.Admin

Namespace Services
    ''' <summary>
    ''' Flat result returned to callers. On the failure paths only Success and Message are set, so
    ''' every other field keeps its default: empty strings, Guid.Empty and zero.
    ''' </summary>
    Public NotInheritable Class StudioPackageImportResult
        Public Property Success As Boolean
        Public Property Message As String = String.Empty
        Public Property PayloadId As Guid
        Public Property Status As String = String.Empty
        Public Property Product As String = String.Empty
        Public Property PackageId As String = String.Empty
        Public Property Notes As String = String.Empty
        Public Property Name As String = String.Empty
        Public Property Version As String = String.Empty
        Public Property PackageType As String = String.Empty
        Public Property Architecture As String = String.Empty
        Public Property Sha256 As String = String.Empty
        Public Property SizeBytes As Long
    End Class

    Friend NotInheritable Class StudioPackageImportService
        Private ReadOnly _connection As StudioAdminConnection
        Private ReadOnly _uploadService As StudioUploadService

        Public Sub New(connection As StudioAdminConnection, uploadService As StudioUploadService)
            _connection = connection
            _uploadService = uploadService
        End Sub

        ''' <summary>
        ''' True when the trimmed text starts with the command name in any case and then ends or
        ''' continues with whitespace. For example, "PACKAGE.ADD x.zip" matches and "package.addx"
        ''' does not. The argument itself is not checked here.
        ''' </summary>
        Public Shared Function IsPackageAddCommand(commandText As String) As Boolean
            Return IsCommandNameMatch((If(commandText, String.Empty)).Trim(), "package.add")
        End Function

        ''' <summary>
        ''' Extracts exactly one path argument. A quoted path may contain spaces, but an unquoted
        ''' one may not. For example, package.add "C:\My Files\p.zip" yields C:\My Files\p.zip,
        ''' while package.add C:\p.zip extra fails because of the space.
        ''' </summary>
        Private Shared Function TryParsePackageAddCommand(commandText As String, ByRef packagePath As String, ByRef errorMessage As String) As Boolean
            packagePath = String.Empty
            errorMessage = String.Empty

            Dim text = (If(commandText, String.Empty)).Trim()
            If Not IsCommandNameMatch(text, "package.add") Then
                errorMessage = "Usage: package.add ""<local package zip path>"""
                Return False
            End If

            ' The substring cannot fail because the name check above guarantees the text begins
            ' with the command name, whose length is the same whatever the case.
            Dim remainder = text.Substring("package.add".Length).Trim()
            If String.IsNullOrWhiteSpace(remainder) Then
                errorMessage = "Package zip path is required."
                Return False
            End If

            If remainder.StartsWith("""", StringComparison.Ordinal) Then
                ' The search starts at index 1 to skip the opening quote. There is no escaping, so
                ' the first later quote always ends the path.
                Dim closeQuoteIndex = remainder.IndexOf(""""c, 1)
                If closeQuoteIndex < 0 Then
                    errorMessage = "Quoted package zip path is missing the closing quote."
                    Return False
                End If

                packagePath = remainder.Substring(1, closeQuoteIndex - 1)
                ' Anything after the closing quote is rejected instead of being ignored.
                Dim tail = remainder.Substring(closeQuoteIndex + 1).Trim()
                If tail.Length > 0 Then
                    errorMessage = $"Unexpected extra argument after package zip path: {tail}"
                    Return False
                End If
            Else
                If remainder.Any(Function(ch) Char.IsWhiteSpace(ch)) Then
                    errorMessage = "Package zip paths containing spaces must be quoted."
                    Return False
                End If

                packagePath = remainder
            End If

            ' Catches a quoted path that is empty or only spaces, such as package.add "".
            If String.IsNullOrWhiteSpace(packagePath) Then
                errorMessage = "Package zip path is required."
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' The whitespace test after the name stops prefix matches. Indexing at commandName.Length
        ''' stays in range because the equal-length case short-circuits first.
        ''' </summary>
        Private Shared Function IsCommandNameMatch(commandText As String, commandName As String) As Boolean
            If String.IsNullOrWhiteSpace(commandText) OrElse
               Not commandText.StartsWith(commandName, StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If

            Return commandText.Length = commandName.Length OrElse
                   Char.IsWhiteSpace(commandText(commandName.Length))
        End Function

        ''' <summary>
        ''' A blank message is replaced with generic text, so a failed result always carries some
        ''' explanation.
        ''' </summary>
        Private Shared Function Failure(message As String) As StudioPackageImportResult
            Return New StudioPackageImportResult With {
                .Success = False,
                .Message = If(String.IsNullOrWhiteSpace(message), "Package import failed.", message)
            }
        End Function

        ''' <summary>
        ''' All local validation runs before anything is uploaded, so a malformed command or a
        ''' missing file never sends data. A null commandText or reason is passed on to the server
        ''' as an empty string. progress may be Nothing.
        ''' </summary>
        Public Async Function UploadAndImportAsync(commandText As String,
                                                   progress As IProgress(Of String),
                                                   cancellationToken As Threading.CancellationToken,
                                                   Optional reason As String = "") As Task(Of StudioPackageImportResult)
            Dim packagePath = String.Empty
            Dim parseError = String.Empty
            If Not TryParsePackageAddCommand(commandText, packagePath, parseError) Then
                Return Failure(parseError)
            End If

            Dim fullPath As String
            Try
                ' Relative paths resolve against the process's current directory. Malformed paths
                ' make GetFullPath throw, and that becomes a failure result.
                fullPath = IO.Path.GetFullPath(packagePath)
            Catch ex As Exception
                Return Failure($"Invalid local package path: {packagePath}")
            End Try

            If Not IO.File.Exists(fullPath) Then
                Return Failure($"Local package zip not found: {fullPath}")
            End If

            progress?.Report("Uploading package to Alverix Server...")
            Dim uploadResult = Await _uploadService.UploadLocalFileAsync(fullPath, cancellationToken, Nothing)
            If Not uploadResult.Success Then
                ' The upload service's message is passed through unchanged, and Failure supplies
                ' generic text if it is blank.
                Return Failure(uploadResult.Message)
            End If

            progress?.Report($"{uploadResult.Message} PayloadId={uploadResult.PayloadId}")
            progress?.Report("Importing package...")

            ' The server finds the uploaded file by the payload id from the upload step. The
            ' command text goes along exactly as typed, not trimmed.
            Dim importRequest = New PackageAddFromPayloadRequestDto With {
                .PayloadId = uploadResult.PayloadId,
                .OriginalCommandText = If(commandText, String.Empty),
                .Reason = If(reason, String.Empty)
            }
            Dim importResult = Await _connection.AddPackageFromPayloadAsync(importRequest, cancellationToken)
            ' Success here reflects the server's import outcome, so a successful upload can still
            ' end in a failed result.
            Return New StudioPackageImportResult With {
                .Success = importResult.Success,
                .Message = importResult.Message,
                .PayloadId = importResult.PayloadId,
                .Status = importResult.Status,
                .Product = importResult.Product,
                .PackageId = importResult.PackageId,
                .Notes = importResult.Notes,
                .Name = importResult.Name,
                .Version = importResult.Version,
                .PackageType = importResult.PackageType,
                .Architecture = importResult.Architecture,
                .Sha256 = importResult.Sha256,
                .SizeBytes = importResult.SizeBytes
            }
        End Function
    End Class

    Public Class StudioPermissionService
        Private Const FullControlPermission As String = "system.full_control"
        ''' <summary>
        ''' The set ignores case and drops duplicates, while _roles keeps duplicates and the order
        ''' received.
        ''' </summary>
        Private ReadOnly _permissions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _roles As New List(Of String)
        Private _userId As Guid
        Private _username As String = String.Empty
        Private _displayName As String = String.Empty
        Private _isProtected As Boolean
        Private _isFullAdmin As Boolean

        Public ReadOnly Property UserId As Guid
            Get
                Return _userId
            End Get
        End Property

        Public ReadOnly Property Username As String
            Get
                Return _username
            End Get
        End Property

        Public ReadOnly Property DisplayName As String
            Get
                Return _displayName
            End Get
        End Property

        Public ReadOnly Property IsProtected As Boolean
            Get
                Return _isProtected
            End Get
        End Property

        Public ReadOnly Property IsFullAdmin As Boolean
            Get
                Return _isFullAdmin
            End Get
        End Property

        ''' <summary>
        ''' True when a user id is set or any permission is held. After Clear both are empty, so
        ''' this is false.
        ''' </summary>
        Public ReadOnly Property IsAuthenticated As Boolean
            Get
                Return _userId <> Guid.Empty OrElse _permissions.Count > 0
            End Get
        End Property

        ''' <summary>
        ''' Returns a copied list, so later SetCurrentUser or Clear calls do not change it. Roles,
        ''' by contrast, is a read-only view over the live list and does reflect them.
        ''' </summary>
        Public ReadOnly Property EffectivePermissions As IReadOnlyCollection(Of String)
            Get
                Return _permissions.ToList().AsReadOnly()
            End Get
        End Property

        Public ReadOnly Property Roles As IReadOnlyCollection(Of String)
            Get
                Return _roles.AsReadOnly()
            End Get
        End Property

        ''' <summary>
        ''' Clear runs first, so a null or unauthenticated result leaves the service empty instead
        ''' of keeping the previous user. Blank roles and permissions are skipped and the rest are
        ''' trimmed.
        ''' </summary>
        Public Sub SetCurrentUser(result As AdminConnectionResult)
            Clear()
            If result Is Nothing OrElse Not result.IsAuthenticated Then
                Return
            End If

            _userId = result.UserId
            _username = If(result.Username, String.Empty)
            _displayName = If(result.DisplayName, String.Empty)
            _isProtected = result.IsProtected
            _isFullAdmin = result.IsFullAdmin

            For Each role In If(result.Roles, Enumerable.Empty(Of String))
                If Not String.IsNullOrWhiteSpace(role) Then
                    _roles.Add(role.Trim())
                End If
            Next

            For Each permission In If(result.EffectivePermissions, Enumerable.Empty(Of String))
                If Not String.IsNullOrWhiteSpace(permission) Then
                    _permissions.Add(permission.Trim())
                End If
            Next
        End Sub

        Public Sub Clear()
            _userId = Guid.Empty
            _username = String.Empty
            _displayName = String.Empty
            _isProtected = False
            _isFullAdmin = False
            _roles.Clear()
            _permissions.Clear()
        End Sub

        ''' <summary>
        ''' A blank name is always refused, even for full admins, because that test comes first.
        ''' Both the requested name and each held name are normalized. Holding
        ''' "remote.control.start" therefore grants "remote.control.keyboard", since both become
        ''' "remote.control". The check is a linear scan over the held permissions.
        ''' </summary>
        Public Function HasPermission(permission As String) As Boolean
            If String.IsNullOrWhiteSpace(permission) Then
                Return False
            End If

            Dim normalized = NormalizePermissionAlias(permission)
            Return _isFullAdmin OrElse
                   _permissions.Contains(FullControlPermission) OrElse
                   _permissions.Any(Function(item) String.Equals(NormalizePermissionAlias(item), normalized, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' A null or empty argument list returns False here, but HasAllPermissions returns True for
        ''' it, because All over an empty sequence is true.
        ''' </summary>
        Public Function HasAnyPermission(ParamArray permissions As String()) As Boolean
            Return If(permissions, Array.Empty(Of String)()).Any(Function(permission) HasPermission(permission))
        End Function

        Public Function HasAllPermissions(ParamArray permissions As String()) As Boolean
            Return If(permissions, Array.Empty(Of String)()).All(Function(permission) HasPermission(permission))
        End Function

        ''' <summary>
        ''' Folds the start and keyboard variants into their base remote permission. Any other value
        ''' is only trimmed, and null becomes an empty string.
        ''' </summary>
        Private Shared Function NormalizePermissionAlias(permission As String) As String
            Dim value = If(permission, String.Empty).Trim()
            If String.Equals(value, "remote.view.start", StringComparison.OrdinalIgnoreCase) Then
                Return "remote.view"
            End If
            If String.Equals(value, "remote.control.start", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(value, "remote.control.keyboard", StringComparison.OrdinalIgnoreCase) Then
                Return "remote.control"
            End If

            Return value
        End Function
    End Class
End Namespace
