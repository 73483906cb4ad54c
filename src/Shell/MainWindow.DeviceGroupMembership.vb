' Adds the selected devices to server-side groups, or removes them, either from one context-menu
' target or from the Manage Groups dialog covering many targets. Both paths require an
' authenticated admin connection and at least one selected device, reduce the selection to
' distinct device IDs, and apply each change through ApplyMembershipChangeAsync. Afterwards they
' refresh the groups pane and reselect the same devices by ID. A cancellation is reported in the
' status bar, and any other failure goes to ShowGroupManagementError. A separate helper collects
' the devices that have ICMP monitors linked to them.
Option Strict On
Option Explicit On

Imports System.Collections.Concurrent
Imports System.Linq
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Cryptography
Imports System.Runtime.CompilerServices
Imports System.Text.Json
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Controls.Ribbon
Imports System.Windows.Threading
Imports Alverix.Collector
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin
Imports Alverix.Protocol.Agent
Imports Alverix.Studio.Services
Imports Alverix.Studio.Models
Imports NLog
Imports WinForms = System.Windows.Forms

Namespace Shell
	Partial Public Class MainWindow
		Inherits Window

        ''' <summary>
        ''' Returns the IDs of devices linked to a monitor whose CheckType is ICMP, compared without
        ''' regard to case. A null response or a null monitor list gives an empty set. The set also
        ''' removes duplicates, so two ICMP monitors on one device add one ID.
        ''' </summary>
        Private Async Function GetLinkedDeviceMonitorDuplicateIdsAsync() As Task(Of HashSet(Of Guid))
            Dim result As New HashSet(Of Guid)()
            Dim response = Await _adminConnection.GetMonitorListAsync(_connectionCancellation.Token, True)
            For Each monitor In If(response?.Monitors, New List(Of MonitorTargetDto)())
                ' A null monitor makes this test Nothing, and AndAlso treats Nothing as false, so
                ' the entry is skipped.
                If monitor?.LinkedDeviceId.HasValue = True AndAlso
                   String.Equals(monitor.CheckType, "ICMP", StringComparison.OrdinalIgnoreCase) Then
                    result.Add(monitor.LinkedDeviceId.Value)
                End If
            Next

            Return result
        End Function

        Private Async Sub AddSelectedDevicesToGroupMenuItem_Click(sender As Object, e As RoutedEventArgs)
            ' Marking the event handled keeps the click from bubbling to enclosing menu items.
            e.Handled = True
            ' If the sender is not a MenuItem or its Tag is not a MembershipTarget, the target is
            ' Nothing and the change silently does nothing.
            Dim target = TryCast(TryCast(sender, MenuItem)?.Tag, MembershipTarget)
            Await ChangeSelectedDeviceGroupMembershipAsync(target, True)
        End Sub

        Private Async Sub RemoveSelectedDevicesFromGroupMenuItem_Click(sender As Object, e As RoutedEventArgs)
            e.Handled = True
            Dim target = TryCast(TryCast(sender, MenuItem)?.Tag, MembershipTarget)
            Await ChangeSelectedDeviceGroupMembershipAsync(target, False)
        End Sub

        Private Async Function ChangeSelectedDeviceGroupMembershipAsync(target As MembershipTarget, addMembership As Boolean) As Task
            ' A target must be either the watched list or a group with a real GroupId.
            If target Is Nothing OrElse (Not target.IsWatched AndAlso target.GroupId = Guid.Empty) Then
                Return
            End If

            If _connectionState <> StudioAdminConnectionState.Authenticated OrElse Not _adminConnection.IsAuthenticated Then
                AlverixDialogService.ShowInfo(Me, "Groups", "Connect and sign in to Alverix Server before changing group membership.")
                Return
            End If

            Dim selectedDevices = GetSelectedDevicesForSend()
            If selectedDevices.Count = 0 Then
                AlverixDialogService.ShowInfo(Me, "Groups", "Select one or more devices before changing group membership.")
                Return
            End If

            ' Duplicate selections collapse here, so two rows with the same DeviceId count as one
            ' device in the status text and in the request.
            Dim deviceIds = selectedDevices.Select(Function(device) device.DeviceId).Distinct().ToList()
            Try
                StatusText.Text = If(addMembership,
                                     $"Adding {deviceIds.Count} device(s) to {target.Name}...",
                                     $"Removing {deviceIds.Count} device(s) from {target.Name}...")
                Dim response = Await ApplyMembershipChangeAsync(target, deviceIds, addMembership)
                Await RefreshGroupsPaneAsync(_selectedScope, True)
                ' The selection is restored only after the refresh, using the saved IDs.
                RestoreDeviceGridSelection(deviceIds)
                ' Falls back to a generic message when the response or its StatusMessage is empty.
                StatusText.Text = If(String.IsNullOrWhiteSpace(response?.StatusMessage), "Group membership updated.", response.StatusMessage)
            Catch ex As OperationCanceledException
                StatusText.Text = "Group membership change cancelled."
            Catch ex As Exception
                ShowGroupManagementError("Groups", ex.Message)
            End Try
        End Function

        Private Async Sub ManageDeviceGroupsMenuItem_Click(sender As Object, e As RoutedEventArgs)
            Await ManageSelectedDeviceGroupsAsync()
        End Sub

        Private Async Function ManageSelectedDeviceGroupsAsync() As Task
            If _connectionState <> StudioAdminConnectionState.Authenticated OrElse Not _adminConnection.IsAuthenticated Then
                AlverixDialogService.ShowInfo(Me, "Manage Groups", "Connect and sign in to Alverix Server before changing group membership.")
                Return
            End If

            Dim selectedDevices = GetSelectedDevicesForSend()
            If selectedDevices.Count = 0 Then
                AlverixDialogService.ShowInfo(Me, "Manage Groups", "Select one or more devices before managing groups.")
                Return
            End If

            ' Pairs every membership target with the current state of the selection for that
            ' target, as the dialog's starting values.
            Dim options = GetMembershipTargets().Select(Function(target) New ManageGroupsOption(target, GetSelectedDevicesMembershipState(selectedDevices, target))).ToList()
            Dim dialog As New ManageGroupsDialog(FormatDeviceTargetsDisplay(selectedDevices), options) With {
                .Owner = Me
            }
            ' ShowDialog returns a nullable Boolean, so both Nothing and False are treated as
            ' cancel.
            If Not dialog.ShowDialog().GetValueOrDefault(False) Then
                Return
            End If

            Dim deviceIds = selectedDevices.Select(Function(device) device.DeviceId).Distinct().ToList()
            Dim changedOptions = dialog.GetChangedOptions()
            If changedOptions.Count = 0 Then
                Return
            End If

            Try
                StatusText.Text = "Updating group membership..."
                For Each changedOption In changedOptions
                    ' An option without a definite state is skipped; True adds the devices and
                    ' False removes them.
                    If Not changedOption.CurrentState.HasValue Then
                        Continue For
                    End If

                    ' Changes are applied one at a time. If one fails, the earlier changes stay
                    ' applied, the remaining ones are skipped, and the refresh does not run.
                    Await ApplyMembershipChangeAsync(changedOption.Target, deviceIds, changedOption.CurrentState.Value)
                Next

                Await RefreshGroupsPaneAsync(_selectedScope, True)
                RestoreDeviceGridSelection(deviceIds)
                StatusText.Text = "Group membership updated."
            Catch ex As OperationCanceledException
                StatusText.Text = "Group membership change cancelled."
            Catch ex As Exception
                ShowGroupManagementError("Manage Groups", ex.Message)
            End Try
        End Function

    End Class

End Namespace
