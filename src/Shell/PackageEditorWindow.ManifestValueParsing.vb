' Shared helpers for the package editor that turn text and combo-box selections into manifest
' values. Exit-code text is split and parsed into an integer list, and IntegerArrayNode builds a
' JSON array from such a list. AddOptionalString writes a property to a JSON object only when the
' text is non-blank. The remaining helpers pick fallback text and sanitize or check names used as
' file names or product names.
Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Windows
Imports System.Windows.Controls

Namespace Shell
Partial Public Class PackageEditorWindow
    Inherits Window

    ''' <summary>
    ''' Blank input succeeds with an empty list. On failure, codes still holds the values parsed
    ''' before the bad token, so callers must check the result. For example, "3010, 0" gives [3010,
    ''' 0], while "0, x" fails with a message naming 'x'.
    ''' </summary>
    Private Shared Function TryParseExitCodes(value As String, ByRef codes As List(Of Integer), ByRef errorMessage As String) As Boolean
        codes = New List(Of Integer)()
        errorMessage = String.Empty
        If String.IsNullOrWhiteSpace(value) Then Return True

        ' Commas, spaces and tabs all separate codes, and empty pieces are dropped, so "1,,2"
        ' parses as [1, 2].
        For Each rawCode In value.Split(New Char() {","c, " "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            Dim parsed As Integer
            If Not Integer.TryParse(rawCode.Trim(), parsed) Then
                errorMessage = $"Exit code '{rawCode}' is not a valid integer."
                Return False
            End If
            codes.Add(parsed)
        Next
        Return True
    End Function

    Private Shared Function IntegerArrayNode(values As IEnumerable(Of Integer)) As JsonArray
        Dim arr As New JsonArray()
        ' A Nothing sequence yields an empty array instead of throwing.
        For Each value In If(values, Enumerable.Empty(Of Integer)())
            arr.Add(value)
        Next
        Return arr
    End Function

    Private Shared Sub AddOptionalString(target As JsonObject, propertyName As String, value As String)
        ' Blank text leaves the property unset; any existing value is not removed.
        If Not String.IsNullOrWhiteSpace(value) Then
            target(propertyName) = value.Trim()
        End If
    End Sub

    Private Shared Function GetSelectedComboTag(comboBox As ComboBox) As String
        ' A null combo box, a selected item that is not a ComboBoxItem, or a Tag that is not a
        ' String all give an empty string.
        Dim item = TryCast(comboBox?.SelectedItem, ComboBoxItem)
        If item Is Nothing Then Return String.Empty
        Return If(TryCast(item.Tag, String), String.Empty)
    End Function

    Private Shared Function FirstNonEmpty(primary As String, fallback As String) As String
        ' Primary is returned untrimmed. Fallback is returned even when blank, with Nothing
        ' becoming an empty string.
        If Not String.IsNullOrWhiteSpace(primary) Then Return primary
        Return If(fallback, String.Empty)
    End Function

    Private Shared Function MakeSafeFileName(value As String) As String
        Dim s = If(value, String.Empty).Trim()
        For Each ch In Path.GetInvalidFileNameChars()
            ' Each invalid character becomes an underscore, so "a/b" gives "a_b".
            s = s.Replace(ch, "_"c)
        Next
        If String.IsNullOrWhiteSpace(s) Then Return "package"
        Return s
    End Function

    ''' <summary>
    ''' Rejects a value rather than repairing it. The value must be non-blank after trimming, must
    ''' not be "." or "..", and must contain no control characters, slashes or invalid file-name
    ''' characters. It must also not be a rooted path.
    ''' </summary>
    Private Shared Function IsSafeProduct(value As String) As Boolean
        Dim s = If(value, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(s) Then Return False
        If String.Equals(s, ".", StringComparison.Ordinal) OrElse String.Equals(s, "..", StringComparison.Ordinal) Then Return False
        If s.Any(Function(ch) Char.IsControl(ch)) Then Return False
        If s.Contains("/"c) OrElse s.Contains("\"c) Then Return False
        If s.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then Return False
        If Path.IsPathRooted(s) Then Return False
        Return True
    End Function

End Class
End Namespace
