' Shows a modal WPF confirmation dialog before actions that may affect many devices. A caller
' fills a BroadActionConfirmationRequest and passes it to Confirm. Confirm builds the dialog,
' centers it on the owner or the screen, and returns true only if the dialog closes with a true
' DialogResult. The dialog builds its whole layout in code and takes its colours from theme
' brushes by resource key. When RequireTypedCount is set, Continue stays disabled until the box
' holds exactly the target count. Continue is the default button and Cancel the cancel button, so
' Escape cancels and Enter confirms only while Continue is enabled.
Imports System.Globalization
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls

Namespace Services
''' <summary>
''' Plain data passed to the dialog; TargetCount is both shown as the affected-device count and,
''' when typing is required, the exact text the user must enter.
''' </summary>
Public NotInheritable Class BroadActionConfirmationRequest

    Public Property ActionName As String = String.Empty
    Public Property TargetType As String = String.Empty
    Public Property TargetName As String = String.Empty
    Public Property TargetCount As Integer
    Public Property RiskLevel As BroadActionRiskLevel = BroadActionRiskLevel.Standard
    Public Property RequireTypedCount As Boolean
    Public Property AdditionalDetails As String = String.Empty

End Class

Public NotInheritable Class BroadActionConfirmationService

    ''' <summary>
    ''' Private constructor: the class is only used through the shared Confirm method.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function Confirm(owner As Window, request As BroadActionConfirmationRequest) As Boolean
        ' A null request becomes an empty one, so the dialog shows its fallback labels and a count
        ' of 0.
        Dim safeRequest = If(request, New BroadActionConfirmationRequest())
        Dim dialog As New BroadActionConfirmationDialog(safeRequest)
        If owner IsNot Nothing Then
            dialog.Owner = owner
            dialog.WindowStartupLocation = WindowStartupLocation.CenterOwner
        Else
            dialog.WindowStartupLocation = WindowStartupLocation.CenterScreen
        End If

        ' ShowDialog returns a nullable result; treating null as false means closing the window
        ' any way other than Continue counts as a refusal.
        Return dialog.ShowDialog().GetValueOrDefault(False)
    End Function

End Class

