' Runs a client identity trust change for this device window, using the button click handler to
' supply the action's title, command name, executor and warning. The shared helper checks
' permission, asks for danger confirmation, then obtains a reason, and stops with a "cancelled"
' status at any refusal. Only after all three does it call the executor. The window's cancellation
' token covers both the reason prompt and the executor call, and ClientIdentityStatusText shows
' each outcome.
Imports System.Collections.Concurrent
Imports System.Net.NetworkInformation
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports Alverix.Protocol
Imports Alverix.Studio.Services
Imports Alverix.Studio.Shell
Imports Alverix.Protocol.Admin

Namespace Shell
Partial Public Class DeviceWindow
    Inherits Window

    Private Async Sub AllowIdentityRebindButton_Click(sender As Object, e As RoutedEventArgs)
        Await ExecuteClientIdentityActionAsync( _
            "Allow identity rebind on next connection", _
            "device.identity.rebind", _
            AddressOf AllowDeviceIdentityRebindAsync, _
            "This clears the stored verifier and allows the next structured client connection to perform a controlled rebind. Use this only for rebuild or recovery workflows.")
    End Sub

    ''' <summary>
    ''' The executor takes the device ids, a cancellation token and the reason text, and returns the
    ''' server's action response.
    ''' </summary>
    Private Async Function ExecuteClientIdentityActionAsync(actionTitle As String, commandName As String, executor As Func(Of IEnumerable(Of Guid), CancellationToken, String, Task(Of DeviceActionResponseDto)), warningText As String) As Task
        If Not CanManageClientIdentity() Then
            AlverixDialogService.ShowInfo(Me, actionTitle, "Client identity management requires the devices.manage permission.")
            Return
        End If

        Dim deviceName As String = GetDisplayDeviceName()
        Dim prompt As String = $"{actionTitle} for ""{deviceName}""?{Environment.NewLine}{Environment.NewLine}{warningText}{Environment.NewLine}{Environment.NewLine}This is an advanced trust-changing recovery action and will be audited."
        ' Declining here returns before any server call is made.
        If Not AlverixDialogService.ConfirmDanger(Me, actionTitle, prompt) Then
            ClientIdentityStatusText.Text = $"{actionTitle} cancelled."
            Return
        End If

        Dim reasonResult As StudioReasonPromptResult = Await StudioReasonPromptService.EnsureReasonAsync( _
            Me, _
            _adminConnection, _
            commandName, _
            actionTitle, _
            deviceName, _
            _cancellation.Token)
        If reasonResult.Cancelled Then
            ClientIdentityStatusText.Text = $"{actionTitle} cancelled."
            Return
        End If

        Try
            ClientIdentityStatusText.Text = $"{actionTitle} pending..."
            ' The executor receives a one-element array holding only this window's device id.
            Dim response As DeviceActionResponseDto = Await executor(New Guid() {_deviceId}, _cancellation.Token, reasonResult.Reason)
            ' A missing or blank StatusMessage falls back to a generic message, e.g. "Allow
            ' identity rebind on next connection completed."
            ClientIdentityStatusText.Text = If(String.IsNullOrWhiteSpace(response?.StatusMessage), $"{actionTitle} completed.", response.StatusMessage)
            ' The summary reload sits inside the Try, so a reload failure is also reported as a
            ' failure of the action.
            Await LoadSummaryAsync()
        Catch ex As OperationCanceledException
            ClientIdentityStatusText.Text = $"{actionTitle} cancelled."
        Catch ex As Exception
            ClientIdentityStatusText.Text = $"{actionTitle} failed: {ex.Message}"
            AlverixDialogService.ShowError(Me, actionTitle, $"{actionTitle} failed. {ex.Message}")
        End Try
    End Function

End Class
End Namespace
