' Handles a device window's package-policy and identity-secret actions: resetting a package's
' recorded failure state, checking and enforcing package reconciliation, refreshing the package
' list, and three identity-secret buttons. Package actions check a permission, write progress and
' outcome to PackagesStatusText, and call the admin connection with the window's device id and
' shared cancellation token. Check and enforce end the same way: they replace
' _packageReconciliationRows and _packagePolicyRows, rebind PackagesStateGrid sorted by Product,
' and refresh the action buttons. Identity buttons pass a label, permission, action method and
' confirmation text to ExecuteClientIdentityActionAsync.
Imports System.Threading
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services

Namespace Shell
Partial Public Class DeviceWindow
    Inherits System.Windows.Window

    Private Async Function ResetPackageFailureAsync(summary As PackageFailureRetrySummaryDto) As Task
        If Not CanResetFailure(summary) Then
            ' CanResetFailure covers both permission and eligibility, so this picks the message: a
            ' user who holds the permission was blocked by the package state instead.
            PackagesStatusText.Text = If(HasAnyPermission("package.failure.reset"),
                                         "Reset failure state is not available for the selected package state.",
                                         "You do not have permission to reset package failure state.")
            Return
        End If

        ' Declining the confirmation returns before any status text changes or any request is
        ' sent.
        Dim confirmed As Boolean = AlverixDialogService.ConfirmDanger(
            Me,
            "Reset Package Failure State",
            $"Reset failure state for {summary.Product} {summary.PackageVersion}? This will not delete task or audit history and will not create a task.")
        If Not confirmed Then
            Return
        End If

        Try
            PackagesStatusText.Text = "Resetting package failure state..."
            ' The failure is identified by product, version, action and source taken from the
            ' selected summary, scoped to this window's device.
            Dim response As PackageFailureActionResponseDto = Await _adminConnection.ResetPackageFailureStateAsync(
                New PackageFailureActionRequestDto With {
                    .DeviceId = _deviceId,
                    .Product = summary.Product,
                    .Version = summary.PackageVersion,
                    .Action = summary.Action,
                    .Source = summary.Source
                },
                _cancellation.Token)
            ' A null response or a blank message falls back to the default text.
            PackagesStatusText.Text = If(String.IsNullOrWhiteSpace(response?.Message),
                                         "Failure state reset.",
                                         response.Message)
            ' The package list is reloaded after a successful reset so the grid shows the updated
            ' failure state.
            Await LoadPackagesAsync()
        Catch ex As Exception
            PackagesStatusText.Text = $"Failure state reset failed. {ex.Message}"
        End Try
    End Function
    Private Async Function PreviewPackagesAsync() As Task
        If Not HasAnyPermission("package.policy.check") Then
            PackagesStatusText.Text = "You do not have permission to check package policy compliance."
            ' Buttons are refreshed even on denial so their enabled state matches the current
            ' permissions.
            UpdatePackagePolicyActionButtons()
            Return
        End If

        Try
            PackagesStatusText.Text = "Checking package compliance..."
            Dim response = Await _adminConnection.PreviewPackageReconciliationAsync(New PackageReconciliationRequestDto With {
                .DeviceId = _deviceId
            }, _cancellation.Token)
            ' A null response or null Rows becomes an empty list, so the projection and status
            ' builder always receive a list; with no rows the grid is simply emptied.
            _packageReconciliationRows = If(response?.Rows, New List(Of PackageReconciliationRowDto)())
            _packagePolicyRows = _packageReconciliationRows.Select(Function(row) New DevicePackagePolicyRow(row)).ToList()
            PackagesStateGrid.ItemsSource = _packagePolicyRows
            ApplyDefaultGridSort(PackagesStateGrid, "Product")
            ' The check's status is built from the rows alone, while enforcement builds its status
            ' from the whole response.
            PackagesStatusText.Text = BuildComplianceCheckStatus(_packageReconciliationRows)
            UpdatePackagePolicyActionButtons()
        Catch ex As Exception
            ' On failure the previous rows stay bound; only the status text and buttons change.
            PackagesStatusText.Text = $"Package compliance check failed. {ex.Message}"
            UpdatePackagePolicyActionButtons()
        End Try
    End Function

    ''' <summary>
    ''' As an Async Sub event handler, it catches errors from the awaited call itself, since nothing
    ''' awaits this handler.
    ''' </summary>
    Private Async Sub PackagesApplyButton_Click(sender As Object, e As RoutedEventArgs)
        If Not HasAnyPermission("package.policy.enforce") Then
            PackagesStatusText.Text = "You do not have permission to enforce package policy."
            UpdatePackagePolicyActionButtons()
            Return
        End If

        Dim confirmed As Boolean = AlverixDialogService.ConfirmDanger(
            Me,
            "Enforce Package Policy",
            "Enforce package policy for this device? Tasks will be created only when required. Detailed progress remains in Tasks.")
        If Not confirmed Then
            Return
        End If

        Try
            PackagesStatusText.Text = "Enforcing package policy..."
            ' The same request shape as the check, but sent to the apply endpoint; its returned
            ' rows replace the grid.
            Dim response = Await _adminConnection.ApplyPackageReconciliationAsync(New PackageReconciliationRequestDto With {
                .DeviceId = _deviceId
            }, _cancellation.Token)
            _packageReconciliationRows = If(response?.Rows, New List(Of PackageReconciliationRowDto)())
            _packagePolicyRows = _packageReconciliationRows.Select(Function(row) New DevicePackagePolicyRow(row)).ToList()
            PackagesStateGrid.ItemsSource = _packagePolicyRows
            ApplyDefaultGridSort(PackagesStateGrid, "Product")
            PackagesStatusText.Text = BuildEnforcementStatus(response)
            UpdatePackagePolicyActionButtons()
        Catch ex As Exception
            PackagesStatusText.Text = $"Package policy enforcement failed. {ex.Message}"
            UpdatePackagePolicyActionButtons()
        End Try
    End Sub

    ''' <summary>
    ''' Refresh has no permission check of its own here.
    ''' </summary>
    Private Async Sub PackagesRefreshButton_Click(sender As Object, e As RoutedEventArgs)
        Await LoadPackagesAsync()
    End Sub

    Private Async Sub RequireIdentitySecretButton_Click(sender As Object, e As RoutedEventArgs)
        ' Arguments are the action label, required permission, the operation to run and the
        ' confirmation text shown to the user.
        Await ExecuteClientIdentityActionAsync(
            "Require identity secret",
            "device.identity.require",
            AddressOf RequireDeviceIdentitySecretAsync,
            "This device will be required to prove its bound Alverix identity secret before a normal approved connection is accepted.")
    End Sub

    Private Async Sub MakeIdentityOptionalButton_Click(sender As Object, e As RoutedEventArgs)
        Await ExecuteClientIdentityActionAsync(
            "Make identity optional",
            "device.identity.optional",
            AddressOf DisableDeviceIdentitySecretRequirementAsync,
            "This disables the per-device identity secret requirement for this device. Bound devices will still prove identity when a verifier exists.")
    End Sub

    Private Async Sub ResetIdentitySecretButton_Click(sender As Object, e As RoutedEventArgs)
        Await ExecuteClientIdentityActionAsync(
            "Reset identity secret",
            "device.identity.reset",
            AddressOf ResetDeviceIdentitySecretAsync,
            "This invalidates the stored verifier but preserves the Alverix DeviceId. The next structured client connection must bind a new verifier according to policy.")
    End Sub

End Class
End Namespace
