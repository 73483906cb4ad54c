Imports System.IO
Imports System.Resources
Imports System.Text.RegularExpressions
Imports Alverix.Studio.Services

''' <summary>
''' A resource key that nothing defines makes a StaticResource window fail to open and leaves
''' DynamicResource and code lookups unstyled. The built XAML is read from the program's compiled
''' resources, so layouts left out of the build don't count.
''' </summary>
Public Class ResourceKeyTests

    Private Shared ReadOnly XamlKeyUse As New Regex("\{(?:Static|Dynamic)Resource\s+(?:ResourceKey=)?([^\s{}]+)\s*\}")
    Private Shared ReadOnly XamlKeyDefinition As New Regex("x:Key=""([^""{]+)""")
    ''' <summary>Literal keys handed to the lookup calls, and brush and style names handed on through helpers.</summary>
    Private Shared ReadOnly CodeKeyUses As Regex() = {
        New Regex("(?:FindResource|ResourceExtension)\(\s*""([^""]+)"""),
        New Regex("SetResourceReference\([^,()]+,\s*""([^""]+)"""),
        New Regex("""(\w+(?:Brush|Style))""")}

    <Fact>
    Public Sub EveryResourceKeyThatBuiltXamlOrCodeAsksForIsDefined()
        Dim program = GetType(ScanTargetParser).Assembly
        Dim built As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Using reader As New ResourceReader(program.GetManifestResourceStream(program.GetName().Name & ".g.resources"))
            Dim entries = reader.GetEnumerator()
            While entries.MoveNext()
                built.Add(CStr(entries.Key))
            End While
        End Using

        Dim src = FindSourceFolder()
        Dim builtXaml = Directory.EnumerateFiles(src, "*.xaml", SearchOption.AllDirectories).
            Where(Function(xamlFile) built.Contains(Path.ChangeExtension(Path.GetRelativePath(src, xamlFile), ".baml").Replace("\"c, "/"c))).
            ToDictionary(Function(xamlFile) xamlFile, Function(xamlFile) File.ReadAllText(xamlFile), StringComparer.OrdinalIgnoreCase)

        ' A key counts as a theme key only when both dictionaries define it and both are built.
        Dim themes = {"DarkTheme", "LightTheme"}.Select(Function(name) Path.Combine(src, "Themes", name & ".xaml")).ToArray()
        Dim themeKeys = themes.Select(Function(theme) If(builtXaml.ContainsKey(theme), Matches(XamlKeyDefinition, builtXaml(theme)), New HashSet(Of String))).
            Aggregate(Function(dark, light) dark.Intersect(light).ToHashSet())

        Dim missing As New SortedSet(Of String)
        For Each xaml In builtXaml
            For Each key In Matches(XamlKeyUse, xaml.Value).Except(themeKeys).Except(Matches(XamlKeyDefinition, xaml.Value))
                missing.Add($"{key} ({Path.GetRelativePath(src, xaml.Key)})")
            Next
        Next

        For Each code In Directory.EnumerateFiles(src, "*.vb", SearchOption.AllDirectories).Where(Function(vbFile) Not IsBuildOutput(src, vbFile))
            Dim text = File.ReadAllText(code)
            ' Code behind a window also finds the keys of that window's own XAML (Name.xaml for Name.*.vb).
            Dim ownXaml = Path.Combine(Path.GetDirectoryName(code), Path.GetFileName(code).Split("."c)(0) & ".xaml")
            Dim ownKeys = If(builtXaml.ContainsKey(ownXaml), Matches(XamlKeyDefinition, builtXaml(ownXaml)), New HashSet(Of String))
            Dim asked = CodeKeyUses.Append(XamlKeyUse).SelectMany(Function(pattern) Matches(pattern, text))
            For Each key In asked.Except(themeKeys).Except(ownKeys)
                missing.Add($"{key} ({Path.GetRelativePath(src, code)})")
            Next
        Next

        Assert.True(themes.All(AddressOf builtXaml.ContainsKey), "Themes/DarkTheme.xaml and Themes/LightTheme.xaml must both be compiled into the program.")
        Assert.True(missing.Count = 0, "Resource keys defined neither by both theme dictionaries nor by the XAML's own resources:" & Environment.NewLine & String.Join(Environment.NewLine, missing))
    End Sub

    Private Shared Function Matches(pattern As Regex, text As String) As HashSet(Of String)
        Return pattern.Matches(text).Select(Function(match) match.Groups(1).Value).ToHashSet()
    End Function

    Private Shared Function IsBuildOutput(src As String, sourceFile As String) As Boolean
        Dim folders = Path.GetRelativePath(src, sourceFile).Split("/"c, "\"c)
        Return folders.Contains("obj") OrElse folders.Contains("bin")
    End Function

    Private Shared Function FindSourceFolder() As String
        Dim folder = New DirectoryInfo(AppContext.BaseDirectory)
        While folder IsNot Nothing AndAlso Not File.Exists(Path.Combine(folder.FullName, "src", "AlverixStudio.vbproj"))
            folder = folder.Parent
        End While
        Assert.NotNull(folder)
        Return Path.Combine(folder.FullName, "src")
    End Function

End Class
