' Builds the External Tools entries in the device and scan-result menus, launches the chosen tool,
' and asks for confirmation before power and broad device actions. A device or scan row is first
' turned into a case-insensitive token dictionary. Each tool's command template is expanded
' against that dictionary into an ExternalToolLaunchPlan, and plans with unresolved tokens are
' dropped. Each surviving plan becomes a MenuItem whose Tag carries the plan, so the click handler
' and the next menu rebuild can both find it. The confirmation helpers choose between a plain
' danger dialog and a typed-count broad-action dialog, based on how many devices are targeted and
' how risky the action is.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Authentication
Imports Alverix.Studio.Debugging
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services
Imports Alverix.Studio.Shell.Controls
Imports Alverix.Studio.Shell.Pages
Imports Microsoft.Win32
Imports Forms = System.Windows.Forms
Imports AlverixShapes = Alverix.Studio.Shell.Shapes
Imports Alverix.Studio.Models.BitlockerStatusFormatting
Imports System.Net.Http

Namespace Shell

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Rebuilds the tool entries on every call rather than keeping them, so the menu always
    ''' reflects the current row and tool list. Entries are recognised by their
    ''' ExternalToolLaunchPlan tag, so other menu items are left untouched.
    ''' </summary>
    Private Sub PopulateScanExternalToolsMenu(scanRow As ScanResultRow)
        If ScanResultsContextMenu Is Nothing OrElse ScanResultsExternalToolsSeparator Is Nothing Then
            Return
        End If

        ' Walks backwards so that RemoveAt does not shift the indexes of items still to be
        ' visited.
        For index = ScanResultsContextMenu.Items.Count - 1 To 0 Step -1
            Dim item = TryCast(ScanResultsContextMenu.Items(index), MenuItem)
            If TypeOf item?.Tag Is ExternalToolLaunchPlan Then
                ScanResultsContextMenu.Items.RemoveAt(index)
            End If
        Next

        ' Hidden before any early return, so the separator never shows when no tool entries follow
        ' it.
        ScanResultsExternalToolsSeparator.Visibility = Visibility.Collapsed

        If Not _canViewExternalTools OrElse scanRow Is Nothing Then
            Return
        End If

        Dim values = BuildScanExternalToolTokenValues(scanRow)
        Dim plans = GetExternalToolLaunchPlans(Function(tool) tool.AvailableOnNetworkScanResults, values)
        If plans.Count = 0 Then
            Return
        End If

        ' New entries go directly after the separator; if the separator is not in the menu, they
        ' are appended at the end.
        Dim insertIndex = ScanResultsContextMenu.Items.IndexOf(ScanResultsExternalToolsSeparator)
        If insertIndex < 0 Then
            insertIndex = ScanResultsContextMenu.Items.Count
        Else
            insertIndex += 1
        End If

        ' The separator only divides the tools from the Open Device entry, so it stays collapsed
        ' when that entry is hidden.
        Dim hasVisibleOpenDevice = ScanResultsOpenDeviceMenuItem IsNot Nothing AndAlso
                                   ScanResultsOpenDeviceMenuItem.Visibility = Visibility.Visible
        ScanResultsExternalToolsSeparator.Visibility = If(hasVisibleOpenDevice, Visibility.Visible, Visibility.Collapsed)

        ' Incrementing insertIndex keeps the plans in the sorted order that
        ' GetExternalToolLaunchPlans returned.
        For Each plan In plans
            ScanResultsContextMenu.Items.Insert(insertIndex, CreateExternalToolMenuItem(plan))
            insertIndex += 1
        Next
    End Sub

    ''' <summary>
    ''' Appends to parent without clearing it first, so any items already there count toward the
    ''' visibility check. The parent is hidden and disabled when it ends up empty.
    ''' </summary>
    Private Sub PopulateExternalToolsMenu(parent As MenuItem,
                                          predicate As Func(Of ExternalToolDto, Boolean),
                                          tokenValues As Dictionary(Of String, String))
        Dim plans = GetExternalToolLaunchPlans(predicate, tokenValues)
        For Each plan In plans
            parent.Items.Add(CreateExternalToolMenuItem(plan))
        Next

        parent.Visibility = If(parent.Items.Count > 0, Visibility.Visible, Visibility.Collapsed)
        parent.IsEnabled = parent.Items.Count > 0
    End Sub

    ''' <summary>
    ''' Favourites come first because True sorts ahead of False when ordering descending, then
    ''' EffectiveSortOrder, then the name case-insensitively. For example, a favourite with sort
    ''' order 5 is listed above a non-favourite with sort order 1. Plans with any missing token are
    ''' dropped, so only tools whose placeholders all resolved are offered.
    ''' </summary>
    Private Function GetExternalToolLaunchPlans(
        predicate As Func(Of ExternalToolDto, Boolean),
        tokenValues As Dictionary(Of String, String)) As List(Of ExternalToolLaunchPlan)

        Return _externalToolRows.Select(Function(row) row.Tool).
                                 Where(predicate).
                                 OrderByDescending(Function(tool) tool.Favourite).
                                 ThenBy(Function(tool) tool.EffectiveSortOrder).
                                 ThenBy(Function(tool) tool.Name, StringComparer.OrdinalIgnoreCase).
                                 Select(Function(tool) CreateExternalToolLaunchPlan(tool, tokenValues)).
                                 Where(Function(plan) plan.MissingTokens.Count = 0).
                                 ToList()
    End Function

    ''' <summary>
    ''' The tooltip shows the fully expanded command that would run. The Tag holds the plan for the
    ''' click handler and for the removal loop in PopulateScanExternalToolsMenu.
    ''' </summary>
    Private Function CreateExternalToolMenuItem(plan As ExternalToolLaunchPlan) As MenuItem
        Dim menuItem = New MenuItem With {
            .Header = plan.Tool.Name,
            .Tag = plan,
            .ToolTip = plan.ExpandedCommand
        }
        AddHandler menuItem.Click, AddressOf ExternalToolMenuItem_Click
        Return menuItem
    End Function

    Private Sub ExternalToolMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Dim plan = TryCast(TryCast(sender, MenuItem)?.Tag, ExternalToolLaunchPlan)
        If plan Is Nothing Then
            Return
        End If

        ' A plan that still carries unresolved tokens is not launched; instead the names of the
        ' missing tokens are listed for the user.
        If plan.MissingTokens.Count > 0 Then
            AlverixDialogService.ShowInfo(Me,
                                          "External Tools",
                                          $"This external tool cannot be launched because one or more values are unavailable: {String.Join(", ", plan.MissingTokens)}")
            Return
        End If

        LaunchExternalTool(plan)
    End Sub

    ''' <summary>
    ''' Commands take one of two launch paths, and both use the shell. Exceptions from Process.Start
    ''' are caught and reported in the status bar and in an error dialog.
    ''' </summary>
    Private Sub LaunchExternalTool(plan As ExternalToolLaunchPlan)
        Dim command = If(plan.ExpandedCommand, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(command) Then
            AlverixDialogService.ShowInfo(Me, "External Tools", "This external tool does not have a launch command.")
            Return
        End If

        Try
            Dim startInfo As ProcessStartInfo
            ' UNC paths and URIs are handed over whole as FileName. Splitting them would break a
            ' path that contains spaces.
            If ShouldLaunchCommandThroughShell(command) Then
                startInfo = New ProcessStartInfo() With {
                    .FileName = command,
                    .UseShellExecute = True
                }
            Else
                Dim fileName = String.Empty
                Dim arguments = String.Empty
                ' Everything else is split into an executable and an argument string. A template
                ' such as "" yields an empty file name, which is caught by the check below.
                SplitExternalToolCommand(command, fileName, arguments)
                If String.IsNullOrWhiteSpace(fileName) Then
                    AlverixDialogService.ShowInfo(Me, "External Tools", "This external tool does not have a usable executable path.")
                    Return
                End If

                startInfo = New ProcessStartInfo() With {
                    .FileName = fileName,
                    .Arguments = arguments,
                    .UseShellExecute = True
                }
            End If

            Process.Start(startInfo)
            StatusText.Text = $"Launching External Tool: {plan.Tool.Name}."
        Catch ex As Exception
            StatusText.Text = $"External Tool launch failed: {ex.Message}"
            AlverixDialogService.ShowError(Me, "External Tools", $"Could not launch ""{plan.Tool.Name}"". {ex.Message}")
        End Try
    End Sub

    Private Shared Function CreateExternalToolLaunchPlan(tool As ExternalToolDto,
                                                         tokenValues As Dictionary(Of String, String)) As ExternalToolLaunchPlan
        Dim missingTokens As New List(Of String)()
        ' The shell decision is made on the raw template before expansion. A template that starts
        ' with a placeholder, such as {url}, therefore fails the scheme test and takes the quoted
        ' path.
        Dim launchesThroughShell = ShouldLaunchCommandThroughShell(If(tool.CommandTemplate, String.Empty).Trim())
        Dim expandedCommand = Regex.Replace(
            If(tool.CommandTemplate, String.Empty),
            "\{([A-Za-z0-9_.]+)\}",
            Function(match)
                Dim tokenName = match.Groups(1).Value
                Dim tokenValue As String = Nothing
                If tokenValues Is Nothing OrElse
                   Not tokenValues.TryGetValue(tokenName, tokenValue) OrElse
                   String.IsNullOrWhiteSpace(tokenValue) Then
                    missingTokens.Add(tokenName)
                    Return match.Value
                End If

                ' A UNC path or URI is handed to the shell whole, so its values go in as they are.
                If launchesThroughShell Then
                    Return tokenValue
                End If

                ' Every other substituted value is quoted, or escaped if the template already quotes
                ' it, so a value with spaces stays one argument.
                Return EscapeExternalToolTokenValue(tokenValue, tool.CommandTemplate, match)
            End Function)

        Return New ExternalToolLaunchPlan With {
            .Tool = tool,
            .ExpandedCommand = expandedCommand.Trim(),
            .MissingTokens = missingTokens
        }
    End Function

    ''' <summary>
    ''' Every key is always added, empty when unknown, so a tool that needs a blank value is
    ''' rejected later as missing. A null device gives all-empty values. Several alias tokens share
    ''' one value, and only the first MAC address is used.
    ''' </summary>
    Private Shared Function BuildDeviceExternalToolTokenValues(device As StudioDevice) As Dictionary(Of String, String)
        Dim values = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim deviceName = CleanExternalToolTokenValue(device?.DeviceName)
        Dim ipAddress = CleanExternalToolTokenValue(device?.IpAddress)
        Dim mac = CleanExternalToolTokenValue(device?.MacAddresses?.FirstOrDefault())
        Dim loggedInUser = CleanExternalToolTokenValue(device?.LoggedInUser)
        Dim domain = String.Empty
        Dim userName = loggedInUser

        If Not String.IsNullOrWhiteSpace(loggedInUser) AndAlso loggedInUser.Contains("\"c) Then
            Dim parts = loggedInUser.Split("\"c)
            domain = CleanExternalToolTokenValue(parts.FirstOrDefault())
            userName = CleanExternalToolTokenValue(parts.LastOrDefault())
        End If

        AddExternalToolTokenValue(values, "ip", ipAddress)
        AddExternalToolTokenValue(values, "hostname", deviceName)
        AddExternalToolTokenValue(values, "mac", mac)
        AddExternalToolTokenValue(values, "displayName", deviceName)
        AddExternalToolTokenValue(values, "name", deviceName)
        AddExternalToolTokenValue(values, "deviceName", deviceName)
        AddExternalToolTokenValue(values, "username", userName)
        ' An empty Guid is treated as unknown rather than formatted as a string of zeros.
        AddExternalToolTokenValue(values, "device.id", If(device Is Nothing OrElse device.DeviceId = Guid.Empty, String.Empty, device.DeviceId.ToString()))
        AddExternalToolTokenValue(values, "device.name", deviceName)
        AddExternalToolTokenValue(values, "device.fqdn", deviceName)
        AddExternalToolTokenValue(values, "device.ip", ipAddress)
        AddExternalToolTokenValue(values, "device.lastKnownIp", ipAddress)
        AddExternalToolTokenValue(values, "device.mac", mac)
        AddExternalToolTokenValue(values, "device.status", CleanExternalToolTokenValue(device?.Status))
        AddExternalToolTokenValue(values, "device.username", userName)
        AddExternalToolTokenValue(values, "device.domain", domain)
        ' The display name of the operating system is preferred, falling back to the raw
        ' OperatingSystem value when it is blank.
        AddExternalToolTokenValue(values, "device.os", CleanExternalToolTokenValue(If(String.IsNullOrWhiteSpace(device?.OperatingSystemDisplayName), device?.OperatingSystem, device?.OperatingSystemDisplayName)))
        AddExternalToolTokenValue(values, "device.serial", CleanExternalToolTokenValue(device?.SerialNumber))
        AddExternalToolTokenValue(values, "device.manufacturer", CleanExternalToolTokenValue(device?.Manufacturer))
        AddExternalToolTokenValue(values, "device.model", CleanExternalToolTokenValue(device?.Model))

        Return values
    End Function

    Private Shared Function BuildScanExternalToolTokenValues(scanRow As ScanResultRow) As Dictionary(Of String, String)
        Dim values = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim ipAddress = CleanExternalToolTokenValue(scanRow?.IpAddress)
        Dim hostName = CleanExternalToolTokenValue(scanRow?.HostName)
        Dim macAddress = CleanExternalToolTokenValue(scanRow?.MacAddress)

        AddExternalToolTokenValue(values, "ip", ipAddress)
        AddExternalToolTokenValue(values, "hostname", hostName)
        AddExternalToolTokenValue(values, "mac", macAddress)
        AddExternalToolTokenValue(values, "displayName", If(String.IsNullOrWhiteSpace(hostName), ipAddress, hostName))
        AddExternalToolTokenValue(values, "name", If(String.IsNullOrWhiteSpace(hostName), ipAddress, hostName))

        AddExternalToolTokenValue(values, "scan.ip", ipAddress)
        AddExternalToolTokenValue(values, "scan.hostname", hostName)
        AddExternalToolTokenValue(values, "scan.mac", macAddress)
        AddExternalToolTokenValue(values, "scan.vendor", CleanExternalToolTokenValue(scanRow?.Manufacturer))

        Return values
    End Function

    ''' <summary>
    ''' Assigns through the indexer, so a repeated token overwrites the earlier value instead of
    ''' throwing. The value is cleaned again, so callers may pass raw text.
    ''' </summary>
    Private Shared Sub AddExternalToolTokenValue(values As Dictionary(Of String, String),
                                                 token As String,
                                                 value As String)
        values(token) = CleanExternalToolTokenValue(value)
    End Sub

    ''' <summary>
    ''' The placeholders "-" and "Unknown" (in any case) become empty, so they count as missing
    ''' tokens. Double quotes and CR/LF are removed so a value cannot close the quotes added around
    ''' it or split the command across lines.
    ''' </summary>
    Private Shared Function CleanExternalToolTokenValue(value As String) As String
        Dim cleaned = If(value, String.Empty).Trim()
        If String.Equals(cleaned, "-", StringComparison.Ordinal) OrElse
           String.Equals(cleaned, "Unknown", StringComparison.OrdinalIgnoreCase) Then
            Return String.Empty
        End If

        Return cleaned _
            .Replace("""", String.Empty) _
            .Replace(vbCr, String.Empty) _
            .Replace(vbLf, String.Empty)
    End Function

    ''' <summary>
    ''' If the template already wraps the placeholder in quotes, only the contents are escaped.
    ''' Otherwise quotes are added, which avoids producing ""value"".
    ''' </summary>
    Private Shared Function EscapeExternalToolTokenValue(value As String,
                                                         template As String,
                                                         match As Match) As String
        Dim escaped = If(value, String.Empty)
        If IsExternalToolTokenAlreadyQuoted(template, match) Then
            Return EscapeExternalToolQuotedTokenValue(escaped)
        End If

        Return QuoteExternalToolTokenValue(escaped)
    End Function

    ''' <summary>
    ''' Checks only the characters immediately before and after the placeholder. For example, in x
    ''' "{ip}" the match starts at 3 with length 4, and the characters at 2 and 7 are both quotes,
    ''' so the result is True. A match at index 0 cannot have a preceding quote.
    ''' </summary>
    Private Shared Function IsExternalToolTokenAlreadyQuoted(template As String, match As Match) As Boolean
        If match Is Nothing OrElse match.Index <= 0 Then
            Return False
        End If

        template = If(template, String.Empty)
        Dim previousIndex = match.Index - 1
        Dim nextIndex = match.Index + match.Length
        Return previousIndex >= 0 AndAlso
               previousIndex < template.Length AndAlso
               nextIndex >= 0 AndAlso
               nextIndex < template.Length AndAlso
               template(previousIndex) = """"c AndAlso
               template(nextIndex) = """"c
    End Function

    Private Shared Function QuoteExternalToolTokenValue(value As String) As String
        Return """" & EscapeExternalToolQuotedTokenValue(value) & """"
    End Function

    ''' <summary>
    ''' Follows the usual Windows argument-parsing rules: backslashes are literal unless they
    ''' precede a quote. A run of n backslashes before a quote becomes 2n+1 followed by the quote,
    ''' so a\"b becomes a\\\"b. A trailing run is doubled because a closing quote follows, so
    ''' C:\dir\ becomes C:\dir\\.
    ''' </summary>
    Private Shared Function EscapeExternalToolQuotedTokenValue(value As String) As String
        Dim source = If(value Is Nothing, String.Empty, value)
        Dim builder As New StringBuilder()
        Dim backslashCount = 0

        For Each ch In source
            If ch = "\"c Then
                backslashCount += 1
                Continue For
            End If

            If ch = """"c Then
                builder.Append("\"c, backslashCount * 2 + 1)
                builder.Append(""""c)
                backslashCount = 0
                Continue For
            End If

            If backslashCount > 0 Then
                builder.Append("\"c, backslashCount)
                backslashCount = 0
            End If

            builder.Append(ch)
        Next

        If backslashCount > 0 Then
            builder.Append("\"c, backslashCount * 2)
        End If

        Return builder.ToString()
    End Function

    Private Shared Function ShouldLaunchCommandThroughShell(command As String) As Boolean
        If command.StartsWith("\\", StringComparison.Ordinal) Then
            Return True
        End If

        Dim scheme = Regex.Match(command, "^([A-Za-z][A-Za-z0-9+.-]*):")
        If Not scheme.Success Then
            Return False
        End If

        Return scheme.Groups(1).Value.Length > 1
    End Function

    ''' <summary>
    ''' A leading quoted section is taken as the executable, so "C:\Program Files\x.exe" -a gives
    ''' C:\Program Files\x.exe and -a. Otherwise the command is split at the first space or tab, so
    ''' ping -t host gives ping and -t host.
    ''' </summary>
    Private Shared Sub SplitExternalToolCommand(command As String,
                                                ByRef fileName As String,
                                                ByRef arguments As String)
        command = If(command, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(command) Then
            fileName = String.Empty
            arguments = String.Empty
            Return
        End If

        If command.StartsWith("""", StringComparison.Ordinal) Then
            Dim closingQuoteIndex = command.IndexOf(""""c, 1)
            ' Without a closing quote, the code falls through to the whitespace split, and the
            ' opening quote stays part of the file name.
            If closingQuoteIndex > 0 Then
                fileName = command.Substring(1, closingQuoteIndex - 1)
                arguments = command.Substring(closingQuoteIndex + 1).Trim()
                Return
            End If
        End If

        Dim whitespaceIndex = command.IndexOfAny({" "c, ControlChars.Tab})
        If whitespaceIndex < 0 Then
            fileName = command
            arguments = String.Empty
        Else
            fileName = command.Substring(0, whitespaceIndex).Trim()
            arguments = command.Substring(whitespaceIndex + 1).Trim()
        End If
    End Sub

    ''' <summary>
    ''' In licence-restricted mode no window opens; the reason is shown in the status bar instead.
    ''' </summary>
    Private Sub DeviceGridPropertiesMenuItem_Click(sender As Object, e As RoutedEventArgs)
        If IsLicenceRestrictedModeActive() Then
            StatusText.Text = "Device properties are disabled: licence restricted mode."
            Return
        End If

        OpenPropertiesForSelectedDevices()
    End Sub

    ''' <summary>
    ''' Opens one device window for each selected device. An empty selection does nothing.
    ''' </summary>
    Private Sub OpenPropertiesForSelectedDevices()
        Dim selectedDevices = GetSelectedDevicesForSend()
        If selectedDevices.Count = 0 Then
            Return
        End If

        For Each selectedDevice In selectedDevices
            OpenDeviceWindow(selectedDevice)
        Next
    End Sub

    ''' <summary>
    ''' The result starts with a space so it can be appended directly to a command. Embedded quotes
    ''' are doubled: say "hi" becomes /reason "say ""hi""".
    ''' </summary>
    Private Shared Function FormatReasonSwitch(reason As String) As String
        If String.IsNullOrWhiteSpace(reason) Then
            Return String.Empty
        End If

        Return $" /reason ""{reason.Replace("""", """""")}"""
    End Function

    ''' <summary>
    ''' Blank names are dropped, the rest are trimmed and de-duplicated case-insensitively. No names
    ''' gives "selected target", PC1 and pc1 together give PC1, and three distinct names give "3
    ''' selected targets".
    ''' </summary>
    Private Shared Function FormatReasonTarget(names As IEnumerable(Of String)) As String
        Dim targets = (If(names, Enumerable.Empty(Of String)()))
        Dim distinctTargets = targets.
            Where(Function(name) Not String.IsNullOrWhiteSpace(name)).
            Select(Function(name) name.Trim()).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()

        If distinctTargets.Count = 0 Then
            Return "selected target"
        End If

        If distinctTargets.Count = 1 Then
            Return distinctTargets(0)
        End If

        Return $"{distinctTargets.Count} selected targets"
    End Function

    ''' <summary>
    ''' A status message is preferred when present. Otherwise the last non-empty line of the
    ''' plain-text output is used, and a null response or empty output gives an empty string.
    ''' </summary>
    Private Shared Function GetConsoleCommandSummary(response As ConsoleExecuteResponseDto) As String
        If Not String.IsNullOrWhiteSpace(response?.StatusMessage) Then
            Return response.StatusMessage.Trim()
        End If

        Dim outputText = response?.Output?.PlainText
        If String.IsNullOrWhiteSpace(outputText) Then
            Return String.Empty
        End If

        Dim lines = outputText.Trim().Split({ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
        Return lines.LastOrDefault()
    End Function

    ''' <summary>
    ''' force is set from ShouldPromptForForce before any dialog appears, but it is left unchanged
    ''' when the list is empty. More than one device goes through the typed-count broad
    ''' confirmation; a single device gets a danger dialog.
    ''' </summary>
    Private Function ConfirmPowerAction(
        actionTitle As String,
        selectedDevices As List(Of StudioDevice),
        ByRef force As Boolean) As Boolean

        If selectedDevices Is Nothing OrElse selectedDevices.Count = 0 Then
            Return False
        End If

        force = ShouldPromptForForce(selectedDevices)

        If selectedDevices.Count > 1 Then
            Dim details = If(force,
                             $"One or more selected devices may have a logged-in user. This will be sent as a force {actionTitle.ToLowerInvariant()} request.",
                             String.Empty)
            Return ConfirmSelectedBroadAction(actionTitle, selectedDevices, "selected devices", details)
        End If

        Dim confirmationText As String
        ' Any action title other than Reboot is worded as a shutdown.
        If String.Equals(actionTitle, "Reboot", StringComparison.OrdinalIgnoreCase) Then
            If force Then
                confirmationText = If(selectedDevices.Count = 1,
                                      $"A user may be logged in on ""{selectedDevices(0).DeviceName}"". Force reboot anyway?",
                                      "One or more selected devices may have a logged-in user. Force reboot anyway?")
            Else
                confirmationText = If(selectedDevices.Count = 1,
                                      $"Reboot ""{selectedDevices(0).DeviceName}""?",
                                      $"Reboot {selectedDevices.Count} selected devices?")
            End If
        Else
            If force Then
                confirmationText = If(selectedDevices.Count = 1,
                                      $"A user may be logged in on ""{selectedDevices(0).DeviceName}"". Force shutdown anyway?",
                                      "One or more selected devices may have a logged-in user. Force shutdown anyway?")
            Else
                confirmationText = If(selectedDevices.Count = 1,
                                      $"Shutdown ""{selectedDevices(0).DeviceName}""?",
                                      $"Shutdown {selectedDevices.Count} selected devices?")
            End If
        End If

        Return AlverixDialogService.ConfirmDanger(Me, actionTitle, confirmationText)
    End Function

    ''' <summary>
    ''' Actions that IsHighRiskBroadDeviceAction accepts go through the typed-count dialog, carrying
    ''' the offline-skip and force notes as details. Other actions get a plain message such as
    ''' Reboot 12 eligible device(s) in "Lab"?. The force note is added only for Reboot and
    ''' Shutdown.
    ''' </summary>
    Private Function ConfirmScopeAction(actionTitle As String,
                                        item As ScopeItem,
                                        devices As List(Of StudioDevice),
                                        includeOfflineSkipText As Boolean,
                                        Optional force As Boolean = False) As Boolean
        If item Is Nothing OrElse devices Is Nothing OrElse devices.Count = 0 Then
            Return False
        End If

        If IsHighRiskBroadDeviceAction(actionTitle) Then
            Dim details = String.Empty
            If includeOfflineSkipText Then
                details = "Offline devices and pending devices will be skipped."
            End If

            If force Then
                If String.Equals(actionTitle, "Reboot", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(actionTitle, "Shutdown", StringComparison.OrdinalIgnoreCase) Then
                    details = JoinBroadActionDetails(details,
                                                     $"One or more eligible devices may have a logged-in user. This will be sent as a force {actionTitle.ToLowerInvariant()} request.")
                End If
            End If

            Return ConfirmScopeBroadAction(actionTitle, item, devices, details)
        End If

        Dim message = $"{actionTitle} {devices.Count} eligible device(s) in ""{item.Name}""?"
        ' The offline-skip note takes precedence, so the Wake Up targeting note only appears when
        ' offline skipping is not mentioned.
        If includeOfflineSkipText Then
            message &= $"{Environment.NewLine}{Environment.NewLine}Offline devices and pending devices will be skipped."
        ElseIf String.Equals(actionTitle, "Wake Up", StringComparison.OrdinalIgnoreCase) Then
            message &= $"{Environment.NewLine}{Environment.NewLine}Only approved offline devices with wake data will be targeted."
        End If

        If force Then
            If String.Equals(actionTitle, "Reboot", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(actionTitle, "Shutdown", StringComparison.OrdinalIgnoreCase) Then
                message &= $"{Environment.NewLine}{Environment.NewLine}One or more eligible devices may have a logged-in user. This will be sent as a force {actionTitle.ToLowerInvariant()} request."
            End If
        End If

        ' Wake Up uses the ordinary confirmation dialog; every other action in this path uses the
        ' danger variant.
        If String.Equals(actionTitle, "Wake Up", StringComparison.OrdinalIgnoreCase) Then
            Return AlverixDialogService.Confirm(Me, actionTitle, message)
        End If

        Return AlverixDialogService.ConfirmDanger(Me, actionTitle, message)
    End Function


    ''' <summary>
    ''' A single device gets a danger dialog naming it, or "the selected device" when the name is
    ''' blank. More devices require typing the count. TargetName comes from FormatReasonTarget, so
    ''' three devices with two distinct names show "2 selected targets" while TargetCount stays 3.
    ''' </summary>
    Private Function ConfirmSelectedBroadAction(actionTitle As String,
                                                selectedDevices As List(Of StudioDevice),
                                                targetType As String,
                                                Optional additionalDetails As String = "") As Boolean
        If selectedDevices Is Nothing OrElse selectedDevices.Count = 0 Then
            Return False
        End If

        If selectedDevices.Count = 1 Then
            Dim targetName = If(String.IsNullOrWhiteSpace(selectedDevices(0).DeviceName),
                                "the selected device",
                                $"""{selectedDevices(0).DeviceName}""")
            Dim question = $"{actionTitle} {targetName}?{Environment.NewLine}{Environment.NewLine}This action may affect active users."
            If Not String.IsNullOrWhiteSpace(additionalDetails) Then
                question &= $"{Environment.NewLine}{Environment.NewLine}{additionalDetails.Trim()}"
            End If

            Return AlverixDialogService.ConfirmDanger(Me, actionTitle, question)
        End If

        Dim request As New BroadActionConfirmationRequest With {
            .ActionName = actionTitle,
            .TargetType = If(String.IsNullOrWhiteSpace(targetType), "selected devices", targetType),
            .TargetName = FormatReasonTarget(selectedDevices.Select(Function(device) device.DeviceName)),
            .TargetCount = selectedDevices.Count,
            .RiskLevel = BroadActionRiskLevel.High,
            .RequireTypedCount = True,
            .AdditionalDetails = additionalDetails
        }

        Return BroadActionConfirmationService.Confirm(Me, request)
    End Function

    ''' <summary>
    ''' The target is labelled a group or a scope from item.IsGroup. The count is the number of
    ''' devices passed in, which may differ from the number of devices in the scope.
    ''' </summary>
    Private Function ConfirmScopeBroadAction(actionTitle As String,
                                             item As ScopeItem,
                                             devices As List(Of StudioDevice),
                                             Optional additionalDetails As String = "") As Boolean
        If item Is Nothing OrElse devices Is Nothing OrElse devices.Count = 0 Then
            Return False
        End If

        Dim request As New BroadActionConfirmationRequest With {
            .ActionName = actionTitle,
            .TargetType = If(item.IsGroup, "group", "scope"),
            .TargetName = item.Name,
            .TargetCount = devices.Count,
            .RiskLevel = BroadActionRiskLevel.High,
            .RequireTypedCount = True,
            .AdditionalDetails = additionalDetails
        }

        Return BroadActionConfirmationService.Confirm(Me, request)
    End Function


End Class

End Namespace
