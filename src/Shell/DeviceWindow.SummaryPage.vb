' Loads and shows a device's summary in this window, sends a refresh to the loader for whichever
' section is selected, and asks the admin connection to re-collect inventory before waiting for
' new data. The summary load fetches the device record and then, as a separate request, its
' hardware inventory. Any inventory failure other than cancellation is treated as no inventory.
' Two flags, _isLoading and _inventoryRefreshRequestInProgress, stop each operation from
' overlapping itself. Both are cleared in Finally blocks, and buttons come back on only while the
' shared cancellation token has not fired.
Imports QRCoder

Imports Alverix.Studio.Services
Imports Alverix.Protocol.Admin
Imports Alverix.Common
Imports System.Text.Json

Namespace Shell
Partial Public Class DeviceWindow
    Inherits System.Windows.Window

#Region "Summary Page"

    Private Async Function LoadSummaryAsync() As Task
        ' Returns at once while a load is already running, so repeated refresh clicks do not stack
        ' requests.
        If Me._isLoading Then
            Return
        End If

        Me._isLoading = True
        Me.RefreshButton.IsEnabled = False
        Me.StatusText.Text = Me.FormatInventoryFreshnessStatus()

        Try
            Dim response As DeviceGetResponseDto = Await Me._adminConnection.GetDeviceAsync(Me._deviceId, Me._cancellation.Token)
            If response Is Nothing OrElse response.Device Is Nothing Then
                Me.ShowError("Device summary was not returned.")
                Return
            End If

            Dim inventory As DeviceHardwareInventoryResponseDto = Nothing
            ' Inventory is optional. Cancellation is rethrown so the outer handler ends the whole
            ' load quietly, while any other error leaves inventory Nothing and the summary still
            ' renders.
            Try
                inventory = Await Me._adminConnection.GetDeviceHardwareInventoryAsync(Me._deviceId, Me._cancellation.Token)
            Catch ex As OperationCanceledException
                Throw
            Catch
                inventory = Nothing
            End Try

            ' The inventory passed here may be Nothing.
            Me.ApplySummary(response.Device, inventory)
            Me.UpdateInventoryFreshnessStatus()
        Catch ex As OperationCanceledException
            ' Ignore cancellation.
        Catch ex As Exception
            Me.ShowError($"Device summary could not be loaded: {ex.Message}")
        Finally
            ' This runs even after the early Return for a missing device, so the flag is always
            ' cleared.
            Me._isLoading = False
            ' Once the window's cancellation has been requested, the refresh button stays
            ' disabled.
            Me.RefreshButton.IsEnabled = Not Me._cancellation.IsCancellationRequested
            ' Called after every load attempt, whether it succeeded, failed or was cancelled.
            Me.RefreshPendingHardwareInventoryIfNeeded()
        End Try
    End Function

    Private Async Function RefreshCurrentSectionAsync() As Task
        ' Names are compared ignoring case, so "hardware inventory" matches here. Any unlisted
        ' name, including Nothing, falls through to the summary load.
        If String.Equals(Me._selectedSection, "Hardware Inventory", StringComparison.OrdinalIgnoreCase) Then
            Await Me.LoadHardwareInventoryAsync(False)
        ElseIf String.Equals(Me._selectedSection, "Software Inventory", StringComparison.OrdinalIgnoreCase) Then
            Await Me.LoadSoftwareInventoryAsync(False)
        ElseIf String.Equals(Me._selectedSection, "Security Posture", StringComparison.OrdinalIgnoreCase) Then
            Await Me.LoadSecurityPostureAsync()
        ElseIf String.Equals(Me._selectedSection, "Event Viewer", StringComparison.OrdinalIgnoreCase) Then
            Await Me.LoadEventViewerAsync()
        ElseIf String.Equals(Me._selectedSection, "Audit Log", StringComparison.OrdinalIgnoreCase) Then
            Await Me.LoadAuditLogAsync()
        ElseIf String.Equals(Me._selectedSection, "Task List", StringComparison.OrdinalIgnoreCase) Then
            Await Me.LoadTaskListAsync()
        ElseIf String.Equals(Me._selectedSection, "Services", StringComparison.OrdinalIgnoreCase) Then
            Await Me.LoadServicesAsync()
        ElseIf String.Equals(Me._selectedSection, "Packages", StringComparison.OrdinalIgnoreCase) Then
            Await Me.LoadPackagesAsync()
        ElseIf String.Equals(Me._selectedSection, "Settings", StringComparison.OrdinalIgnoreCase) Then
            Await Me.LoadDeviceSettingsAsync()
        ElseIf String.Equals(Me._selectedSection, "Remote Desktop", StringComparison.OrdinalIgnoreCase) Then
            Await Me.LoadRemoteDesktopAsync()
        ElseIf String.Equals(Me._selectedSection, "Remote Console", StringComparison.OrdinalIgnoreCase) Then
            Await Me.LoadRemoteConsoleAsync()
        Else
            Await Me.LoadSummaryAsync()
        End If
    End Function

    Private Async Function RequestInventoryRefreshAndReloadAsync(ByVal inventoryType As InventoryType) As Task
        ' Does nothing while a refresh request is in flight or after the window's cancellation has
        ' been requested.
        If Me._inventoryRefreshRequestInProgress OrElse Me._cancellation.IsCancellationRequested Then
            Return
        End If

        Me._inventoryRefreshRequestInProgress = True
        Me.SetInventoryRefreshButtonsEnabled(False)

        ' Captures the last-received timestamp for the requested type before sending, and passes
        ' it to the wait below. Any type other than Software uses the hardware timestamp.
        Dim requestedAt As DateTimeOffset? = If(inventoryType = InventoryType.Software, Me._softwareInventoryReceivedAtUtc, Me._hardwareInventoryReceivedAtUtc)

        Try
            ' For example, InventoryType.Software gives "Requesting software inventory
            ' refresh...".
            Me.StatusText.Text = $"Requesting {inventoryType.ToString().ToLowerInvariant()} inventory refresh..."
            Dim response As DeviceActionResponseDto = Await Me._adminConnection.RefreshInventoryDevicesAsync(New Guid() {Me._deviceId}, inventoryType, Me._cancellation.Token)
            ' A Nothing response is treated as success and goes on to waiting. Only a FailedCount
            ' above zero shows an error, using the server's message or a fallback.
            If Not response Is Nothing AndAlso response.FailedCount > 0 Then
                Dim message As String = If(String.IsNullOrWhiteSpace(response.StatusMessage), "Inventory refresh could not be sent to the device.", response.StatusMessage)
                AlverixDialogService.ShowError(Me, "Refresh Inventory", message)
                Me.UpdateInventoryFreshnessStatus()
                Return
            End If

            Await Me.WaitForInventoryRefreshAsync(inventoryType, requestedAt)
        Catch ex As OperationCanceledException
            ' Ignore cancellation.
        Catch ex As Exception
            AlverixDialogService.ShowError(Me, "Refresh Inventory", $"Inventory refresh could not be requested. {ex.Message}")
        Finally
            Me._inventoryRefreshRequestInProgress = False
            ' Also runs after the early Return on failure, so the buttons and status are always
            ' restored.
            Me.SetInventoryRefreshButtonsEnabled(Not Me._cancellation.IsCancellationRequested)
            Me.UpdateInventoryFreshnessStatus()
        End Try
    End Function

#End Region

End Class
End Namespace
