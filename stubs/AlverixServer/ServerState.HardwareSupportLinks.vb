' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. Hardware support links: rules that turn a device's manufacturer, model and serial
' number into the vendor's support pages.
Imports System.Text
Imports Alverix.Protocol.Admin

Partial Public NotInheritable Class ServerState

    Public ReadOnly Property HardwareSupportLinks As New List(Of HardwareSupportLinkRuleDto)()

    ''' <summary>
    ''' The URLs of the first enabled rule whose manufacturer match fits, oldest rule first.
    ''' </summary>
    Public Function ResolveHardwareSupportLinks(manufacturer As String, model As String, serial As String) As HardwareSupportLinkResolveResponseDto
        Dim rule = HardwareSupportLinks.Where(Function(r) r.Enabled).OrderBy(Function(r) r.CreatedUtc).
                                        FirstOrDefault(Function(r) RuleMatches(r, manufacturer))
        Return FillHardwareSupportLinks(rule, manufacturer, model, serial)
    End Function

    ''' <summary>
    ''' The rule's three URL templates filled with the values; a URL stays blank when the rule
    ''' does not match the manufacturer, its template is blank, or a value it needs is missing.
    ''' </summary>
    Public Shared Function FillHardwareSupportLinks(rule As HardwareSupportLinkRuleDto, manufacturer As String, model As String, serial As String) As HardwareSupportLinkResolveResponseDto
        Dim response As New HardwareSupportLinkResolveResponseDto With {.ManufacturerUrl = String.Empty, .ModelUrl = String.Empty, .SerialUrl = String.Empty}
        If rule Is Nothing OrElse Not RuleMatches(rule, manufacturer) Then Return response
        response.ManufacturerUrl = FillTemplate(rule.ManufacturerUrlTemplate, rule.ManufacturerFormatting, manufacturer, model, serial)
        response.ModelUrl = FillTemplate(rule.ModelUrlTemplate, rule.ModelFormatting, manufacturer, model, serial)
        response.SerialUrl = FillTemplate(rule.SerialUrlTemplate, rule.SerialFormatting, manufacturer, model, serial)
        Return response
    End Function

    ''' <summary>
    ''' Contains, Equals or StartsWith, without case; a blank match fits every manufacturer.
    ''' </summary>
    Public Shared Function RuleMatches(rule As HardwareSupportLinkRuleDto, manufacturer As String) As Boolean
        Dim pattern = If(rule.ManufacturerMatch, String.Empty).Trim()
        Dim value = If(manufacturer, String.Empty).Trim()
        If pattern.Length = 0 Then Return True
        Select Case If(rule.MatchMode, String.Empty).Trim().ToLowerInvariant()
            Case "equals" : Return String.Equals(value, pattern, StringComparison.OrdinalIgnoreCase)
            Case "startswith" : Return value.StartsWith(pattern, StringComparison.OrdinalIgnoreCase)
            Case Else : Return value.Contains(pattern, StringComparison.OrdinalIgnoreCase)
        End Select
    End Function

    Private Shared Function FillTemplate(template As String, formatting As HardwareSupportLinkFormattingDto, manufacturer As String, model As String, serial As String) As String
        If String.IsNullOrWhiteSpace(template) Then Return String.Empty
        Dim result = template.Trim()
        For Each pair In {("{manufacturer}", manufacturer), ("{model}", model), ("{serial}", serial)}
            If result.IndexOf(pair.Item1, StringComparison.OrdinalIgnoreCase) < 0 Then Continue For
            If String.IsNullOrWhiteSpace(pair.Item2) Then Return String.Empty
            result = result.Replace(pair.Item1, FormatLinkValue(pair.Item2, formatting), StringComparison.OrdinalIgnoreCase)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Lowercase, punctuation removed, then spaces kept (Raw), %20 (UrlEncode), - (Hyphen) or
    ''' _ (Underscore).
    ''' </summary>
    Public Shared Function FormatLinkValue(value As String, formatting As HardwareSupportLinkFormattingDto) As String
        Dim text = value.Trim()
        If formatting Is Nothing Then Return text
        If formatting.Lowercase Then text = text.ToLowerInvariant()
        If formatting.RemovePunctuation Then text = New String(text.Where(Function(c) Not Char.IsPunctuation(c) AndAlso Not Char.IsSymbol(c)).ToArray())
        Select Case If(formatting.SpaceHandling, String.Empty).ToLowerInvariant()
            Case "urlencode", "urlencodespaces" : Return text.Replace(" ", "%20")
            Case "hyphen" : Return text.Replace(" "c, "-"c)
            Case "underscore" : Return text.Replace(" "c, "_"c)
            Case Else : Return text
        End Select
    End Function

End Class
