Option Strict On
Option Explicit On

Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Namespace Shell
''' <summary>
''' Shared support routines for package editor windows.
''' The methods in this module normalize stored package values for presentation,
''' build and parse editor-facing command fragments, and provide small UI helpers
''' that multiple package editors need but which do not belong to one specific
''' editor implementation.
''' </summary>
Module PackageEditorUtilities

    ''' <summary>
    ''' Wraps an inner command in a PowerShell 'Command' invocation.
    ''' Embedded double quotes are escaped before the command is wrapped.
    ''' </summary>
    Public Function BuildPowerShellCommand(innerCommand As String) As String
        ' innerCommand is not null-guarded, unlike the other helpers. Embedded quotes are doubled,
        ' so a "b" is embedded as a ""b"".
        Return $"powershell.exe -NoProfile -ExecutionPolicy Bypass -Command ""{innerCommand.Replace("""", """""")}"""
    End Function

    ''' <summary>
    ''' Converts a package-content path to a PowerShell single-quoted literal.
    ''' The path is normalized to the '{PackageContent}' form before it is quoted.
    ''' </summary>
    Public Function PowerShellQuotedPackageContentPath(value As String) As String
        ' The prefix is added before quoting, so it ends up inside the literal.
        Return ToPowerShellSingleQuotedLiteral(NormalizePackageContentPath(value))
    End Function

    ''' <summary>
    ''' Quotes a path-like string for embedding in a PowerShell single-quoted string.
    ''' </summary>
    Public Function ToPowerShellSingleQuotedLiteral(value As String) As String
        ' Nothing yields ''. Example: O'Brien becomes 'O''Brien'.
        Return "'" & If(value, String.Empty).Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Normalizes package-content paths so stored values are easier to consume
    ''' by runtime package execution and editor code alike.
    ''' Rooted absolute paths, '%'-prefixed values and '{PackageContent}'-prefixed
    ''' values are left alone; relative file names are rewritten into the
    ''' '{PackageContent}\...' form expected by the script execution environment.
    ''' </summary>
    Public Function NormalizePackageContentPath(value As String) As String
        ' Whitespace is trimmed first and then the outer quotes. Spaces inside the quotes
        ' therefore survive: '" a.exe "' keeps its inner spaces. Slashes become backslashes before
        ' any prefix check.
        Dim normalized = If(value, String.Empty).Trim().Trim(""""c).Replace("/"c, "\"c)
        If String.IsNullOrWhiteSpace(normalized) Then
            Return String.Empty
        End If

        ' '{PackageContent}' matches with or without a following backslash. IsPathRooted is also
        ' true for '\setup.exe' and 'C:setup.exe', so neither gets the prefix.
        If normalized.StartsWith("{PackageContent}", StringComparison.OrdinalIgnoreCase) _
           OrElse normalized.StartsWith("%", StringComparison.Ordinal) _
           OrElse IO.Path.IsPathRooted(normalized) Then
            Return normalized
        End If

        ' Example: 'tools/setup.exe' becomes '{PackageContent}\tools\setup.exe'.
        Return "{PackageContent}\" & normalized
    End Function

    ''' <summary>
    ''' Extracts the value that follows a named argument from a normalized command string.
    ''' Surrounding double quotes are removed from the returned value, and a PowerShell
    ''' single-quoted literal is read back to its text.
    ''' </summary>
    Public Function ExtractPowerShellArgumentValue(command As String, argumentName As String) As String
        Dim tokens = SplitCommandTokens(command, powerShellQuotes:=True)
        ' The loop stops one short of the end because a name in the last position has no value to
        ' return. The first match wins.
        For index = 0 To tokens.Count - 2
            If String.Equals(tokens(index).Trim(""""c), argumentName, StringComparison.OrdinalIgnoreCase) Then
                Dim value = tokens(index + 1).Trim(""""c)
                If value.Length >= 2 AndAlso value.StartsWith("'"c) AndAlso value.EndsWith("'"c) Then
                    Return value.Substring(1, value.Length - 2).Replace("''", "'")
                End If
                Return value
            End If
            ' BuildPowerShellCommand puts the real command into one quoted -Command token with its
            ' quotes doubled, so that token is searched as a command of its own.
            Dim payload = tokens(index + 1)
            If String.Equals(tokens(index), "-Command", StringComparison.OrdinalIgnoreCase) AndAlso payload.Length >= 2 AndAlso
               payload.StartsWith(""""c) AndAlso payload.EndsWith(""""c) Then
                Return ExtractPowerShellArgumentValue(payload.Substring(1, payload.Length - 2).Replace("""""", """"), argumentName)
            End If
        Next

        Return String.Empty
    End Function

    ''' <summary>
    ''' Normalizes a package-content path for editor presentation.
    ''' The editor should usually display files relative to the extracted
    ''' package content folder, so the internal '{PackageContent}\' prefix is removed
    ''' here even though the runtime keeps storing it in normalized form.
    ''' </summary>
    Public Function NormalizePackageContentPathForEditor(value As String) As String
        Dim normalized = If(value, String.Empty).Trim().Trim(""""c).Replace("/"c, "\"c)
        ' The backslash is required. Since slashes were converted first, '{PackageContent}/a.exe'
        ' also becomes 'a.exe'.
        If normalized.StartsWith("{PackageContent}\", StringComparison.OrdinalIgnoreCase) Then
            Return normalized.Substring("{PackageContent}\".Length)
        End If

        Return normalized
    End Function

    ''' <summary>
    ''' Splits a multi-line text block into trimmed non-empty lines.
    ''' It accepts CRLF, LF, and CR inputs so editor controls can reuse one
    ''' normalization point regardless of platform text conventions.
    ''' </summary>
    Public Function GetNonEmptyLines(value As String) As List(Of String)
        If String.IsNullOrWhiteSpace(value) Then
            Return New List(Of String)()
        End If

        ' CRLF is replaced before CR so that each Windows line break stays a single LF.
        Return value.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ControlChars.Lf) _
            .Select(Function(line) line.Trim()) _
            .Where(Function(line) Not String.IsNullOrWhiteSpace(line)) _
            .ToList()
    End Function

    ''' <summary>
    ''' Normalizes an MSI/MSIX-like path to the package-content form used by runtime commands.
    ''' Paths are rooted at '{PackageContent}\' when possible so execution code can
    ''' resolve them consistently after extraction on the target machine.
    ''' </summary>
    Public Function NormalizeMsiPathForCommand(value As String) As String
        Dim normalized = If(value, String.Empty).Trim().Trim(""""c).Replace("/"c, "\"c)
        If String.IsNullOrWhiteSpace(normalized) Then
            Return String.Empty
        End If

        ' Unlike NormalizePackageContentPath, there is no '%' passthrough here. '%TEMP%\a.msi'
        ' becomes '{PackageContent}\%TEMP%\a.msi'.
        If normalized.StartsWith("{PackageContent}", StringComparison.OrdinalIgnoreCase) Then
            Return normalized
        End If

        ' A leading 'content\' is stripped before the rooted check, so 'content\setup.msi' becomes
        ' '{PackageContent}\setup.msi'.
        If normalized.StartsWith("content\", StringComparison.OrdinalIgnoreCase) Then
            normalized = normalized.Substring("content\".Length)
        End If

        If IO.Path.IsPathRooted(normalized) Then
            Return normalized
        End If

        Return "{PackageContent}\" & normalized
    End Function

    ''' <summary>
    ''' Extracts the MSI path that follows an install/uninstall switch such as '/i' or '/x'.
    ''' The discovered value is normalized for editor consumption before it is returned.
    ''' </summary>
    Public Function ExtractMsiPathFromCommand(command As String, operationSwitch As String) As String
        Dim tokens = SplitCommandTokens(command)
        ' The first matching switch wins. A switch that is the last token yields an empty string.
        For index = 0 To tokens.Count - 2
            If String.Equals(tokens(index).Trim(""""c), operationSwitch, StringComparison.OrdinalIgnoreCase) Then
                Return NormalizeMsiPathForEditor(tokens(index + 1))
            End If
        Next

        Return String.Empty
    End Function

    ''' <summary>
    ''' Normalizes an MSI path from a command for editor presentation.
    ''' Both package-content-prefixed paths and legacy content-relative paths are
    ''' reduced to relative form so the UI does not expose expansion markers.
    ''' </summary>
    Public Function NormalizeMsiPathForEditor(value As String) As String
        Dim normalized = If(value, String.Empty).Trim().Trim(""""c).Replace("/"c, "\"c)
        ' Only one prefix is removed. '{PackageContent}\content\a.msi' becomes 'content\a.msi'.
        If normalized.StartsWith("{PackageContent}\", StringComparison.OrdinalIgnoreCase) Then
            Return normalized.Substring("{PackageContent}\".Length)
        End If

        If normalized.StartsWith("content\", StringComparison.OrdinalIgnoreCase) Then
            Return normalized.Substring("content\".Length)
        End If

        Return normalized
    End Function

    ''' <summary>
    ''' Infers the UI mode used by an MSI command line.
    ''' '/qn' means silent, '/qb' means basic UI, '/quiet' or '/q' means quiet,
    ''' and no explicit UI switch means Windows Installer defaults apply.
    ''' </summary>
    Public Function InferMsiUiModeFromCommand(command As String) As String
        Dim tokens = SplitCommandTokens(command)
        ' The checks run in a fixed order, so '/qn' wins over '/qb', and '/qb' wins over '/quiet'
        ' or '/q', wherever each appears. Only exact tokens match, so '/qn+' or '/qb-' falls
        ' through to "default".
        If tokens.Any(Function(token) String.Equals(token.Trim(""""c), "/qn", StringComparison.OrdinalIgnoreCase)) Then
            Return "qn"
        End If

        If tokens.Any(Function(token) String.Equals(token.Trim(""""c), "/qb", StringComparison.OrdinalIgnoreCase)) Then
            Return "qb"
        End If

        If tokens.Any(Function(token)
                          Dim cleanToken = token.Trim(""""c)
                          Return String.Equals(cleanToken, "/quiet", StringComparison.OrdinalIgnoreCase) OrElse
                                 String.Equals(cleanToken, "/q", StringComparison.OrdinalIgnoreCase)
                      End Function) Then
            Return "quiet"
        End If

        Return "default"
    End Function

    ''' <summary>
    ''' Extracts only the install-related MSI tokens from an MSI command line.
    ''' The leading executable token, the '/i' switch with its package path, and
    ''' UI and restart switches are removed so the editor can present only the
    ''' remaining tokens of the installation phase being modeled.
    ''' </summary>
    Public Function ExtractMsiInstallOnlyTokens(command As String) As List(Of String)
        Dim tokens = SplitCommandTokens(command)
        Dim retained As New List(Of String)
        Dim skipNext = False

        For index = 0 To tokens.Count - 1
            If skipNext Then
                skipNext = False
                Continue For
            End If

            Dim token = tokens(index)
            ' Index 0 is always dropped as the executable, whatever it holds. Every '/i' is
            ' dropped together with the token after it, while '/x' is kept. Example: msiexec /i
            ' "a.msi" /qn ALLUSERS=1 leaves only ALLUSERS=1.
            If index = 0 OrElse String.Equals(token.Trim(""""c), "/i", StringComparison.OrdinalIgnoreCase) Then
                skipNext = String.Equals(token.Trim(""""c), "/i", StringComparison.OrdinalIgnoreCase)
                Continue For
            End If

            If IsMsiUiOrRestartSwitch(token) Then
                Continue For
            End If

            retained.Add(token)
        Next

        Return retained
    End Function

    ''' <summary>
    ''' Determines whether a token is an MSI UI or restart switch.
    ''' These tokens are intentionally excluded from the regenerated command when
    ''' install-only tokens are being preserved or reconstructed.
    ''' </summary>
    Public Function IsMsiUiOrRestartSwitch(token As String) As Boolean
        ' Matches are exact after trimming quotes, so '/qn+' is not treated as a switch.
        Dim cleanToken = If(token, String.Empty).Trim(""""c)
        Return String.Equals(cleanToken, "/qn", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(cleanToken, "/qb", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(cleanToken, "/quiet", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(cleanToken, "/q", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(cleanToken, "/norestart", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Determines whether a token looks like an MSI property assignment such as 'NAME=VALUE'.
    ''' The property name part must already be uppercase to align with standard
    ''' Windows Installer property naming conventions.
    ''' </summary>
    Public Function LooksLikeMsiProperty(token As String) As Boolean
        If String.IsNullOrWhiteSpace(token) Then
            Return False
        End If

        Dim separatorIndex = token.IndexOf("="c)
        ' Zero rejects tokens like '=1' that have an empty name.
        If separatorIndex <= 0 Then
            Return False
        End If

        Dim propertyName = token.Substring(0, separatorIndex)
        ' Lowercase letters fail, so 'allusers=1' is false. A leading quote also fails, so '"A=1"'
        ' is false.
        Return propertyName.All(Function(ch) Char.IsUpper(ch) OrElse Char.IsDigit(ch) OrElse ch = "_"c)
    End Function

    ''' <summary>
    ''' Splits a command line into tokens while preserving quoted segments as single tokens.
    ''' Quote characters are kept so later quoting decisions can distinguish
    ''' whether a path or property was already quoted.
    ''' </summary>
    Public Function SplitCommandTokens(command As String, Optional powerShellQuotes As Boolean = False) As List(Of String)
        ' Every double quote toggles the quoted state and stays in the token, and a backslash
        ' before a quote is not an escape. An unbalanced quote keeps the rest of the line in one
        ' token. Example: msiexec /i "C:\My App\a.msi" gives three tokens, the last one still
        ' quoted. With powerShellQuotes, single quotes group the same way outside double quotes.
        Dim tokens As New List(Of String)
        Dim safeCommand = If(command, String.Empty)
        Dim current As New StringBuilder()
        Dim openQuote = ChrW(0)

        For Each ch In safeCommand
            If ch = """"c OrElse (powerShellQuotes AndAlso ch = "'"c) Then
                If openQuote = ChrW(0) Then
                    openQuote = ch
                ElseIf openQuote = ch Then
                    openQuote = ChrW(0)
                End If
                current.Append(ch)
            ElseIf Char.IsWhiteSpace(ch) AndAlso openQuote = ChrW(0) Then
                If current.Length > 0 Then
                    tokens.Add(current.ToString().Trim())
                    current.Clear()
                End If
            Else
                current.Append(ch)
            End If
        Next

        If current.Length > 0 Then
            tokens.Add(current.ToString().Trim())
        End If

        Return tokens
    End Function

    ''' <summary>
    ''' Normalizes a multi-line MSI property editor value into command-line arguments.
    ''' Values containing whitespace are quoted so they survive downstream command
    ''' reconstruction and script generation.
    ''' </summary>
    Public Function BuildMsiPropertyArguments(value As String) As List(Of String)
        Dim result As New List(Of String)
        If String.IsNullOrWhiteSpace(value) Then
            Return result
        End If

        Dim lines = value.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ControlChars.Lf)
        For Each line In lines
            Dim trimmed = line.Trim()
            If String.IsNullOrWhiteSpace(trimmed) Then
                Continue For
            End If

            Dim separatorIndex = trimmed.IndexOf("="c)
            ' A line with no '=', or one that starts with '=', is kept verbatim rather than
            ' dropped.
            If separatorIndex <= 0 Then
                result.Add(trimmed)
                Continue For
            End If

            Dim propertyName = trimmed.Substring(0, separatorIndex).Trim()
            Dim propertyValue = trimmed.Substring(separatorIndex + 1).Trim()
            If String.IsNullOrWhiteSpace(propertyName) Then
                Continue For
            End If

            ' A value that is already wrapped in quotes passes through unchanged. Nothing inside
            ' it is escaped.
            If propertyValue.StartsWith("""", StringComparison.Ordinal) AndAlso propertyValue.EndsWith("""", StringComparison.Ordinal) Then
                result.Add($"{propertyName}={propertyValue}")
            ElseIf propertyValue.Contains(" "c) OrElse propertyValue.Contains(ControlChars.Tab) Then
                ' Only spaces and tabs cause quoting, and embedded quotes are then doubled as "".
                ' Example: INSTALLDIR=C:\Program Files\App becomes INSTALLDIR="C:\Program
                ' Files\App".
                Dim escaped = propertyValue.Replace("""", """""")
                result.Add($"{propertyName}=""{escaped}""")
            Else
                result.Add($"{propertyName}={propertyValue}")
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Determines whether a path refers to an MSIX-family package file.
    ''' This deliberately treats '.appx' and '.appxbundle' as MSIX-family containers
    ''' because both still use the 'Add-AppxPackage' installation path.
    ''' </summary>
    Public Function IsMsixPackageFile(path As String) As Boolean
        ' Only the last extension counts, so 'a.msix.zip' is false.
        Dim extension = IO.Path.GetExtension(If(path, String.Empty))
        Return String.Equals(extension, ".msix", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(extension, ".msixbundle", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(extension, ".appx", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(extension, ".appxbundle", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Selects the combo-box item whose 'Tag' matches the requested value.
    ''' Unknown values clear the selection so stale state is not accidentally displayed.
    ''' </summary>
    Public Sub SetComboSelectedTag(comboBox As ComboBox, tag As String)
        If comboBox Is Nothing Then
            Return
        End If

        ' Only ComboBoxItem entries are checked. An item whose Tag is not a string never matches.
        For Each item In comboBox.Items.OfType(Of ComboBoxItem)()
            ' A null tag is compared as an empty string, and the first match wins.
            If String.Equals(TryCast(item.Tag, String), If(tag, String.Empty), StringComparison.OrdinalIgnoreCase) Then
                comboBox.SelectedItem = item
                Return
            End If
        Next

        comboBox.SelectedIndex = -1
    End Sub

    ''' <summary>
    ''' Normalizes package types to the canonical editor-facing values.
    ''' Legacy generic script/command aliases collapse to 'command' so the shell only
    ''' needs to distinguish the richer package families it can actually model.
    ''' </summary>
    Public Function NormalizePackageTypeForEditor(value As String, Optional blankFallback As String = "") As String
        ' Known values come back in canonical casing, so "MSI" becomes "msi".
        If String.Equals(value, "msi", StringComparison.OrdinalIgnoreCase) Then
            Return "msi"
        End If

        If String.Equals(value, "msix", StringComparison.OrdinalIgnoreCase) Then
            Return "msix"
        End If

        If String.Equals(value, "alverixClientUpgrade", StringComparison.OrdinalIgnoreCase) Then
            Return "alverixClientUpgrade"
        End If

        If String.Equals(value, "command", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(value, "exe", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(value, "batch", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(value, "cmd", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(value, "script", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(value, "powershell", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(value, "generic", StringComparison.OrdinalIgnoreCase) Then
            Return "command"
        End If

        ' Any unrecognized non-blank value also maps to "command". A new package family therefore
        ' needs its own branch above this line.
        Return If(String.IsNullOrWhiteSpace(value), blankFallback, "command")
    End Function

    ''' <summary>
    ''' Forwards a mouse-wheel event from a nested control to its visual parent.
    ''' </summary>
    Public Sub ForwardMouseWheelToParent(sender As Object, e As MouseWheelEventArgs)
        Dim dependencyObject = TryCast(sender, DependencyObject)
        If dependencyObject Is Nothing Then
            Return
        End If

        Dim parent = TryCast(VisualTreeHelper.GetParent(dependencyObject), UIElement)
        If parent Is Nothing Then
            Return
        End If

        ' New arguments are raised on the parent with the original sender as Source. If the parent
        ' is not a UIElement, the wheel event goes nowhere.
        parent.RaiseEvent(New MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta) With {
            .RoutedEvent = UIElement.MouseWheelEvent,
            .Source = sender
        })
    End Sub

End Module
End Namespace
