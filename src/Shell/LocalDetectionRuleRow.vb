' Holds one detection rule as a type name and a single text value; types that need several fields
' pack them as pipe-separated parts. Validate returns an error message, or an empty string when
' the rule is acceptable. ToJsonObject maps the parts to named JSON properties according to the
' type. ToJsonObject indexes the parts without checking their count, so Validate should pass
' first. Type names are matched without regard to case.
Imports System.Text.Json.Nodes

Namespace Shell
Friend NotInheritable Class LocalDetectionRuleRow
    Public Property RuleType As String = String.Empty
    Public Property Value As String = String.Empty
    Public ReadOnly Property Summary As String
        Get
            Return $"{RuleType}: {Value}"
        End Get
    End Property

    Public Function Validate() As String
        If String.IsNullOrWhiteSpace(RuleType) Then Return "Choose a detection rule type."
        If String.IsNullOrWhiteSpace(Value) Then Return "Enter a detection value."
        ' Each part is trimmed, so "a.dll | ABC" yields "a.dll" and "ABC"; parts beyond the
        ' required ones are ignored.
        Dim parts = Value.Split("|"c).Select(Function(part) part.Trim()).ToList()

        ' Types with no case here, such as fileexists, pass as soon as the value is non-blank.
        Select Case RuleType.ToLowerInvariant()
            Case "filechecksum"
                If parts.Count < 2 OrElse String.IsNullOrWhiteSpace(parts(0)) OrElse String.IsNullOrWhiteSpace(parts(1)) Then
                    Return "File checksum requires relative path|SHA256 hash."
                End If
            Case "registryvalueexists"
                If parts.Count < 2 OrElse String.IsNullOrWhiteSpace(parts(0)) OrElse String.IsNullOrWhiteSpace(parts(1)) Then
                    Return "Registry value exists requires path|value name."
                End If
            Case "registryvalueequals"
                If parts.Count < 3 OrElse
                   String.IsNullOrWhiteSpace(parts(0)) OrElse
                   String.IsNullOrWhiteSpace(parts(1)) OrElse
                   String.IsNullOrWhiteSpace(parts(2)) Then
                    Return "Registry value equals requires path|value name|expected value."
                End If
        End Select
        Return String.Empty
    End Function

    Public Function ToJsonObject() As JsonObject
        Dim parts = Value.Split("|"c).Select(Function(part) part.Trim()).ToList()
        ' The type keeps its original casing in the output while the cases below match it
        ' case-insensitively; an unlisted type yields an object holding only "type".
        Dim rule As New JsonObject() From {{"type", RuleType}}
        Select Case RuleType.ToLowerInvariant()
            Case "fileexists", "filenotexists"
                ' Single-value types take the whole trimmed value, including any pipes.
                rule("path") = Value.Trim()
            Case "filechecksum"
                rule("path") = parts(0)
                ' The algorithm is fixed, and the hash text is passed on as typed with no format
                ' check.
                rule("algorithm") = "SHA256"
                rule("hash") = parts(1)
            Case "registrykeyexists"
                rule("path") = Value.Trim()
            Case "registryvalueexists"
                rule("path") = parts(0)
                rule("valueName") = parts(1)
            Case "registryvalueequals"
                rule("path") = parts(0)
                rule("valueName") = parts(1)
                rule("expectedValue") = parts(2)
            Case "msiproductinstalled"
                rule("productCode") = Value.Trim()
        End Select

        Return rule
    End Function
End Class
End Namespace
