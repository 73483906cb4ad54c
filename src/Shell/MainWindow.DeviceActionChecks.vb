' Gates and reports device actions for the main window. It picks which selected devices an action
' may target, decides whether a force prompt or high-risk handling applies, and turns
' partial-failure responses into warning dialogs. It also builds file.send command text and starts
' background GUI file sends, at most four at a time, tracked in _activeFileSends under a fresh
' Guid per send. Visual-tree helpers find enclosing or nested elements so a grid's scroll offset
' can be read and a monitor grid's selection and scroll position restored.
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Runtime.Versioning
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Connections
Imports Alverix.Studio.Controls.Console
Imports Alverix.Studio.ServerFilters
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services
Imports Alverix.Studio.ViewModels
Imports Alverix.Studio.Widgets
Imports NLog
Imports Microsoft.Win32

Namespace Shell

    Partial Public Class MainWindow
        Inherits Window

#Disable Warning IDE1006
#Enable Warning IDE1006

        ''' <summary>
        ''' Joins two detail texts with a blank line between them, trimming both, e.g. ("A ", " B")
        ''' gives "A", two newlines, then "B". When first is blank, second is returned as given,
        ''' untrimmed, or empty if Nothing.
        ''' </summary>
        Private Shared Function JoinBroadActionDetails(first As String, second As String) As String
            If String.IsNullOrWhiteSpace(first) Then
                Return If(second, String.Empty)
            End If
            If String.IsNullOrWhiteSpace(second) Then
                Return first.Trim()
            End If
            Return String.Format("{0}{1}{2}{3}", first.Trim(), Environment.NewLine, Environment.NewLine, second.Trim())
        End Function

        ''' <summary>
        ''' Case-insensitive match on exactly three titles; any other title, including Nothing, is
        ''' not high-risk.
        ''' </summary>
        Private Shared Function IsHighRiskBroadDeviceAction(actionTitle As String) As Boolean
            Return String.Equals(actionTitle, "Logout", StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(actionTitle, "Reboot", StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(actionTitle, "Shutdown", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Either the title or the command name is enough to match, so a group-level install with a
        ''' custom title still counts; Nothing values never match.
        ''' </summary>
        Private Shared Function IsBroadWindowsUpdateInstall(actionTitle As String, commandName As String) As Boolean
            Return String.Equals(actionTitle, "Install Windows Updates", StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(commandName, "device.windowsupdate.install", StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(commandName, "group.windowsupdate.install", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' The scope falls back to "this view" when the item or its name is missing, otherwise the
        ''' name is quoted, e.g. "Reboot", item "Lab", "online devices" gives: No online devices are
        ''' eligible for Reboot in "Lab".
        ''' </summary>
        Private Sub ShowNoEligibleScopeDevicesMessage(actionTitle As String, item As ScopeItem, targetDescription As String)
            Dim scopeName As String = If(String.IsNullOrWhiteSpace(item?.Name), "this view", String.Format("""{0}""", item.Name))
            AlverixDialogService.ShowInfo(Me, actionTitle, String.Format("No {0} are eligible for {1} in {2}.", targetDescription, actionTitle, scopeName))
        End Sub

        ''' <summary>
        ''' Returns False only for a Nothing or empty sequence. A device counts when its
        ''' LoggedInUser is a real name or is blank or one of the placeholder values, so the two Any
        ''' checks together cover every user value.
        ''' </summary>
        Private Shared Function ShouldPromptForForce(devices As IEnumerable(Of StudioDevice)) As Boolean
            ' Materialized once so the count check and both Any scans run over the same snapshot.
            Dim deviceList As List(Of StudioDevice) = If(devices, Enumerable.Empty(Of StudioDevice)()).ToList()
            If deviceList.Count = 0 Then
                Return False
            End If
            Return deviceList.Any(Function(device) HasLoggedInUserValue(device.LoggedInUser)) OrElse
                deviceList.Any(Function(device) IsUnknownLoggedInUserValue(device.LoggedInUser))
        End Function

        ''' <summary>
        ''' Stricter than ShouldPromptForForce: only a real user name counts, so blanks and
        ''' placeholders such as "Unknown" or "-" give False.
        ''' </summary>
        Private Shared Function HasLoggedInUser(devices As IEnumerable(Of StudioDevice)) As Boolean
            Return If(devices, Enumerable.Empty(Of StudioDevice)()).Any(Function(device) HasLoggedInUserValue(device.LoggedInUser))
        End Function

        ''' <summary>
        ''' A real name is any non-blank value that is not one of the placeholders recognized by
        ''' IsUnknownLoggedInUserValue.
        ''' </summary>
        Private Shared Function HasLoggedInUserValue(value As String) As Boolean
            Return Not String.IsNullOrWhiteSpace(value) AndAlso Not IsUnknownLoggedInUserValue(value)
        End Function

        ''' <summary>
        ''' Blank values and the literal placeholders "Unknown", "Not collected yet" and "-"
        ''' (case-insensitive) all mean the user state is not known.
        ''' </summary>
        Private Shared Function IsUnknownLoggedInUserValue(value As String) As Boolean
            Return String.IsNullOrWhiteSpace(value) OrElse
                String.Equals(value, "Unknown", StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(value, "Not collected yet", StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(value, "-", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Shows nothing when the response is Nothing or FailedCount is zero or negative. The
        ''' dialog lists at most five failed results; the remainder is taken from FailedCount, e.g.
        ''' FailedCount 8 with five listed adds "...and 3 more."
        ''' </summary>
        Private Sub ShowDeviceActionPartialFailureIfNeeded(title As String, response As DeviceActionResponseDto)
            If response Is Nothing OrElse response.FailedCount <= 0 Then
                Return
            End If
            ' Results must not be Nothing here. Entries are shown by MachineName, or by DeviceId
            ' in hyphenated form when the name is blank.
            Dim failures As List(Of String) = response.Results.
                Where(Function(item) item IsNot Nothing AndAlso Not item.Succeeded).
                Take(5).
                Select(Function(item) String.Format("{0}: {1}", If(String.IsNullOrWhiteSpace(item.MachineName), item.DeviceId.ToString("D"), item.MachineName), item.Message)).
                ToList()
            ' The leftover count uses the server's FailedCount, not the number of failed rows in
            ' Results, so three failures with two failed rows listed gives "...and 1 more."
            Dim moreText As String = If(response.FailedCount > failures.Count, String.Format("{0}...and {1} more.", Environment.NewLine, response.FailedCount - failures.Count), String.Empty)
            ' Layout is the status message, a blank line, one failure per line, then the optional
            ' remainder line.
            AlverixDialogService.ShowWarning(Me, title, String.Format("{0}{1}{2}{3}{4}", response.StatusMessage, Environment.NewLine, Environment.NewLine, String.Join(Environment.NewLine, failures), moreText))
        End Sub

        ''' <summary>
        ''' Same summary as for device actions, but a result counts as failed when Approved is
        ''' False.
        ''' </summary>
        Private Sub ShowApprovePartialFailureIfNeeded(title As String, response As DeviceApproveResponseDto)
            If response Is Nothing OrElse response.FailedCount <= 0 Then
                Return
            End If
            Dim failures As List(Of String) = response.Results.
                Where(Function(item) item IsNot Nothing AndAlso Not item.Approved).
                Take(5).
                Select(Function(item) String.Format("{0}: {1}", If(String.IsNullOrWhiteSpace(item.MachineName), item.DeviceId.ToString("D"), item.MachineName), item.Message)).
                ToList()
            Dim moreText As String = If(response.FailedCount > failures.Count, String.Format("{0}...and {1} more.", Environment.NewLine, response.FailedCount - failures.Count), String.Empty)
            AlverixDialogService.ShowWarning(Me, title, String.Format("{0}{1}{2}{3}{4}", response.StatusMessage, Environment.NewLine, Environment.NewLine, String.Join(Environment.NewLine, failures), moreText))
        End Sub

        ''' <summary>
        ''' Same summary keyed on Rejected, always titled "Reject Devices".
        ''' </summary>
        Private Sub ShowRejectPartialFailureIfNeeded(response As DeviceRejectResponseDto)
            If response Is Nothing OrElse response.FailedCount <= 0 Then
                Return
            End If
            Dim failures As List(Of String) = response.Results.
                Where(Function(item) item IsNot Nothing AndAlso Not item.Rejected).
                Take(5).
                Select(Function(item) String.Format("{0}: {1}", If(String.IsNullOrWhiteSpace(item.MachineName), item.DeviceId.ToString("D"), item.MachineName), item.Message)).
                ToList()
            Dim moreText As String = If(response.FailedCount > failures.Count, String.Format("{0}...and {1} more.", Environment.NewLine, response.FailedCount - failures.Count), String.Empty)
            AlverixDialogService.ShowWarning(Me, "Reject Devices", String.Format("{0}{1}{2}{3}{4}", response.StatusMessage, Environment.NewLine, Environment.NewLine, String.Join(Environment.NewLine, failures), moreText))
        End Sub

        ''' <summary>
        ''' Same summary keyed on Deleted, always titled "Delete Device".
        ''' </summary>
        Private Sub ShowDeletePartialFailureIfNeeded(response As DeviceDeleteResponseDto)
            If response Is Nothing OrElse response.FailedCount <= 0 Then
                Return
            End If
            Dim failures As List(Of String) = response.Results.
                Where(Function(item) item IsNot Nothing AndAlso Not item.Deleted).
                Take(5).
                Select(Function(item) String.Format("{0}: {1}", If(String.IsNullOrWhiteSpace(item.MachineName), item.DeviceId.ToString("D"), item.MachineName), item.Message)).
                ToList()
            Dim moreText As String = If(response.FailedCount > failures.Count, String.Format("{0}...and {1} more.", Environment.NewLine, response.FailedCount - failures.Count), String.Empty)
            AlverixDialogService.ShowWarning(Me, "Delete Device", String.Format("{0}{1}{2}{3}{4}", response.StatusMessage, Environment.NewLine, Environment.NewLine, String.Join(Environment.NewLine, failures), moreText))
        End Sub

        ''' <summary>
        ''' Keeps only grid selections with a real DeviceId and removes duplicates by DeviceId,
        ''' keeping the first occurrence in SelectedItems order.
        ''' </summary>
        Private Function GetSelectedDevicesForSend() As List(Of StudioDevice)
            Return DeviceGrid.SelectedItems.OfType(Of StudioDevice)().
                Where(Function(device) device IsNot Nothing AndAlso device.DeviceId <> Guid.Empty).
                GroupBy(Function(device) device.DeviceId).
                Select(Function(deviceGroup) deviceGroup.First()).
                ToList()
        End Function

        ''' <summary>
        ''' Returns an empty list whenever nothing is usable, after telling the user why, so callers
        ''' only need to check Count. When at least one device is online, offline selections are
        ''' dropped without a message.
        ''' </summary>
        Private Function GetSelectedOnlineDevicesForNormalAction(actionTitle As String) As List(Of StudioDevice)
            Dim selected As List(Of StudioDevice) = GetSelectedDevicesForSend()
            If selected.Count = 0 Then
                AlverixDialogService.ShowInfo(Me, actionTitle, String.Format("Select one or more devices before using {0}.", actionTitle))
                Return New List(Of StudioDevice)()
            End If
            Dim online As List(Of StudioDevice) = selected.Where(Function(device) IsOnlineState(device.Status)).ToList()
            If online.Count = 0 Then
                AlverixDialogService.ShowInfo(Me, actionTitle, String.Format("Select at least one online device before using {0}.", actionTitle))
            End If
            Return online
        End Function

        ''' <summary>
        ''' True exactly when BuildCSharePath can produce a path, so both follow the same host
        ''' rules.
        ''' </summary>
        Private Shared Function CanBuildCSharePath(device As StudioDevice) As Boolean
            Return Not String.IsNullOrWhiteSpace(BuildCSharePath(device))
        End Function

        ''' <summary>
        ''' Uses DeviceName as the host, falling back to IpAddress when the name is blank or "-",
        ''' e.g. name "-" with a set IP gives \\&lt;ip&gt;\c$ and name "PC01" gives \\PC01\c$. Empty
        ''' when neither gives a host.
        ''' </summary>
        Private Shared Function BuildCSharePath(device As StudioDevice) As String
            If device Is Nothing Then
                Return String.Empty
            End If
            Dim host As String = If(device.DeviceName, String.Empty).Trim()
            If String.IsNullOrWhiteSpace(host) OrElse String.Equals(host, "-", StringComparison.OrdinalIgnoreCase) Then
                host = If(device.IpAddress, String.Empty).Trim()
            End If
            If String.IsNullOrWhiteSpace(host) OrElse String.Equals(host, "-", StringComparison.OrdinalIgnoreCase) Then
                Return String.Empty
            End If
            Return String.Format("\\{0}\c$", host)
        End Function

        ''' <summary>
        ''' Runs on the UI thread. It reserves a slot, reads everything it needs from the dialog,
        ''' then hands the work to a background task.
        ''' </summary>
        Private Sub StartGuiFileSend(devices As List(Of StudioDevice), dialog As SendFileDialog)
            If devices Is Nothing OrElse devices.Count = 0 OrElse dialog Is Nothing Then
                Return
            End If
            ' At most four sends may be tracked at once; the fifth is refused with a console
            ' error.
            If _activeFileSends.Count >= 4 Then
                _consolePane.AppendError(String.Format("Too many Studio file sends are already running. Limit={0}.", 4))
                Return
            End If
            Dim sendId As Guid = Guid.NewGuid()
            ' A placeholder completed task reserves the slot before the real task exists, so the
            ' count already includes this send.
            If Not _activeFileSends.TryAdd(sendId, Task.CompletedTask) Then
                _consolePane.AppendError("Could not start file send.")
                Return
            End If
            Dim targetDisplay As String = FormatDeviceTargetsDisplay(devices)
            StatusText.Text = String.Format("File send started for {0}.", targetDisplay)
            _consolePane.AppendStatus(String.Format("GUI file send started for {0}. Use Active Tasks or file.transfers to monitor progress.", targetDisplay))
            ' Dialog values are copied into locals here so the background task never touches the
            ' dialog.
            Dim cachedFile As CachedFileChoice = dialog.SelectedCachedFile
            Dim isCachedFileMode As Boolean = dialog.IsCachedFileMode
            Dim sourceFilePath As String = dialog.SourceFilePath
            Dim payloadId As Guid = If(cachedFile Is Nothing, Guid.Empty, cachedFile.PayloadId)
            Dim cachedFileName As String = If(cachedFile Is Nothing, String.Empty, cachedFile.FileName)
            Dim destinationPath As String = dialog.DestinationPath
            Dim overwrite As Boolean = dialog.Overwrite
            ' Task.Run with a lambda that returns a Task gives back a proxy for the whole
            ' asynchronous send, not just its start.
            Dim sendTask As Task = Task.Run(Function() RunGuiFileSendAsync(sendId, devices, isCachedFileMode, sourceFilePath, payloadId, cachedFileName, destinationPath, overwrite))
            ' Replaces the placeholder so the dictionary holds the task that tracks the real send.
            _activeFileSends(sendId) = sendTask
            RefreshActiveTasksIfConnectedSafe()
        End Sub

        ''' <summary>
        ''' Produces text such as: file.send "C:\a.txt" to &lt;device guid&gt; "D:\in" /overwrite.
        ''' The target is empty when the device is Nothing or has an empty id. The destination part
        ''' is left out when blank.
        ''' </summary>
        Private Shared Function BuildGuiFileSendCommand(sourceFilePath As String, device As StudioDevice, destinationPath As String, overwrite As Boolean) As String
            Dim target As String = If(device Is Nothing OrElse device.DeviceId = Guid.Empty, String.Empty, device.DeviceId.ToString("D"))
            Dim builder As New StringBuilder()
            builder.Append("file.send ")
            builder.Append(QuoteCommandArgument(sourceFilePath))
            builder.Append(" to ")
            builder.Append(target)
            If Not String.IsNullOrWhiteSpace(destinationPath) Then
                builder.Append(" ")
                builder.Append(QuoteCommandArgument(destinationPath.Trim()))
            End If
            If overwrite Then
                builder.Append(" /overwrite")
            End If
            Return builder.ToString()
        End Function

        ''' <summary>
        ''' Cache variant: the payload id goes in unquoted after /cache. Destination and overwrite
        ''' are handled as in BuildGuiFileSendCommand.
        ''' </summary>
        Private Shared Function BuildGuiCacheFileSendCommand(payloadId As Guid, device As StudioDevice, destinationPath As String, overwrite As Boolean) As String
            Dim target As String = If(device Is Nothing OrElse device.DeviceId = Guid.Empty, String.Empty, device.DeviceId.ToString("D"))
            Dim builder As New StringBuilder()
            builder.Append("file.send /cache ")
            builder.Append(payloadId.ToString("D"))
            builder.Append(" to ")
            builder.Append(target)
            If Not String.IsNullOrWhiteSpace(destinationPath) Then
                builder.Append(" ")
                builder.Append(QuoteCommandArgument(destinationPath.Trim()))
            End If
            If overwrite Then
                builder.Append(" /overwrite")
            End If
            Return builder.ToString()
        End Function

        ''' <summary>
        ''' Wraps the value in double quotes and doubles any embedded quote, e.g. a"b becomes
        ''' "a""b". Nothing becomes "".
        ''' </summary>
        Private Shared Function QuoteCommandArgument(value As String) As String
            Return String.Format("""{0}""", If(value, String.Empty).Replace("""", """"""))
        End Function

        ''' <summary>
        ''' Falls back from DeviceName to the hyphenated DeviceId, then to the generic "selected
        ''' device".
        ''' </summary>
        Private Shared Function FormatDeviceTargetDisplay(device As StudioDevice) As String
            If device Is Nothing Then
                Return "selected device"
            End If
            If Not String.IsNullOrWhiteSpace(device.DeviceName) Then
                Return device.DeviceName
            End If
            If device.DeviceId <> Guid.Empty Then
                Return device.DeviceId.ToString("D")
            End If
            Return "selected device"
        End Function

        ''' <summary>
        ''' One device is shown by name; several are shown as a count, e.g. three devices give "3
        ''' devices".
        ''' </summary>
        Private Shared Function FormatDeviceTargetsDisplay(devices As List(Of StudioDevice)) As String
            If devices Is Nothing OrElse devices.Count = 0 Then
                Return "selected devices"
            End If
            If devices.Count = 1 Then
                Return FormatDeviceTargetDisplay(devices(0))
            End If
            Return String.Format("{0} devices", devices.Count)
        End Function

        ''' <summary>
        ''' Checks start itself first, then each ancestor via VisualTreeHelper.GetParent. Returns
        ''' Nothing when no element of type T is found.
        ''' </summary>
        Private Shared Function FindVisualParent(Of T As DependencyObject)(start As DependencyObject) As T
            Dim current As DependencyObject = start
            While current IsNot Nothing
                Dim match As T = TryCast(current, T)
                If match IsNot Nothing Then
                    Return match
                End If
                current = VisualTreeHelper.GetParent(current)
            End While
            Return Nothing
        End Function

        ''' <summary>
        ''' Depth-first, pre-order search that excludes start itself. It returns the first match
        ''' found in child order, which may be nested deeper than a later sibling match.
        ''' </summary>
        Private Shared Function FindVisualChild(Of T As DependencyObject)(start As DependencyObject) As T
            If start Is Nothing Then
                Return Nothing
            End If
            For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(start) - 1
                Dim child As DependencyObject = VisualTreeHelper.GetChild(start, i)
                Dim match As T = TryCast(child, T)
                If match IsNot Nothing Then
                    Return match
                End If
                Dim nested As T = FindVisualChild(Of T)(child)
                If nested IsNot Nothing Then
                    Return nested
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns 0.0 when no ScrollViewer is found, for example before the grid's template has
        ''' been applied.
        ''' </summary>
        Private Shared Function GetDataGridVerticalOffset(grid As DataGrid) As Double
            Dim viewer As ScrollViewer = FindVisualChild(Of ScrollViewer)(grid)
            If viewer IsNot Nothing Then
                Return viewer.VerticalOffset
            End If
            Return 0.0
        End Function

        ''' <summary>
        ''' Clears the current selection, then reselects rows whose MonitorId is in the saved set. A
        ''' Nothing set simply leaves the grid with no selection.
        ''' </summary>
        Private Sub RestoreMonitorGridState(selectedMonitorIds As IEnumerable(Of Guid), verticalOffset As Double)
            If MonitorTargetsGrid Is Nothing Then
                Return
            End If
            Dim selectedIds As New HashSet(Of Guid)(If(selectedMonitorIds, Enumerable.Empty(Of Guid)()))
            MonitorTargetsGrid.SelectedItems.Clear()
            For Each row As MonitorTargetRow In _monitorTargetRows.Where(Function(target) target IsNot Nothing AndAlso selectedIds.Contains(target.MonitorId))
                ' Only rows the grid currently holds are selected, so saved ids whose rows are now
                ' missing are skipped.
                If MonitorTargetsGrid.Items.Contains(row) Then
                    MonitorTargetsGrid.SelectedItems.Add(row)
                End If
            Next
            ' Scrolling is queued at Background priority so it runs after pending layout and
            ' render work. That way the rebuilt rows and the ScrollViewer exist when the saved
            ' offset is applied.
            MonitorTargetsGrid.Dispatcher.BeginInvoke(DispatcherPriority.Background, New Action(Sub()
                                                                                                     Dim viewer As ScrollViewer = FindVisualChild(Of ScrollViewer)(MonitorTargetsGrid)
                                                                                                     If viewer IsNot Nothing Then
                                                                                                         viewer.ScrollToVerticalOffset(verticalOffset)
                                                                                                     End If
                                                                                                 End Sub))
        End Sub

    End Class
End Namespace
