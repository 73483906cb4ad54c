' Runs the file.send console command from text to server request. A quoted command line is parsed
' into a source path, a target, an optional destination and switches. The local file is then
' checked against a size limit and a destination rule, both read from server settings metadata.
' The file is uploaded through the upload service, and the connection is asked to send the
' resulting payload to the target. Parsing must succeed before any file or network work starts,
' and the upload must succeed first because the send request carries its payload id.
Imports System.Threading
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin

Namespace Services
Friend NotInheritable Class StudioFileSendService
    ''' <summary>
    ''' Used here both to read server settings metadata and to start the payload send.
    ''' </summary>
    Private ReadOnly _connection As StudioAdminConnection
    ''' <summary>
    ''' Used only for the upload step, which must finish before the send request is built.
    ''' </summary>
    Private ReadOnly _uploadService As StudioUploadService

    Public Sub New(ByVal connection As StudioAdminConnection, ByVal uploadService As StudioUploadService)
        _connection = connection
        _uploadService = uploadService
    End Sub

    ''' <summary>
    ''' Checks only the leading word without tokenizing: null becomes empty and outer whitespace is
    ''' trimmed. So "file.send x" and "FILE.SEND" match, but "file.sender" does not.
    ''' </summary>
    Public Shared Function IsFileSendCommand(ByVal commandText As String) As Boolean
        Return IsCommandNameMatch((If(commandText, String.Empty)).Trim(), "file.send")
    End Function

    ''' <summary>
    ''' Tokenizes the whole line, so quoting is honoured. "file.send /cache abc" returns True, while
    ''' "file.send" alone fails the two-token check.
    ''' </summary>
    Public Shared Function IsCachedFileSendCommand(ByVal commandText As String) As Boolean
        Dim tokens As List(Of String) = TokenizeCommandLine(commandText)
        Return tokens.Count >= 2 AndAlso
               String.Equals(tokens(0), "file.send", StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(tokens(1), "/cache", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Expects the fixed shape file.send, source, to, target in tokens 0 to 3. Everything after
    ''' that is a switch or a single destination. For example, file.send "C:\a b.txt" to PC1
    ''' docs\x.txt /delayms 250 gives SourcePath "C:\a b.txt", Target "PC1", DestinationPath
    ''' "docs\x.txt" and DelayMs 250.
    ''' </summary>
    Private Shared Function ParseFileSendCommand(ByVal commandText As String) As StudioFileSendParseResult
        Dim tokens As List(Of String) = TokenizeCommandLine(commandText)
        ' Fewer than four tokens cannot hold the command word, source, "to" and target.
        If tokens.Count < 4 Then
            Return StudioFileSendParseResult.FailureResult(
                "Usage: file.send ""<local file path>"" to <deviceId|machineName> [""<destination path>""] [/overwrite] [/delayms <milliseconds>] [/stopafterbytes <bytes>]")
        End If

        If Not String.Equals(tokens(0), "file.send", StringComparison.OrdinalIgnoreCase) OrElse
           Not String.Equals(tokens(2), "to", StringComparison.OrdinalIgnoreCase) Then
            Return StudioFileSendParseResult.FailureResult(
                "Usage: file.send ""<local file path>"" to <deviceId|machineName> [""<destination path>""] [/overwrite] [/delayms <milliseconds>] [/stopafterbytes <bytes>]")
        End If

        Dim parsed As New StudioFileSendParseResult() With {
            .Success = True,
            .SourcePath = tokens(1),
            .Target = tokens(3)
        }

        ' Each branch below advances index by one for a flag or a destination, or by two for a
        ' switch with a value. This keeps the loop walking forward until tokens run out.
        Dim index As Integer = 4
        While index < tokens.Count
            Dim token As String = tokens(index)
            If String.Equals(token, "/overwrite", StringComparison.OrdinalIgnoreCase) Then
                ' A repeated /overwrite is rejected rather than ignored.
                If parsed.Overwrite Then
                    Return StudioFileSendParseResult.FailureResult(
                        "Usage: file.send ""<local file path>"" to <deviceId|machineName> [""<destination path>""] [/overwrite] [/delayms <milliseconds>] [/stopafterbytes <bytes>]")
                End If
                parsed.Overwrite = True
                index += 1
                Continue While
            End If

            If String.Equals(token, "/delayms", StringComparison.OrdinalIgnoreCase) Then
                ' The value must be the next token. A trailing "/delayms" with nothing after it
                ' fails here instead of reading past the list.
                If index + 1 >= tokens.Count Then
                    Return StudioFileSendParseResult.FailureResult(
                        "Missing value after /delayms. Usage: file.send ""<local file path>"" to <deviceId|machineName> [""<destination path>""] [/overwrite] [/delayms <milliseconds>] [/stopafterbytes <bytes>]")
                End If
                Dim value As Integer
                ' Inclusive range 0 to 10000: "-1", "10001" and "abc" are all rejected. When the
                ' switch is absent, DelayMs stays 0.
                If Not Integer.TryParse(tokens(index + 1), value) OrElse value < 0 OrElse value > 10000 Then
                    Return StudioFileSendParseResult.FailureResult("/delayms must be a number from 0 through 10000.")
                End If
                parsed.DelayMs = value
                index += 2
                Continue While
            End If

            If String.Equals(token, "/stopafterbytes", StringComparison.OrdinalIgnoreCase) Then
                If index + 1 >= tokens.Count Then
                    Return StudioFileSendParseResult.FailureResult(
                        "Missing value after /stopafterbytes. Usage: file.send ""<local file path>"" to <deviceId|machineName> [""<destination path>""] [/overwrite] [/delayms <milliseconds>] [/stopafterbytes <bytes>]")
                End If
                Dim value As Long
                ' Zero and negatives are rejected. When the switch is absent, StopAfterBytes stays
                ' Nothing, which the request can tell apart from a real limit.
                If Not Long.TryParse(tokens(index + 1), value) OrElse value <= 0 Then
                    Return StudioFileSendParseResult.FailureResult("/stopafterbytes must be a positive byte count.")
                End If
                parsed.StopAfterBytes = value
                index += 2
                Continue While
            End If

            ' Any other token starting with "/" counts as an unknown switch. So a destination
            ' beginning with "/" cannot be given here.
            If token.StartsWith("/", StringComparison.Ordinal) Then
                Return StudioFileSendParseResult.FailureResult(
                    $"Unknown file.send switch: {token}. Usage: file.send ""<local file path>"" to <deviceId|machineName> [""<destination path>""] [/overwrite] [/delayms <milliseconds>] [/stopafterbytes <bytes>]")
            End If

            ' Only one destination is allowed, and a second non-switch token fails. When none is
            ' given, DestinationPath stays an empty string for the validator.
            If Not String.IsNullOrWhiteSpace(parsed.DestinationPath) Then
                Return StudioFileSendParseResult.FailureResult(
                    "Usage: file.send ""<local file path>"" to <deviceId|machineName> [""<destination path>""] [/overwrite] [/delayms <milliseconds>] [/stopafterbytes <bytes>]")
            End If
            parsed.DestinationPath = token
            index += 1
        End While

        Return parsed
    End Function

    ''' <summary>
    ''' Splits on whitespace outside double quotes. Quote characters toggle quoting and are dropped,
    ''' and there is no escape sequence. For example, a "b c" d gives [a, b c, d], and x"y z" gives
    ''' [xy z].
    ''' </summary>
    Private Shared Function TokenizeCommandLine(ByVal commandLine As String) As List(Of String)
        Dim tokens As New List(Of String)()
        Dim current As New Text.StringBuilder()
        Dim inQuotes As Boolean = False
        For Each ch As Char In If(commandLine, String.Empty)
            If ch = ControlChars.Quote Then
                inQuotes = Not inQuotes
            ElseIf Char.IsWhiteSpace(ch) AndAlso Not inQuotes Then
                AddToken(tokens, current)
            Else
                current.Append(ch)
            End If
        Next
        ' Flushes the last token, since the loop only emits a token when it meets whitespace.
        AddToken(tokens, current)
        Return tokens
    End Function

    Private Shared Sub AddToken(ByVal tokens As List(Of String), ByVal current As Text.StringBuilder)
        ' Skipping an empty builder collapses runs of whitespace and drops an empty "" pair, so no
        ' empty tokens are produced.
        If current.Length = 0 Then
            Return
        End If
        tokens.Add(current.ToString())
        current.Clear()
    End Sub

    Private Shared Function IsCommandNameMatch(ByVal commandText As String, ByVal commandName As String) As Boolean
        If String.IsNullOrWhiteSpace(commandText) OrElse
           Not commandText.StartsWith(commandName, StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If
        ' The name must be followed by the end of text or whitespace. This stops "file.send2" from
        ' matching "file.send".
        Return commandText.Length = commandName.Length OrElse
               Char.IsWhiteSpace(commandText(commandName.Length))
    End Function

    Private Shared Function Failure(ByVal message As String) As StudioFileSendResult
        ' A blank message is replaced with a default, so callers always get readable text.
        Return New StudioFileSendResult() With {.Success = False, .Message = If(String.IsNullOrWhiteSpace(message), "File send failed.", message)}
    End Function

    ''' <summary>
    ''' Success defaults to False. FailureResult fills only Message, so its path and option fields
    ''' keep their defaults.
    ''' </summary>
    Private NotInheritable Class StudioFileSendParseResult
        Public Property Success As Boolean
        Public Property Message As String = String.Empty
        Public Property SourcePath As String = String.Empty
        Public Property Target As String = String.Empty
        Public Property DestinationPath As String = String.Empty
        Public Property Overwrite As Boolean
        Public Property DelayMs As Integer
        Public Property StopAfterBytes As Nullable(Of Long)

        Public Shared Function FailureResult(ByVal message As String) As StudioFileSendParseResult
            Return New StudioFileSendParseResult() With {.Success = False, .Message = message}
        End Function
    End Class

    ''' <summary>
    ''' Any error other than cancellation yields False, so the stricter destination rule applies
    ''' when metadata cannot be read. Cancellation still propagates to the caller.
    ''' </summary>
    Private Async Function GetAllowFullDestinationPathAsync(ByVal cancellationToken As CancellationToken) As Task(Of Boolean)
        Try
            Dim metadata As ServerSettingsMetadataResponseDto =
                Await _connection.GetServerSettingsMetadataAsync(cancellationToken)
            Return FindSettingBoolean(metadata, "config.transfers.allowFullClientDestinationPaths")
        Catch ex As Exception When Not TypeOf ex Is OperationCanceledException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the limit in megabytes, where 0 means no limit. The transfers key is tried first and
    ''' the uploads key only when the first is blank. A metadata failure returns 0, so no size check
    ''' is done in that case.
    ''' </summary>
    Private Async Function GetMaxSinglePayloadMegabytesAsync(ByVal cancellationToken As CancellationToken) As Task(Of Integer)
        Try
            Dim metadata As ServerSettingsMetadataResponseDto =
                Await _connection.GetServerSettingsMetadataAsync(cancellationToken)
            Dim value As String = FindSettingValue(metadata, "config.transfers.maxsinglemegabytes")
            If String.IsNullOrWhiteSpace(value) Then
                value = FindSettingValue(metadata, "config.uploads.maxsinglemegabytes")
            End If
            Return ParseMegabytesSetting(value)
        Catch ex As Exception When Not TypeOf ex Is OperationCanceledException
            Return 0
        End Try
    End Function

    Private Shared Function FindSettingBoolean(ByVal metadata As ServerSettingsMetadataResponseDto,
                                               ByVal key As String) As Boolean
        Dim value As String = FindSettingValue(metadata, key)
        ' Only true, yes, enabled or on, in any case, count as set. A missing key returns an empty
        ' string and so reads as False.
        Return String.Equals(value, "true", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(value, "yes", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(value, "enabled", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(value, "on", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function FindSettingValue(ByVal metadata As ServerSettingsMetadataResponseDto,
                                             ByVal key As String) As String
        ' Returns the first setting whose key matches case-insensitively, searching groups in
        ' order. Null groups, settings lists and entries are skipped, and the value is trimmed.
        For Each group As ServerSettingsMetadataGroupDto In If(metadata?.Groups, Enumerable.Empty(Of ServerSettingsMetadataGroupDto)())
            For Each setting As ServerSettingMetadataDto In If(group?.Settings, Enumerable.Empty(Of ServerSettingMetadataDto)())
                If setting IsNot Nothing AndAlso String.Equals(setting.Key, key, StringComparison.OrdinalIgnoreCase) Then
                    Return (If(setting.CurrentValue, String.Empty)).Trim()
                End If
            Next
        Next
        Return String.Empty
    End Function

    Private Shared Function ParseMegabytesSetting(ByVal value As String) As Integer
        Dim text As String = (If(value, String.Empty)).Trim()
        ' A blank value or "unlimited" both map to 0, which the caller treats as no limit.
        If String.IsNullOrWhiteSpace(text) OrElse
           String.Equals(text, "unlimited", StringComparison.OrdinalIgnoreCase) Then
            Return 0
        End If

        ' Only the first space-separated word is parsed, so "512 MB" gives 512. Negatives clamp to
        ' 0, and text such as "abc" also gives 0.
        Dim parts As String() = text.Split(" "c, StringSplitOptions.RemoveEmptyEntries)
        Dim megabytes As Integer
        If parts.Length > 0 AndAlso Integer.TryParse(parts(0), megabytes) Then
            Return Math.Max(0, megabytes)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Divides by 1024 until the size is under 1024 or the unit reaches TB. For example, 1536 gives
    ''' "1.5 KB", 500 gives "500 B", and a negative size shows as "0 B".
    ''' </summary>
    Private Shared Function FormatByteSize(ByVal sizeBytes As Long) As String
        Dim units As String() = {"B", "KB", "MB", "GB", "TB"}
        Dim size As Double = Math.Max(0L, sizeBytes)
        Dim unitIndex As Integer = 0
        While size >= 1024.0R AndAlso unitIndex < units.Length - 1
            size /= 1024.0R
            unitIndex += 1
        End While
        If unitIndex = 0 Then
            Return $"{CLng(size)} {units(unitIndex)}"
        End If
        ' At most two decimals are shown, using the current culture's decimal separator.
        Return $"{size:0.##} {units(unitIndex)}"
    End Function

    ''' <summary>
    ''' Validation problems come back as a failed result rather than an exception. The local checks
    ''' run in this order: parse, path, existence, size limit, destination. All of them run before
    ''' anything is uploaded.
    ''' </summary>
    Public Async Function UploadAndSendAsync(ByVal commandText As String,
                                             ByVal progress As IProgress(Of String),
                                             ByVal cancellationToken As CancellationToken,
                                             Optional ByVal reason As String = "") As Task(Of StudioFileSendResult)
        Dim parsed As StudioFileSendParseResult = ParseFileSendCommand(commandText)
        If Not parsed.Success Then
            Return Failure(parsed.Message)
        End If

        Dim localPath As String
        Try
            ' A relative source path is resolved against the process's current directory. A
            ' malformed path throws and is reported as invalid.
            localPath = IO.Path.GetFullPath(parsed.SourcePath)
        Catch ex As Exception
            Return Failure($"Invalid local file path: {parsed.SourcePath}")
        End Try

        If Not IO.File.Exists(localPath) Then
            Return Failure($"Local file not found: {localPath}")
        End If

        Dim fileInfo As New IO.FileInfo(localPath)
        ' Checked before uploading so an oversized file is never sent to the server. With a 100 MB
        ' limit, the cap is 104,857,600 bytes, and a file of 104,857,601 bytes fails.
        Dim maxSinglePayloadMegabytes As Integer = Await GetMaxSinglePayloadMegabytesAsync(cancellationToken)
        If maxSinglePayloadMegabytes > 0 Then
            ' Converting to Long before multiplying avoids Integer overflow. For example, 4096 *
            ' 1024 * 1024 is beyond the Integer range.
            Dim maxSinglePayloadBytes As Long = CLng(maxSinglePayloadMegabytes) * 1024L * 1024L
            If fileInfo.Length > maxSinglePayloadBytes Then
                Return Failure(
                    $"File exceeds the configured single file payload limit of {maxSinglePayloadMegabytes} MB. " &
                    $"Current size is {FormatByteSize(fileInfo.Length)}. " &
                    "Change config.transfers.maxsinglemegabytes to allow larger files.")
            End If
        End If

        Dim allowFullDestinationPath As Boolean =
            Await GetAllowFullDestinationPathAsync(cancellationToken)
        Dim destinationValidationError As String = String.Empty
        ' The validator receives the parsed destination, empty when none was given. On failure it
        ' fills destinationValidationError through the ByRef argument, and that text becomes the
        ' failure message.
        If Not FileTransferDestinationValidator.ValidateDestination(
            parsed.DestinationPath,
            destinationValidationError,
            allowFullDestinationPath) Then
            Return Failure(destinationValidationError)
        End If

        progress?.Report("Uploading local file to Alverix Server...")
        Dim uploadResult As StudioUploadResult = Await _uploadService.UploadLocalFileAsync(
            localPath,
            cancellationToken,
            Nothing)

        If Not uploadResult.Success Then
            ' A failed upload stops here, so no send is started without a payload id.
            Return Failure(uploadResult.Message)
        End If

        progress?.Report($"{uploadResult.Message} PayloadId={uploadResult.PayloadId}")

        progress?.Report($"Starting file send to {parsed.Target}...")
        ' The request carries the parsed switches, the payload id and whether the server reused a
        ' cached upload. A null command text or reason is sent as an empty string.
        Dim response As FileSendFromPayloadResponseDto =
            Await _connection.StartFileSendFromPayloadAsync(
                New FileSendFromPayloadRequestDto() With {
                    .PayloadId = uploadResult.PayloadId,
                    .Target = parsed.Target,
                    .DestinationPath = parsed.DestinationPath,
                    .Overwrite = parsed.Overwrite,
                    .DelayMs = parsed.DelayMs,
                    .StopAfterBytes = parsed.StopAfterBytes,
                    .ServerUploadCacheReused = uploadResult.ServerUploadCacheReused,
                    .OriginalCommandText = If(commandText, String.Empty),
                    .Reason = If(reason, String.Empty)
                },
                cancellationToken)

        ' From here the outcome is the server's response copied field by field. A failure at this
        ' point comes from the server, not from the local checks above.
        Return New StudioFileSendResult() With {
            .Success = response.Success,
            .Message = response.Message,
            .PayloadId = response.PayloadId,
            .TransferId = response.TransferId,
            .TransferGuid = response.TransferGuid,
            .Target = response.Target,
            .SourceFileName = response.SourceFileName,
            .DestinationPath = response.DestinationPath,
            .Overwrite = response.Overwrite
        }
    End Function
End Class
End Namespace