Friend NotInheritable Class BroadActionConfirmationDialog
    Inherits Window

    Private ReadOnly _request As BroadActionConfirmationRequest
    Private ReadOnly _typedCountBox As TextBox
    Private ReadOnly _confirmButton As Button

    Public Sub New(request As BroadActionConfirmationRequest)
        _request = If(request, New BroadActionConfirmationRequest())
        ' For example, ActionName "Restart" gives "Confirm Restart"; a blank name gives "Confirm
        ' Action". Title is set here because BuildContent reuses it as the header text.
        Title = If(String.IsNullOrWhiteSpace(_request.ActionName), "Confirm Action", $"Confirm {_request.ActionName}")
        Width = 520
        MinWidth = 440
        SizeToContent = SizeToContent.Height
        ResizeMode = ResizeMode.NoResize
        ShowInTaskbar = False
        ' Resource references rather than fixed brushes let the colours follow theme changes while
        ' the dialog is open.
        SetResourceReference(Control.BackgroundProperty, "WindowBackgroundBrush")

        NativeWindowChromeThemeService.Attach(Me)

        ' The text box and Continue button are created before BuildContent, which places these
        ' fields into the layout and would otherwise add nothing.
        _typedCountBox = New TextBox With {
            .Margin = New Thickness(0, 8, 0, 0),
            .MinWidth = 120,
            .HorizontalAlignment = HorizontalAlignment.Left
        }
        _confirmButton = CreateButton("Continue", isPrimary:=True)
        Content = BuildContent()

        ' Runs once after the layout exists to set the starting state: with typing required, the
        ' empty box leaves Continue disabled.
        AddHandler _typedCountBox.TextChanged, AddressOf TypedCountBox_TextChanged
        UpdateConfirmButton()
    End Sub

    Private Function BuildContent() As UIElement
        Dim rootBorder As New Border With {
            .Padding = New Thickness(18),
            .BorderThickness = New Thickness(1)
        }
        rootBorder.SetResourceReference(Border.BackgroundProperty, "PanelBackgroundBrush")
        rootBorder.SetResourceReference(Border.BorderBrushProperty, "BorderBrush")

        Dim layoutGrid As New Grid()
        ' Three auto-height rows: header, details, then footer with the optional typed-count
        ' prompt and the buttons.
        layoutGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        layoutGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        layoutGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        rootBorder.Child = layoutGrid

        Dim headerStack As New StackPanel With {.Margin = New Thickness(0, 0, 0, 14)}
        headerStack.Children.Add(CreateText(Title, 18, FontWeights.SemiBold, "PrimaryTextBrush"))
        headerStack.Children.Add(CreateText("This action may affect active users. Review the target before continuing.", 12, FontWeights.Normal, "EventSeverityErrorBrush"))
        layoutGrid.Children.Add(headerStack)

        Dim detailText As New TextBlock With {
            .Text = BuildDetailsText(),
            .TextWrapping = TextWrapping.Wrap,
            .LineHeight = 20
        }
        detailText.SetResourceReference(TextBlock.ForegroundProperty, "SecondaryTextBrush")
        Grid.SetRow(detailText, 1)
        layoutGrid.Children.Add(detailText)

        Dim footerStack As New StackPanel With {.Margin = New Thickness(0, 16, 0, 0)}
        ' The text box is always created but only shown when typing is required; without it
        ' UpdateConfirmButton keeps Continue enabled.
        If _request.RequireTypedCount Then
            footerStack.Children.Add(CreateText($"Type {_request.TargetCount.ToString(CultureInfo.InvariantCulture)} to continue.", 12, FontWeights.SemiBold, "PrimaryTextBrush"))
            footerStack.Children.Add(_typedCountBox)
        End If

        Dim buttonRow As New StackPanel With {
            .Orientation = Orientation.Horizontal,
            .HorizontalAlignment = HorizontalAlignment.Right,
            .Margin = New Thickness(0, 18, 0, 0)
        }
        buttonRow.Children.Add(_confirmButton)
        buttonRow.Children.Add(CreateButton("Cancel", isPrimary:=False))
        footerStack.Children.Add(buttonRow)
        Grid.SetRow(footerStack, 2)
        layoutGrid.Children.Add(footerStack)

        Return rootBorder
    End Function

    ''' <summary>
    ''' For example, a blank action, type "Device", no target name and count 12 gives the lines
    ''' "Action: High-impact action", "Target type: Device" and "Affected devices: 12". Extra
    ''' details follow after a blank line, and TrimEnd drops the final line break.
    ''' </summary>
    Private Function BuildDetailsText() As String
        Dim builder As New StringBuilder()
        builder.AppendLine($"Action: {SafeValue(_request.ActionName, "High-impact action")}")
        builder.AppendLine($"Target type: {SafeValue(_request.TargetType, "Target")}")
        If Not String.IsNullOrWhiteSpace(_request.TargetName) Then
            builder.AppendLine($"Target: {_request.TargetName.Trim()}")
        End If
        builder.AppendLine($"Affected devices: {_request.TargetCount.ToString(CultureInfo.InvariantCulture)}")

        If Not String.IsNullOrWhiteSpace(_request.AdditionalDetails) Then
            builder.AppendLine()
            builder.AppendLine(_request.AdditionalDetails.Trim())
        End If

        Return builder.ToString().TrimEnd()
    End Function

    Private Shared Function SafeValue(value As String, fallback As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return fallback
        End If

        Return value.Trim()
    End Function

    Private Shared Function CreateText(text As String, fontSize As Double, weight As FontWeight, brushKey As String) As TextBlock
        Dim textItem As New TextBlock With {
            .Text = If(text, String.Empty),
            .FontSize = fontSize,
            .FontWeight = weight,
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(0, 0, 0, 6)
        }
        textItem.SetResourceReference(TextBlock.ForegroundProperty, brushKey)
        Return textItem
    End Function

    ''' <summary>
    ''' An instance method because it wires Click to this dialog's handlers; the primary button
    ''' confirms and the other cancels.
    ''' </summary>
    Private Function CreateButton(caption As String, isPrimary As Boolean) As Button
        Dim actionButton As New Button With {
            .Content = caption,
            .MinWidth = 92,
            .MinHeight = 32,
            .Padding = New Thickness(14, 6, 14, 6),
            .Margin = New Thickness(6, 0, 0, 0),
            .IsDefault = isPrimary,
            .IsCancel = Not isPrimary
        }
        ' The primary button uses the error-severity brushes to mark the action as risky.
        actionButton.SetResourceReference(Control.BackgroundProperty, If(isPrimary, "EventSeverityErrorBackgroundBrush", "PanelAltBackgroundBrush"))
        actionButton.SetResourceReference(Control.ForegroundProperty, If(isPrimary, "EventSeverityErrorBrush", "PrimaryTextBrush"))
        actionButton.SetResourceReference(Control.BorderBrushProperty, If(isPrimary, "EventSeverityErrorBrush", "BorderBrush"))
        actionButton.BorderThickness = New Thickness(1)
        If isPrimary Then
            AddHandler actionButton.Click, AddressOf ConfirmButton_Click
        Else
            AddHandler actionButton.Click, AddressOf CancelButton_Click
        End If
        Return actionButton
    End Function

    Private Sub TypedCountBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        UpdateConfirmButton()
    End Sub

    Private Sub UpdateConfirmButton()
        ' Returns early when the Continue button has not been created yet.
        If _confirmButton Is Nothing Then
            Return
        End If

        If Not _request.RequireTypedCount Then
            _confirmButton.IsEnabled = True
            Return
        End If

        Dim typed = If(_typedCountBox.Text, String.Empty).Trim()
        ' Requires an exact ordinal match after trimming: with a count of 12, " 12 " enables
        ' Continue, but "012" or "12.0" do not.
        _confirmButton.IsEnabled = String.Equals(typed, _request.TargetCount.ToString(CultureInfo.InvariantCulture), StringComparison.Ordinal)
    End Sub

    Private Sub ConfirmButton_Click(sender As Object, e As RoutedEventArgs)
        ' A true DialogResult is what Confirm turns into its true return value.
        DialogResult = True
        Close()
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        ' A false DialogResult makes Confirm return false.
        DialogResult = False
        Close()
    End Sub

End Class
End Namespace
