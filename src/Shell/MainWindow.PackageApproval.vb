' Handles the package editor's saved-metadata event, the menu commands that change a server
' package version's approval state, and loading of the global Agent Policy. The four approval menu
' handlers all pass a target state, dialog title and optional warning to one shared routine. That
' routine checks the selected row, the current state and the user's permission, and asks for
' confirmation when a warning is given. It then sends the change over the admin connection with
' the shared cancellation token. On success it applies any returned details and reloads the list
' for the same product and version. Agent Policy loading checks the connection and view permission
' first, and reports cancellation separately from other failures.
Imports System.Windows
Imports Alverix.Studio.Services
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Models

Namespace Shell
Partial Public Class MainWindow
    Inherits Window

    Private Async Sub PackageEditor_MetadataSaved(sender As Object, e As PackageMetadataUpdateResponseDto)
        If e Is Nothing OrElse Not e.Success Then
            Return
        End If

        _packagesLoadedFromServer = False
        ' This reload is not awaited, so the details load below starts without waiting for the
        ' list to finish.
        LoadPackagesAsync("", "")
        ' FirstNonEmpty is given the product first and the package id second.
        Await LoadPackageDetailsAsync(FirstNonEmpty(e.Product, e.PackageId), e.Version)
    End Sub

    Private Async Sub PackageApproveVersionMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Await ChangeSelectedPackageApprovalStateAsync("Approved", "Approve Version", "Approving this version may make it the latest approved version for this product. Package policies using Latest approved version may use it when enforcement runs.")
    End Sub

    Private Async Sub PackageRetireVersionMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Await ChangeSelectedPackageApprovalStateAsync("Retired", "Retire Version", "Retire this package version? Retired versions remain visible but cannot be newly assigned for normal desired-state installs.")
    End Sub

    Private Async Sub PackageBlockVersionMenuItem_Click(sender As Object, e As RoutedEventArgs)
        Await ChangeSelectedPackageApprovalStateAsync("Blocked", "Block Version", "Block this package version? Blocked versions cannot be deployed or assigned while blocked.")
    End Sub

    Private Async Sub PackageImportVersionMenuItem_Click(sender As Object, e As RoutedEventArgs)
        ' Passing Nothing as the warning skips the confirmation dialog for this state only.
        Await ChangeSelectedPackageApprovalStateAsync("Imported", "Set Back to Imported", Nothing)
    End Sub

    Private Async Function ChangeSelectedPackageApprovalStateAsync(approvalState As String, title As String, confirmation As String) As Task
        Dim row As PackageBrowserRow = TryCast(PackageList?.SelectedItem, PackageBrowserRow)
        ' Only version rows that come from the server can be changed.
        If row Is Nothing OrElse Not row.IsServerRow OrElse Not row.IsVersionRow Then
            PackageStatusText.Text = "Select a server package version first."
            Return
        End If

        ' The comparison ignores case, so a row in "approved" already counts as "Approved" and no
        ' request is sent.
        If String.Equals(row.ApprovalState, approvalState, StringComparison.OrdinalIgnoreCase) Then
            PackageStatusText.Text = $"Package version is already {approvalState}."
            Return
        End If

        ' The permission that is checked depends on the target state.
        If Not HasAnyPermission(GetPackageApprovalStatePermission(approvalState)) Then
            PackageStatusText.Text = "You do not have permission to change this package approval state."
            Return
        End If

        If Not String.IsNullOrWhiteSpace(confirmation) Then
            ' The dialog shows the warning, a blank line, then the product and version, for
            ' example "MyApp 2.1".
            If Not AlverixDialogService.ConfirmDanger(Me, title, $"{confirmation}{Environment.NewLine}{Environment.NewLine}{row.Product} {row.Version}") Then
                PackageStatusText.Text = $"{title} cancelled."
                Return
            End If
        End If

        Try
            PackageStatusText.Text = $"{title}..."
            ' The row's Product value is sent as both Product and PackageId.
            Dim response As PackageApprovalStateSetResponseDto = Await _adminConnection.SetPackageApprovalStateAsync(New PackageApprovalStateSetRequestDto() With {
                .Product = row.Product,
                .PackageId = row.Product,
                .Version = row.Version,
                .ApprovalState = approvalState
            }, _connectionCancellation.Token)

            If response Is Nothing OrElse Not response.Success Then
                ' A refusal is thrown so the catch below reports it in the same way as a
                ' connection error, using the server's message when it has one.
                Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response?.Message), "Server refused to update the package approval state.", response.Message))
            End If

            ' When the server sends no message, the text uses the state the server returned, not
            ' the state that was requested.
            PackageStatusText.Text = If(String.IsNullOrWhiteSpace(response.Message), $"Package version set to {response.NewApprovalState}.", response.Message)
            If response.Package IsNot Nothing Then
                ApplyPackageDetails(response.Package)
            End If
            ' Passing the row's product and version gives the reload the version that was just
            ' changed.
            LoadPackagesAsync(row.Product, row.Version)
        Catch ex As Exception
            PackageStatusText.Text = $"{title} failed. {ex.Message}"
            AlverixDialogService.ShowError(Me, title, ex.Message)
        End Try
    End Function

    Private Async Sub LoadGlobalAgentPolicyAsync()
        ' Both the tracked connection state and the connection object must report that the user is
        ' authenticated.
        If _connectionState <> StudioAdminConnectionState.Authenticated OrElse Not _adminConnection.IsAuthenticated Then
            If GlobalAgentPolicyStatusText IsNot Nothing Then GlobalAgentPolicyStatusText.Text = "Connect to Alverix Server to load Agent Policy."
            Return
        End If
        If Not CanViewSettingsArea("Agent") Then
            If GlobalAgentPolicyStatusText IsNot Nothing Then GlobalAgentPolicyStatusText.Text = "You do not have permission to view Agent Policy."
            Return
        End If

        Try
            If GlobalAgentPolicyStatusText IsNot Nothing Then GlobalAgentPolicyStatusText.Text = "Loading Agent Policy..."
            Dim dto As AgentPolicyGlobalResponseDto = Await _adminConnection.GetGlobalAgentPolicyAsync(_connectionCancellation.Token)
            ApplyGlobalAgentPolicy(dto)
        Catch ex As OperationCanceledException
            If GlobalAgentPolicyStatusText IsNot Nothing Then GlobalAgentPolicyStatusText.Text = "Agent Policy load cancelled."
        Catch ex As Exception
            If GlobalAgentPolicyStatusText IsNot Nothing Then GlobalAgentPolicyStatusText.Text = $"Agent Policy could not be loaded. {ex.Message}"
        End Try
    End Sub

End Class
End Namespace
