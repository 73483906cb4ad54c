Imports System.Threading
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services

Namespace Shell

    Partial Public Class MainWindow
        Inherits Window

#Region "Active tasks"

        ''' <summary>
        ''' Reads the Server's task list and merges it into the grids. Failures reach the caller.
        ''' </summary>
        Private Async Function LoadActiveTasksAsync(cancellationToken As CancellationToken, showStatus As Boolean) As Task
            If Not IsAdminAuthenticated() Then Return
            If showStatus Then StatusText.Text = "Loading active tasks..."
            Dim result = Await _adminConnection.GetActiveTasksAsync(cancellationToken)
            ApplyActiveTasks(result)
            If showStatus Then StatusText.Text = $"{_activeTasks.Count} task(s) loaded."
        End Function

        ''' <summary>
        ''' One refresh runs at a time; a request made meanwhile runs once more when it ends.
        ''' Failures are logged only, because the live timer tries again shortly.
        ''' </summary>
        Private Async Function RefreshActiveTasksIfConnectedAsync() As Task
            If Not IsAdminAuthenticated() Then Return
            If _activeTasksRefreshInFlight Then
                _activeTasksRefreshPending = True
                Return
            End If

            _activeTasksRefreshInFlight = True
            Try
                Do
                    _activeTasksRefreshPending = False
                    Await LoadActiveTasksAsync(_connectionCancellation.Token, False)
                Loop While _activeTasksRefreshPending AndAlso IsAdminAuthenticated()
            Catch ex As OperationCanceledException
            Catch ex As Exception
                Logger.Debug(ex, "Active task refresh failed.")
            Finally
                _activeTasksRefreshInFlight = False
            End Try
        End Function

        Private Async Sub ActiveTasksContextRefresh_Click(sender As Object, e As RoutedEventArgs)
            Try
                Await LoadActiveTasksAsync(_connectionCancellation.Token, True)
            Catch ex As OperationCanceledException
            Catch ex As Exception
                StatusText.Text = $"Active tasks could not be loaded. {ex.Message}"
            End Try
        End Sub

        Private Async Sub ActiveTasksRetry_Click(sender As Object, e As RoutedEventArgs)
            Dim references = GetActiveTasksContextSelectedRows(sender).
                Where(Function(row) row.EffectiveCanRetry AndAlso Not IsStudioLocalTask(row)).
                Select(AddressOf BuildActiveTaskClearReference).
                ToList()
            If references.Count = 0 Then Return
            Await RunActiveTaskActionAsync("Retry", Function(token) _adminConnection.RetryActiveTasksAsync(references, token))
        End Sub

        ''' <summary>
        ''' Studio's own rows (local scans) are removed here; Server rows are removed on the
        ''' Server and disappear with the next list.
        ''' </summary>
        Private Async Sub ActiveTasksRemoveSelected_Click(sender As Object, e As RoutedEventArgs)
            Dim rows = GetActiveTasksContextSelectedRows(sender).Where(AddressOf CanRemoveActiveTaskRow).ToList()
            If rows.Count = 0 Then Return
            RemoveLocalActiveTaskRows(rows.Where(AddressOf IsStudioLocalTask))
            Dim references = rows.Where(Function(row) Not IsStudioLocalTask(row)).Select(AddressOf BuildActiveTaskClearReference).ToList()
            If references.Count = 0 Then Return
            Await RunActiveTaskActionAsync("Remove tasks", Function(token) _adminConnection.RemoveActiveTasksAsync(references, token))
        End Sub

        Private Async Sub ActiveTasksClearCompleted_Click(sender As Object, e As RoutedEventArgs)
            RemoveLocalActiveTaskRows(_activeTasks.Where(Function(row) IsStudioLocalTask(row) AndAlso row.IsCompleted AndAlso row.CanClear))
            Await RunActiveTaskActionAsync("Clear completed", Function(token) _adminConnection.ClearCompletedActiveTasksAsync(token))
        End Sub

        Private Async Sub ActiveTasksClearAllHistory_Click(sender As Object, e As RoutedEventArgs)
            If Not AlverixDialogService.ConfirmDanger(Me, "Clear All History", "Clear every finished task, failed ones included? Running tasks stay.") Then Return
            RemoveLocalActiveTaskRows(_activeTasks.Where(Function(row) IsStudioLocalTask(row) AndAlso row.CanClear))
            Await RunActiveTaskActionAsync("Clear history", Function(token) _adminConnection.ClearActiveTaskHistoryAsync(token))
        End Sub

        Private Async Function RunActiveTaskActionAsync(title As String, action As Func(Of CancellationToken, Task(Of ActiveTaskActionResponseDto))) As Task
            If Not IsAdminAuthenticated() Then
                AlverixDialogService.ShowInfo(Me, title, "Connect and sign in to Alverix Server before changing tasks.")
                Return
            End If

            Try
                Dim response = Await action(_connectionCancellation.Token)
                StatusText.Text = If(String.IsNullOrWhiteSpace(response?.StatusMessage), $"{title} completed.", response.StatusMessage)
                Await LoadActiveTasksAsync(_connectionCancellation.Token, False)
            Catch ex As OperationCanceledException
            Catch ex As Exception
                StatusText.Text = $"{title} failed. {ex.Message}"
                AlverixDialogService.ShowError(Me, title, ex.Message)
            End Try
        End Function

        Private Sub RemoveLocalActiveTaskRows(rows As IEnumerable(Of ActiveTaskRow))
            Dim removed = False
            For Each row In rows.ToList()
                removed = _activeTasks.Remove(row) OrElse removed
            Next
            If Not removed Then Return
            _activeTaskView.Refresh()
            _activeTaskPaneView.Refresh()
            UpdateActiveTasksEmptyState()
            UpdateActiveTasksContextMenuStates(Nothing)
        End Sub

#End Region

#Region "Dashboard and background refresh"

        ''' <summary>
        ''' The cards come from the Server's dashboard summary, the posture card from the posture
        ''' summary. A lost connection is left to the sign-in gate; any other failure is shown on
        ''' the unavailable panel.
        ''' </summary>
        Private Async Function LoadDashboardAsync(showLoadingStatus As Boolean) As Task
            UpdateDashboardAvailability()
            If _isLoadingDashboard OrElse Not IsAdminAuthenticated() Then Return

            _isLoadingDashboard = True
            Try
                If showLoadingStatus Then DashboardLastUpdatedText.Text = "Loading..."
                Dim summary = Await _adminConnection.GetDashboardSummaryAsync(_connectionCancellation.Token)
                ApplyDashboardSummary(summary)
                If CanViewSecurityPosture() Then
                    Await LoadDashboardSecurityPostureAsync()
                End If
                DashboardUnavailablePanel.Visibility = Visibility.Collapsed
            Catch ex As OperationCanceledException
            Catch ex As Exception
                If IsDashboardConnectionFailure(ex) Then Return
                DashboardLastUpdatedText.Text = "Last refresh failed"
                DashboardUnavailableTitleText.Text = "Dashboard unavailable"
                DashboardUnavailableBodyText.Text = $"The dashboard could not be loaded. {ex.Message}"
                DashboardUnavailablePanel.Visibility = Visibility.Visible
            Finally
                _isLoadingDashboard = False
            End Try
        End Function

        Private Async Sub DashboardAutoRefreshTimer_Tick(sender As Object, e As EventArgs)
            If Not IsDashboardRailSelected() OrElse Not IsAdminAuthenticated() Then
                StopDashboardAutoRefresh()
                Return
            End If
            Await LoadDashboardAsync(False)
        End Sub

        ''' <summary>
        ''' Reloads the Server data every interval while signed in. A pass is skipped while another
        ''' refresh or the sign-in gate is running; a failed pass is logged and the next one tries
        ''' again. Cancelling the token ends the loop.
        ''' </summary>
        Private Async Function RunAutoRefreshLoopAsync(interval As TimeSpan, cancellationToken As CancellationToken) As Task
            Try
                While Not cancellationToken.IsCancellationRequested
                    Await Task.Delay(interval, cancellationToken)
                    If _isRefreshing OrElse _loginGateOpen OrElse Not IsAdminAuthenticated() Then Continue While
                    Try
                        Await RefreshAdminDataAsync(Nothing, String.Empty, cancellationToken, False)
                    Catch ex As OperationCanceledException
                        Throw
                    Catch ex As Exception
                        Logger.Warn(ex, "Studio auto-refresh failed.")
                    End Try
                End While
            Catch ex As OperationCanceledException
            End Try
        End Function

        ''' <summary>
        ''' Pushed NotificationCreated events can be missed while the connection is busy, so the
        ''' recent list is also polled. Only notifications newer than the last one seen are
        ''' merged; the sequence is the creation time in ticks, -1 before the first poll.
        ''' </summary>
        Private Async Function RunAsyncNotificationLoopAsync(cancellationToken As CancellationToken) As Task
            Try
                While Not cancellationToken.IsCancellationRequested
                    Await Task.Delay(ActiveTasksIdleRefreshInterval, cancellationToken)
                    If Not IsAdminAuthenticated() Then Continue While
                    Try
                        Dim response = Await _adminConnection.GetRecentNotificationsAsync(cancellationToken, 50, True)
                        Dim notifications = If(response?.Notifications, New List(Of NotificationDto)()).
                            Where(Function(item) item IsNot Nothing).
                            OrderBy(Function(item) item.CreatedUtc).
                            ToList()
                        For Each notification In notifications
                            If notification.CreatedUtc.UtcTicks > _lastAsyncNotificationSequence Then
                                AddOrUpdateNotification(notification)
                                _lastAsyncNotificationSequence = notification.CreatedUtc.UtcTicks
                            End If
                        Next
                    Catch ex As OperationCanceledException
                        Throw
                    Catch ex As Exception
                        Logger.Debug(ex, "Studio notification poll failed.")
                    End Try
                End While
            Catch ex As OperationCanceledException
            End Try
        End Function

#End Region

    End Class

End Namespace
