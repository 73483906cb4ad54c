' Immutable event data identifying a deployment group by Guid and name, both set once in the
' constructor and exposed read-only.
Namespace Shell
    Public NotInheritable Class DeploymentGroupNavigationEventArgs
        Inherits EventArgs

        Private ReadOnly _GroupId As Guid
        Private ReadOnly _GroupName As String

        Public Sub New(groupId As Guid, groupName As String)
            _GroupId = groupId
            ' A null group name is stored as an empty string, so handlers can read GroupName
            ' without a Nothing check.
            _GroupName = If(groupName, String.Empty)
        End Sub

        Public ReadOnly Property GroupId As Guid
            Get
                Return _GroupId
            End Get
        End Property

        Public ReadOnly Property GroupName As String
            Get
                Return _GroupName
            End Get
        End Property
    End Class
End Namespace
