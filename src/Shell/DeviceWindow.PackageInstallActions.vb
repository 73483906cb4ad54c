' Carries out the device window's package actions: install, one-off uninstall, and retry or reset
' of failed deployments for this window's device. Each action first checks permission and the grid
' selection, asks the user to confirm where the action disrupts or conflicts with policy, then
' sends a request through the admin connection with the window's device id and cancellation token.
' The server's message, or a default text, goes to the packages status line, and package data is
' reloaded. Request errors are caught and shown in that status line rather than raised. The retry
' and reset buttons on both grids funnel into shared helpers that take a failure-retry summary,
' which may be Nothing.
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services

Namespace Shell

Partial Public Class DeviceWindow
    Inherits Window

    ''' <summary>
    ''' Installs the selected row's latest approved version, not its installed version, and leaves
    ''' finer state rules to CanInstallSelectedPackage.
    ''' </summary>
    Private Async Function RunDevicePackageInstallAsync() As Task
        If Not HasAnyPermission("package.device.install") Then
            PackagesStatusText.Text = "You do not have permission to install packages to devices."
            ' Button states are refreshed after a denial so the controls reflect the missing
            ' permission.
            UpdateDevicePackageActionButtons()
            Return
        End If
        Dim selected = TryCast(DevicePackageGrid?.SelectedItem, DevicePackageRowDto)
        If selected Is Nothing Then
            AlverixDialogService.ShowInfo(Me, "Packages", "Select a package.")
            Return
        End If
        If Not CanInstallSelectedPackage(selected) Then
            AlverixDialogService.ShowInfo(Me, "Packages", "Install is not available for the selected package state.")
            Return
        End If
        ' Only client upgrade packages get this extra confirmation, because the upgrade drops the
        ' connection mid-run; a cancel here is reported in the status line instead of a dialog.
        If IsAlverixClientUpgradePackage(selected.PackageType) Then
            Dim warning = "Alverix Client will temporarily disconnect while the MSI upgrade runs. Final success is confirmed when the Client reconnects and reports the target version."
            If Not AlverixDialogService.ConfirmDanger(Me, "Deploy Alverix Client Upgrade", warning) Then
                PackagesStatusText.Text = "Package install cancelled."
                Return
            End If
        End If
        Try
            PackagesStatusText.Text = "Creating package install task..."
            Dim response As DevicePackageActionResponseDto = Await _adminConnection.InstallDevicePackageAsync(New DevicePackageActionRequestDto With {.DeviceId = _deviceId, .Product = selected.Product, .Version = selected.LatestApprovedVersion}, _cancellation.Token)
            ' If evaluates only the chosen branch, so response.Message is read only when it is
            ' non-blank, and a Nothing response falls back to the default text without throwing.
            PackagesStatusText.Text = If(String.IsNullOrWhiteSpace(response?.Message), "Package task created. Use Tasks for progress.", response.Message)
            ' The reload sits inside the Try, so a reload failure reports "could not be created"
            ' even after the task was created.
            Await LoadDevicePackagesAsync()
        Catch ex As System.Exception
            PackagesStatusText.Text = $"Package task could not be created. {ex.Message}"
        End Try
    End Function

    ''' <summary>
    ''' As an Async Sub event handler, any exception escaping here cannot be awaited by the caller,
    ''' which is why the request is wrapped in Try.
    ''' </summary>
    Private Async Sub PackageUninstallButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If Not HasAnyPermission("package.device.uninstall") Then
            PackagesStatusText.Text = "You do not have permission to uninstall packages from devices."
            UpdateDevicePackageActionButtons()
            Return
        End If
        Dim selected = TryCast(DevicePackageGrid?.SelectedItem, DevicePackageRowDto)
        If selected Is Nothing Then
            AlverixDialogService.ShowInfo(Me, "Packages", "Select an installed package.")
            Return
        End If
        If Not selected.Installed Then
            AlverixDialogService.ShowInfo(Me, "Packages", "This package is not installed according to the current package state.")
            Return
        End If
        If selected.RequiredByDesiredState Then
            ' The source label is built from whichever parts are present: source "Group" with a
            ' blank name gives "Group", with name "Finance" gives "Group: Finance", and both blank
            ' falls back to "Package policy" below.
            Dim sourceText = If(String.IsNullOrWhiteSpace(selected.DesiredSourceName), selected.DesiredSource, $"{selected.DesiredSource}: {selected.DesiredSourceName}")
            Dim prompt = "This package is required by package policy. If you uninstall it, Alverix may reinstall it when policy is enforced again." & Environment.NewLine & Environment.NewLine &
            $"Source: {If(String.IsNullOrWhiteSpace(sourceText), "Package policy", sourceText)}" & Environment.NewLine & Environment.NewLine &
            "Yes: Uninstall once   No: Open Policy   Cancel: Cancel"

            Dim decision = MessageBox.Show(Me, prompt, "Uninstall Package Once", MessageBoxButton.YesNoCancel, MessageBoxImage.Warning)
            ' Yes falls through to the uninstall request; No switches to the Policy section
            ' instead; Cancel, or closing the box, does nothing.
            If decision = MessageBoxResult.No Then
                SelectDevicePackageSection("Policy")
                Return
            ElseIf decision = MessageBoxResult.Cancel Then
                Return
            End If
        Else
            ' Packages not required by policy get a plain confirmation stating that assignments
            ' stay unchanged.
            If Not AlverixDialogService.ConfirmDanger(Me, "Uninstall Package", $"Create a one-off uninstall task for {selected.Product} {selected.InstalledVersion}? Package policy assignments will not be changed.") Then
                Return
            End If
        End If
        Try
            PackagesStatusText.Text = "Creating package uninstall task..."
            ' Uninstall sends the installed version, unlike install, which sends the latest
            ' approved one.
            Dim response As DevicePackageActionResponseDto = Await _adminConnection.UninstallDevicePackageAsync(New DevicePackageActionRequestDto With {.DeviceId = _deviceId, .Product = selected.Product, .Version = selected.InstalledVersion}, _cancellation.Token)
            PackagesStatusText.Text = If(String.IsNullOrWhiteSpace(response?.Message), "Package uninstall task created. Use Tasks for progress.", response.Message)
            Await LoadDevicePackagesAsync()
        Catch ex As System.Exception
            PackagesStatusText.Text = $"Package uninstall task could not be created. {ex.Message}"
        End Try
    End Sub

    Private Async Sub PackageRetryButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim selected = TryCast(DevicePackageGrid?.SelectedItem, DevicePackageRowDto)
        Await RetryPackageFailureAsync(selected?.FailureRetry)
    End Sub

    Private Async Sub PackageResetFailureButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim selected = TryCast(DevicePackageGrid?.SelectedItem, DevicePackageRowDto)
        Await ResetPackageFailureAsync(selected?.FailureRetry)
    End Sub

    ''' <summary>
    ''' Rows in this grid wrap the package DTO in Raw, so the summary is reached one level deeper
    ''' than in DevicePackageGrid; any missing link yields Nothing.
    ''' </summary>
    Private Async Sub PackagesRetryButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim selected = TryCast(PackagesStateGrid?.SelectedItem, DevicePackagePolicyRow)
        Await RetryPackageFailureAsync(selected?.Raw?.FailureRetry)
    End Sub

    Private Async Sub PackagesResetFailureButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim selected = TryCast(PackagesStateGrid?.SelectedItem, DevicePackagePolicyRow)
        Await ResetPackageFailureAsync(selected?.Raw?.FailureRetry)
    End Sub

    Private Async Function RetryPackageFailureAsync(summary As PackageFailureRetrySummaryDto) As Task
        ' The message depends on permission: with "package.retry" the state is blamed, without it
        ' the permission is.
        If Not CanRetryFailure(summary) Then
            PackagesStatusText.Text = If(HasAnyPermission("package.retry"), "Retry is not available for the selected package state.", "You do not have permission to retry package deployments.")
            Return
        End If
        Try
            PackagesStatusText.Text = "Creating retry task..."
            ' Summary fields are read without a null check, so reaching this line requires
            ' CanRetryFailure to have returned True for a non-Nothing summary.
            Dim response As PackageFailureActionResponseDto = Await _adminConnection.RetryPackageFailureNowAsync(New PackageFailureActionRequestDto With {.DeviceId = _deviceId, .Product = summary.Product, .Version = summary.PackageVersion, .Action = summary.Action, .Source = summary.Source}, _cancellation.Token)
            PackagesStatusText.Text = If(String.IsNullOrWhiteSpace(response?.Message), "Retry task created. View progress in Tasks.", response.Message)
            ' Reloads through LoadPackagesAsync, not LoadDevicePackagesAsync, which install and
            ' uninstall use.
            Await LoadPackagesAsync()
        Catch ex As System.Exception
            PackagesStatusText.Text = $"Retry is not available. {ex.Message}"
        End Try
    End Function
End Class
End Namespace
