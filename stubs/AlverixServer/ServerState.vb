' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. This state lives in memory only and starts from the seed file.
Imports System.Globalization
Imports System.Text.Json
Imports System.Text.Json.Nodes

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
        Dim state As New ServerState()
        Dim seedJson = JsonNode.Parse(File.ReadAllText(seedPath))
        state.ShiftSeedTimes(seedJson)
        Dim seed = If(JsonSerializer.Deserialize(Of SeedData)(seedJson, SeedOptions), New SeedData())
        state.LoadSecurity(seed)
        state.LoadDeviceAreas(seed)
        state.LoadPackages(seed)
        state.LoadAdministration(seed)
        Return state
    End Function

    ''' <summary>
    ''' Moves every time in the seed (ISO 8601 text) by one offset, so that the seed shows recent
    ''' inventory changes, monitor history and the like on any day.
    ''' </summary>
    Private Sub ShiftSeedTimes(seedJson As JsonNode)
        Dim times As New Dictionary(Of JsonValue, DateTimeOffset)()
        For Each value In SeedTexts(seedJson)
            Dim text = value.GetValue(Of String)()
            Dim time As DateTimeOffset
            If text.Length > 10 AndAlso text(10) = "T"c AndAlso DateTimeOffset.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.None, time) Then times(value) = time
        Next
        If times.Count = 0 Then Return
        Dim shift = StartedUtc.AddMinutes(-1) - times.Values.Max()
        For Each pair In times
            pair.Key.ReplaceWith(pair.Value.Add(shift).ToString("o", CultureInfo.InvariantCulture))
        Next
    End Sub

    ''' <summary>
    ''' The text values anywhere in the seed.
    ''' </summary>
    Private Shared Iterator Function SeedTexts(node As JsonNode) As IEnumerable(Of JsonValue)
        Dim children As IEnumerable(Of JsonNode) = If(TryCast(node, JsonArray), TryCast(node, JsonObject)?.Select(Function(p) p.Value))
        If children Is Nothing AndAlso node?.GetValueKind() = JsonValueKind.String Then Yield node.AsValue()
        For Each child In If(children, Enumerable.Empty(Of JsonNode)())
            For Each value In SeedTexts(child)
                Yield value
            Next
        Next
    End Function

End Class

''' <summary>
''' The seed file; each area declares its own section in its own file.
''' </summary>
Partial Public NotInheritable Class SeedData
End Class
