' Provides a script repository editor with three parts: a folder tree, a grid listing the scripts
' in the selected folder, and a detail editor for a single script, all backed by calls on the
' admin connection. Each refresh rebuilds the tree from folder DTOs. Changing the folder reloads
' the grid, and selecting a single grid row fetches that script into the editor. The selected
' folder, the loaded script, the dirty flag, the loading flags and the version counters are shared
' by the handlers. Every action that would replace the editor's contents first goes through the
' save, discard or cancel prompt, and a negative answer aborts the action. The control also hooks
' the window procedure so that horizontal mouse-wheel messages scroll whichever pane is under the
' pointer.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Media
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Dialogs
Imports Alverix.Studio.Services

Namespace Shell
Partial Public Class ScriptsRepositoryControl
    Inherits UserControl

    ''' <summary>
    ''' Result of the folder picker. Cancelled is needed because a FolderId of Nothing is a valid
    ''' answer of its own, so Nothing alone cannot mean that the dialog was dismissed.
    ''' </summary>
    Private NotInheritable Class FolderPromptResult
        Public Property Cancelled As Boolean
        Public Property FolderId As Guid?
    End Class

    ''' <summary>
    ''' One node of the folder tree. It raises PropertyChanged for Depth, IndentMargin, IsExpanded
    ''' and IsSelected so that bindings follow changes made by code, such as expanding ancestors or
    ''' restoring a selection.
    ''' </summary>
    Private NotInheritable Class ScriptFolderNode
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Builds the synthetic root node. It has no FolderId, so SelectFolderById(Nothing) matches
        ''' it through Nullable.Equals, and PromptFolder leaves it out of the choices.
        ''' </summary>
        Public Sub New(name As String)
            FolderId = Nothing
            ParentFolderId = Nothing
            Me.Name = name
            SortOrder = 0
            IsRoot = True
        End Sub

        Public Sub New(dto As ScriptFolderDto)
            FolderId = dto.FolderId
            ParentFolderId = dto.ParentFolderId
            Name = dto.Name
            SortOrder = dto.SortOrder
        End Sub

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public ReadOnly Property FolderId As Guid?
        Public ReadOnly Property ParentFolderId As Guid?
        Public ReadOnly Property Name As String
        Public ReadOnly Property SortOrder As Integer
        Public ReadOnly Property IsRoot As Boolean
        Public ReadOnly Property Children As New ObservableCollection(Of ScriptFolderNode)
        Public Property Parent As ScriptFolderNode

        Private _depth As Integer
        ''' <summary>
        ''' Setting a new depth also raises IndentMargin, because that value is computed from Depth
        ''' and is never stored.
        ''' </summary>
        Public Property Depth As Integer
            Get
                Return _depth
            End Get
            Set(value As Integer)
                If _depth <> value Then
                    _depth = value
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Depth)))
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IndentMargin)))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Left indent is 22 units per level, with negative depths clamped to 0. For example, a
        ''' folder at depth 2 gets a left margin of 44.
        ''' </summary>
        Public ReadOnly Property IndentMargin As Thickness
            Get
                Return New Thickness(Math.Max(0, Depth) * 22, 0, 0, 0)
            End Get
        End Property

        Private _isExpanded As Boolean
        Public Property IsExpanded As Boolean
            Get
                Return _isExpanded
            End Get

            Set(value As Boolean)
                _isExpanded = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsExpanded)))
            End Set
        End Property

        Private _isSelected As Boolean
        Public Property IsSelected As Boolean
            Get
                Return _isSelected
            End Get

            Set(value As Boolean)
                If _isSelected <> value Then
                    _isSelected = value
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsSelected)))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Joins names upward through Parent with backslashes. A folder "Tools" under the root
        ''' yields "Scripts\Tools". The recursion stops at the first node that has no Parent.
        ''' </summary>
        Public ReadOnly Property Path As String
            Get
                If Parent Is Nothing Then
                    Return Name
                End If

                Return Parent.Path & "\" & Name
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Flat row shown in the script grid, copied from a summary DTO. The display properties format
    ''' values for the columns.
    ''' </summary>
    Private NotInheritable Class ScriptListRow
        Public Sub New(script As ScriptSummaryDto)
            ScriptId = script.ScriptId
            Name = script.Name
            ScriptType = script.ScriptType
            RunContext = script.RunContext
            ModifiedUtc = script.ModifiedUtc
        End Sub

        Public Property ScriptId As Guid
        Public Property Name As String = String.Empty
        Public Property ScriptType As String = String.Empty
        Public Property RunContext As String = String.Empty
        Public Property ModifiedUtc As DateTimeOffset

        Public ReadOnly Property RunContextDisplay As String
            Get
                ' The stored value "LoggedInUser", in any casing, is shown as "Logged in user".
                ' Any other value is shown as it is.
                If String.Equals(RunContext, "LoggedInUser", StringComparison.OrdinalIgnoreCase) Then
                    Return "Logged in user"
                End If
                Return RunContext
            End Get
        End Property

        Public ReadOnly Property ModifiedDisplay As String
            Get
                ' DateTimeOffset.MinValue is treated as "no date" and shows as an empty cell. Any
                ' other value is converted to local time and formatted with the current culture's
                ' short date and short time pattern ("g").
                If ModifiedUtc = DateTimeOffset.MinValue Then
                    Return String.Empty
                End If
                Return ModifiedUtc.LocalDateTime.ToString("g", System.Globalization.CultureInfo.CurrentCulture)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Window message for a horizontal mouse wheel. Its wheel delta is carried in the high word of
    ''' wParam.
    ''' </summary>
    Private Const WmMouseHWheel As Integer = &H20E

    Private ReadOnly _connection As StudioAdminConnection
    Private ReadOnly _permissions As StudioPermissionService
    Private ReadOnly _cancellationTokenProvider As Func(Of CancellationToken)
    ''' <summary>
    ''' Holds only the synthetic root node. The tree binds to it, and the real folders hang beneath
    ''' the root as Children.
    ''' </summary>
    Private ReadOnly _rootFolders As New ObservableCollection(Of ScriptFolderNode)
    Private ReadOnly _scripts As New ObservableCollection(Of ScriptListRow)
    ''' <summary>
    ''' Flat list of every node, root first, then the folders ordered by SortOrder and then by name.
    ''' Selection, expansion and the folder picker all search this list.
    ''' </summary>
    Private ReadOnly _allFolders As New List(Of ScriptFolderNode)
    Private _selectedFolder As ScriptFolderNode
    Private _selectedScript As ScriptDto
    Private _isLoadingEditor As Boolean
    Private _isLoadingFolderTree As Boolean
    Private _isLoadingScriptList As Boolean
    Private _hasLoadedRepository As Boolean
    Private _isRepositoryLoadInProgress As Boolean
    Private _isDirty As Boolean
    ''' <summary>
    ''' Incremented at the start of every script-list load, so that a response arriving after a
    ''' newer load has started is dropped.
    ''' </summary>
    Private _scriptListLoadVersion As Integer
    ''' <summary>
    ''' Incremented on every grid selection change, so that a change superseded while its save
    ''' prompt was open does not load a script.
    ''' </summary>
    Private _scriptSelectionChangeVersion As Integer
    Private _hwndSource As HwndSource
    Private _contentScrollViewer As ScrollViewer
    Private _scriptGridScrollViewer As ScrollViewer
    Private _folderTreeScrollViewer As ScrollViewer

    ''' <summary>
    ''' InitializeComponent has to run first, because every later statement touches named elements.
    ''' Permissions and editor state are applied immediately so the control never shows actions the
    ''' user cannot take.
    ''' </summary>
    Public Sub New(connection As StudioAdminConnection, permissions As StudioPermissionService, cancellationTokenProvider As Func(Of CancellationToken))
        InitializeComponent()

        _connection = connection
        _permissions = permissions
        _cancellationTokenProvider = cancellationTokenProvider
        FolderTree.ItemsSource = _rootFolders
        ScriptGrid.ItemsSource = _scripts

        ' The handler is registered with handledEventsToo set to True, so the line-number gutter
        ' follows the content's vertical scroll even when the TextBox's own ScrollViewer marks
        ' ScrollChanged as handled.
        ContentBox.AddHandler(ScrollViewer.ScrollChangedEvent, New ScrollChangedEventHandler(AddressOf ContentBox_ScrollChanged), True)
        AddHandler Loaded, AddressOf ScriptsRepositoryControl_Loaded
        AddHandler Unloaded, AddressOf ScriptsRepositoryControl_Unloaded

        ApplyPermissions()
        UpdateLineNumbers()
        UpdateEditorState()
    End Sub

    ''' <summary>
    ''' Synchronous wrapper around the save prompt for callers that cannot await. If the task has
    ''' not finished, for example during a save, a nested dispatcher frame keeps the UI pumping. A
    ''' continuation on the thread pool ends that frame, and then GetResult returns the answer or
    ''' rethrows the save's exception. When nothing is dirty, the task is already complete and no
    ''' frame is pushed.
    ''' </summary>
    Public Function ConfirmDiscardDirty() As Boolean
        Dim confirmTask = ConfirmSaveDiscardCancelAsync()
        If Not confirmTask.IsCompleted Then
            Dim frame = New System.Windows.Threading.DispatcherFrame()
            confirmTask.ContinueWith(Sub(t) frame.Continue = False, System.Threading.Tasks.TaskScheduler.Default)
            System.Windows.Threading.Dispatcher.PushFrame(frame)
        End If
        Return confirmTask.GetAwaiter().GetResult()
    End Function

    ''' <summary>
    ''' The scroll viewers are looked up again on every Loaded because templates can be reapplied.
    ''' The window hook is added only while none is held, and Unloaded clears it, so each
    ''' load/unload cycle adds and removes exactly one hook.
    ''' </summary>
    Private Sub ScriptsRepositoryControl_Loaded(sender As Object, e As RoutedEventArgs)
        _contentScrollViewer = FindVisualChild(Of ScrollViewer)(ContentBox)
        _scriptGridScrollViewer = FindVisualChild(Of ScrollViewer)(ScriptGrid)
        _folderTreeScrollViewer = FindVisualChild(Of ScrollViewer)(FolderTree)
        If _hwndSource IsNot Nothing Then Return

        _hwndSource = TryCast(PresentationSource.FromVisual(Me), HwndSource)
        If _hwndSource IsNot Nothing Then
            _hwndSource.AddHook(AddressOf ScriptsRepositoryControl_WndProc)
        End If
    End Sub

    Private Sub ScriptsRepositoryControl_Unloaded(sender As Object, e As RoutedEventArgs)
        If _hwndSource Is Nothing Then Return
        _hwndSource.RemoveHook(AddressOf ScriptsRepositoryControl_WndProc)
        _hwndSource = Nothing
    End Sub

    ''' <summary>
    ''' A wheel notch reports a delta of 120, so each notch scrolls 96 units: a delta of -240
    ''' scrolls by -192. The content box is checked first, then the grid, then the tree, and only
    ''' the first pane that is under the pointer and scrollable receives the message. Setting
    ''' handled stops further processing of the message. A zero delta leaves it unhandled.
    ''' </summary>
    Private Function ScriptsRepositoryControl_WndProc(hwnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr, ByRef handled As Boolean) As IntPtr
        If msg = WmMouseHWheel AndAlso ShouldHandleContentHorizontalMouseWheel() Then
            Dim delta = GetSignedHighWord(wParam)
            If delta <> 0 Then
                ScrollContentHorizontally(delta / 120 * 96)
                handled = True
            End If
        ElseIf msg = WmMouseHWheel AndAlso ShouldHandleScriptGridHorizontalMouseWheel() Then
            Dim delta = GetSignedHighWord(wParam)
            If delta <> 0 Then
                ScrollScriptGridHorizontally(delta / 120 * 96)
                handled = True
            End If
        ElseIf msg = WmMouseHWheel AndAlso ShouldHandleFolderTreeHorizontalMouseWheel() Then
            Dim delta = GetSignedHighWord(wParam)
            If delta <> 0 Then
                ScrollFolderTreeHorizontally(delta / 120 * 96)
                handled = True
            End If
        End If

        Return IntPtr.Zero
    End Function

    ''' <summary>
    ''' Rebuilds the whole tree from scratch. Siblings are added in SortOrder and then name order
    ''' because the loop walks the already ordered flat list. ToDictionary throws on a duplicate
    ''' FolderId, and the exception reaches the caller's catch. A folder whose parent is missing or
    ''' absent from the response is placed under the root. Expansion is restored only for ids passed
    ''' in, and depths are assigned last from root depth 0, so top-level folders get depth 1.
    ''' </summary>
    Private Sub BuildFolderTree(folders As IEnumerable(Of ScriptFolderDto), expandedFolderIds As HashSet(Of Guid))
        _rootFolders.Clear()
        _allFolders.Clear()

        Dim rootFolder = New ScriptFolderNode("Scripts") With {.IsExpanded = True}
        _rootFolders.Add(rootFolder)
        _allFolders.Add(rootFolder)

        Dim folderNodes = folders.
            Select(Function(item) New ScriptFolderNode(item)).
            ToDictionary(Function(item) item.FolderId)

        For Each folder In folderNodes.Values.OrderBy(Function(item) item.SortOrder).ThenBy(Function(item) item.Name, StringComparer.OrdinalIgnoreCase)
            _allFolders.Add(folder)
        Next

        For Each folder In _allFolders.Where(Function(item) Not item.IsRoot)
            If folder.ParentFolderId.HasValue AndAlso folderNodes.ContainsKey(folder.ParentFolderId.Value) Then
                folder.Parent = folderNodes(folder.ParentFolderId.Value)
                folder.Parent.Children.Add(folder)
            Else
                folder.Parent = rootFolder
                rootFolder.Children.Add(folder)
            End If

            If folder.FolderId.HasValue AndAlso expandedFolderIds IsNot Nothing AndAlso expandedFolderIds.Contains(folder.FolderId.Value) Then
                folder.IsExpanded = True
            End If
        Next

        For Each folder In _rootFolders
            ApplyFolderDepth(folder, 0)
        Next
    End Sub

    ''' <summary>
    ''' Raising _isLoadingEditor around the field writes stops the change handlers from calling
    ''' MarkDirty while the fields are being filled. The Finally block clears the flag even if a
    ''' write throws. Null values fall back to empty text, "PowerShell5" and "System", and unmatched
    ''' combo values fall back to the first item.
    ''' </summary>
    Private Sub PopulateEditor(script As ScriptDto)
        _isLoadingEditor = True
        Try
            ScriptNameBox.Text = If(script?.Name, String.Empty)
            DescriptionBox.Text = If(script?.Description, String.Empty)
            SelectComboValue(ScriptTypeBox, If(script?.ScriptType, "PowerShell5"))
            SelectComboValue(RunContextBox, If(script?.RunContext, "System"))
            CreatedByBox.Text = If(script?.CreatedBy, String.Empty)
            CreatedDateBox.Text = If(script?.CreatedDateText, String.Empty)
            ModifiedDateBox.Text = If(script?.ModifiedDateText, String.Empty)
            ContentBox.Text = If(script?.Content, String.Empty)

            _isDirty = False
            UpdateLineNumbers()
            UpdateEditorState()
        Finally
            _isLoadingEditor = False
        End Try
    End Sub

    ''' <summary>
    ''' _selectedScript is cleared before the blank DTO is shown, so the editor state then reports
    ''' that no script is loaded and MarkDirty ignores any later edits.
    ''' </summary>
    Private Sub ClearEditor()
        _selectedScript = Nothing
        PopulateEditor(New ScriptDto())
        _isDirty = False
        UpdateEditorState()
    End Sub

    Private Sub FolderTreeContextMenu_Opened(sender As Object, e As RoutedEventArgs)
        UpdateFolderContextMenu()
    End Sub

    ''' <summary>
    ''' Right-clicking a tree item selects it before the context menu opens, so the menu's enabled
    ''' state reflects that folder. Right-clicking empty space clears the folder selection.
    ''' </summary>
    Private Sub FolderTree_PreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim treeViewItem = FindVisualParent(Of TreeViewItem)(TryCast(e.OriginalSource, DependencyObject))
        If treeViewItem Is Nothing Then
            ClearFolderSelection()
            Return
        End If

        treeViewItem.Focus()
        treeViewItem.IsSelected = True
        e.Handled = True
    End Sub

    Private Sub ScriptGridContextMenu_Opened(sender As Object, e As RoutedEventArgs)
        UpdateScriptContextMenu()
    End Sub

    ''' <summary>
    ''' A right-click on a row that is already part of a multi-selection keeps that selection, so
    ''' menu actions apply to all the selected rows. A right-click on an unselected row makes that
    ''' row the only selection.
    ''' </summary>
    Private Sub ScriptGrid_PreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim row = FindVisualParent(Of DataGridRow)(TryCast(e.OriginalSource, DependencyObject))
        If row Is Nothing Then Return

        row.Focus()
        If Not row.IsSelected Then
            ScriptGrid.SelectedItems.Clear()
            row.IsSelected = True
        End If
    End Sub

    ''' <summary>
    ''' Reverts the fields to the last loaded or saved copy of the script. PopulateEditor also
    ''' resets the dirty flag.
    ''' </summary>
    Private Sub DiscardButton_Click(sender As Object, e As RoutedEventArgs)
        If _selectedScript Is Nothing Then Return
        PopulateEditor(_selectedScript)
    End Sub

    Private Sub EditorFieldChanged(sender As Object, e As EventArgs)
        MarkDirty()
    End Sub

    Private Sub ContentBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        UpdateLineNumbers()
        MarkDirty()
    End Sub

    ''' <summary>
    ''' Keeps the gutter's vertical offset equal to the content's, so each line number stays beside
    ''' its line.
    ''' </summary>
    Private Sub ContentBox_ScrollChanged(sender As Object, e As ScrollChangedEventArgs)
        LineNumberScrollViewer.ScrollToVerticalOffset(e.VerticalOffset)
    End Sub

    ''' <summary>
    ''' Looks up the ScrollViewer lazily if Loaded ran before the template existed. A
    ''' ScrollableWidth of 0.5 or less counts as not scrollable, so sub-pixel overflow does not
    ''' capture the wheel.
    ''' </summary>
    Private Function ShouldHandleContentHorizontalMouseWheel() As Boolean
        If ContentBox Is Nothing OrElse Not ContentBox.IsMouseOver Then Return False

        If _contentScrollViewer Is Nothing Then
            _contentScrollViewer = FindVisualChild(Of ScrollViewer)(ContentBox)
        End If

        Return _contentScrollViewer IsNot Nothing AndAlso _contentScrollViewer.ScrollableWidth > 0.5
    End Function

    Private Sub ScrollContentHorizontally(delta As Double)
        If _contentScrollViewer Is Nothing Then Return

        ' Clamps the target offset to the range 0 to ScrollableWidth. For example, an offset of
        ' 50, a width of 100 and a delta of 96 give 100.
        Dim newOffset = Math.Max(0, Math.Min(_contentScrollViewer.ScrollableWidth, _contentScrollViewer.HorizontalOffset + delta))
        _contentScrollViewer.ScrollToHorizontalOffset(newOffset)
    End Sub

    ''' <summary>
    ''' Same test as for the content box, applied to the script grid's internal ScrollViewer.
    ''' </summary>
    Private Function ShouldHandleScriptGridHorizontalMouseWheel() As Boolean
        If ScriptGrid Is Nothing OrElse Not ScriptGrid.IsMouseOver Then Return False

        If _scriptGridScrollViewer Is Nothing Then
            _scriptGridScrollViewer = FindVisualChild(Of ScrollViewer)(ScriptGrid)
        End If

        Return _scriptGridScrollViewer IsNot Nothing AndAlso _scriptGridScrollViewer.ScrollableWidth > 0.5
    End Function

    Private Sub ScrollScriptGridHorizontally(delta As Double)
        If _scriptGridScrollViewer Is Nothing Then Return

        Dim newOffset = Math.Max(0, Math.Min(_scriptGridScrollViewer.ScrollableWidth, _scriptGridScrollViewer.HorizontalOffset + delta))
        _scriptGridScrollViewer.ScrollToHorizontalOffset(newOffset)
    End Sub

    ''' <summary>
    ''' Same test as for the content box, applied to the folder tree's internal ScrollViewer.
    ''' </summary>
    Private Function ShouldHandleFolderTreeHorizontalMouseWheel() As Boolean
        If FolderTree Is Nothing OrElse Not FolderTree.IsMouseOver Then Return False

        If _folderTreeScrollViewer Is Nothing Then
            _folderTreeScrollViewer = FindVisualChild(Of ScrollViewer)(FolderTree)
        End If

        Return _folderTreeScrollViewer IsNot Nothing AndAlso _folderTreeScrollViewer.ScrollableWidth > 0.5
    End Function

    Private Sub ScrollFolderTreeHorizontally(delta As Double)
        If _folderTreeScrollViewer Is Nothing Then Return

        Dim newOffset = Math.Max(0, Math.Min(_folderTreeScrollViewer.ScrollableWidth, _folderTreeScrollViewer.HorizontalOffset + delta))
        _folderTreeScrollViewer.ScrollToHorizontalOffset(newOffset)
    End Sub

    ''' <summary>
    ''' Edits count as changes only for a persisted script, one with a non-empty id, and only when
    ''' the edit does not come from PopulateEditor's own writes.
    ''' </summary>
    Private Sub MarkDirty()
        If _isLoadingEditor OrElse _selectedScript Is Nothing OrElse _selectedScript.ScriptId = Guid.Empty Then Return
        _isDirty = True
        UpdateEditorState()
    End Sub

    ''' <summary>
    ''' TextBox.LineCount can be -1 before layout, so the count is floored at 1. Three lines of text
    ''' produce the gutter text "1", "2", "3" joined by newlines.
    ''' </summary>
    Private Sub UpdateLineNumbers()
        Dim lineCount = Math.Max(1, ContentBox.LineCount)
        LineNumbersText.Text = String.Join(Environment.NewLine, Enumerable.Range(1, lineCount).Select(Function(number) number.ToString(System.Globalization.CultureInfo.InvariantCulture)))
    End Sub

    ''' <summary>
    ''' Recomputes every toolbar button's enabled state from the current selection, permissions and
    ''' dirty flag. Rename and Duplicate need exactly one selected row, Move and Delete need at
    ''' least one, and Save needs a loaded script, edit rights and unsaved changes. The context
    ''' menus are refreshed as well, so they never disagree with the toolbar.
    ''' </summary>
    Private Sub UpdateEditorState()
        Dim hasFolder = _selectedFolder IsNot Nothing
        Dim canMutateSelectedFolder = hasFolder AndAlso Not _selectedFolder.IsRoot AndAlso _selectedFolder.FolderId.HasValue
        Dim hasScript = _selectedScript IsNot Nothing AndAlso _selectedScript.ScriptId <> Guid.Empty
        Dim selectedScriptCount = GetSelectedScriptRows().Count
        Dim canEditDetails = hasScript AndAlso CanEditScripts()

        NewScriptButton.IsEnabled = hasFolder AndAlso CanCreateScripts()
        RenameScriptButton.IsEnabled = selectedScriptCount = 1 AndAlso CanEditScripts()
        DuplicateScriptButton.IsEnabled = selectedScriptCount = 1 AndAlso CanCreateScripts()
        MoveScriptButton.IsEnabled = selectedScriptCount > 0 AndAlso CanEditScripts()
        DeleteScriptButton.IsEnabled = selectedScriptCount > 0 AndAlso CanDeleteScripts()
        EditorFormRoot.IsEnabled = canEditDetails
        SaveButton.IsEnabled = canEditDetails AndAlso _isDirty
        DiscardButton.IsEnabled = hasScript AndAlso _isDirty

        UpdateFolderContextMenu()
        UpdateScriptContextMenu()
    End Sub

    ''' <summary>
    ''' Visibility depends only on permissions, and in this control it is set only from the
    ''' constructor. Enabled state is handled separately by UpdateEditorState.
    ''' </summary>
    Private Sub ApplyPermissions()
        NewScriptButton.Visibility = If(CanCreateScripts(), Visibility.Visible, Visibility.Collapsed)
        RenameScriptButton.Visibility = If(CanEditScripts(), Visibility.Visible, Visibility.Collapsed)
        DuplicateScriptButton.Visibility = If(CanCreateScripts(), Visibility.Visible, Visibility.Collapsed)
        MoveScriptButton.Visibility = If(CanEditScripts(), Visibility.Visible, Visibility.Collapsed)
        DeleteScriptButton.Visibility = If(CanDeleteScripts(), Visibility.Visible, Visibility.Collapsed)

        UpdateFolderContextMenu()
        UpdateScriptContextMenu()
    End Sub

    ''' <summary>
    ''' Folder items are hidden entirely without folder-management rights. Rename, Move and Delete
    ''' also need a real folder selected, meaning neither the root nor a node without an id, while
    ''' New works under any selection, including none.
    ''' </summary>
    Private Sub UpdateFolderContextMenu()
        Dim canManage = CanManageFolders()
        Dim canMutateSelectedFolder = _selectedFolder IsNot Nothing AndAlso Not _selectedFolder.IsRoot AndAlso _selectedFolder.FolderId.HasValue

        FolderMenuNew.Visibility = If(canManage, Visibility.Visible, Visibility.Collapsed)
        FolderMenuEditSeparator.Visibility = If(canManage, Visibility.Visible, Visibility.Collapsed)
        FolderMenuRename.Visibility = If(canManage, Visibility.Visible, Visibility.Collapsed)
        FolderMenuMove.Visibility = If(canManage, Visibility.Visible, Visibility.Collapsed)
        FolderMenuDelete.Visibility = If(canManage, Visibility.Visible, Visibility.Collapsed)

        FolderMenuNew.IsEnabled = canManage
        FolderMenuRename.IsEnabled = canMutateSelectedFolder AndAlso canManage
        FolderMenuMove.IsEnabled = canMutateSelectedFolder AndAlso canManage
        FolderMenuDelete.IsEnabled = canMutateSelectedFolder AndAlso canManage
    End Sub

    ''' <summary>
    ''' The script menu uses the same selection-count rules as the toolbar. Refresh needs only a
    ''' selected folder, and the separator appears whenever any edit or create item is visible.
    ''' </summary>
    Private Sub UpdateScriptContextMenu()
        Dim hasFolder = _selectedFolder IsNot Nothing
        Dim selectedScriptCount = GetSelectedScriptRows().Count
        Dim canCreate = CanCreateScripts()
        Dim canEdit = CanEditScripts()
        Dim canDelete = CanDeleteScripts()

        ScriptMenuNew.Visibility = If(canCreate, Visibility.Visible, Visibility.Collapsed)
        ScriptMenuEditSeparator.Visibility = If(canEdit OrElse canCreate, Visibility.Visible, Visibility.Collapsed)
        ScriptMenuRename.Visibility = If(canEdit, Visibility.Visible, Visibility.Collapsed)
        ScriptMenuDuplicate.Visibility = If(canCreate, Visibility.Visible, Visibility.Collapsed)
        ScriptMenuMove.Visibility = If(canEdit, Visibility.Visible, Visibility.Collapsed)
        ScriptMenuDelete.Visibility = If(canDelete, Visibility.Visible, Visibility.Collapsed)

        ScriptMenuNew.IsEnabled = hasFolder AndAlso canCreate
        ScriptMenuRename.IsEnabled = selectedScriptCount = 1 AndAlso canEdit
        ScriptMenuDuplicate.IsEnabled = selectedScriptCount = 1 AndAlso canCreate
        ScriptMenuMove.IsEnabled = selectedScriptCount > 0 AndAlso canEdit
        ScriptMenuDelete.IsEnabled = selectedScriptCount > 0 AndAlso canDelete
        ScriptMenuRefresh.IsEnabled = hasFolder
    End Sub

    Private Function GetSelectedScriptRows() As List(Of ScriptListRow)
        Return ScriptGrid.SelectedItems.OfType(Of ScriptListRow)().ToList()
    End Function

    ''' <summary>
    ''' True when the user has unsaved edits, a loaded script, or any grid selection. Background
    ''' loads use it to avoid replacing what the user is working on.
    ''' </summary>
    Private Function HasUserScriptState() As Boolean
        Return _isDirty OrElse _selectedScript IsNot Nothing OrElse ScriptGrid.SelectedItems.Count > 0 OrElse ScriptGrid.SelectedItem IsNot Nothing
    End Function

    Private Function CanManageFolders() As Boolean
        Return _permissions IsNot Nothing AndAlso _permissions.HasPermission("scripts.manage_folders")
    End Function

    Private Function CanCreateScripts() As Boolean
        Return _permissions IsNot Nothing AndAlso _permissions.HasPermission("scripts.create")
    End Function

    Private Function CanEditScripts() As Boolean
        Return _permissions IsNot Nothing AndAlso _permissions.HasPermission("scripts.edit")
    End Function

    Private Function CanDeleteScripts() As Boolean
        Return _permissions IsNot Nothing AndAlso _permissions.HasPermission("scripts.delete")
    End Function

    ''' <summary>
    ''' A missing provider yields CancellationToken.None. Otherwise the provider is called for every
    ''' request, so each operation uses the token current at that moment.
    ''' </summary>
    Private Function GetCancellationToken() As CancellationToken
        If _cancellationTokenProvider Is Nothing Then Return CancellationToken.None
        Return _cancellationTokenProvider.Invoke()
    End Function

    ''' <summary>
    ''' Returns the trimmed input, or an empty string on cancel. Callers treat a blank result as
    ''' cancel, so an empty entry and a dismissed dialog behave the same.
    ''' </summary>
    Private Function PromptText(title As String, message As String, defaultValue As String) As String
        Dim dialog = New AlverixInputDialog(title, message, defaultValue) With {
            .Owner = Window.GetWindow(Me)
        }
        If Not dialog.ShowDialog().GetValueOrDefault(False) Then
            Return String.Empty
        End If
        Return If(dialog.InputText, String.Empty).Trim()
    End Function

    ''' <summary>
    ''' Offers every real folder, leaving out the root node, with its parent id so the dialog can
    ''' show the hierarchy. The excluded id and the root option are passed through to the dialog.
    ''' </summary>
    Private Function PromptFolder(title As String, message As String, allowRootSelection As Boolean, excludedFolderId As Guid?) As FolderPromptResult
        Dim folders = _allFolders.
            Where(Function(item) item.FolderId.HasValue).
            Select(Function(item) New ScriptFolderMoveTarget With {.FolderId = item.FolderId.Value, .ParentFolderId = item.ParentFolderId, .Name = item.Name}).
            ToList()
        Dim dialog = New ScriptFolderPickerDialog(title, message, folders, allowRootSelection, excludedFolderId) With {
            .Owner = Window.GetWindow(Me)
        }

        If Not dialog.ShowDialog().GetValueOrDefault(False) Then
            Return New FolderPromptResult With {.Cancelled = True}
        End If

        Return New FolderPromptResult With {.FolderId = dialog.SelectedFolderId}
    End Function

    ''' <summary>
    ''' The affirmative button is always labelled "Delete", and only a Yes result counts as
    ''' confirmation. Closing the dialog any other way returns False.
    ''' </summary>
    Private Function Confirm(title As String, message As String) As Boolean
        Dim dialog = New AlverixMessageDialog(title, message, AlverixDialogIcon.Warning, AlverixDialogButtons.YesNo, "Delete", "Cancel") With {
            .Owner = Window.GetWindow(Me)
        }
        dialog.ShowDialog()
        Return dialog.Result = AlverixDialogResult.Yes
    End Function

    ''' <summary>
    ''' A blank or whitespace message is replaced with a generic failure text, so the dialog is
    ''' never empty.
    ''' </summary>
    Private Sub ShowError(title As String, message As String)
        Dim dialog = New AlverixMessageDialog(title, If(String.IsNullOrWhiteSpace(message), "The operation failed.", message), AlverixDialogIcon.Error, AlverixDialogButtons.OK, "", "") With {
            .Owner = Window.GetWindow(Me)
        }
        dialog.ShowDialog()
    End Sub

    ''' <summary>
    ''' Clears every node's selection first, so at most one node stays marked. An id of Nothing
    ''' matches the root. An unknown id leaves nothing selected. Ancestors are expanded so the
    ''' selected node is visible.
    ''' </summary>
    Private Sub SelectFolderById(folderId As Guid?)
        ClearFolderSelection()
        Dim folder = _allFolders.FirstOrDefault(Function(item) Nullable.Equals(item.FolderId, folderId))
        If folder Is Nothing Then Return
        ExpandAncestors(folder)
        folder.IsSelected = True
        _selectedFolder = folder
    End Sub

    Private Sub ClearFolderSelection()
        For Each folder In _allFolders
            folder.IsSelected = False
        Next

        _selectedFolder = Nothing
    End Sub

    ''' <summary>
    ''' Captures the ids of expanded real folders so a rebuild can restore them. The root is always
    ''' rebuilt expanded and needs no id.
    ''' </summary>
    Private Function GetExpandedFolderIds() As HashSet(Of Guid)
        Return New HashSet(Of Guid)(_allFolders.Where(Function(item) item.IsExpanded AndAlso item.FolderId.HasValue).Select(Function(item) item.FolderId.Value))
    End Function

    ''' <summary>
    ''' Walks up through Parent and expands the starting node as well as every ancestor up to the
    ''' root.
    ''' </summary>
    Private Shared Sub ExpandAncestors(node As ScriptFolderNode)
        Dim current = node
        While current IsNot Nothing
            current.IsExpanded = True
            current = current.Parent
        End While
    End Sub

    Private Shared Sub ApplyFolderDepth(node As ScriptFolderNode, depth As Integer)
        node.Depth = depth
        For Each child In node.Children
            ApplyFolderDepth(child, depth + 1)
        Next
    End Sub

    ''' <summary>
    ''' Setting SelectedItem raises ScriptGrid_SelectionChanged, and that handler loads the row into
    ''' the editor. An unknown id sets the selection to Nothing.
    ''' </summary>
    Private Sub SelectScriptById(scriptId As Guid)
        ScriptGrid.SelectedItem = _scripts.FirstOrDefault(Function(item) item.ScriptId = scriptId)
    End Sub

    ''' <summary>
    ''' Matches the item's text case-insensitively and stops at the first match. If nothing matches,
    ''' the first item is selected rather than leaving the combo empty.
    ''' </summary>
    Private Shared Sub SelectComboValue(combo As ComboBox, value As String)
        For Each item As ComboBoxItem In combo.Items
            If String.Equals(Convert.ToString(item.Content, System.Globalization.CultureInfo.InvariantCulture), value, StringComparison.OrdinalIgnoreCase) Then
                combo.SelectedItem = item
                Return
            End If
        Next
        combo.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Appending "" turns a missing selection into an empty string instead of Nothing.
    ''' </summary>
    Private Shared Function GetComboValue(combo As ComboBox) As String
        Dim selected = TryCast(combo.SelectedItem, ComboBoxItem)
        Return Convert.ToString(selected?.Content, System.Globalization.CultureInfo.InvariantCulture) & ""
    End Function

    ''' <summary>
    ''' Starts at the element itself and walks up the visual tree, so clicking directly on a
    ''' TreeViewItem or DataGridRow also finds it.
    ''' </summary>
    Private Shared Function FindVisualParent(Of T As DependencyObject)(child As DependencyObject) As T
        Dim current = child
        While current IsNot Nothing
            Dim match = TryCast(current, T)
            If match IsNot Nothing Then Return match
            current = VisualTreeHelper.GetParent(current)
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' Depth-first search over descendants only, never the parent itself. The first match in
    ''' visual-tree order is returned.
    ''' </summary>
    Private Shared Function FindVisualChild(Of T As DependencyObject)(parent As DependencyObject) As T
        If parent Is Nothing Then Return Nothing
        For index = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
            Dim child = VisualTreeHelper.GetChild(parent, index)
            Dim match = TryCast(child, T)
            If match IsNot Nothing Then Return match
            match = FindVisualChild(Of T)(child)
            If match IsNot Nothing Then Return match
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Takes bits 16 to 31 and sign-extends them. For example, a wParam of &amp;HFF880000 gives
    ''' &amp;HFF88, which is at least &amp;H8000 and so becomes 65416 - 65536 = -120.
    ''' </summary>
    Private Shared Function GetSignedHighWord(value As IntPtr) As Integer
        Dim word = CInt((value.ToInt64() >> 16) And &HFFFFL)
        If word >= &H8000 Then
            word -= &H10000
        End If
        Return word
    End Function

    ''' <summary>
    ''' Performs the first load only, skipping it when a load is already running or the user already
    ''' has script state. It calls the refresh with prompting off.
    ''' </summary>
    Public Async Function LoadAsync(Optional promptForUnsavedChanges As Boolean = True) As Task
        If Not _hasLoadedRepository AndAlso Not _isRepositoryLoadInProgress AndAlso Not HasUserScriptState() Then
            _isRepositoryLoadInProgress = True
            Try
                Await RefreshRepositoryAsync(False)
            Finally
                _isRepositoryLoadInProgress = False
            End Try
        End If
    End Function

    ''' <summary>
    ''' With prompting on, the refresh always proceeds after the save prompt. With prompting off, it
    ''' runs only if nothing has loaded yet and the user has no script state. If the user gains
    ''' script state while the folders are being fetched, the refresh stops before rebuilding. After
    ''' a rebuild, the previous folder is reselected, falling back to the root. The script list
    ''' reload then skips clearing only when the user had no state beforehand.
    ''' </summary>
    Private Async Function RefreshRepositoryAsync(Optional promptForUnsavedChanges As Boolean = True) As Task
        If (promptForUnsavedChanges OrElse Not _hasLoadedRepository) AndAlso (promptForUnsavedChanges OrElse Not HasUserScriptState()) Then
            Dim canRefresh = Not promptForUnsavedChanges OrElse Await ConfirmSaveDiscardCancelAsync()
            Dim hadUserScriptState = canRefresh AndAlso HasUserScriptState()
            If canRefresh Then
                StatusText.Text = "Loading scripts..."
                Try
                    Dim selectedFolderId = _selectedFolder?.FolderId
                    Dim expandedFolderIds = GetExpandedFolderIds()
                    Dim folders = Await _connection.GetScriptFoldersAsync(GetCancellationToken())
                    ' Guards against a selection the user made while the request was awaited: a
                    ' refresh that began with no user state must not wipe the new state.
                    If Not hadUserScriptState AndAlso HasUserScriptState() Then Return

                    ' The flag stops FolderTree_SelectedItemChanged from reacting to the selection
                    ' changes the rebuild itself causes.
                    _isLoadingFolderTree = True
                    Try
                        BuildFolderTree(If(folders.Folders, New List(Of ScriptFolderDto)()), expandedFolderIds)
                        SelectFolderById(selectedFolderId)
                        If _selectedFolder Is Nothing AndAlso _allFolders.Count > 0 Then
                            _selectedFolder = If(_allFolders.FirstOrDefault(Function(item) item.IsRoot), _allFolders(0))
                            _selectedFolder.IsSelected = True
                        End If
                    Finally
                        _isLoadingFolderTree = False
                    End Try

                    Await LoadScriptsForSelectedFolderAsync(True, Not hadUserScriptState)
                    _hasLoadedRepository = True
                    StatusText.Text = "Scripts loaded."
                Catch ex As Exception
                    ShowError("Scripts", ex.Message)
                    StatusText.Text = "Scripts could not be loaded."
                End Try
            End If
        End If
    End Function

    ''' <summary>
    ''' Fetches the scripts of the folder that was selected when the call began. The result is
    ''' dropped if a newer load started or the folder changed during the await. With both flags set,
    ''' the result is also dropped when the user has script state. Rows are de-duplicated by
    ''' ScriptId, keeping the first. With no folder selected, the list is simply cleared under the
    ''' same checks.
    ''' </summary>
    Private Async Function LoadScriptsForSelectedFolderAsync(Optional shouldClearEditor As Boolean = True, Optional shouldSkipIfUserState As Boolean = False) As Task
        Dim loadVersion = Interlocked.Increment(_scriptListLoadVersion)
        Dim folder = _selectedFolder
        If folder Is Nothing Then
            If loadVersion = _scriptListLoadVersion AndAlso (Not shouldSkipIfUserState OrElse Not shouldClearEditor OrElse Not HasUserScriptState()) Then
                _scripts.Clear()
                If shouldClearEditor Then ClearEditor()
            End If
            Return
        End If

        Dim scripts = Await _connection.GetScriptsAsync(folder.FolderId, GetCancellationToken())
        If loadVersion <> _scriptListLoadVersion OrElse Not Object.ReferenceEquals(folder, _selectedFolder) Then Return
        If shouldSkipIfUserState AndAlso shouldClearEditor AndAlso HasUserScriptState() Then Return

        ' Clearing and refilling the grid raises SelectionChanged, and this flag makes that
        ' handler ignore those events.
        _isLoadingScriptList = True
        Try
            _scripts.Clear()
            If shouldClearEditor Then ClearEditor()
            Dim seenScriptIds As New HashSet(Of Guid)()
            For Each script In If(scripts.Scripts, New List(Of ScriptSummaryDto)())
                If seenScriptIds.Add(script.ScriptId) Then
                    _scripts.Add(New ScriptListRow(script))
                End If
            Next
        Finally
            _isLoadingScriptList = False
        End Try
    End Function

    ''' <summary>
    ''' The fetched script is applied only if exactly that row is still the single selection once
    ''' the request returns. Otherwise the response is discarded.
    ''' </summary>
    Private Async Function LoadSelectedScriptAsync(scriptId As Guid) As Task
        Dim response = Await _connection.GetScriptAsync(scriptId, GetCancellationToken())
        Dim currentRows = GetSelectedScriptRows()
        If currentRows.Count <> 1 OrElse currentRows(0).ScriptId <> scriptId Then Return
        _selectedScript = response.Script
        PopulateEditor(_selectedScript)
    End Function

    ''' <summary>
    ''' Copies every editor field into the loaded DTO, saves it, and then replaces the DTO with the
    ''' server's copy. It returns True when there is nothing to save, and False after showing an
    ''' error, so callers of the prompt abort on a failed save.
    ''' </summary>
    Private Async Function SaveCurrentScriptAsync() As Task(Of Boolean)
        If _selectedScript Is Nothing OrElse _selectedScript.ScriptId = Guid.Empty Then Return True

        Try
            _selectedScript.Name = ScriptNameBox.Text
            _selectedScript.Description = DescriptionBox.Text
            _selectedScript.ScriptType = GetComboValue(ScriptTypeBox)
            _selectedScript.RunContext = GetComboValue(RunContextBox)
            _selectedScript.CreatedBy = CreatedByBox.Text
            _selectedScript.CreatedDateText = CreatedDateBox.Text
            _selectedScript.ModifiedDateText = ModifiedDateBox.Text
            _selectedScript.Content = ContentBox.Text

            Dim response = Await _connection.SaveScriptAsync(_selectedScript, GetCancellationToken())
            _selectedScript = response.Script
            Dim savedScriptId = If(_selectedScript Is Nothing, Guid.Empty, _selectedScript.ScriptId)
            _isDirty = False
            UpdateEditorState()
            ' The list reloads without clearing the editor, and the single row selected before
            ' the reload is selected again. When that is the saved row, ScriptGrid_SelectionChanged
            ' takes the same-script shortcut instead of loading the script again.
            Dim rowsBeforeReload = GetSelectedScriptRows()
            Dim reselectScriptId = If(rowsBeforeReload.Count = 1, rowsBeforeReload(0).ScriptId, savedScriptId)
            Await LoadScriptsForSelectedFolderAsync(False, False)
            SelectScriptById(reselectScriptId)
            StatusText.Text = "Script saved."
            Return True
        Catch ex As Exception
            ShowError("Save Script", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resolves immediately when nothing is dirty. Cancel, or closing the dialog, returns False.
    ''' Save returns the save's outcome. Discard only clears the dirty flag and leaves the edited
    ''' text in place until something repopulates the editor.
    ''' </summary>
    Private Async Function ConfirmSaveDiscardCancelAsync() As Task(Of Boolean)
        If Not _isDirty Then Return True

        Dim dialog = New AlverixMessageDialog("Unsaved Script", "Save changes before continuing?", AlverixDialogIcon.Question, AlverixDialogButtons.YesNoCancel, "Save", "Discard") With {
            .Owner = Window.GetWindow(Me)
        }
        dialog.ShowDialog()
        If dialog.Result = AlverixDialogResult.Cancel OrElse dialog.Result = AlverixDialogResult.None Then
            Return False
        End If

        If dialog.Result = AlverixDialogResult.Yes Then
            Return Await SaveCurrentScriptAsync()
        End If

        _isDirty = False
        Return True
    End Function


    ''' <summary>
    ''' Explicit refresh, with the unsaved-change prompt on.
    ''' </summary>
    Private Async Sub RefreshFolderMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Await RefreshRepositoryAsync()
    End Sub

    ''' <summary>
    ''' Ignores selection changes that the tree rebuild or the cancel path below make themselves.
    ''' </summary>
    Private Async Sub FolderTree_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        If _isLoadingFolderTree Then Return
        ' On cancel, the tree selection returns to the previous folder, and _selectedFolder and
        ' the script list stay on it.
        If Not Await ConfirmSaveDiscardCancelAsync() Then
            Dim previousFolder = _selectedFolder
            _isLoadingFolderTree = True
            Try
                ClearFolderSelection()
                If previousFolder IsNot Nothing Then previousFolder.IsSelected = True
                _selectedFolder = previousFolder
            Finally
                _isLoadingFolderTree = False
            End Try
            e.Handled = True
            Return
        End If

        ' Any non-node selection, or no selection, yields Nothing, and the load then clears the
        ' list and the editor.
        _selectedFolder = TryCast(FolderTree.SelectedItem, ScriptFolderNode)
        Try
            Await LoadScriptsForSelectedFolderAsync()
        Catch ex As Exception
            ShowError("Scripts", ex.Message)
        End Try
        UpdateEditorState()
    End Sub

    ''' <summary>
    ''' Reselecting the script that is already loaded only refreshes button state, without prompting
    ''' or fetching. Once the awaited prompt finishes, a newer selection change wins. The rows are
    ''' read again because the selection may have moved, and anything other than exactly one row
    ''' clears the editor.
    ''' </summary>
    Private Async Sub ScriptGrid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If _isLoadingScriptList Then Return
        Dim selectionChangeVersion = Interlocked.Increment(_scriptSelectionChangeVersion)
        Dim selectedRows = GetSelectedScriptRows()
        If selectedRows.Count = 1 AndAlso _selectedScript IsNot Nothing AndAlso selectedRows(0).ScriptId = _selectedScript.ScriptId Then
            UpdateEditorState()
            Return
        End If

        If Not Await ConfirmSaveDiscardCancelAsync() OrElse selectionChangeVersion <> _scriptSelectionChangeVersion Then Return
        selectedRows = GetSelectedScriptRows()
        If selectedRows.Count <> 1 Then
            ClearEditor()
            Return
        End If
        Try
            Await LoadSelectedScriptAsync(selectedRows(0).ScriptId)
        Catch ex As Exception
            ShowError("Scripts", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The new folder is created under the selected folder. The root and an empty selection both
    ''' pass Nothing as the parent.
    ''' </summary>
    Private Async Sub NewFolderMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Await CreateFolderAsync(_selectedFolder?.FolderId)
    End Sub

    ''' <summary>
    ''' Creates the folder, refreshes with prompting on, and then selects the new folder by the id
    ''' the server returned.
    ''' </summary>
    Private Async Function CreateFolderAsync(parentId As Guid?) As Task
        Dim folderName = PromptText("New Folder", "Folder name:", "New Folder")
        If String.IsNullOrWhiteSpace(folderName) Then Return

        Try
            Dim response = Await _connection.CreateScriptFolderAsync(parentId, folderName, GetCancellationToken())
            Await RefreshRepositoryAsync()
            If response.Folder IsNot Nothing Then SelectFolderById(response.Folder.FolderId)
        Catch ex As Exception
            ShowError("Create Folder", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The guards match the menu's enabled rule: only a real folder can be renamed. Selection
    ''' afterwards follows the id in the response.
    ''' </summary>
    Private Async Sub RenameFolderMenuItem_Click(sender As Object, e As RoutedEventArgs)
        If _selectedFolder Is Nothing OrElse _selectedFolder.IsRoot OrElse Not _selectedFolder.FolderId.HasValue Then Return

        Dim folderName = PromptText("Rename Folder", "Folder name:", _selectedFolder.Name)
        If String.IsNullOrWhiteSpace(folderName) Then Return

        Try
            Dim response = Await _connection.RenameScriptFolderAsync(_selectedFolder.FolderId.Value, folderName, GetCancellationToken())
            Await RefreshRepositoryAsync()
            If response.Folder IsNot Nothing Then SelectFolderById(response.Folder.FolderId)
        Catch ex As Exception
            ShowError("Rename Folder", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The folder being moved is passed as the excluded id, and the root is offered as a
    ''' destination.
    ''' </summary>
    Private Async Sub MoveFolderMenuItem_Click(sender As Object, e As RoutedEventArgs)
        If _selectedFolder Is Nothing OrElse _selectedFolder.IsRoot OrElse Not _selectedFolder.FolderId.HasValue Then Return

        Dim target = PromptFolder("Move Folder", "Select the destination folder.", True, _selectedFolder.FolderId)
        If target.Cancelled Then Return

        Try
            Dim response = Await _connection.MoveScriptFolderAsync(_selectedFolder.FolderId.Value, target.FolderId, GetCancellationToken())
            Await RefreshRepositoryAsync()
            If response.Folder IsNot Nothing Then SelectFolderById(response.Folder.FolderId)
        Catch ex As Exception
            ShowError("Move Folder", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' OrElse short-circuits, so the confirmation appears only when a real folder is selected.
    ''' </summary>
    Private Async Sub DeleteFolderMenuItem_Click(sender As Object, e As RoutedEventArgs)
        If _selectedFolder Is Nothing OrElse _selectedFolder.IsRoot OrElse Not _selectedFolder.FolderId.HasValue OrElse
           Not Confirm("Delete Folder", $"Delete folder '{_selectedFolder.Name}' and all subfolders and scripts inside it? This cannot be undone.") Then
            Return
        End If

        Try
            Await _connection.DeleteScriptFolderAsync(_selectedFolder.FolderId.Value, GetCancellationToken())
            Await RefreshRepositoryAsync()
        Catch ex As Exception
            ShowError("Delete Folder", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The prompt runs before the name prompt, so a cancel leaves everything as it was. The script
    ''' is created with type "PowerShell5" and context "System". The reload clears the editor, and
    ''' selecting the new row then loads it through SelectionChanged.
    ''' </summary>
    Private Async Sub NewScriptButton_Click(sender As Object, e As RoutedEventArgs)
        If _selectedFolder Is Nothing Then Return
        If Not Await ConfirmSaveDiscardCancelAsync() Then Return

        Dim scriptName = PromptText("New Script", "Script name:", "New Script")
        If String.IsNullOrWhiteSpace(scriptName) Then Return

        Try
            Dim response = Await _connection.CreateScriptAsync(_selectedFolder.FolderId, scriptName, "PowerShell5", "System", GetCancellationToken())
            Await LoadScriptsForSelectedFolderAsync(True, False)
            If response.Script IsNot Nothing Then SelectScriptById(response.Script.ScriptId)
        Catch ex As Exception
            ShowError("New Script", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The row is captured before the save prompt, so the rename targets the row selected when the
    ''' command began.
    ''' </summary>
    Private Async Sub RenameScriptButton_Click(sender As Object, e As RoutedEventArgs)
        Dim selectedScripts = GetSelectedScriptRows()
        If selectedScripts.Count <> 1 Then Return

        Dim selectedScript = selectedScripts(0)
        If Not Await ConfirmSaveDiscardCancelAsync() Then Return
        Dim scriptName = PromptText("Rename Script", "Script name:", selectedScript.Name)
        If String.IsNullOrWhiteSpace(scriptName) Then Return

        Try
            Dim response = Await _connection.RenameScriptAsync(selectedScript.ScriptId, scriptName, GetCancellationToken())
            Await LoadScriptsForSelectedFolderAsync(True, False)
            If response.Script IsNot Nothing Then SelectScriptById(response.Script.ScriptId)
        Catch ex As Exception
            ShowError("Rename Script", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The suggested name is the original name with " Copy" appended. The copy is selected after
    ''' the reload.
    ''' </summary>
    Private Async Sub DuplicateScriptButton_Click(sender As Object, e As RoutedEventArgs)
        Dim selectedScripts = GetSelectedScriptRows()
        If selectedScripts.Count <> 1 Then Return

        Dim selectedScript = selectedScripts(0)
        If Not Await ConfirmSaveDiscardCancelAsync() Then Return
        Dim scriptName = PromptText("Duplicate Script", "New script name:", selectedScript.Name & " Copy")
        If String.IsNullOrWhiteSpace(scriptName) Then Return

        Try
            Dim response = Await _connection.DuplicateScriptAsync(selectedScript.ScriptId, scriptName, GetCancellationToken())
            Await LoadScriptsForSelectedFolderAsync(True, False)
            If response.Script IsNot Nothing Then SelectScriptById(response.Script.ScriptId)
        Catch ex As Exception
            ShowError("Duplicate Script", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Scripts are moved one request at a time with a single token. If a request throws, the loop
    ''' stops with the earlier moves already applied, and the list is not reloaded. No folder is
    ''' excluded from the picker.
    ''' </summary>
    Private Async Sub MoveScriptButton_Click(sender As Object, e As RoutedEventArgs)
        Dim selectedScripts = GetSelectedScriptRows()
        If selectedScripts.Count = 0 Then Return

        If Not Await ConfirmSaveDiscardCancelAsync() Then Return
        Dim target = PromptFolder(If(selectedScripts.Count = 1, "Move Script", "Move Scripts"), "Select the destination folder.", True, Nothing)
        If target.Cancelled Then Return

        Try
            Dim token = GetCancellationToken()
            For Each selectedScript In selectedScripts
                Await _connection.MoveScriptAsync(selectedScript.ScriptId, target.FolderId, token)
            Next
            Await LoadScriptsForSelectedFolderAsync(True, False)
        Catch ex As Exception
            ShowError(If(selectedScripts.Count = 1, "Move Script", "Move Scripts"), ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The deletion is confirmed after the unsaved-change prompt, naming the script for a single
    ''' row and giving a count for several. Deletes run sequentially, like the moves.
    ''' </summary>
    Private Async Sub DeleteScriptButton_Click(sender As Object, e As RoutedEventArgs)
        Dim selectedScripts = GetSelectedScriptRows()
        If selectedScripts.Count = 0 Then Return
        If Not Await ConfirmSaveDiscardCancelAsync() Then Return
        Dim message = If(selectedScripts.Count = 1, $"Delete script '{selectedScripts(0).Name}'?", $"Delete {selectedScripts.Count.ToString(System.Globalization.CultureInfo.InvariantCulture)} selected scripts?")
        If Not Confirm(If(selectedScripts.Count = 1, "Delete Script", "Delete Scripts"), message) Then Return

        Try
            Dim token = GetCancellationToken()
            For Each selectedScript In selectedScripts
                Await _connection.DeleteScriptAsync(selectedScript.ScriptId, token)
            Next
            Await LoadScriptsForSelectedFolderAsync(True, False)
        Catch ex As Exception
            ShowError(If(selectedScripts.Count = 1, "Delete Script", "Delete Scripts"), ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the current folder's list, clearing the editor once the user has settled any unsaved
    ''' changes.
    ''' </summary>
    Private Async Sub RefreshScriptsMenuItem_Click(sender As Object, e As RoutedEventArgs)
        If Not Await ConfirmSaveDiscardCancelAsync() Then Return
        Try
            Await LoadScriptsForSelectedFolderAsync()
        Catch ex As Exception
            ShowError("Scripts", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The Boolean result is not needed here, because SaveCurrentScriptAsync shows its own error on
    ''' failure.
    ''' </summary>
    Private Async Sub SaveButton_Click(sender As Object, e As RoutedEventArgs)
        Await SaveCurrentScriptAsync()
    End Sub

End Class
End Namespace
