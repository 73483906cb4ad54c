' Stand-in for the real Alverix server, which commands agents on other machines and is not
' rebuilt. Group requests: the group tree, its settings and membership, the watched devices
' (a system view) and the watched users.
Imports Alverix.Protocol.Admin

Partial Public NotInheritable Class StandInServer

    Private Shared ReadOnly GroupViewPermissions As String() = {"groups.view", "groups.manage", "devices.view", "studio.module.devices"}

    Private Sub RegisterGroupKinds()
        Register(Of GroupListRequestDto)("Group.List", AddressOf ListGroups, GroupViewPermissions)
        Register(Of GroupDetailsGetRequestDto)("Group.Details.Get", Function(s, r) WithGroup(r.GroupId, Function(g) Ok(ToGroupDetails(g))), GroupViewPermissions)
        Register(Of GroupDevicesGetRequestDto)("Group.Devices.Get", AddressOf GetGroupDevices, GroupViewPermissions)
        Register(Of GroupSecurityPostureSummaryGetRequestDto)("Group.SecurityPosture.Summary.Get", AddressOf GetGroupPosture, "security.posture.view")
        Register(Of GroupCreateRequestDto)("Group.Create", AddressOf CreateGroup, "groups.manage")
        Register(Of GroupRenameRequestDto)("Group.Rename", AddressOf RenameGroup, "groups.manage")
        Register(Of GroupMoveRequestDto)("Group.Move", AddressOf MoveGroup, "groups.manage")
        Register(Of GroupDeleteRequestDto)("Group.Delete", AddressOf DeleteGroup, "groups.manage")
        Register(Of GroupRdpPortOverrideUpdateRequestDto)("Group.RdpPortOverride.Update", AddressOf UpdateGroupRdpPort, "groups.manage")
        Register(Of GroupAgentPolicyOverrideUpdateRequestDto)("Group.AgentPolicyOverride.Update", AddressOf UpdateGroupAgentPolicy, "agent.policy.manage")
        Register(Of GroupMembershipChangeRequestDto)("Group.Membership.Add", Function(s, r) ChangeMembership(r, True), "groups.manage", "devices.manage")
        Register(Of GroupMembershipChangeRequestDto)("Group.Membership.Remove", Function(s, r) ChangeMembership(r, False), "groups.manage", "devices.manage")
        Register(Of WatchedUserListRequestDto)("Watched.User.List", AddressOf ListWatchedUsers, DeviceViewPermissions)
        Register(Of WatchedUserAddRequestDto)("Watched.User.Add", AddressOf AddWatchedUser, "monitor.manage", "devices.manage")
        Register(Of WatchedUserRemoveRequestDto)("Watched.User.Remove", AddressOf RemoveWatchedUser, "monitor.manage", "devices.manage")
    End Sub

