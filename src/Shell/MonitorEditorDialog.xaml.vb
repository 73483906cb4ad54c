' A WPF dialog that collects one monitor's settings and validates them. These settings are a name,
' a host, an ICMP or TCP check, a port, timing limits and a failure count. On save it exposes them
' through Monitor as a MonitorTargetMutationDto with DialogResult True. Every constructor first
' chains to the parameterless one for defaults, then may add host suggestions and prefill from a
' DTO or a row. Changing the check type uses _lastCheckType to swap the default timeout between
' 1000 and 2000 ms. It also enables the port box only for TCP.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services

Namespace Shell

Partial Public Class MonitorEditorDialog
    Inherits Window

    ''' <summary>
    ''' Holds the check type as it was before the latest selection change, so the handler can tell
    ''' which direction the switch went.
    ''' </summary>
    Private _lastCheckType As String = "ICMP"
    ''' <summary>
    ''' These three values are carried unchanged from a DTO prefill into the result; the row
    ''' constructor leaves them null or empty.
    ''' </summary>
    Private _linkedDeviceId As Guid?
    Private _targetType As String = String.Empty
    Private _monitorKind As String = String.Empty

    Public Sub New()
        InitializeComponent()
        NativeWindowChromeThemeService.Attach(Me)
        TitleText.Text = "Add Monitor"
        ' Raises SelectionChanged with _lastCheckType still "ICMP" while the timeout box is empty,
        ' so no timeout swap happens here.
        CheckTypeBox.SelectedIndex = 0
        IntervalSecondsBox.Text = "30"
        TimeoutMillisecondsBox.Text = "1000"
        DownAfterFailuresBox.Text = "3"
        EnabledCheckBox.IsChecked = True
        ' Disables and clears the port box, because the default selection is not TCP.
        UpdatePortState()
    End Sub

    Public Sub New(targetHostSuggestions As IEnumerable(Of String))
        Me.New()
        ApplyTargetHostSuggestions(targetHostSuggestions)
    End Sub

    ''' <summary>
    ''' A null prefill keeps the "Add Monitor" defaults and ignores title; a blank title also falls
    ''' back to "Add Monitor".
    ''' </summary>
    Public Sub New(prefill As MonitorTargetMutationDto, title As String, Optional targetHostSuggestions As IEnumerable(Of String) = Nothing)
        Me.New()
        ApplyTargetHostSuggestions(targetHostSuggestions)
        If prefill Is Nothing Then Exit Sub
        TitleText.Text = If(String.IsNullOrWhiteSpace(title), "Add Monitor", title)
        NameBox.Text = If(prefill.Name, String.Empty)
        TargetHostBox.Text = If(prefill.TargetHost, String.Empty)
        CheckTypeBox.SelectedIndex = If(String.Equals(prefill.CheckType, "TCP", StringComparison.OrdinalIgnoreCase), 1, 0)
        PortBox.Text = If(prefill.Port.HasValue, prefill.Port.Value.ToString(CultureInfo.InvariantCulture), String.Empty)
        ' Stored values below the minimums are raised so a loaded record passes BuildMutation; an
        ' interval of 10 shows as 30 and a timeout of 50 shows as 100.
        IntervalSecondsBox.Text = Math.Max(30, prefill.IntervalSeconds).ToString(CultureInfo.InvariantCulture)
        TimeoutMillisecondsBox.Text = Math.Max(100, prefill.TimeoutMilliseconds).ToString(CultureInfo.InvariantCulture)
        WarningThresholdBox.Text = If(prefill.WarningThresholdMs.HasValue, prefill.WarningThresholdMs.Value.ToString(CultureInfo.InvariantCulture), String.Empty)
        DownAfterFailuresBox.Text = Math.Max(1, prefill.DownAfterFailures).ToString(CultureInfo.InvariantCulture)
        EnabledCheckBox.IsChecked = prefill.IsEnabled
        _linkedDeviceId = prefill.LinkedDeviceId
        _targetType = If(prefill.TargetType, String.Empty)
        _monitorKind = If(prefill.MonitorKind, String.Empty)
        ' Realigns the tracker with the loaded type, so the user's next switch compares against
        ' it.
        _lastCheckType = SelectedCheckType
        ' For ICMP this clears any prefilled port, so the saved DTO carries no port.
        UpdatePortState()
    End Sub

    ''' <summary>
    ''' Prefills from a list row for editing; row.Name and row.TargetHost are assigned without a
    ''' null fallback, unlike the DTO constructor.
    ''' </summary>
    Public Sub New(row As MonitorTargetRow, Optional targetHostSuggestions As IEnumerable(Of String) = Nothing)
        Me.New()
        ApplyTargetHostSuggestions(targetHostSuggestions)
        If row Is Nothing Then Exit Sub
        TitleText.Text = "Edit Monitor"
        NameBox.Text = row.Name
        TargetHostBox.Text = row.TargetHost
        CheckTypeBox.SelectedIndex = If(String.Equals(row.CheckType, "TCP", StringComparison.OrdinalIgnoreCase), 1, 0)
        PortBox.Text = If(row.Port.HasValue, row.Port.Value.ToString(CultureInfo.InvariantCulture), String.Empty)
        IntervalSecondsBox.Text = Math.Max(30, row.IntervalSeconds).ToString(CultureInfo.InvariantCulture)
        TimeoutMillisecondsBox.Text = Math.Max(100, row.TimeoutMilliseconds).ToString(CultureInfo.InvariantCulture)
        WarningThresholdBox.Text = If(row.WarningThresholdMs.HasValue, row.WarningThresholdMs.Value.ToString(CultureInfo.InvariantCulture), String.Empty)
        DownAfterFailuresBox.Text = Math.Max(1, row.DownAfterFailures).ToString(CultureInfo.InvariantCulture)
        EnabledCheckBox.IsChecked = row.IsEnabled
        _lastCheckType = SelectedCheckType
        UpdatePortState()
    End Sub

    Public Property Monitor As MonitorTargetMutationDto

    ''' <summary>
    ''' Reads the selected ComboBoxItem's content, trimmed and uppercased, so " tcp " gives "TCP";
    ''' with no selection or non-item content it returns "ICMP".
    ''' </summary>
    Private ReadOnly Property SelectedCheckType As String
        Get
            Dim selected = TryCast(CheckTypeBox.SelectedItem, ComboBoxItem)
            Dim normalized = If(selected?.Content?.ToString(), String.Empty).Trim().ToUpperInvariant()
            Return If(String.IsNullOrWhiteSpace(normalized), "ICMP", normalized)
        End Get
    End Property

    Private Sub CheckTypeBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' The null guard covers the event firing during InitializeComponent, before the timeout
        ' box exists.
        If TimeoutMillisecondsBox IsNot Nothing Then
            Dim currentCheckType = SelectedCheckType
            Dim currentTimeout = TimeoutMillisecondsBox.Text.Trim()
            ' The timeout is swapped only while it still equals the other type's default: ICMP to
            ' TCP with "1000" gives "2000", but "1500" is kept.
            If String.Equals(currentCheckType, "TCP", StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(_lastCheckType, "ICMP", StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(currentTimeout, "1000", StringComparison.OrdinalIgnoreCase) Then
                TimeoutMillisecondsBox.Text = "2000"
            ElseIf String.Equals(currentCheckType, "ICMP", StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(_lastCheckType, "TCP", StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(currentTimeout, "2000", StringComparison.OrdinalIgnoreCase) Then
                TimeoutMillisecondsBox.Text = "1000"
            End If
            _lastCheckType = currentCheckType
        End If
        UpdatePortState()
        ' Any earlier validation message is cleared once the user changes the check type.
        HideError()
    End Sub

    ''' <summary>
    ''' When BuildMutation fails it has already shown the error, and the dialog stays open; setting
    ''' DialogResult closes it.
    ''' </summary>
    Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs)
        Dim payload = BuildMutation()
        If payload Is Nothing Then
            Exit Sub
        End If
        Monitor = payload
        DialogResult = True
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
    End Sub

    ''' <summary>
    ''' Validates the fields in form order and stops at the first failure, showing its message and
    ''' returning Nothing.
    ''' </summary>
    Private Function BuildMutation() As MonitorTargetMutationDto
        Dim name = NameBox.Text.Trim()
        If String.IsNullOrWhiteSpace(name) Then
            ShowError("Enter a monitor name.")
            Return Nothing
        End If

        Dim targetHost = TargetHostBox.Text.Trim()
        If String.IsNullOrWhiteSpace(targetHost) Then
            ShowError("Enter a target host or address.")
            Return Nothing
        End If

        Dim checkType = SelectedCheckType
        If Not String.Equals(checkType, "ICMP", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(checkType, "TCP", StringComparison.OrdinalIgnoreCase) Then
            ShowError("Choose ICMP or TCP.")
            Return Nothing
        End If

        ' Port stays Nothing for ICMP, whatever the port box holds.
        Dim port As Integer? = Nothing
        If String.Equals(checkType, "TCP", StringComparison.OrdinalIgnoreCase) Then
            Dim parsedPort As Integer
            ' NumberStyles.Integer accepts a sign and surrounding whitespace, so "-1" parses but
            ' fails the range check; "70000" also fails.
            If Not Integer.TryParse(PortBox.Text.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, parsedPort) OrElse parsedPort < 1 OrElse parsedPort > 65535 Then
                ShowError("TCP monitors require a port from 1 to 65535.")
                Return Nothing
            End If
            port = parsedPort
        End If

        Dim interval As Integer
        If Not Integer.TryParse(IntervalSecondsBox.Text.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, interval) OrElse interval < 30 Then
            ShowError("Interval must be at least 30 seconds.")
            Return Nothing
        End If

        Dim timeout As Integer
        If Not Integer.TryParse(TimeoutMillisecondsBox.Text.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, timeout) OrElse timeout < 100 Then
            ShowError("Timeout must be at least 100 milliseconds.")
            Return Nothing
        End If

        ' A blank box means no warning threshold; any text must parse to 1 or more.
        Dim warningThresholdText = WarningThresholdBox.Text.Trim()
        Dim warningThreshold As Integer? = Nothing
        If warningThresholdText.Length > 0 Then
            Dim parsedWarning As Integer
            If Not Integer.TryParse(warningThresholdText, NumberStyles.Integer, CultureInfo.InvariantCulture, parsedWarning) OrElse parsedWarning < 1 Then
                ShowError("Warning threshold must be a positive number, or blank.")
                Return Nothing
            End If
            warningThreshold = parsedWarning
        End If

        Dim downAfterFailures As Integer
        If Not Integer.TryParse(DownAfterFailuresBox.Text.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, downAfterFailures) OrElse downAfterFailures < 1 Then
            ShowError("Down after failures must be at least 1.")
            Return Nothing
        End If

        HideError()
        ' The error is hidden only after every check passes, so a message never lingers beside a
        ' valid result.
        Return New MonitorTargetMutationDto() With {
            .Name = name,
            .TargetHost = targetHost,
            .CheckType = checkType,
            .Port = port,
            .IntervalSeconds = interval,
            .TimeoutMilliseconds = timeout,
            .WarningThresholdMs = warningThreshold,
            .DownAfterFailures = downAfterFailures,
            .IsEnabled = EnabledCheckBox.IsChecked.GetValueOrDefault(True),
            .LinkedDeviceId = _linkedDeviceId,
            .TargetType = _targetType,
            .MonitorKind = _monitorKind
        }
    End Function

    Private Sub UpdatePortState()
        ' Guards calls made before the port box is created during initialization.
        If PortBox Is Nothing Then
            Return
        End If

        Dim isTcp = String.Equals(SelectedCheckType, "TCP", StringComparison.OrdinalIgnoreCase)
        PortBox.IsEnabled = isTcp
        ' Clearing on ICMP means a port must be typed again after switching back to TCP.
        If Not isTcp Then
            PortBox.Text = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' Normalizes the suggestions: blanks are dropped, the rest are trimmed, lowercased,
    ''' deduplicated and sorted. For example " Host-A ", "host-a" and "" become the single entry
    ''' "host-a".
    ''' </summary>
    Private Sub ApplyTargetHostSuggestions(suggestions As IEnumerable(Of String))
        If TargetHostBox Is Nothing OrElse suggestions Is Nothing Then
            Return
        End If

        ' Reassigning ItemsSource on an editable ComboBox can change its Text, so the typed value
        ' is saved and restored.
        Dim currentText = TargetHostBox.Text
        TargetHostBox.ItemsSource = suggestions _
            .Where(Function(item) Not String.IsNullOrWhiteSpace(item)) _
            .Select(Function(item) item.Trim().ToLowerInvariant()) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .OrderBy(Function(item) item, StringComparer.OrdinalIgnoreCase) _
            .ToList()
        TargetHostBox.Text = currentText
    End Sub

    Private Sub ShowError(message As String)
        ErrorText.Text = message
        ErrorText.Visibility = Visibility.Visible
    End Sub

    Private Sub HideError()
        ' The null check lets SelectionChanged call this during initialization, before ErrorText
        ' exists.
        If ErrorText IsNot Nothing Then
            ErrorText.Text = String.Empty
            ErrorText.Visibility = Visibility.Collapsed
        End If
    End Sub
End Class

End Namespace
