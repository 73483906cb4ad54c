' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. This state lives in memory only and starts from the seed file.
Imports System.Text.Json

''' <summary>
''' Everything the stand-in knows, shared by all sessions. Each area (security, devices, packages
''' ...) adds its own members in its own ServerState.*.vb file and reads its own section of the
''' seed. Request handlers run one at a time under <see cref="Sync"/>.
''' </summary>
Partial Public NotInheritable Class ServerState

    Private Shared ReadOnly SeedOptions As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}

    Public ReadOnly Property Sync As New Object()

    Public ReadOnly Property StartedUtc As DateTimeOffset = DateTimeOffset.UtcNow

    Private Sub New()
    End Sub

    Public Shared Function Load(seedPath As String) As ServerState
        Dim seed = If(JsonSerializer.Deserialize(Of SeedData)(File.ReadAllText(seedPath), SeedOptions), New SeedData())
        Dim state As New ServerState()
        state.LoadSecurity(seed)
        state.LoadDeviceAreas(seed)
        state.LoadPackages(seed)
        state.LoadAdministration(seed)
        Return state
    End Function

End Class

''' <summary>
''' The seed file; each area declares its own section in its own file.
''' </summary>
Partial Public NotInheritable Class SeedData
End Class
