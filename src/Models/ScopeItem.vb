' Describes one entry in a groups pane list, which is a section header, a system view or a group
' that may be nested. Instances are immutable: all fields are set once in a constructor and
' exposed only through read-only properties. The factory methods call one private constructor that
' turns null strings into empty strings and clamps the level. DisplayName and ExpanderGlyph build
' the visible label from the kind, level, child and expansion flags.
Namespace Models
    Public NotInheritable Class ScopeItem
        ''' <summary>
        ''' When isGroup is True, ScopeKind becomes "Group" and SystemViewKey is empty. Otherwise
        ''' the name itself serves as both ScopeKind and SystemViewKey. GroupId stays Guid.Empty in
        ''' either case.
        ''' </summary>
        Sub New(ByVal name As String, ByVal isGroup As Boolean)
            _Name = name
            _ItemKind = If(isGroup, GroupsPaneItemKind.Group, GroupsPaneItemKind.SystemView)
            _ScopeKind = If(isGroup, "Group", name)
            _SystemViewKey = If(isGroup, String.Empty, name)
            _ParentGroupId = Nothing
            _FullPath = If(name, String.Empty)
            _Level = 0
            _HasChildren = False
            _IsExpanded = True
        End Sub

        ''' <summary>
        ''' The kind comes from scopeKind: it is Group when scopeKind equals "Group" ignoring case,
        ''' and SystemView otherwise. For example, "group" yields a Group item while ScopeKind keeps
        ''' the text "group".
        ''' </summary>
        Sub New(ByVal name As String, ByVal scopeKind As String, ByVal groupId As Guid)
            _Name = name
            _ScopeKind = If(scopeKind, String.Empty)
            _GroupId = groupId
            ' This must run after _ScopeKind is assigned, and the next line must run after
            ' _ItemKind is assigned, because both read those fields through their properties.
            _ItemKind = If(String.Equals(Me.ScopeKind, "Group", StringComparison.OrdinalIgnoreCase), GroupsPaneItemKind.Group, GroupsPaneItemKind.SystemView)
            _SystemViewKey = If(ItemKind = GroupsPaneItemKind.SystemView, Me.ScopeKind, String.Empty)
            _ParentGroupId = Nothing
            _FullPath = If(name, String.Empty)
            _Level = 0
            _HasChildren = False
            _IsExpanded = True
        End Sub

        ''' <summary>
        ''' Every factory goes through this constructor. A negative level becomes 0, so DisplayName
        ''' never builds a negative indent.
        ''' </summary>
        Private Sub New(name As String, itemKind As GroupsPaneItemKind, scopeKind As String, groupId As Guid, systemViewKey As String, parentGroupId As Guid?, fullPath As String, level As Integer, hasChildren As Boolean, isExpanded As Boolean)
            _Name = name
            _ItemKind = itemKind
            _ScopeKind = If(scopeKind, String.Empty)
            _GroupId = groupId
            _SystemViewKey = If(systemViewKey, String.Empty)
            _ParentGroupId = parentGroupId
            _FullPath = If(fullPath, String.Empty)
            _Level = Math.Max(0, level)
            _HasChildren = hasChildren
            _IsExpanded = isExpanded
        End Sub

        Public Shared Function CreateSectionHeader(name As String) As ScopeItem
            ' A header has ScopeKind "SectionHeader" and no group id, and IsSelectable reports it
            ' as not selectable.
            Return New ScopeItem(name, GroupsPaneItemKind.SectionHeader, "SectionHeader", Guid.Empty, String.Empty, Nothing, String.Empty, 0, False, True)
        End Function

        Public Shared Function CreateSystemView(name As String, systemViewKey As String) As ScopeItem
            ' The key is stored as both ScopeKind and SystemViewKey, and the item gets an empty
            ' FullPath, unlike the public constructors, which use the name as the path.
            Return New ScopeItem(name, GroupsPaneItemKind.SystemView, systemViewKey, Guid.Empty, systemViewKey, Nothing, String.Empty, 0, False, True)
        End Function

        Public Shared Function CreateGroup(name As String, groupId As Guid) As ScopeItem
            ' A top-level, childless, expanded group whose FullPath is just its name.
            Return New ScopeItem(name, GroupsPaneItemKind.Group, "Group", groupId, String.Empty, Nothing, name, 0, False, True)
        End Function

        Public Shared Function CreateGroup(name As String, groupId As Guid, parentGroupId As Guid?, fullPath As String, level As Integer, hasChildren As Boolean, isExpanded As Boolean) As ScopeItem
            Return New ScopeItem(name, GroupsPaneItemKind.Group, "Group", groupId, String.Empty, parentGroupId, fullPath, level, hasChildren, isExpanded)
        End Function

        ''' <summary>
        ''' These fields have no setters, so changing an item's expansion or level means creating a
        ''' new ScopeItem.
        ''' </summary>
        Private _Name As String
        Private _ItemKind As GroupsPaneItemKind
        Private _ScopeKind As String
        Private _SystemViewKey As String
        Private _GroupId As Guid
        Private _ParentGroupId As Guid?
        Private _FullPath As String
        Private _Level As Integer
        Private _HasChildren As Boolean
        Private _IsExpanded As Boolean

        Public ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Public ReadOnly Property DisplayName As String
            Get
                ' Nested groups are indented by six spaces per level. For example, a collapsed
                ' group "Lab" at level 2 that has children shows 12 spaces, then "▸ Lab".
                If IsGroup AndAlso Level > 0 Then
                    Return New String(" "c, Level * 6) & ExpanderGlyph & " " & Name
                End If
                ' System views and headers show only their name. A level-0 group shows its glyph,
                ' a space, then the name.
                Return If(IsGroup, ExpanderGlyph & " " & Name, Name)
            End Get
        End Property

        Public ReadOnly Property ExpanderGlyph As String
            Get
                If Not IsGroup Then
                    Return String.Empty
                End If

                If Not HasChildren Then
                    ' Two spaces stand in for a glyph, so childless groups line up with the names
                    ' of groups that have an expander.
                    Return "  "
                End If

                Return If(IsExpanded, "▾", "▸")
            End Get
        End Property

        Public ReadOnly Property IsGroup As Boolean
            Get
                Return ItemKind = GroupsPaneItemKind.Group
            End Get
        End Property

        Public ReadOnly Property IsSystemView As Boolean
            Get
                Return ItemKind = GroupsPaneItemKind.SystemView
            End Get
        End Property

        Public ReadOnly Property IsSectionHeader As Boolean
            Get
                Return ItemKind = GroupsPaneItemKind.SectionHeader
            End Get
        End Property

        Public ReadOnly Property IsSelectable As Boolean
            Get
                ' Only section headers are unselectable, so group and system-view rows can both be
                ' selected.
                Return Not IsSectionHeader
            End Get
        End Property

        Public ReadOnly Property ItemKind As GroupsPaneItemKind
            Get
                Return _ItemKind
            End Get
        End Property

        Public ReadOnly Property ScopeKind As String
            Get
                Return _ScopeKind
            End Get
        End Property

        Public ReadOnly Property SystemViewKey As String
            Get
                Return _SystemViewKey
            End Get
        End Property

        Public ReadOnly Property GroupId As Guid
            Get
                Return _GroupId
            End Get
        End Property

        Public ReadOnly Property ParentGroupId As Guid?
            Get
                Return _ParentGroupId
            End Get
        End Property

        Public ReadOnly Property FullPath As String
            Get
                Return _FullPath
            End Get
        End Property

        Public ReadOnly Property Level As Integer
            Get
                Return _Level
            End Get
        End Property

        Public ReadOnly Property HasChildren As Boolean
            Get
                Return _HasChildren
            End Get
        End Property

        Public ReadOnly Property IsExpanded As Boolean
            Get
                Return _IsExpanded
            End Get
        End Property
    End Class
End Namespace
