' Manages the Hardware Support Links settings grid. It loads rules from the admin server into a
' shared row collection and handles the add, edit, delete and enable-toggle actions, each of which
' calls the server and then reloads. Loading is refused unless the connection is authenticated and
' the user may view the settings area. After the rows are rebuilt, a selection is restored by rule
' id. Each action writes the server's message to the status text and, except delete, passes the
' affected rule id to the reload. Failures show an error dialog and repeat the message in the
' status text.
Imports System.Windows
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services
Imports Alverix.Studio.Views

Namespace Shell
Partial Public Class MainWindow

    ''' <summary>
    ''' Callers start this Async Sub without awaiting it, so its errors are handled here. Leaving
    ''' selectedRuleId as Guid.Empty means the currently selected row's rule is kept.
    ''' </summary>
    Private Async Sub LoadHardwareSupportLinksAsync(Optional selectedRuleId As Guid = Nothing)
        If HardwareSupportLinksGrid Is Nothing Then Return

        ' Both the tracked connection state and the connection's own flag must report
        ' authentication before anything is requested.
        If _connectionState <> StudioAdminConnectionState.Authenticated OrElse Not _adminConnection.IsAuthenticated Then
            ApplyHardwareSupportLinksUnavailable("Connect to Alverix Server to load Hardware Support Links.")
            Return
        End If

        If Not CanViewSettingsArea("HardwareSupportLinks") Then
            ApplyHardwareSupportLinksUnavailable("You do not have permission to edit Hardware Support Links.")
            Return
        End If

        Try
            ' The selected id is read before the rows are cleared, because clearing removes the
            ' selected item. For example, with rule X selected and no argument, X is passed for
            ' reselection after the reload.
            If selectedRuleId = Guid.Empty Then
                Dim selectedRow = TryCast(HardwareSupportLinksGrid.SelectedItem, HardwareSupportLinkRow)
                If selectedRow IsNot Nothing Then selectedRuleId = selectedRow.Rule.Id
            End If

            HardwareSupportLinksStatusText.Text = "Loading Hardware Support Links..."
            Dim response = Await _adminConnection.GetHardwareSupportLinksAsync(_connectionCancellation.Token)
            ' The same collection instance is cleared and refilled. A Nothing Rules list from the
            ' server yields an empty grid rather than an exception.
            _hardwareSupportLinkRows.Clear()
            For Each rule In If(response.Rules, New List(Of HardwareSupportLinkRuleDto))
                _hardwareSupportLinkRows.Add(New HardwareSupportLinkRow(rule))
            Next
            HardwareSupportLinksGrid.ItemsSource = _hardwareSupportLinkRows
            SelectHardwareSupportLinkRow(selectedRuleId)
            UpdateHardwareSupportLinksButtons()
            HardwareSupportLinksStatusText.Text = If(_hardwareSupportLinkRows.Count = 0,
                                                     "No Hardware Support Links are configured.",
                                                     $"Loaded {_hardwareSupportLinkRows.Count} Hardware Support Link rule(s).")
        Catch ex As OperationCanceledException
        Catch ex As Exception
            ' Cancellation is swallowed by the preceding handler and leaves the UI unchanged. Any
            ' other error puts the grid into the unavailable state with the message.
            ApplyHardwareSupportLinksUnavailable($"Hardware Support Links are not available. {ex.Message}")
        End Try
    End Sub

    Private Async Sub HardwareSupportLinksAddButton_Click(sender As Object, e As RoutedEventArgs)
        ' A new rule starts enabled with the Contains match mode. The dialog also receives the
        ' connection and cancellation token.
        Dim dialog As New HardwareSupportLinkEditorDialog(New HardwareSupportLinkRuleDto() With {
            .Enabled = True,
            .MatchMode = "Contains"
        }, _adminConnection, _connectionCancellation.Token) With {.Owner = Me}

        ' A False or missing dialog result sends nothing to the server.
        If Not dialog.ShowDialog().GetValueOrDefault(False) Then Return
        Try
            Dim response = Await _adminConnection.CreateHardwareSupportLinkAsync(dialog.Rule, _connectionCancellation.Token)
            HardwareSupportLinksStatusText.Text = response.Message
            ' An empty RuleId from the server falls back to the id on the dialog's rule for
            ' reselection.
            LoadHardwareSupportLinksAsync(If(response.RuleId = Guid.Empty, dialog.Rule.Id, response.RuleId))
        Catch ex As Exception
            AlverixDialogService.ShowError(Me, "Hardware Support Links", ex.Message)
            HardwareSupportLinksStatusText.Text = ex.Message
        End Try
    End Sub

    Private Async Sub HardwareSupportLinksEditButton_Click(sender As Object, e As RoutedEventArgs)
        Dim selectedRow = TryCast(HardwareSupportLinksGrid?.SelectedItem, HardwareSupportLinkRow)
        If selectedRow Is Nothing Then Return
        Dim dialog As New HardwareSupportLinkEditorDialog(selectedRow.Rule, _adminConnection, _connectionCancellation.Token) With {.Owner = Me}
        If Not dialog.ShowDialog().GetValueOrDefault(False) Then Return
        Try
            Dim response = Await _adminConnection.UpdateHardwareSupportLinkAsync(dialog.Rule, _connectionCancellation.Token)
            HardwareSupportLinksStatusText.Text = response.Message
            ' Uses the same fallback as add: the server's RuleId if it is not empty, otherwise the
            ' dialog rule's id.
            LoadHardwareSupportLinksAsync(If(response.RuleId = Guid.Empty, dialog.Rule.Id, response.RuleId))
        Catch ex As Exception
            AlverixDialogService.ShowError(Me, "Hardware Support Links", ex.Message)
            HardwareSupportLinksStatusText.Text = ex.Message
        End Try
    End Sub

    Private Async Sub HardwareSupportLinksDeleteButton_Click(sender As Object, e As RoutedEventArgs)
        Dim selectedRow = TryCast(HardwareSupportLinksGrid?.SelectedItem, HardwareSupportLinkRow)
        ' Nothing is deleted unless a row is selected and the danger confirmation is accepted.
        If selectedRow Is Nothing OrElse Not AlverixDialogService.ConfirmDanger(Me, "Delete Hardware Support Link", $"Delete ""{selectedRow.Name}""?") Then Return
        Try
            Dim response = Await _adminConnection.DeleteHardwareSupportLinkAsync(selectedRow.Rule.Id, _connectionCancellation.Token)
            HardwareSupportLinksStatusText.Text = response.Message
            ' No id is passed, so the reload reselects from whatever the grid's selection is at
            ' that moment.
            LoadHardwareSupportLinksAsync()
        Catch ex As Exception
            AlverixDialogService.ShowError(Me, "Hardware Support Links", ex.Message)
            HardwareSupportLinksStatusText.Text = ex.Message
        End Try
    End Sub

    Private Async Sub HardwareSupportLinksEnableButton_Click(sender As Object, e As RoutedEventArgs)
        Dim selectedRow = TryCast(HardwareSupportLinksGrid?.SelectedItem, HardwareSupportLinkRow)
        If selectedRow Is Nothing Then Return
        ' Enabled is flipped on the rule returned by CloneHardwareSupportLinkRule, not on
        ' selectedRow.Rule. That rule's id is then reselected after the reload. For example, a
        ' disabled rule is sent with Enabled set to True.
        Dim rule = CloneHardwareSupportLinkRule(selectedRow.Rule)
        rule.Enabled = Not rule.Enabled
        Try
            Dim response = Await _adminConnection.UpdateHardwareSupportLinkAsync(rule, _connectionCancellation.Token)
            HardwareSupportLinksStatusText.Text = response.Message
            LoadHardwareSupportLinksAsync(rule.Id)
        Catch ex As Exception
            AlverixDialogService.ShowError(Me, "Hardware Support Links", ex.Message)
            HardwareSupportLinksStatusText.Text = ex.Message
        End Try
    End Sub

End Class
End Namespace
