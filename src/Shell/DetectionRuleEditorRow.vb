' Represents one detection rule as an editable row. FromJson reads a rule element, accepts
' alternate key names and fills defaults. Summary and RuleKey derive a display line and a
' lower-cased identity string from the fields, and ToJsonObject writes the rule back with only the
' keys its type uses. Rule types are matched case-insensitively throughout, and a type outside the
' known list keeps only its "type" key on output.
Imports System.Text.Json
Imports System.Text.Json.Nodes

Namespace Shell
Friend NotInheritable Class DetectionRuleEditorRow
    Public Property RuleType As String = String.Empty
    Public Property Path As String = String.Empty
    ''' <summary>
    ''' Algorithm and Hive start as "SHA256" and "HKLM", and FromJson applies the same values when
    ''' the JSON leaves them blank.
    ''' </summary>
    Public Property Algorithm As String = "SHA256"
    Public Property Hash As String = String.Empty
    Public Property Hive As String = "HKLM"
    Public Property Key As String = String.Empty
    Public Property View As String = String.Empty
    Public Property ValueName As String = String.Empty
    Public Property ExpectedValue As String = String.Empty
    Public Property ProductCode As String = String.Empty

    Public ReadOnly Property Summary As String
        Get
            ' Unknown types, including an empty one, show the raw RuleType text. View never
            ' appears in any summary.
            Select Case RuleType.ToLowerInvariant()
                Case "fileexists"
                    Return $"File exists: {Path}"
                Case "filenotexists"
                    Return $"File does not exist: {Path}"
                Case "filechecksum"
                    Return $"File checksum: {Path} {Algorithm} {Hash}"
                Case "registrykeyexists"
                    Return $"Registry key exists: {Hive}\{Key}"
                Case "registryvalueexists"
                    Return $"Registry value exists: {Hive}\{Key}\{ValueName}"
                Case "registryvalueequals"
                    Return $"Registry value equals: {Hive}\{Key}\{ValueName} = {ExpectedValue}"
                Case "msiproductinstalled"
                    Return $"MSI product installed: {ProductCode}"
                Case Else
                    Return RuleType
            End Select
        End Get
    End Property

    Public ReadOnly Property RuleKey As String
        Get
            ' All ten fields take part, lower-cased, so rows that differ only in letter case share
            ' a key; a FileExists row for C:\A with defaults gives
            ' "fileexists|c:\a|sha256||hklm|||||".
            Return String.Join("|", RuleType, Path, Algorithm, Hash, Hive, Key, View, ValueName, ExpectedValue, ProductCode).ToLowerInvariant()
        End Get
    End Property

    Public Shared Function FromJson(ruleElement As JsonElement) As DetectionRuleEditorRow
        Dim registryPath = ReadString(ruleElement, "path")
        Dim registryHive = ReadString(ruleElement, "hive")
        Dim registryKey = ReadString(ruleElement, "key")
        ' A registry location may arrive as a single "path" value; it is split only when neither
        ' "hive" nor "key" is given, so explicit values win. Example: path "HKCU\Software\Foo"
        ' gives Hive "HKCU" and Key "Software\Foo".
        If String.IsNullOrWhiteSpace(registryHive) AndAlso
           String.IsNullOrWhiteSpace(registryKey) AndAlso
           Not String.IsNullOrWhiteSpace(registryPath) Then
            SplitRegistryPath(registryPath, registryHive, registryKey)
        End If

        ' The split runs for any rule type, so a file path such as C:\App\a.exe also fills Hive
        ' "C:" and Key "App\a.exe"; those are not written for file rules but do enter RuleKey. A
        ' path that starts with a backslash leaves the hive blank, which then becomes "HKLM".
        Return New DetectionRuleEditorRow With {
            .RuleType = ReadString(ruleElement, "type"),
            .Path = ReadString(ruleElement, "path"),
            .Algorithm = FirstNonEmpty(ReadString(ruleElement, "algorithm"), "SHA256"),
            .Hash = ReadString(ruleElement, "hash"),
            .Hive = FirstNonEmpty(registryHive, "HKLM"),
            .Key = registryKey,
            .View = ReadString(ruleElement, "view"),
            .ValueName = FirstNonEmpty(ReadString(ruleElement, "valueName"), ReadString(ruleElement, "name")),
            .ExpectedValue = FirstNonEmpty(ReadString(ruleElement, "expectedValue"), ReadString(ruleElement, "equals")),
            .ProductCode = ReadString(ruleElement, "productCode")
        }
    End Function

    Public Function ToJsonObject() As JsonObject
        ' The type is written in its stored casing; the Select below only decides which other keys
        ' follow it.
        Dim node As New JsonObject From {
            {"type", RuleType}
        }

        Select Case RuleType.ToLowerInvariant()
            Case "fileexists", "filenotexists"
                node("path") = Path
            Case "filechecksum"
                node("path") = Path
                node("algorithm") = FirstNonEmpty(Algorithm, "SHA256")
                node("hash") = Hash
            Case "registrykeyexists"
                node("hive") = Hive
                node("key") = Key
                ' View is the only optional key: it is written trimmed and omitted when blank,
                ' while the other fields are written as they are, even when empty.
                AddOptional(node, "view", View)
            Case "registryvalueexists"
                node("hive") = Hive
                node("key") = Key
                node("valueName") = ValueName
                AddOptional(node, "view", View)
            Case "registryvalueequals"
                node("hive") = Hive
                node("key") = Key
                node("valueName") = ValueName
                node("expectedValue") = ExpectedValue
                AddOptional(node, "view", View)
            Case "msiproductinstalled"
                node("productCode") = ProductCode
        End Select

        Return node
    End Function

    Private Shared Sub AddOptional(target As JsonObject, propertyName As String, value As String)
        If Not String.IsNullOrWhiteSpace(value) Then
            target(propertyName) = value.Trim()
        End If
    End Sub

    Private Shared Function ReadString(root As JsonElement, propertyName As String) As String
        Dim value As JsonElement
        If root.TryGetProperty(propertyName, value) AndAlso
           value.ValueKind = JsonValueKind.String Then
            Return If(value.GetString(), String.Empty)
        End If

        Return String.Empty
    End Function

    Private Shared Function FirstNonEmpty(primary As String, fallback As String) As String
        Return If(Not String.IsNullOrWhiteSpace(primary), primary, If(fallback, String.Empty))
    End Function

    ''' <summary>
    ''' Both outputs are reset first, so no earlier values survive. Split with a count of 2 cuts at
    ''' the first backslash only, leaving deeper backslashes inside the key.
    ''' </summary>
    Private Shared Sub SplitRegistryPath(registryPath As String, ByRef registryHive As String, ByRef registryKey As String)
        registryHive = String.Empty
        registryKey = String.Empty
        If String.IsNullOrWhiteSpace(registryPath) Then Exit Sub

        Dim parts = registryPath.Trim().Split("\"c, 2)
        registryHive = parts(0)
        If parts.Length > 1 Then
            registryKey = parts(1)
        End If
    End Sub
End Class
End Namespace
