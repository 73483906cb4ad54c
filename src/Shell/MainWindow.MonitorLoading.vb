' Loads the dashboard security posture and, for the Monitor view, the summary cards, alerts,
' target list and per-target history from the admin connection, for both manual loads and
' timer-driven refreshes. LoadMonitorAsync drives the Monitor path: a reentry flag drops
' overlapping loads, summary, alerts and list are fetched in turn, and then history requests fan
' out through LoadMonitorHistoriesAsync. That method shares one semaphore across every
' LoadMonitorHistoryAsync call to cap concurrency. Automatic refreshes leave the status bar quiet
' and keep the last loaded data on failure, while a failed manual load clears the rows.
Imports System.Buffers
Imports System.Collections.Concurrent
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.Text.Json
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports QRCoder
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Models
Imports WinForms = System.Windows.Forms

Namespace Shell

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' On any failure other than cancellation, the summary is applied as Nothing and then the four
    ''' texts are overwritten, so the fixed "Not available" wording is what stays on screen.
    ''' </summary>
    Private Async Function LoadDashboardSecurityPostureAsync() As Task
        Try
            Dim summary = Await _adminConnection.GetSecurityPostureSummaryAsync(_connectionCancellation.Token)
            ApplyDashboardSecurityPostureSummary(summary)
        Catch ex As OperationCanceledException
            ' Cancellation is passed up to the caller rather than shown as unavailable posture.
            Throw
        Catch ex As Exception
            ApplyDashboardSecurityPostureSummary(Nothing)
            DashboardSecurityPostureStateText.Text = "Not available"
            DashboardSecurityPostureSubtext.Text = "Security posture summary could not be loaded."
            DashboardSecurityPostureFindingsText.Text = "Posture data unavailable"
            DashboardSecurityPostureTopIssueText.Text = String.Empty
        End Try
    End Function


    Private Async Sub MonitorAutoRefreshTimer_Tick(sender As Object, e As EventArgs)
        ' Passing True makes the load quiet on success and skips it when the rail is hidden or an
        ' editor is open.
        Await LoadMonitorAsync(True)
    End Sub

    Private Async Function LoadMonitorAsync(Optional isAutomaticRefresh As Boolean = False) As Task
        ' This reentry guard drops a load that starts while another is running rather than queuing
        ' it, whether that load is a tick or a manual one.
        If _isLoadingMonitor Then
            Return
        End If

        ' Only automatic loads are skipped while the Monitor rail isn't selected or any editor is
        ' open; manual loads always proceed past this check.
        If isAutomaticRefresh AndAlso (Not IsMonitorRailSelected() OrElse _monitorEditorOpenCount > 0) Then
            Return
        End If

        If Not IsAdminAuthenticated() Then
            ' When signed out, an automatic refresh leaves existing data untouched, while a manual
            ' load resets rows and cards to empty.
            If isAutomaticRefresh Then
                Return
            End If

            _monitorTargetRows.Clear()
            SetMonitorSummaryCards(New MonitorSummaryDto())
            _monitorLoadedFromServer = False
            UpdateMonitorEmptyState()
            UpdateMonitorActionStates()
            StatusText.Text = "Connect and sign in to Alverix Server to load Monitor."
            Return
        End If

        ' The flag is set before the first await, and Finally clears it on every path from here
        ' on.
        _isLoadingMonitor = True
        If Not isAutomaticRefresh Then
            UpdateMonitorActionStates()
            StatusText.Text = "Loading monitor targets from Alverix Server..."
        End If

        Try
            ' Selection IDs and scroll offset are captured before the rows are replaced, so
            ' RestoreMonitorGridState can reapply them after the list and histories load.
            Dim selectedMonitorIds = GetSelectedMonitorRows().
                Select(Function(row) row.MonitorId).
                ToList()
            Dim previousVerticalOffset = GetDataGridVerticalOffset(MonitorTargetsGrid)

            ' The three requests run one after another, and a Nothing response passes Nothing to
            ' its Apply method.
            Dim summaryResponse = Await _adminConnection.GetMonitorSummaryAsync(_connectionCancellation.Token)
            Dim alertsResponse = Await _adminConnection.GetMonitorAlertsAsync(False, 50, _connectionCancellation.Token)
            Dim response = Await _adminConnection.GetMonitorListAsync(_connectionCancellation.Token, True)
            SetMonitorSummaryCards(If(summaryResponse Is Nothing, Nothing, summaryResponse.Summary))
            ApplyMonitorAlerts(If(alertsResponse Is Nothing, Nothing, alertsResponse.Alerts))
            ApplyMonitorList(If(response Is Nothing, Nothing, response.Monitors))
            _monitorLoadedFromServer = True
            UpdateMonitorEmptyState()
            ' The rows are copied with ToList, so history loading works on the rows as they were
            ' just after ApplyMonitorList.
            Await LoadMonitorHistoriesAsync(_monitorTargetRows.ToList(), _connectionCancellation.Token, isAutomaticRefresh)
            RestoreMonitorGridState(selectedMonitorIds, previousVerticalOffset)
            ' This is reset after a success so that the next automatic failure is reported again.
            _monitorAutoRefreshFailureShown = False

            If Not isAutomaticRefresh Then
                StatusText.Text = If(String.IsNullOrWhiteSpace(response?.Message), $"{_monitorTargetRows.Count} monitor target(s) loaded from Alverix Server.", response.Message)
            End If
        Catch ex As OperationCanceledException
            If Not isAutomaticRefresh Then
                StatusText.Text = "Monitor load was cancelled."
            End If
        Catch ex As Exception
            If isAutomaticRefresh Then
                ' Only the first of several consecutive automatic failures is reported, and the
                ' grid keeps its last data.
                If Not _monitorAutoRefreshFailureShown Then
                    _monitorAutoRefreshFailureShown = True
                    StatusText.Text = $"Automatic Monitor refresh failed; showing last loaded data. {ex.Message}"
                End If
            Else
                _monitorLoadedFromServer = False
                _monitorTargetRows.Clear()
                SetMonitorSummaryCards(New MonitorSummaryDto())
                UpdateMonitorEmptyState()
                StatusText.Text = $"Unable to load Monitor data. {ex.Message}"
            End If
        Finally
            _isLoadingMonitor = False
            UpdateMonitorActionStates()
        End Try
    End Function

    Private Async Function LoadMonitorHistoriesAsync(rows As IEnumerable(Of MonitorTargetRow), cancellationToken As CancellationToken, Optional isAutomaticRefresh As Boolean = False) As Task
        ' Null rows and rows with an empty MonitorId are dropped, so 10 rows where 2 have
        ' Guid.Empty start 8 requests.
        Dim targets = If(rows, Enumerable.Empty(Of MonitorTargetRow)()).
            Where(Function(row) row IsNot Nothing AndAlso row.MonitorId <> Guid.Empty).
            ToList()
        If targets.Count = 0 Then
            Return
        End If

        If Not isAutomaticRefresh Then
            StatusText.Text = $"Loading monitor history for {targets.Count} target(s)..."
        End If

        ' At most four history requests are in flight, and the semaphore is disposed only after
        ' WhenAll finishes, since each task releases it in Finally.
        Using gate As New SemaphoreSlim(4, 4)
            Await Task.WhenAll(targets.Select(Function(row) LoadMonitorHistoryAsync(row, gate, cancellationToken)).ToArray())
        End Using
    End Function

    Private Async Function LoadMonitorHistoryAsync(row As MonitorTargetRow, gate As SemaphoreSlim, cancellationToken As CancellationToken) As Task
        ' WaitAsync sits outside Try, so a wait cancelled before a slot is taken never reaches
        ' Release.
        Await gate.WaitAsync(cancellationToken)
        Try
            Dim historyResponse = Await _adminConnection.GetMonitorHistoryAsync(row.MonitorId, MonitorSparklineHistoryLimit, cancellationToken)
            ApplyMonitorHistory(row, historyResponse)
        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            ' A failed history clears only this row's trend and shows a placeholder, and the other
            ' rows keep loading.
            row.TrendPoints = New PointCollection()
            row.HasTrendData = False
            row.TrendPlaceholderText = "History unavailable"
        Finally
            gate.Release()
        End Try
    End Function

End Class
End Namespace
