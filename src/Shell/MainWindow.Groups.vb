Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services

Namespace Shell

    Partial Public Class MainWindow
        Inherits Window

#Region "Groups pane: add, rename, move, delete"

        ''' <summary>
        ''' Creates a group at the top level, or under parentItem when the menu was opened on a
        ''' group; the pane then shows and selects the new group.
        ''' </summary>
        Private Async Function AddGroupFromGroupsPaneAsync(parentItem As ScopeItem) As Task
            If Not IsAdminAuthenticated() Then
                AlverixDialogService.ShowInfo(Me, "Add Group", "Connect to Alverix Server before adding groups.")
                Return
            End If

            Dim prompt = If(parentItem Is Nothing, "Group name", $"Name of the new group under '{parentItem.Name}'")
            Dim dialog As New GroupNameDialog("Add Group", prompt, String.Empty) With {.Owner = Me}
            If Not dialog.ShowDialog().GetValueOrDefault(False) Then Return

            Dim parentGroupId As Guid? = If(parentItem Is Nothing, CType(Nothing, Guid?), parentItem.GroupId)
            Try
                StatusText.Text = "Adding group..."
                Dim response = Await _adminConnection.CreateGroupAsync(dialog.GroupName, _connectionCancellation.Token, parentGroupId)
                ' The parent is expanded so that the new child shows after the refresh.
                If parentGroupId.HasValue Then _collapsedGroupIds.Remove(parentGroupId.Value)
                Await RefreshGroupsPaneAsync(ScopeFromGroupResponse(response, _selectedScope), True)
                StatusText.Text = If(String.IsNullOrWhiteSpace(response?.StatusMessage), $"Group added: {dialog.GroupName}", response.StatusMessage)
            Catch ex As OperationCanceledException
                Throw
            Catch ex As Exception
                ShowGroupManagementError("Add Group", ex.Message)
            End Try
        End Function

        Private Async Sub RenameGroupMenuItem_Click(sender As Object, e As RoutedEventArgs)
            Dim item = GetScopeItemFromMenuSender(sender)
            If item Is Nothing OrElse Not item.IsGroup Then Return
            If Not IsAdminAuthenticated() Then
                AlverixDialogService.ShowInfo(Me, "Rename Group", "Connect to Alverix Server before renaming groups.")
                Return
            End If

            Dim dialog As New GroupNameDialog("Rename Group", $"New name for '{item.Name}'", item.Name) With {.Owner = Me}
            If Not dialog.ShowDialog().GetValueOrDefault(False) OrElse String.Equals(dialog.GroupName, item.Name, StringComparison.Ordinal) Then Return

            Try
                StatusText.Text = "Renaming group..."
                Dim response = Await _adminConnection.RenameGroupAsync(item.GroupId, dialog.GroupName, _connectionCancellation.Token)
                Await RefreshGroupsPaneAsync(ScopeFromGroupResponse(response, item), True)
                StatusText.Text = If(String.IsNullOrWhiteSpace(response?.StatusMessage), $"Group renamed: {dialog.GroupName}", response.StatusMessage)
            Catch ex As OperationCanceledException
                Throw
            Catch ex As Exception
                ShowGroupManagementError("Rename Group", ex.Message)
            End Try
        End Sub

        Private Async Sub MoveGroupMenuItem_Click(sender As Object, e As RoutedEventArgs)
            Dim item = GetScopeItemFromMenuSender(sender)
            If item Is Nothing OrElse Not item.IsGroup Then Return
            Await MoveGroupFromGroupsPaneAsync(item)
        End Sub

        Private Async Sub MoveGroupToRootMenuItem_Click(sender As Object, e As RoutedEventArgs)
            Dim item = GetScopeItemFromMenuSender(sender)
            If item Is Nothing OrElse Not item.IsGroup Then Return
            Await MoveGroupToRootFromGroupsPaneAsync(item)
        End Sub

        ''' <summary>
        ''' Deleting a group removes it and its memberships; the devices themselves stay.
        ''' </summary>
        Private Async Sub DeleteGroupMenuItem_Click(sender As Object, e As RoutedEventArgs)
            Dim item = GetScopeItemFromMenuSender(sender)
            If item Is Nothing OrElse Not item.IsGroup Then Return
            If Not IsAdminAuthenticated() Then
                AlverixDialogService.ShowInfo(Me, "Delete Group", "Connect to Alverix Server before deleting groups.")
                Return
            End If
            If Not AlverixDialogService.ConfirmDanger(Me, "Delete Group", $"Delete group '{item.Name}'? Its devices stay managed but are no longer members of it.") Then Return

            Try
                StatusText.Text = "Deleting group..."
                Dim response = Await _adminConnection.DeleteGroupAsync(item.GroupId, _connectionCancellation.Token)
                Await RefreshGroupsPaneAsync(_selectedScope, True)
                StatusText.Text = If(String.IsNullOrWhiteSpace(response?.StatusMessage), $"Group deleted: {item.Name}", response.StatusMessage)
            Catch ex As OperationCanceledException
                Throw
            Catch ex As Exception
                ShowGroupManagementError("Delete Group", ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' The group the Server returned, as a pane item to select; fallback when it returned none.
        ''' </summary>
        Private Shared Function ScopeFromGroupResponse(response As GroupMutationResponseDto, fallback As ScopeItem) As ScopeItem
            If response?.Group Is Nothing Then Return fallback
            Return ScopeItem.CreateGroup(response.Group.Name, response.Group.GroupId, response.Group.ParentGroupId, response.Group.FullPath, 0, False, True)
        End Function

        ''' <summary>
        ''' True when every device is a direct member of the target, False when none is, and
        ''' Nothing for a mix, which the Manage Groups dialog shows as an indeterminate box.
        ''' </summary>
        Private Shared Function GetSelectedDevicesMembershipState(devices As List(Of StudioDevice), target As MembershipTarget) As Boolean?
            Dim memberCount = Enumerable.Count(devices, Function(device) DeviceHasDirectMembership(device, target))
            If memberCount = 0 Then Return False
            If memberCount = devices.Count Then Return True
            Return Nothing
        End Function

#End Region

    End Class

End Namespace