#Region "Groups"

    ''' <summary>
    ''' The custom groups with their counts, then the watched system view.
    ''' </summary>
    Private Function ListGroups(session As AdminSession, request As GroupListRequestDto) As AdminResponseEnvelope
        Dim groups = State.Groups.Select(AddressOf ToGroupSummary).
            Where(Function(g) If(request?.IncludeEmptyGroups, True) OrElse g.RecursiveMemberCount > 0).ToList()
        groups.Add(New GroupSummaryDto With {
            .GroupId = ServerState.WatchedGroupId,
            .Name = ServerState.WatchedSystemViewKey,
            .FullPath = ServerState.WatchedSystemViewKey,
            .IsSystemOwned = True,
            .IsDynamicMembership = True,
            .SystemViewKey = ServerState.WatchedSystemViewKey,
            .MemberCount = State.Devices.Where(Function(d) d.IsWatched).Count(),
            .RecursiveMemberCount = State.Devices.Where(Function(d) d.IsWatched).Count()
        })
        Return Ok(New GroupListResponseDto With {.Groups = groups, .ReturnedCount = groups.Count})
    End Function

    Private Function ToGroupSummary(group As GroupRecord) As GroupSummaryDto
        Return New GroupSummaryDto With {
            .GroupId = group.GroupId,
            .ParentGroupId = group.ParentGroupId,
            .Name = group.Name,
            .FullPath = State.GetGroupPath(group),
            .MemberCount = State.GetGroupDevices(group.GroupId, False).Count,
            .RecursiveMemberCount = State.GetGroupDevices(group.GroupId, True).Count
        }
    End Function

    Private Function ToGroupDetails(group As GroupRecord) As GroupDetailsResponseDto
        Dim parent = If(group.ParentGroupId.HasValue, State.FindGroup(group.ParentGroupId.Value), Nothing)
        Dim details As New GroupDetailsResponseDto With {
            .Name = group.Name,
            .FullPath = State.GetGroupPath(group),
            .ParentGroupName = If(parent?.Name, String.Empty),
            .Description = group.Description,
            .DirectDeviceCount = State.GetGroupDevices(group.GroupId, False).Count,
            .EffectiveDeviceCount = State.GetGroupDevices(group.GroupId, True).Count,
            .ChildGroupCount = State.Groups.Where(Function(g) Nullable.Equals(g.ParentGroupId, CType(group.GroupId, Guid?))).Count(),
            .CreatedAtUtc = group.CreatedAtUtc,
            .UpdatedAtUtc = group.UpdatedAtUtc,
            .RdpPortOverride = group.RdpPortOverride,
            .AgentPolicyOverride = group.AgentPolicyOverride
        }
        ' The group's own settings as a member device with no override of its own would get them.
        Dim probe As New DeviceRecord With {.MachineName = group.Name, .DirectGroupIds = New List(Of Guid) From {group.GroupId}}
        details.EffectiveRdpPort = State.GetEffectiveRdpPort(probe, details.EffectiveRdpPortSource, details.EffectiveRdpPortSourceDisplayName)
        details.EffectiveAgentPolicy = State.GetEffectiveAgentPolicy(probe, details.EffectiveAgentPolicySource, details.EffectiveAgentPolicySourceDisplayName)
        Return details
    End Function

    Private Function GetGroupDevices(session As AdminSession, request As GroupDevicesGetRequestDto) As AdminResponseEnvelope
        Return WithGroup(request.GroupId, Function(group)
                                              Dim devices = State.GetGroupDevices(group.GroupId, request.IncludeNested)
                                              Return Ok(New GroupDevicesResponseDto With {
                                                  .Devices = devices.Take(If(request.Limit > 0, request.Limit, Integer.MaxValue)).Select(Function(d) New GroupDeviceDto With {
                                                      .DeviceId = d.DeviceId,
                                                      .DeviceName = d.MachineName,
                                                      .Status = d.Status,
                                                      .ApprovalStatus = d.ApprovalStatus,
                                                      .CurrentUser = d.CurrentUser,
                                                      .MembershipKind = If(d.DirectGroupIds.Contains(group.GroupId), "Direct", "Nested"),
                                                      .LastSeenUtc = d.LastSeenUtc
                                                  }).ToList()
                                              })
                                          End Function)
    End Function

    Private Function GetGroupPosture(session As AdminSession, request As GroupSecurityPostureSummaryGetRequestDto) As AdminResponseEnvelope
        Return WithGroup(request.GroupId, Function(group)
                                              Dim devices = State.GetGroupDevices(group.GroupId, True)
                                              Return Ok(New GroupSecurityPostureSummaryResponseDto With {
                                                  .Summary = State.BuildPostureSummary(devices),
                                                  .DevicesNeedingAttention = devices.Where(Function(d) ServerState.GetPostureStatus(d) <> "Healthy").Select(AddressOf State.ToPostureDeviceResult).ToList()
                                              })
                                          End Function)
    End Function

    Private Function CreateGroup(session As AdminSession, request As GroupCreateRequestDto) As AdminResponseEnvelope
        Dim failure = CheckGroupName(request.Name, request.ParentGroupId, Guid.Empty)
        If failure IsNot Nothing Then Return failure
        Dim group As New GroupRecord With {.GroupId = Guid.NewGuid(), .Name = request.Name.Trim(), .ParentGroupId = NullIfEmpty(request.ParentGroupId)}
        State.Groups.Add(group)
        Return GroupChanged(group, $"Group {group.Name} created.")
    End Function

    Private Function RenameGroup(session As AdminSession, request As GroupRenameRequestDto) As AdminResponseEnvelope
        Return WithGroup(request.GroupId, Function(group)
                                              Dim failure = CheckGroupName(request.NewName, group.ParentGroupId, group.GroupId)
                                              If failure IsNot Nothing Then Return failure
                                              group.Name = request.NewName.Trim()
                                              Return GroupChanged(group, $"Group renamed to {group.Name}.")
                                          End Function)
    End Function

    ''' <summary>
    ''' Moves a group under another, or to the root; never under itself or its own subtree.
    ''' </summary>
    Private Function MoveGroup(session As AdminSession, request As GroupMoveRequestDto) As AdminResponseEnvelope
        Return WithGroup(request.GroupId, Function(group)
                                              Dim parentId = NullIfEmpty(request.ParentGroupId)
                                              If parentId.HasValue AndAlso State.FindGroup(parentId.Value) Is Nothing Then Return Fail("NotFound", "The target group was not found.")
                                              If parentId.HasValue AndAlso State.GetGroupSubtree(group.GroupId).Any(Function(g) g.GroupId = parentId.Value) Then
                                                  Return Fail("InvalidRequest", "A group cannot be moved under itself or one of its subgroups.")
                                              End If
                                              Dim failure = CheckGroupName(group.Name, parentId, group.GroupId)
                                              If failure IsNot Nothing Then Return failure
                                              group.ParentGroupId = parentId
                                              Return GroupChanged(group, $"Group {group.Name} moved to {If(parentId.HasValue, State.GetGroupPath(State.FindGroup(parentId.Value)), "the root")}.")
                                          End Function)
    End Function

    ''' <summary>
    ''' Deletes a group with its subgroups; their devices stay, without that membership.
    ''' </summary>
    Private Function DeleteGroup(session As AdminSession, request As GroupDeleteRequestDto) As AdminResponseEnvelope
        Return WithGroup(request.GroupId, Function(group)
                                              Dim removed = State.GetGroupSubtree(group.GroupId)
                                              Dim removedIds = removed.Select(Function(g) g.GroupId).ToList()
                                              State.Groups.RemoveAll(Function(g) removedIds.Contains(g.GroupId))
                                              For Each device In State.Devices
                                                  device.DirectGroupIds.RemoveAll(Function(id) removedIds.Contains(id))
                                              Next
                                              Return Ok(New GroupMutationResponseDto With {.Group = ToGroupSummary(group), .StatusMessage = $"Group {group.Name} deleted with {removed.Count - 1} subgroup(s)."})
                                          End Function)
    End Function

    Private Function UpdateGroupRdpPort(session As AdminSession, request As GroupRdpPortOverrideUpdateRequestDto) As AdminResponseEnvelope
        Return WithGroup(request.GroupId, Function(group)
                                              If request.RdpPortOverride.HasValue AndAlso (request.RdpPortOverride.Value < 1 OrElse request.RdpPortOverride.Value > 65535) Then
                                                  Return Fail("InvalidRequest", "The RDP port must be between 1 and 65535.")
                                              End If
                                              group.RdpPortOverride = request.RdpPortOverride
                                              group.UpdatedAtUtc = DateTimeOffset.UtcNow
                                              Return Ok(New GroupRdpPortOverrideUpdateResponseDto With {.Group = ToGroupDetails(group), .StatusMessage = $"RDP port of {group.Name} saved."})
                                          End Function)
    End Function

    Private Function UpdateGroupAgentPolicy(session As AdminSession, request As GroupAgentPolicyOverrideUpdateRequestDto) As AdminResponseEnvelope
        Return WithGroup(request.GroupId, Function(group)
                                              group.AgentPolicyOverride = If(request.PolicyOverride IsNot Nothing AndAlso request.PolicyOverride.HasAnyValue(), request.PolicyOverride, Nothing)
                                              group.UpdatedAtUtc = DateTimeOffset.UtcNow
                                              Return Ok(New GroupAgentPolicyOverrideUpdateResponseDto With {.Group = ToGroupDetails(group), .StatusMessage = $"Agent policy of {group.Name} saved."})
                                          End Function)
    End Function

    ''' <summary>
    ''' Adds devices to or removes them from a group, or from the watched system view.
    ''' </summary>
    Private Function ChangeMembership(request As GroupMembershipChangeRequestDto, add As Boolean) As AdminResponseEnvelope
        Dim watched = String.Equals(request.SystemViewKey, ServerState.WatchedSystemViewKey, StringComparison.OrdinalIgnoreCase)
        Dim group = If(watched, Nothing, State.FindGroup(request.GroupId))
        If Not watched AndAlso group Is Nothing Then Return Fail("NotFound", "The group was not found.")
        Dim devices = If(request.DeviceIds, New List(Of Guid)()).Select(AddressOf State.FindDevice).Where(Function(d) d IsNot Nothing).Distinct().ToList()
        If devices.Count = 0 Then Return DeviceNotFound()
        Dim changed = 0
        For Each device In devices
            If watched Then
                If device.IsWatched <> add Then changed += 1
                device.IsWatched = add
            ElseIf add AndAlso Not device.DirectGroupIds.Contains(group.GroupId) Then
                device.DirectGroupIds.Add(group.GroupId)
                changed += 1
            ElseIf Not add AndAlso device.DirectGroupIds.Remove(group.GroupId) Then
                changed += 1
            End If
        Next
        Dim target = If(watched, "Watched", group.Name)
        Return Ok(New GroupMembershipChangeResponseDto With {.StatusMessage = $"{changed} device(s) {If(add, "added to", "removed from")} {target}."})
    End Function

    Private Function WithGroup(groupId As Guid, action As Func(Of GroupRecord, AdminResponseEnvelope)) As AdminResponseEnvelope
        Dim group = State.FindGroup(groupId)
        Return If(group Is Nothing, Fail("NotFound", "The group was not found."), action(group))
    End Function

    Private Function GroupChanged(group As GroupRecord, message As String) As AdminResponseEnvelope
        group.UpdatedAtUtc = DateTimeOffset.UtcNow
        Return Ok(New GroupMutationResponseDto With {.Group = ToGroupSummary(group), .StatusMessage = message})
    End Function

    ''' <summary>
    ''' A name is required and unique among its siblings, ignoring case.
    ''' </summary>
    Private Function CheckGroupName(name As String, parentId As Guid?, selfId As Guid) As AdminResponseEnvelope
        If String.IsNullOrWhiteSpace(name) Then Return Fail("InvalidRequest", "A group name is required.")
        parentId = NullIfEmpty(parentId)
        If parentId.HasValue AndAlso State.FindGroup(parentId.Value) Is Nothing Then Return Fail("NotFound", "The parent group was not found.")
        If State.Groups.Any(Function(g) g.GroupId <> selfId AndAlso Nullable.Equals(g.ParentGroupId, parentId) AndAlso String.Equals(g.Name, name.Trim(), StringComparison.OrdinalIgnoreCase)) Then
            Return Fail("Conflict", $"A group named {name.Trim()} already exists there.")
        End If
        Return Nothing
    End Function

    Private Shared Function NullIfEmpty(id As Guid?) As Guid?
        Return If(id.HasValue AndAlso id.Value <> Guid.Empty, id, Nothing)
    End Function

#End Region

#Region "Watched users"

    ''' <summary>
    ''' Each watched user with the device they are logged on to, if any.
    ''' </summary>
    Private Function ListWatchedUsers(session As AdminSession, request As WatchedUserListRequestDto) As AdminResponseEnvelope
        For Each user In State.WatchedUsers
            Dim device = State.Devices.FirstOrDefault(Function(d) d.IsOnline AndAlso String.Equals(d.CurrentUser, user.UserKey, StringComparison.OrdinalIgnoreCase))
            user.IsOnline = device IsNot Nothing
            user.CurrentDeviceName = If(device?.MachineName, String.Empty)
            If device IsNot Nothing Then user.LastSeenUtc = device.LastSeenUtc
        Next
        Return Ok(New WatchedUserListResponseDto With {.Users = State.WatchedUsers.Where(Function(u) u.IsEnabled OrElse If(request?.IncludeDisabled, False)).ToList()})
    End Function

    Private Function AddWatchedUser(session As AdminSession, request As WatchedUserAddRequestDto) As AdminResponseEnvelope
        If String.IsNullOrWhiteSpace(request.UserKey) Then Return Fail("InvalidRequest", "A user name is required.")
        Dim user = FindWatchedUser(request.UserKey)
        If user Is Nothing Then
            user = New WatchedUserDto With {.UserKey = request.UserKey.Trim()}
            State.WatchedUsers.Add(user)
        End If
        user.IsEnabled = True
        user.DisplayName = If(String.IsNullOrWhiteSpace(request.DisplayName), user.UserKey, request.DisplayName.Trim())
        Return Ok(New WatchedUserMutationResponseDto())
    End Function

    Private Function RemoveWatchedUser(session As AdminSession, request As WatchedUserRemoveRequestDto) As AdminResponseEnvelope
        Dim user = FindWatchedUser(request.UserKey)
        If user Is Nothing Then Return Fail("NotFound", "The user is not watched.")
        State.WatchedUsers.Remove(user)
        Return Ok(New WatchedUserMutationResponseDto())
    End Function

    Private Function FindWatchedUser(userKey As String) As WatchedUserDto
        Return State.WatchedUsers.FirstOrDefault(Function(u) String.Equals(u.UserKey, If(userKey, String.Empty).Trim(), StringComparison.OrdinalIgnoreCase))
    End Function

#End Region

End Class
