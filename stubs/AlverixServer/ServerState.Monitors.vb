' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. Availability monitors with the history and alerts their checks left; the stand-in runs
' no checks, so a new monitor stays "Pending" until one would.
Imports Alverix.Protocol.Admin

Partial Public NotInheritable Class SeedData
    Public Property Monitors As New List(Of MonitorRecord)()
End Class

''' <summary>
''' A monitor with its check history (newest last), status changes and alerts.
''' </summary>
Public Class MonitorRecord
    Inherits MonitorTargetDto

    Public Property History As New List(Of MonitorHistoryPointDto)()
    Public Property StatusEvents As New List(Of MonitorStatusEventDto)()
    Public Property Alerts As New List(Of MonitorAlertDto)()
End Class

Partial Public NotInheritable Class ServerState

    Public Const MonitorPending As String = "Pending"
    Public Const MonitorPaused As String = "Paused"

    Public ReadOnly Property Monitors As New List(Of MonitorRecord)()

    Private Sub LoadMonitors(seed As SeedData)
        For Each monitor In If(seed.Monitors, New List(Of MonitorRecord)())
            If monitor.MonitorId = Guid.Empty Then monitor.MonitorId = Guid.NewGuid()
            For Each alert In monitor.Alerts
                If alert.AlertId = Guid.Empty Then alert.AlertId = Guid.NewGuid()
                alert.MonitorId = monitor.MonitorId
                alert.MonitorName = monitor.Name
            Next
            Monitors.Add(monitor)
        Next
    End Sub

    Public Function FindMonitor(monitorId As Guid) As MonitorRecord
        Return Monitors.FirstOrDefault(Function(m) m.MonitorId = monitorId)
    End Function

    ''' <summary>
    ''' Availability over the recorded checks, or Nothing before the first check.
    ''' </summary>
    Public Shared Function GetAvailabilityPercent(monitor As MonitorRecord) As Double?
        If monitor.History.Count = 0 Then Return Nothing
        Return Math.Round(100.0 * monitor.History.Where(Function(p) p.Success).Count() / monitor.History.Count, 2)
    End Function

End Class
