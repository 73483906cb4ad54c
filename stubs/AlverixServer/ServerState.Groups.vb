' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. Device groups (a tree), the watched devices and the watched users.
Imports Alverix.Common
Imports Alverix.Protocol.Admin

Partial Public NotInheritable Class SeedData
    Public Property Groups As New List(Of GroupRecord)()
    Public Property WatchedUsers As New List(Of WatchedUserDto)()
End Class

''' <summary>
''' A custom group. Its devices are the devices whose DirectGroupIds name it.
''' </summary>
Public Class GroupRecord
    Public Property GroupId As Guid
    Public Property ParentGroupId As Guid?
    Public Property Name As String = String.Empty
    Public Property Description As String = String.Empty
    Public Property CreatedAtUtc As DateTimeOffset = DateTimeOffset.UtcNow
    Public Property UpdatedAtUtc As DateTimeOffset = DateTimeOffset.UtcNow
    Public Property RdpPortOverride As Integer?
    Public Property AgentPolicyOverride As AgentPolicyOverride
End Class

Partial Public NotInheritable Class ServerState

    Public Const WatchedSystemViewKey As String = "Watched"

    ''' <summary>
    ''' The fixed id of the watched system view in group lists.
    ''' </summary>
    Public Shared ReadOnly WatchedGroupId As New Guid("5a7c0d1e-0000-4000-8000-000000000001")

    Public ReadOnly Property Groups As New List(Of GroupRecord)()
    Public ReadOnly Property WatchedUsers As New List(Of WatchedUserDto)()

    Private Sub LoadGroups(seed As SeedData)
        For Each group In If(seed.Groups, New List(Of GroupRecord)())
            If group.GroupId = Guid.Empty Then group.GroupId = Guid.NewGuid()
            Groups.Add(group)
        Next
        WatchedUsers.AddRange(If(seed.WatchedUsers, New List(Of WatchedUserDto)()))
    End Sub

    Public Function FindGroup(groupId As Guid) As GroupRecord
        Return Groups.FirstOrDefault(Function(g) g.GroupId = groupId)
    End Function

    ''' <summary>
    ''' The group and its parents, from the root down.
    ''' </summary>
    Public Function GetGroupAncestry(groupId As Guid) As List(Of GroupRecord)
        Dim chain As New List(Of GroupRecord)()
        Dim current = FindGroup(groupId)
        While current IsNot Nothing AndAlso Not chain.Contains(current)
            chain.Insert(0, current)
            current = If(current.ParentGroupId.HasValue, FindGroup(current.ParentGroupId.Value), Nothing)
        End While
        Return chain
    End Function

    ''' <summary>
    ''' The groups whose settings reach a device: each direct group with its parents, root first.
    ''' </summary>
    Public Function GetDeviceGroupChain(device As DeviceRecord) As List(Of GroupRecord)
        Return device.DirectGroupIds.SelectMany(Function(id) GetGroupAncestry(id)).Distinct().ToList()
    End Function

    Public Function GetGroupPath(group As GroupRecord) As String
        Return String.Join("\", GetGroupAncestry(group.GroupId).Select(Function(g) g.Name))
    End Function

    ''' <summary>
    ''' The group and every group below it.
    ''' </summary>
    Public Function GetGroupSubtree(groupId As Guid) As List(Of GroupRecord)
        Return Groups.Where(Function(g) GetGroupAncestry(g.GroupId).Any(Function(a) a.GroupId = groupId)).ToList()
    End Function

    Public Function GetGroupDevices(groupId As Guid, includeNested As Boolean) As List(Of DeviceRecord)
        Dim ids = If(includeNested, GetGroupSubtree(groupId).Select(Function(g) g.GroupId).ToList(), New List(Of Guid) From {groupId})
        Return Devices.Where(Function(d) d.DirectGroupIds.Any(Function(id) ids.Contains(id))).ToList()
    End Function

End Class
