Imports System.Threading
Imports Alverix.Protocol.Admin

Namespace Services

    ''' <summary>
    ''' The dashboard summary: device, monitor, alert, task, inventory, watched-object and client
    ''' identity counts and the estate insights, as the Server counts them.
    ''' </summary>
    Partial Public Class StudioAdminConnection
        Implements IDisposable

        Public Function GetDashboardSummaryAsync(cancellationToken As CancellationToken) As Task(Of DashboardSummaryDto)
            EnsureAuthenticated()
            Return SendTypedRequestAsync(Of Object, DashboardSummaryDto)("Dashboard.Summary.Get", Nothing, cancellationToken, 5)
        End Function

    End Class

End Namespace
