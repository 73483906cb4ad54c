Imports System.IO
Imports System.Threading
Imports Alverix.StandIn
Imports Alverix.Studio.Services
Imports OtpNet

''' <summary>
''' One stand-in server per test, started in-process on 127.0.0.1 with a free port from the seed
''' file. The user's local application data (trust store and data-protection keys) points at a
''' folder of the test's own, and the server's certificate is stored there as trusted, because
''' the trust-on-first-use prompt is a WPF dialog. Tests that use it belong to the "LocalAppData"
''' collection, which runs one test at a time.
''' </summary>
Public NotInheritable Class StandInServerFixture
    Implements IDisposable

    Public Const Host As String = "127.0.0.1"

    ' Users, passwords and secrets of stubs/AlverixServer/seed.json.
    Public Const AdminUser As String = "admin"
    Public Const AdminPassword As String = "Alverix-Admin-1"
    Public Const HelpdeskUser As String = "helpdesk"
    Public Const HelpdeskPassword As String = "Helpdesk-Pass-1"
    Public Const TotpUser As String = "secops"
    Public Const TotpPassword As String = "Secops-Pass-1"
    Public Const TotpSecret As String = "JBSWY3DPEHPK3PXPJBSWY3DP"
    Public Const TotpRecoveryCode As String = "7K3Q-M2XD"
    Public Const SetupUser As String = "newadmin"
    Public Const SetupPassword As String = "Newadmin-Pass-1"
    Public Const DisabledUser As String = "former"
    Public Const DisabledPassword As String = "Former-Pass-1"

    Private ReadOnly _appData As New TempLocalAppData()

    Public Sub New()
        TrustStore = New StudioServerTrustStore()
        Server = StandInServer.Start(0, Path.Combine(AppContext.BaseDirectory, "seed.json"))
        TrustStore.Save(Host, Server.Port, Server.CertificateFingerprint, "CN=Alverix Stand-in Server", "CN=Alverix Stand-in Server")
    End Sub

    Public ReadOnly Property Server As StandInServer

    Public ReadOnly Property TrustStore As StudioServerTrustStore

    Public Function SignInAsync(connection As StudioAdminConnection, username As String, password As String) As Task(Of AdminConnectionResult)
        Return connection.AuthenticateAndGetServerStatusAsync(Host, Server.Port, username, password, CancellationToken.None)
    End Function

    Public Shared Function CurrentCode(secret As String) As String
        Return New Totp(Base32Encoding.ToBytes(secret)).ComputeTotp()
    End Function

    ''' <summary>
    ''' Six digits that differ from the current code.
    ''' </summary>
    Public Shared Function WrongCode(secret As String) As String
        Return ((Integer.Parse(CurrentCode(secret)) + 500000) Mod 1000000).ToString("D6")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Stop()
        _appData.Dispose()
    End Sub

End Class
