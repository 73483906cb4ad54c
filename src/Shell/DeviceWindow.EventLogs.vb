Imports Alverix.Protocol.Admin

Namespace Shell
Partial Public Class DeviceWindow
    Inherits Window

#Region "Event Viewer"

    ''' <summary>
    ''' Queries the selected log on the device with the level, count and search filters of the
    ''' toolbar. A query already running makes this call a no-op.
    ''' </summary>
    Private Async Function LoadEventViewerAsync() As Task
        If _eventViewerLoading Then
            Return
        End If

        _eventViewerLoading = True
        SetEventViewerControlsEnabled(False)
        EventViewerStatusText.Text = $"Loading {_selectedEventLogDisplayName} events..."
        EventViewerEmptyText.Visibility = Visibility.Collapsed
        Try
            If Not _eventLogCatalogLoaded Then
                BuildFallbackEventLogTree()
            End If

            Dim response = Await _adminConnection.QueryDeviceEventsAsync(_deviceId, GetSelectedEventLogName(), GetSelectedEventLevel(), GetSelectedEventMaxEvents(), GetEventViewerSearchText(), _cancellation.Token)
            ApplyEventViewerResponse(response)
        Catch ex As OperationCanceledException
        Catch ex As Exception
            ApplyEventViewerResponse(New DeviceEventsQueryResponseDto With {
                .Success = False,
                .ErrorMessage = $"Event query failed: {ex.Message}"
            })
        Finally
            _eventViewerLoading = False
            SetEventViewerControlsEnabled(Not _cancellation.IsCancellationRequested)
        End Try
    End Function

    Private Sub EventViewerLogDropDownButton_Click(sender As Object, e As RoutedEventArgs)
        EventViewerLogPopup.IsOpen = Not EventViewerLogPopup.IsOpen
    End Sub

    ''' <summary>
    ''' Picking a log in the tree makes it the queried log and reloads; picking a folder only
    ''' expands it.
    ''' </summary>
    Private Async Sub EventViewerLogTree_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        Dim node = TryCast(e.NewValue, EventLogTreeNode)
        If node Is Nothing OrElse Not node.IsLog Then
            Return
        End If

        _selectedEventLogName = node.LogName
        _selectedEventLogDisplayName = node.DisplayName
        EventViewerSelectedLogText.Text = _selectedEventLogDisplayName
        EventViewerLogPopup.IsOpen = False
        Await LoadEventViewerAsync()
    End Sub

#End Region

#Region "Audit Log"

    ''' <summary>
    ''' Reads the server's audit trail for events that target this device.
    ''' </summary>
    Private Async Function LoadAuditLogAsync() As Task
        If _auditLogLoading Then
            Return
        End If

        _auditLogLoading = True
        AuditLogRefreshButton.IsEnabled = False
        AuditLogStatusText.Text = "Loading device audit events..."
        AuditLogEmptyText.Visibility = Visibility.Collapsed
        Try
            Dim response = Await _adminConnection.QueryAuditAsync(New AuditQueryRequestDto With {
                .Target = _deviceId.ToString("D"),
                .SearchText = GetAuditLogSearchText(),
                .Limit = GetSelectedAuditLogMaxEvents()
            }, _cancellation.Token)
            ApplyAuditLogResponse(response)
        Catch ex As OperationCanceledException
        Catch ex As Exception
            _auditLogRows.Clear()
            AuditLogStatusText.Text = $"Device audit events could not be loaded: {ex.Message}"
            AuditLogEmptyText.Text = "Device audit events could not be loaded."
            AuditLogEmptyText.Visibility = Visibility.Visible
            UpdateAuditLogDetailsSeverity(Nothing)
            SetAuditLogDetailsText("No audit event selected.")
        Finally
            _auditLogLoading = False
            AuditLogRefreshButton.IsEnabled = Not _cancellation.IsCancellationRequested
        End Try
    End Function

    Private Async Sub AuditLogRefreshButton_Click(sender As Object, e As RoutedEventArgs)
        Await LoadAuditLogAsync()
    End Sub

#End Region

End Class
End Namespace
