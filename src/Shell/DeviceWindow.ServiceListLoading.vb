' Loads a device's service list into the window, and routes the service menu and startup-type
' button clicks to shared async helpers. LoadServicesAsync first refreshes the device's name and
' state. If the device is not live, it clears the lists; otherwise it passes the services response
' and the previous selection to ApplyServicesResponse. The _servicesLoading and
' _serviceActionRunning flags stop a load from overlapping another load or a service action.
Imports System.Net.NetworkInformation
Imports System.Windows

Imports Alverix.Protocol
Imports Alverix.Protocol.Admin

Namespace Shell
  Partial Public Class DeviceWindow
    Inherits Window

    Private Async Function LoadServicesAsync() As Task
      ' Returns without doing anything while a load or service action runs, so repeated refresh
      ' clicks never stack requests.
      If _servicesLoading OrElse _serviceActionRunning Then Exit Function
      ' Read before anything is cleared, so the same service can be reselected once the new
      ' snapshot is applied.
      Dim selectedServiceName = GetSelectedServiceName()
      _servicesLoading = True
      RefreshButton.IsEnabled = False
      ServicesRefreshButton.IsEnabled = False
      ServiceStartupTypeComboBox.IsEnabled = False
      ServiceApplyStartupTypeButton.IsEnabled = False
      ServicesStatusText.Text = "Loading service snapshot..."
      ServicesEmptyText.Visibility = Visibility.Collapsed
      ServicesDetailsText.Text = "Select a service to view details."
      Try
        Dim device = Await _adminConnection.GetDeviceAsync(_deviceId, _cancellation.Token)
        If device IsNot Nothing AndAlso device.Device IsNot Nothing Then
          ' A blank machine name falls back to the display name, and a blank State falls back to
          ' Status.
          _currentDeviceName = If(String.IsNullOrWhiteSpace(device.Device.MachineName), GetDisplayDeviceName(), device.Device.MachineName)
          _currentDeviceState = If(String.IsNullOrWhiteSpace(device.Device.State), device.Device.Status, device.Device.State)
          UpdateStatusOrb(IsLiveState(_currentDeviceState))
        End If
        ' If the device lookup returned nothing, the state from the previous load decides this
        ' check.
        If Not IsLiveState(_currentDeviceState) Then
          _allServiceRows.Clear()
          _serviceRows.Clear()
          ServicesGrid.SelectedItem = Nothing
          ServicesStatusText.Text = "Services are unavailable because this device is offline or disconnected."
          ServicesEmptyText.Text = "Services are unavailable because this device is offline or disconnected."
          ServicesEmptyText.Visibility = Visibility.Visible
          ServicesDetailsText.Text = "No service selected."
          Return
        End If
        Dim response = Await _adminConnection.GetDeviceServicesAsync(_deviceId, _cancellation.Token)
        ApplyServicesResponse(response, selectedServiceName)
      Catch canceledEx As OperationCanceledException
      Catch ex As Exception
        ' Cancellation is caught silently above; any other failure empties both row lists so stale
        ' services are not shown.
        _allServiceRows.Clear()
        _serviceRows.Clear()
        ServicesGrid.SelectedItem = Nothing
        ServicesStatusText.Text = $"Service snapshot could not be loaded: {ex.Message}"
        ServicesEmptyText.Text = "Service snapshot could not be loaded."
        ServicesEmptyText.Visibility = Visibility.Visible
        ServicesDetailsText.Text = ex.Message
      Finally
        _servicesLoading = False
        ' Both refresh buttons stay off once the window's token is cancelled, and the services
        ' refresh also needs a live device.
        RefreshButton.IsEnabled = Not _cancellation.IsCancellationRequested
        ServicesRefreshButton.IsEnabled = Not _cancellation.IsCancellationRequested AndAlso IsLiveState(_currentDeviceState)
        ' The startup controls disabled at the start are re-evaluated here instead of simply being
        ' turned back on.
        UpdateServiceStartupControls()
        UpdateServiceActionMenuState()
      End Try
    End Function

    ''' <summary>
    ''' The action name string picks which operation the shared helper runs on the selected service.
    ''' </summary>
    Private Async Sub ServicesStartMenuItem_Click(sender As Object, e As RoutedEventArgs)
      Await ExecuteSelectedServiceActionAsync("Start")
    End Sub

    Private Async Sub ServicesStopMenuItem_Click(sender As Object, e As RoutedEventArgs)
      Await ExecuteSelectedServiceActionAsync("Stop")
    End Sub

    Private Async Sub ServicesRestartMenuItem_Click(sender As Object, e As RoutedEventArgs)
      Await ExecuteSelectedServiceActionAsync("Restart")
    End Sub

    Private Async Sub ServiceApplyStartupTypeButton_Click(sender As Object, e As RoutedEventArgs)
      Await ApplySelectedServiceStartupTypeAsync()
    End Sub

  End Class
End Namespace
