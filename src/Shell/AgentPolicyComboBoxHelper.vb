' Maps tri-state agent policy settings between WPF combo boxes and an AgentPolicyOverride, and
' formats a one-line summary of an effective policy. Each combo is tied to one override property
' by holding that property's name as a string in its Tag. Initialize fills each combo with
' Inherited/On/Off items tagged "inherit", "true" and "false", and Inherited stands for a Nothing
' value on the override. ApplyOverride writes override values into the combos and BuildOverride
' reads them back, so Initialize must run first or there is no item to select.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows.Controls
Imports Alverix.Common

Namespace Shell
Friend Module AgentPolicyComboBoxHelper
    ''' <summary>
    ''' Existing items are replaced, so a repeated call resets every combo to Inherited at index 0,
    ''' the item SelectComboValue falls back to.
    ''' </summary>
    Public Sub Initialize(combos As IEnumerable(Of ComboBox))
        For Each combo In If(combos, Enumerable.Empty(Of ComboBox)())
            combo.Items.Clear()
            combo.Items.Add(New ComboBoxItem With {.Content = "Inherited", .Tag = "inherit"})
            combo.Items.Add(New ComboBoxItem With {.Content = "On", .Tag = "true"})
            combo.Items.Add(New ComboBoxItem With {.Content = "Off", .Tag = "false"})
            combo.SelectedIndex = 0
        Next
    End Sub

    ''' <summary>
    ''' A Nothing override, or a Tag naming no known property, selects Inherited. Example: Tag
    ''' "AllowRemoteView" with AllowRemoteView False selects the item tagged "false", index 2 after
    ''' Initialize.
    ''' </summary>
    Public Sub ApplyOverride(combos As IEnumerable(Of ComboBox), policyOverride As AgentPolicyOverride)
        For Each combo In If(combos, Enumerable.Empty(Of ComboBox)())
            SelectComboValue(combo, GetOverrideValue(policyOverride, TryCast(combo.Tag, String)))
        Next
    End Sub

    ''' <summary>
    ''' One property is set per combo, so a combo on Inherited writes Nothing, and if two combos
    ''' share a Tag the later one wins.
    ''' </summary>
    Public Function BuildOverride(combos As IEnumerable(Of ComboBox)) As AgentPolicyOverride
        Dim policyOverride As New AgentPolicyOverride()

        For Each combo In If(combos, Enumerable.Empty(Of ComboBox)())
            SetOverrideValue(policyOverride, TryCast(combo.Tag, String), GetComboValue(combo))
        Next

        ' An override with nothing set, as judged by HasAnyValue, becomes Nothing, for example
        ' when every combo is on Inherited.
        If Not policyOverride.HasAnyValue Then
            Return Nothing
        End If

        Return policyOverride
    End Function

    ''' <summary>
    ''' A Nothing policy is shown as the default policy. The text in parentheses uses
    ''' sourceDisplayName unless it is null or whitespace, and then falls back to source. Only five
    ''' of the flags appear.
    ''' </summary>
    Public Function FormatEffectiveText(policy As AgentPolicy, sourceDisplayName As String, source As String) As String
        Dim effective = If(policy, AgentPolicy.CreateDefault())
        Return $"Effective: Tray={OnOff(effective.ShowTrayIcon)}, Agent close={OnOff(effective.AllowTrayExit)}, Agent open={OnOff(effective.AllowAgentOpen)}, View={OnOff(effective.AllowRemoteView)}, Control={OnOff(effective.AllowRemoteControl)} ({If(String.IsNullOrWhiteSpace(sourceDisplayName), source, sourceDisplayName)})"
    End Function

    ''' <summary>
    ''' Tags are compared case-insensitively, and "inherit", no selection or a selected item that is
    ''' not a ComboBoxItem all yield Nothing.
    ''' </summary>
    Private Function GetComboValue(combo As ComboBox) As Boolean?
        Dim selectedItem = TryCast(combo?.SelectedItem, ComboBoxItem)
        Dim comboValue = TryCast(selectedItem?.Tag, String)

        If String.Equals(comboValue, "true", StringComparison.OrdinalIgnoreCase) Then
            Return True
        ElseIf String.Equals(comboValue, "false", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Return Nothing
    End Function

    Private Sub SelectComboValue(combo As ComboBox, value As Boolean?)
        If combo Is Nothing Then
            Return
        End If

        Dim comboValue = If(value.HasValue, If(value.Value, "true", "false"), "inherit")
        For i = 0 To combo.Items.Count - 1
            Dim item = TryCast(combo.Items(i), ComboBoxItem)
            If String.Equals(TryCast(item?.Tag, String), comboValue, StringComparison.OrdinalIgnoreCase) Then
                combo.SelectedIndex = i
                Return
            End If
        Next

        ' When no tag matches, the first item (Inherited after Initialize) is selected, or -1
        ' clears the selection of an empty combo.
        combo.SelectedIndex = If(combo.Items.Count > 0, 0, -1)
    End Sub

    Private Function GetOverrideValue(policyOverride As AgentPolicyOverride, name As String) As Boolean?
        If policyOverride Is Nothing Then
            Return Nothing
        End If

        ' Tags are compared with NameOf strings, so renaming a property changes the text a combo's
        ' Tag must hold.
        Select Case name
            Case NameOf(AgentPolicyOverride.ShowTrayIcon)
                Return policyOverride.ShowTrayIcon
            Case NameOf(AgentPolicyOverride.AllowTrayExit)
                Return policyOverride.AllowTrayExit
            Case NameOf(AgentPolicyOverride.AllowAgentOpen)
                Return policyOverride.AllowAgentOpen
            Case NameOf(AgentPolicyOverride.AllowRemoteView)
                Return policyOverride.AllowRemoteView
            Case NameOf(AgentPolicyOverride.AllowRemoteControl)
                Return policyOverride.AllowRemoteControl
            Case NameOf(AgentPolicyOverride.ShowRemoteViewNotification)
                Return policyOverride.ShowRemoteViewNotification
            Case NameOf(AgentPolicyOverride.ShowRemoteControlNotification)
                Return policyOverride.ShowRemoteControlNotification
            Case NameOf(AgentPolicyOverride.AllowUserRemoteViewDecline)
                Return policyOverride.AllowUserRemoteViewDecline
            Case NameOf(AgentPolicyOverride.AllowUserRemoteControlDecline)
                Return policyOverride.AllowUserRemoteControlDecline
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' The override must not be Nothing. A name matching no case drops the value silently.
    ''' </summary>
    Private Sub SetOverrideValue(policyOverride As AgentPolicyOverride, name As String, value As Boolean?)
        Select Case name
            Case NameOf(AgentPolicyOverride.ShowTrayIcon)
                policyOverride.ShowTrayIcon = value
            Case NameOf(AgentPolicyOverride.AllowTrayExit)
                policyOverride.AllowTrayExit = value
            Case NameOf(AgentPolicyOverride.AllowAgentOpen)
                policyOverride.AllowAgentOpen = value
            Case NameOf(AgentPolicyOverride.AllowRemoteView)
                policyOverride.AllowRemoteView = value
            Case NameOf(AgentPolicyOverride.AllowRemoteControl)
                policyOverride.AllowRemoteControl = value
            Case NameOf(AgentPolicyOverride.ShowRemoteViewNotification)
                policyOverride.ShowRemoteViewNotification = value
            Case NameOf(AgentPolicyOverride.ShowRemoteControlNotification)
                policyOverride.ShowRemoteControlNotification = value
            Case NameOf(AgentPolicyOverride.AllowUserRemoteViewDecline)
                policyOverride.AllowUserRemoteViewDecline = value
            Case NameOf(AgentPolicyOverride.AllowUserRemoteControlDecline)
                policyOverride.AllowUserRemoteControlDecline = value
        End Select
    End Sub

    Private Function OnOff(value As Boolean) As String
        Return If(value, "On", "Off")
    End Function
End Module
End Namespace
