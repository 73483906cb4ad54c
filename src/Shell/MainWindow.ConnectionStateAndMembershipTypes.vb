' Declares a private connection-state enum nested in the main window, plus two membership-editing
' types. MembershipTarget describes either the watched entry or one group. ManageGroupsOption
' pairs a target with a tri-state membership value and reports whether that value differs from its
' starting value.
Imports System.Windows

Namespace Shell

    Partial Public Class MainWindow
        Inherits Window

        Private Enum StudioAdminConnectionState
            Disconnected
            Connecting
            ConnectedUnauthenticated
            Authenticated
            ConnectionLost
        End Enum

    End Class

    Friend NotInheritable Class MembershipTarget
        Public Property Name As String = String.Empty
        Public Property GroupId As Guid
        Public Property ParentGroupId As Guid?
        Public Property FullPath As String = String.Empty
        Public Property IsWatched As Boolean
        ''' <summary>
        ''' GroupId stays Guid.Empty and ParentGroupId stays Nothing here, so IsWatched is what
        ''' marks this target.
        ''' </summary>
        Public Shared Function ForWatched() As MembershipTarget
            Return New MembershipTarget With {.Name = "Watched", .IsWatched = True}
        End Function
        Public Shared Function ForGroup(groupId As Guid, name As String, Optional parentGroupId As Guid? = Nothing, Optional fullPath As String = "") As MembershipTarget
            ' A Nothing name or fullPath becomes an empty string.
            Return New MembershipTarget With {.GroupId = groupId, .Name = If(name, String.Empty), .ParentGroupId = parentGroupId, .FullPath = If(fullPath, String.Empty), .IsWatched = False}
        End Function
    End Class

    Friend NotInheritable Class ManageGroupsOption

        ''' <summary>
        ''' Both states start equal, so HasChanged is False until CurrentState is reassigned.
        ''' </summary>
        Public Sub New(target As MembershipTarget, state As Boolean?)

            Me.Target = target
            Me.OriginalState = state
            Me.CurrentState = state

        End Sub

        Public ReadOnly Property Target As MembershipTarget

        Public ReadOnly Property OriginalState As Boolean?

        Public Property CurrentState As Boolean?

        Public ReadOnly Property HasChanged As Boolean
            Get
                If Me.OriginalState.HasValue AndAlso Me.CurrentState.HasValue Then
                    Return Me.OriginalState.Value <> Me.CurrentState.Value
                End If
                ' Reached when either side is Nothing: Nothing against Nothing gives False, while
                ' Nothing against True or False counts as a change.
                Return Me.OriginalState.HasValue <> Me.CurrentState.HasValue
            End Get
        End Property

    End Class

End Namespace
