' Builds a tree of rows that describes a folder on disk, so it can be shown with indentation and a
' size or type label. CreateRoot gives a fixed top entry. FromPath walks a directory recursively,
' giving each entry a forward-slash path relative to the root and, for files, a formatted size.
' The children of a directory list subfolders first and then files, and each group is sorted by
' path ignoring case.
Namespace Shell
Friend NotInheritable Class ContentFileRow
    Public Property Name As String = String.Empty
    Public Property RelativePath As String = String.Empty
    Public Property Kind As String = String.Empty
    Public Property SizeText As String = String.Empty
    Public Property IsDirectory As Boolean
    Public Property IsRoot As Boolean
    Public Property IsExpanded As Boolean
    Public Property Depth As Integer
    Public Property Children As New ObjectModel.ObservableCollection(Of ContentFileRow)

    Public ReadOnly Property StructurePrefix As String
        Get
            If IsRoot Then Return String.Empty
            ' Depth 1 gets no padding and depth 3 gets four spaces before the corner glyph;
            ' Math.Max stops depth 0 from producing a negative count.
            Return New String(" "c, Math.Max(0, Depth - 1) * 2) & "└"
        End Get
    End Property

    Public ReadOnly Property DetailText As String
        Get
            If IsRoot Then Return "Root"
            If IsDirectory Then Return "Folder"
            Return SizeText
        End Get
    End Property

    Public Shared Function CreateRoot() As ContentFileRow
        Return New ContentFileRow With {
            .Name = "Package Root",
            .RelativePath = String.Empty,
            .Kind = "Root",
            .IsDirectory = True,
            .IsRoot = True,
            .IsExpanded = True,
            .Depth = 0
        }
    End Function

    ''' <summary>
    ''' File sizes and directory listings are read here without catching errors, so file system
    ''' failures reach the caller; depth should be one more than the parent's.
    ''' </summary>
    Public Shared Function FromPath(root As String, fullPath As String, isDirectory As Boolean, depth As Integer) As ContentFileRow
        ' For example, root C:\pkg and full path C:\pkg\bin\a.dll give "bin/a.dll".
        Dim relPath = IO.Path.GetRelativePath(root, fullPath).Replace("\"c, "/"c)
        Dim sizeLabel = String.Empty

        If Not isDirectory Then
            sizeLabel = FormatBytes(New IO.FileInfo(fullPath).Length)
        End If

        Dim row As New ContentFileRow With {
            .Name = IO.Path.GetFileName(fullPath),
            .RelativePath = relPath,
            .Kind = If(isDirectory, "Folder", "File"),
            .SizeText = sizeLabel,
            .IsDirectory = isDirectory,
            .IsExpanded = isDirectory,
            .Depth = depth
        }

        If isDirectory Then

            ' The recursion builds the whole subtree eagerly, so a large folder is fully walked
            ' before this returns.
            For Each child In IO.Directory.EnumerateDirectories(fullPath).OrderBy(Function(path) path, StringComparer.OrdinalIgnoreCase)
                row.Children.Add(FromPath(root, child, True, depth + 1))
            Next

            For Each child In IO.Directory.EnumerateFiles(fullPath).OrderBy(Function(path) path, StringComparer.OrdinalIgnoreCase)
                row.Children.Add(FromPath(root, child, False, depth + 1))
            Next

        End If
        Return row
    End Function


    ''' <summary>
    ''' The thresholds are binary: 500 gives "500 B", 1536 gives "1.5 KB" and 3,145,728 gives "3
    ''' MB"; a gigabyte or more is still shown in MB.
    ''' </summary>
    Private Shared Function FormatBytes(bytes As Long) As String
        If bytes < 1024 Then Return $"{bytes} B"
        If bytes < 1024 * 1024 Then Return $"{Math.Round(bytes / 1024.0, 1)} KB"
        Return $"{Math.Round(bytes / 1024.0 / 1024.0, 1)} MB"
    End Function
End Class
End Namespace
