Imports System.Threading
Imports Alverix.Studio.Services

''' <summary>
''' What the test classes that talk to the stand-in server share: a server of their own, a
''' connection to it and a sign-in that must succeed. They belong to the "LocalAppData" collection.
''' </summary>
Public MustInherit Class StandInServerTestBase
    Implements IDisposable

    ' Devices of stubs/AlverixServer/seed.json.
    Public Shared ReadOnly LabPc As New Guid("7d3e9a10-2b44-4c1e-8f00-0000000000d1")        ' approved, online; Dell, serial 7XK2P93
    Public Shared ReadOnly FinancePc As New Guid("7d3e9a10-2b44-4c1e-8f00-0000000000d2")    ' approved, offline; LENOVO
    Public Shared ReadOnly RebuiltPc As New Guid("7d3e9a10-2b44-4c1e-8f00-0000000000d3")    ' pending, rebuild of FinancePc
    Public Shared ReadOnly KioskPc As New Guid("7d3e9a10-2b44-4c1e-8f00-0000000000d4")      ' pending
    Public Shared ReadOnly LocalhostPc As New Guid("7d3e9a10-2b44-4c1e-8f00-0000000000d5")  ' approved, online; for Remote View
    ' Groups of the same file.
    Public Shared ReadOnly LabGroup As New Guid("1a0c6b2e-4f5d-4a8b-9c01-000000000a01")      ' LAB-PC-01 through its child Bench
    Public Shared ReadOnly BenchGroup As New Guid("1a0c6b2e-4f5d-4a8b-9c01-000000000a02")

    Protected ReadOnly _fixture As New StandInServerFixture()
    Protected ReadOnly _connection As New StudioAdminConnection()
    Protected ReadOnly _none As CancellationToken = CancellationToken.None

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        _connection.Dispose()
        _fixture.Dispose()
    End Sub

    Protected Async Function SignInAsync(Optional username As String = StandInServerFixture.AdminUser, Optional password As String = StandInServerFixture.AdminPassword) As Task
        Dim result = Await _fixture.SignInAsync(_connection, username, password)
        Assert.True(result.IsAuthenticated, result.Message)
    End Function

End Class
