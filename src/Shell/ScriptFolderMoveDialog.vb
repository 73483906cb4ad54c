' Shows a modal tree of script folders under a synthetic "Scripts" root so the user can pick where
' to move something. The chosen id is returned in SelectedFolderId when DialogResult is True, with
' Nothing for the root. The constructor builds the tree once. It drops the excluded folder and all
' its descendants, nests the remaining folders under their parents in name order, and then sets
' depth and expansion on every node. The OK button is enabled only while a node marked as a valid
' target is selected.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Namespace Shell
Public NotInheritable Class ScriptFolderMoveTarget
    Public Property FolderId As Guid
    ''' <summary>
    ''' Nothing, or an id not among the shown folders, places the folder directly under the root
    ''' node.
    ''' </summary>
    Public Property ParentFolderId As Guid?
    Public Property Name As String = String.Empty
End Class

Partial Public Class ScriptFolderPickerDialog
    Inherits Window

    ''' <summary>
    ''' Bindable tree item; its change notifications let the view follow expansion, selection and
    ''' indentation.
    ''' </summary>
    Private NotInheritable Class FolderPickerNode
        Implements INotifyPropertyChanged

        Private _isExpanded As Boolean
        Private _isSelected As Boolean
        Private _depth As Integer

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' A FolderId of Nothing marks the synthetic root node.
        ''' </summary>
        Public Sub New(name As String, folderId As Guid?, isValidTarget As Boolean)
            Me.Name = name
            Me.FolderId = folderId
            Me.IsValidTarget = isValidTarget
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property FolderId As Guid?
        Public ReadOnly Property IsValidTarget As Boolean
        Public ReadOnly Property Children As New ObservableCollection(Of FolderPickerNode)()

        Public Property Depth As Integer
            Get
                Return _depth
            End Get
            Set
                If _depth = Value Then Return
                _depth = Value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Depth)))
                ' IndentMargin is computed from Depth, so it must be announced whenever Depth
                ' changes.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IndentMargin)))
            End Set
        End Property

        Public ReadOnly Property IndentMargin As Thickness
            Get
                ' 22 units per level, so depth 2 gives a left margin of 44; negative depths clamp
                ' to zero.
                Return New Thickness(Math.Max(0, Depth) * 22, 0, 0, 0)
            End Get
        End Property

        Public Property IsExpanded As Boolean
            Get
                Return _isExpanded
            End Get
            Set
                If _isExpanded = Value Then Return
                _isExpanded = Value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsExpanded)))
            End Set
        End Property

        Public Property IsSelected As Boolean
            Get
                Return _isSelected
            End Get
            Set
                If _isSelected = Value Then Return
                _isSelected = Value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsSelected)))
            End Set
        End Property
    End Class

    Private ReadOnly _rootNodes As New ObservableCollection(Of FolderPickerNode)()
    Private _selectedNode As FolderPickerNode

    Public Sub New(title As String, message As String, folders As IEnumerable(Of ScriptFolderMoveTarget), allowRootSelection As Boolean, excludedFolderId As Guid?)
        InitializeComponent()
        Services.NativeWindowChromeThemeService.Attach(Me)

        title = If(String.IsNullOrWhiteSpace(title), "Alverix", title)

        TitleText.Text = title
        MessageText.Text = If(message, String.Empty)

        ' Null folders are treated as empty, giving a tree with only the root.
        BuildTree(If(folders, Enumerable.Empty(Of ScriptFolderMoveTarget)()), allowRootSelection, excludedFolderId)
        FolderTree.ItemsSource = _rootNodes
        OkButton.IsEnabled = False

        AddHandler Loaded, AddressOf ScriptFolderPickerDialog_Loaded
    End Sub

    Public Property SelectedFolderId As Guid?

    Private Sub BuildTree(folders As IEnumerable(Of ScriptFolderMoveTarget), allowRootSelection As Boolean, excludedFolderId As Guid?)
        ' Materialized once because the list is enumerated several times below.
        Dim folderList = folders.ToList()
        Dim excludedIds = GetExcludedFolderIds(folderList, excludedFolderId)
        Dim availableFolders = folderList.
            Where(Function(item) Not excludedIds.Contains(item.FolderId)).
            ToList()

        ' ToDictionary throws if two folders share a FolderId.
        Dim nodesById = availableFolders.
            ToDictionary(Function(item) item.FolderId, Function(item) New FolderPickerNode(item.Name, item.FolderId, True))

        ' The root is a valid target only when allowRootSelection is True.
        Dim rootNode = New FolderPickerNode("Scripts", Nothing, allowRootSelection) With {
            .IsExpanded = True
        }

        ' Visiting folders in case-insensitive name order means every parent's Children list ends
        ' up alphabetical.
        For Each folder In availableFolders.OrderBy(Function(item) item.Name, StringComparer.OrdinalIgnoreCase)
            Dim node = nodesById(folder.FolderId)

            ' A parent id that is absent from the available folders sends the folder to the root
            ' instead of dropping it.
            If folder.ParentFolderId.HasValue AndAlso nodesById.ContainsKey(folder.ParentFolderId.Value) Then
                nodesById(folder.ParentFolderId.Value).Children.Add(node)
            Else
                rootNode.Children.Add(node)
            End If
        Next

        ' Depths are set only after every node has its final parent. The root gets 0 and top-level
        ' folders get 1.
        ApplyDepth(rootNode, 0)
        ExpandAll(rootNode)
        _rootNodes.Add(rootNode)
    End Sub

    Private Shared Function GetExcludedFolderIds(folders As List(Of ScriptFolderMoveTarget), excludedFolderId As Guid?) As HashSet(Of Guid)
        Dim excludedIds = New HashSet(Of Guid)()
        ' Without an excluded folder, the set is empty and every folder is shown.
        If Not excludedFolderId.HasValue Then Return excludedIds

        excludedIds.Add(excludedFolderId.Value)
        Dim changed = True

        ' Repeats passes until one adds nothing, so descendants are found in any list order. With
        ' the list C(parent B), B(parent A) and A excluded, pass 1 adds only B and pass 2 adds C.
        ' Pass 3 adds nothing and ends the loop.
        While changed
            changed = False

            For Each folder In folders
                If Not folder.ParentFolderId.HasValue Then Continue For
                ' HashSet.Add returns False for an id already present, so only a new id sets
                ' changed, and the loop ends once no new id is added.
                If excludedIds.Contains(folder.ParentFolderId.Value) AndAlso excludedIds.Add(folder.FolderId) Then
                    changed = True
                End If
            Next
        End While

        Return excludedIds
    End Function

    Private Shared Sub ExpandAll(node As FolderPickerNode)
        node.IsExpanded = True

        For Each child In node.Children
            ExpandAll(child)
        Next
    End Sub

    Private Shared Sub ApplyDepth(node As FolderPickerNode, depth As Integer)
        node.Depth = depth
        For Each child In node.Children
            ApplyDepth(child, depth + 1)
        Next
    End Sub

    Private Sub ScriptFolderPickerDialog_Loaded(sender As Object, e As RoutedEventArgs)
        FolderTree.Focus()
    End Sub

    Private Sub FolderTree_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        _selectedNode = TryCast(FolderTree.SelectedItem, FolderPickerNode)
        ' A root that is not a valid target can be highlighted but not confirmed.
        OkButton.IsEnabled = _selectedNode IsNot Nothing AndAlso _selectedNode.IsValidTarget
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs)
        If _selectedNode Is Nothing OrElse Not _selectedNode.IsValidTarget Then Return

        ' Nothing here means the root was chosen.
        SelectedFolderId = _selectedNode.FolderId
        DialogResult = True
        Close()
    End Sub

End Class
End Namespace
