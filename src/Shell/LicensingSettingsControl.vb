' A WPF control that shows licence compliance for one server connection: a summary grid of
' allowance counts, an over-limit warning banner, and a read-only table of installed licences with
' add, remove and copy actions. The whole layout is built in code once, in the constructor. Data
' reaches the view through ApplySummary, which is fed either by LoadSummaryAsync or by the summary
' returned from an add or remove call. Each ApplySummary call rebuilds the summary rows, refills
' the collection bound to the table, sets button visibility from the manage permission,
' re-evaluates button enablement and raises SummaryChanged. The host starts a load by calling
' RefreshLicensing.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services

Namespace Shell

    Friend NotInheritable Class LicensingSettingsControl
        Inherits UserControl

        ''' <summary>
        ''' Carries the summary that ApplySummary has just shown. ApplySummary returns before
        ''' raising the event when its summary is Nothing, so this property is never Nothing when
        ''' the event fires.
        ''' </summary>
        Friend NotInheritable Class LicenceSummaryChangedEventArgs
            Inherits EventArgs

            Public Sub New(summary As LicenceSummaryDto)
                LicenceSummary = summary
            End Sub

            Public ReadOnly Property LicenceSummary As LicenceSummaryDto

        End Class

        ''' <summary>
        ''' Read-only binding wrapper over one licence DTO. A missing DTO becomes an empty one, and
        ''' null strings become empty strings, so the table's bindings never receive Nothing.
        ''' </summary>
        Private NotInheritable Class InstalledLicenceRow
            Private ReadOnly _licence As InstalledLicenceDto

            Public Sub New(licence As InstalledLicenceDto)
                _licence = If(licence, New InstalledLicenceDto())
            End Sub

            Public ReadOnly Property LicenceId As String
                Get
                    Return If(_licence.LicenceId, String.Empty)
                End Get
            End Property

            Public ReadOnly Property CompanyName As String
                Get
                    Return If(_licence.CompanyName, String.Empty)
                End Get
            End Property

            Public ReadOnly Property OrderNumber As String
                Get
                    Return If(_licence.OrderNumber, String.Empty)
                End Get
            End Property

            Public ReadOnly Property DeviceAllowance As Integer
                Get
                    Return _licence.DeviceAllowance
                End Get
            End Property

            ''' <summary>
            ''' Converts the UTC timestamp to the machine's local time before formatting it, so
            ''' Issued and Expiry show local clock times.
            ''' </summary>
            Public ReadOnly Property IssuedDisplay As String
                Get
                    Return FormatDate(_licence.IssuedAtUtc)
                End Get
            End Property

            ''' <summary>
            ''' A licence with no expiry value shows the literal text "Never" instead of a date.
            ''' </summary>
            Public ReadOnly Property ExpiryDisplay As String
                Get
                    Return If(_licence.ExpiresAtUtc.HasValue, FormatDate(_licence.ExpiresAtUtc.Value), "Never")
                End Get
            End Property

            Public ReadOnly Property ValidationStatus As String
                Get
                    Return If(_licence.ValidationStatus, String.Empty)
                End Get
            End Property

            Public ReadOnly Property RawToken As String
                Get
                    Return If(_licence.RawToken, String.Empty)
                End Get
            End Property

            ''' <summary>
            ''' "g" is the general short date plus short time pattern of the current culture. For
            ''' example, a value of 14:05 UTC on a machine two hours ahead of UTC shows a time of
            ''' 16:05 in a 24-hour culture.
            ''' </summary>
            Private Shared Function FormatDate(value As DateTimeOffset) As String
                Return value.ToLocalTime().ToString("g", CultureInfo.CurrentCulture)
            End Function

        End Class

        ''' <summary>
        ''' Used for every server call: loading the summary, adding a licence and removing a
        ''' licence.
        ''' </summary>
        Private ReadOnly _connection As StudioAdminConnection
        ''' <summary>
        ''' Parent window for every message box and for the modal licence-key dialog.
        ''' </summary>
        Private ReadOnly _owner As Window
        ''' <summary>
        ''' Passed unchanged to each server call, so cancelling it aborts loads, adds and removes
        ''' alike.
        ''' </summary>
        Private ReadOnly _cancellationToken As CancellationToken
        ''' <summary>
        ''' Bound once as the table's ItemsSource. Each summary clears and refills it instead of
        ''' replacing it, so the binding stays intact.
        ''' </summary>
        Private ReadOnly _licences As New ObservableCollection(Of InstalledLicenceRow)()
        ''' <summary>
        ''' Cleared and refilled with label and value pairs on each ApplySummary call.
        ''' </summary>
        Private ReadOnly _summaryGrid As New Grid()
        Private ReadOnly _licenceGrid As New DataGrid() With {
            .AutoGenerateColumns = False,
            .IsReadOnly = True,
            .SelectionMode = DataGridSelectionMode.Single,
            .BorderThickness = New Thickness(0)
        }
        ''' <summary>
        ''' Stays collapsed until a summary is judged over its limit.
        ''' </summary>
        Private ReadOnly _warningBanner As New Border() With {
            .Visibility = Visibility.Collapsed,
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(4),
            .Padding = New Thickness(12),
            .Margin = New Thickness(0, 0, 0, 14)
        }
        Private ReadOnly _warningText As New TextBlock() With {
            .TextWrapping = TextWrapping.Wrap,
            .FontWeight = FontWeights.SemiBold
        }
        Private ReadOnly _addButton As New Button With {.Content = "Add licence key", .Margin = New Thickness(0, 0, 8, 0)}
        Private ReadOnly _removeButton As New Button With {.Content = "Remove selected licence", .Margin = New Thickness(0, 0, 8, 0)}
        Private ReadOnly _copyCodeButton As New Button With {.Content = "Copy selected licence code"}
        ''' <summary>
        ''' Holds the most recent summary received from the server. It is assigned just before each
        ''' ApplySummary call that has a summary.
        ''' </summary>
        Private _lastSummary As LicenceSummaryDto

        ''' <summary>
        ''' Raised once at the end of each ApplySummary call that receives a non-Nothing summary.
        ''' </summary>
        Public Event SummaryChanged As EventHandler(Of LicenceSummaryChangedEventArgs)

        ''' <summary>
        ''' Only builds the visual tree. No server call happens here, so the view stays empty until
        ''' a summary is applied.
        ''' </summary>
        Public Sub New(connection As StudioAdminConnection, owner As Window, cancellationToken As CancellationToken)
            _connection = connection
            _owner = owner
            _cancellationToken = cancellationToken
            BuildLayout()
        End Sub

        Private Sub BuildLayout()
            ' The header and banner dock to the top. The content grid, added last, fills the
            ' remaining space because a DockPanel's last child fills by default.
            Dim root As New DockPanel() With {.Margin = New Thickness(18)}

            Dim header As New StackPanel() With {.Margin = New Thickness(0, 0, 0, 14)}
            header.Children.Add(New TextBlock() With {
                .Text = "Licensing",
                .FontSize = 18,
                .FontWeight = FontWeights.SemiBold
            })
            header.Children.Add(New TextBlock() With {
                .Text = "Installed licences and device allowance are loaded from Alverix Server.",
                .TextWrapping = TextWrapping.Wrap,
                .Foreground = SystemColors.GrayTextBrush,
                .Margin = New Thickness(0, 4, 0, 0)
            })
            DockPanel.SetDock(header, Dock.Top)
            root.Children.Add(header)

            ' The banner uses fixed colours, while the table border, dialog and warning values use
            ' theme resource references.
            _warningBanner.Background = New SolidColorBrush(Color.FromRgb(58, 33, 36))
            _warningBanner.BorderBrush = New SolidColorBrush(Color.FromRgb(201, 75, 75))
            _warningText.Foreground = New SolidColorBrush(Color.FromRgb(255, 209, 209))
            _warningBanner.Child = _warningText
            DockPanel.SetDock(_warningBanner, Dock.Top)
            root.Children.Add(_warningBanner)

            Dim contentGrid As New Grid()
            contentGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(280)})
            contentGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})

            _summaryGrid.Margin = New Thickness(0, 47, 24, 0)
            _summaryGrid.VerticalAlignment = VerticalAlignment.Top
            _summaryGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(150)})
            _summaryGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})

            ' Seven auto-height rows are defined. ApplySummary fills rows 0 through 5.
            For i = 0 To 6
                _summaryGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
            Next
            Grid.SetColumn(_summaryGrid, 0)
            contentGrid.Children.Add(_summaryGrid)

            Dim installedPanel As New DockPanel()
            Grid.SetColumn(installedPanel, 1)
            contentGrid.Children.Add(installedPanel)

            Dim actions As New StackPanel() With {
                .Orientation = Orientation.Horizontal,
                .HorizontalAlignment = HorizontalAlignment.Right,
                .Margin = New Thickness(0, 0, 0, 10)
            }
            actions.Children.Add(_addButton)
            actions.Children.Add(_removeButton)
            actions.Children.Add(_copyCodeButton)
            DockPanel.SetDock(actions, Dock.Top)
            installedPanel.Children.Add(actions)

            AddHandler _addButton.Click, AddressOf AddLicence_Click
            AddHandler _removeButton.Click, AddressOf RemoveSelectedLicence_Click
            AddHandler _copyCodeButton.Click, AddressOf CopySelectedCode_Click
            AddHandler _licenceGrid.SelectionChanged, AddressOf LicenceGrid_SelectionChanged

            ' The grid is configured before the first enablement check. With no rows and no
            ' selection, remove and copy start disabled, while the add button is already visible
            ' and usable before any summary arrives.
            ConfigureGrid()
            UpdateActionButtonStates()

            Dim installedBorder As New Border() With {
                .BorderThickness = New Thickness(1),
                .CornerRadius = New CornerRadius(4)
            }
            ' A resource reference rather than a fixed brush, so the border follows whatever brush
            ' the current theme provides under that key.
            installedBorder.SetResourceReference(Border.BorderBrushProperty, "BorderBrush")
            installedBorder.Child = _licenceGrid
            installedPanel.Children.Add(installedBorder)

            root.Children.Add(contentGrid)
            Content = root
        End Sub

        Private Sub ConfigureGrid()
            _licenceGrid.ItemsSource = _licences

            ' Binding paths come from NameOf, so renaming a row property keeps the columns in
            ' step. LicenceId and RawToken have no columns; they are read only by the remove and
            ' copy actions.
            AddColumn("Company", NameOf(InstalledLicenceRow.CompanyName), 180, isFirstColumn:=True)
            AddColumn("Order", NameOf(InstalledLicenceRow.OrderNumber), 110)
            AddColumn("Devices", NameOf(InstalledLicenceRow.DeviceAllowance), 80)
            AddColumn("Issued", NameOf(InstalledLicenceRow.IssuedDisplay), 150)
            AddColumn("Expiry", NameOf(InstalledLicenceRow.ExpiryDisplay), 150)
            AddStatusColumn()
        End Sub

        ''' <summary>
        ''' Each column gets its own TextBlock style: vertically centred, trimmed with an ellipsis
        ''' at the fixed width, and with a 12-unit left inset on the first column only.
        ''' </summary>
        Private Sub AddColumn(header As String, bindingPath As String, width As Double, Optional isFirstColumn As Boolean = False)
            Dim textBlockStyle As New Style(GetType(TextBlock))
            textBlockStyle.Setters.Add(New Setter(VerticalAlignmentProperty, VerticalAlignment.Center))
            textBlockStyle.Setters.Add(New Setter(TextBlock.TextTrimmingProperty, TextTrimming.CharacterEllipsis))
            textBlockStyle.Setters.Add(New Setter(MarginProperty, If(isFirstColumn, New Thickness(12, 0, 0, 0), New Thickness(0, 0, 0, 0))))

            _licenceGrid.Columns.Add(New DataGridTextColumn() With {
                .Header = header,
                .Binding = New Binding(bindingPath),
                .Width = New DataGridLength(width),
                .ElementStyle = textBlockStyle
            })
        End Sub

        ''' <summary>
        ''' The cell template is built in code with FrameworkElementFactory. It holds a fixed green
        ''' check mark followed by the bound ValidationStatus text, so the mark appears on every row
        ''' whatever the status text says.
        ''' </summary>
        Private Sub AddStatusColumn()
            Dim template As New DataTemplate()
            Dim panelFactory As New FrameworkElementFactory(GetType(StackPanel))
            panelFactory.SetValue(StackPanel.OrientationProperty, Orientation.Horizontal)
            panelFactory.SetValue(VerticalAlignmentProperty, VerticalAlignment.Center)

            Dim checkFactory As New FrameworkElementFactory(GetType(TextBlock))
            checkFactory.SetValue(TextBlock.TextProperty, "✓"c.ToString())
            checkFactory.SetValue(TextBlock.ForegroundProperty, New SolidColorBrush(Color.FromRgb(61, 196, 126)))
            checkFactory.SetValue(TextBlock.FontWeightProperty, FontWeights.SemiBold)
            checkFactory.SetValue(MarginProperty, New Thickness(0, 0, 6, 0))
            panelFactory.AppendChild(checkFactory)

            Dim textFactory As New FrameworkElementFactory(GetType(TextBlock))
            textFactory.SetBinding(TextBlock.TextProperty, New Binding(NameOf(InstalledLicenceRow.ValidationStatus)))
            textFactory.SetValue(VerticalAlignmentProperty, VerticalAlignment.Center)
            panelFactory.AppendChild(textFactory)

            template.VisualTree = panelFactory

            _licenceGrid.Columns.Add(New DataGridTemplateColumn() With {
                .Header = "Status",
                .CellTemplate = template,
                .Width = New DataGridLength(120)
            })
        End Sub

        ''' <summary>
        ''' A Nothing summary clears only the summary rows. The table, banner and buttons keep their
        ''' previous state, and no event is raised.
        ''' </summary>
        Private Sub ApplySummary(summary As LicenceSummaryDto)
            _summaryGrid.Children.Clear()
            If summary Is Nothing Then
                Return
            End If

            ' The summary counts as over limit if OverLimitBy is positive or the state names
            ' either over-limit mode, compared case-insensitively. For example, OverLimitBy 0 with
            ' state "restrictedoverlimit" is still over limit.
            Dim isOverLimit As Boolean = summary.OverLimitBy > 0 OrElse
                String.Equals(summary.ComplianceState, "GraceOverLimit", StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(summary.ComplianceState, "RestrictedOverLimit", StringComparison.OrdinalIgnoreCase)
            UpdateWarningBanner(summary, isOverLimit)

            ' Passing isOverLimit as the warning flag highlights the Status value whenever the
            ' banner is shown.
            AddSummaryRow(0, "Status", FormatComplianceState(summary.ComplianceState), isOverLimit)
            AddSummaryRow(1, "Free allowance", summary.FreeAllowance.ToString(CultureInfo.InvariantCulture))
            AddSummaryRow(2, "Paid licences", summary.PaidAllowance.ToString(CultureInfo.InvariantCulture))
            AddSummaryRow(3, "Total allowance", summary.TotalAllowance.ToString(CultureInfo.InvariantCulture))
            AddSummaryRow(4, "Approved devices", summary.ApprovedActiveDeviceCount.ToString(CultureInfo.InvariantCulture))
            ' Row 5 shows one of two values. Over limit, it shows OverLimitBy in warning style,
            ' which can read 0 when only the state flagged the problem. Otherwise it shows
            ' RemainingCapacity.
            If isOverLimit Then
                AddSummaryRow(5, "Over licence count", summary.OverLimitBy.ToString(CultureInfo.InvariantCulture), isWarning:=True)
            Else
                AddSummaryRow(5, "Remaining capacity", summary.RemainingCapacity.ToString(CultureInfo.InvariantCulture))
            End If

            ' The collection is rebuilt from scratch, and a missing licence list counts as empty.
            ' Clearing the collection also clears the table's selection.
            _licences.Clear()
            For Each licence In If(summary.InstalledLicences, New List(Of InstalledLicenceDto)())
                _licences.Add(New InstalledLicenceRow(licence))
            Next
            ' One permission flag decides the visibility of all three action buttons together.
            _addButton.Visibility = If(summary.CanManageLicensing, Visibility.Visible, Visibility.Collapsed)
            _removeButton.Visibility = If(summary.CanManageLicensing, Visibility.Visible, Visibility.Collapsed)
            _copyCodeButton.Visibility = If(summary.CanManageLicensing, Visibility.Visible, Visibility.Collapsed)
            ' Runs after visibility is set, because enablement reads each button's Visibility.
            UpdateActionButtonStates()
            RaiseEvent SummaryChanged(Me, New LicenceSummaryChangedEventArgs(summary))
        End Sub

        ''' <summary>
        ''' Remove and copy are enabled only when they are visible and the selected item is a
        ''' licence row. The add button is never disabled here.
        ''' </summary>
        Private Sub UpdateActionButtonStates()
            Dim hasSelection As Boolean = TypeOf _licenceGrid.SelectedItem Is InstalledLicenceRow
            _removeButton.IsEnabled = (_removeButton.Visibility = Visibility.Visible) AndAlso hasSelection
            _copyCodeButton.IsEnabled = (_copyCodeButton.Visibility = Visibility.Visible) AndAlso hasSelection
        End Sub

        Private Sub UpdateWarningBanner(summary As LicenceSummaryDto, isOverLimit As Boolean)
            If Not isOverLimit Then
                _warningBanner.Visibility = Visibility.Collapsed
                _warningText.Text = String.Empty
                Return
            End If

            ' The overage is the larger of OverLimitBy and the magnitude of any negative
            ' RemainingCapacity. For example, OverLimitBy 2 and RemainingCapacity -3 give Min(-3,
            ' 0) = -3, then Abs = 3, then Max(2, 3) = 3. A non-negative capacity reduces to
            ' OverLimitBy alone.
            Dim overBy = Math.Max(summary.OverLimitBy, Math.Abs(Math.Min(summary.RemainingCapacity, 0)))
            _warningText.Text = $"Licence limit exceeded by {overBy} device(s). New device approvals will be blocked until capacity is added or approved devices are reduced."
            _warningBanner.Visibility = Visibility.Visible
        End Sub

        ''' <summary>
        ''' Anything other than the two over-limit states, including Nothing or an unknown value, is
        ''' shown as "Compliant".
        ''' </summary>
        Private Shared Function FormatComplianceState(state As String) As String
            If String.Equals(state, "GraceOverLimit", StringComparison.OrdinalIgnoreCase) Then
                Return "Grace over-limit"
            End If
            If String.Equals(state, "RestrictedOverLimit", StringComparison.OrdinalIgnoreCase) Then
                Return "Restricted over-limit"
            End If
            Return "Compliant"
        End Function

        ''' <summary>
        ''' Places a gray label in column 0 and its value in column 1 of the given row. A Nothing
        ''' value shows as empty, and values wider than 110 units wrap. Warning values take the
        ''' themed error brush and a semibold weight.
        ''' </summary>
        Private Sub AddSummaryRow(row As Integer, label As String, value As String, Optional isWarning As Boolean = False)
            Dim labelBlock = New TextBlock() With {
                .Text = label,
                .Foreground = SystemColors.GrayTextBrush,
                .Margin = New Thickness(0, 0, 12, 6)
            }

            Dim valueBlock = New TextBlock() With {
                .Text = If(value, String.Empty),
                .TextWrapping = TextWrapping.Wrap,
                .Margin = New Thickness(0, 0, 0, 6),
                .MaxWidth = 110
            }
            If isWarning Then
                valueBlock.SetResourceReference(TextBlock.ForegroundProperty, "EventSeverityErrorBrush")
                valueBlock.FontWeight = FontWeights.SemiBold
            End If

            Grid.SetRow(labelBlock, row)
            Grid.SetColumn(labelBlock, 0)
            Grid.SetRow(valueBlock, row)
            Grid.SetColumn(valueBlock, 1)
            _summaryGrid.Children.Add(labelBlock)
            _summaryGrid.Children.Add(valueBlock)
        End Sub

        ''' <summary>
        ''' Shows a modal multi-line input owned by _owner. It returns the typed text as-is, which
        ''' may be blank, on Add, and an empty string on Cancel or when the window is closed.
        ''' </summary>
        Private Function ShowLicenceTokenDialog() As String
            Dim dialog As New Window With {
                .Title = "Add Licence Key",
                .Owner = _owner,
                .Width = 620,
                .Height = 320,
                .WindowStartupLocation = WindowStartupLocation.CenterOwner
            }
            NativeWindowChromeThemeService.Attach(dialog)
            Dim dialogPanel As New DockPanel() With {.Margin = New Thickness(14)}
            Dim tokenTextBox As New TextBox() With {
                .AcceptsReturn = True,
                .TextWrapping = TextWrapping.Wrap,
                .VerticalScrollBarVisibility = ScrollBarVisibility.Auto
            }

            Dim buttons As New StackPanel() With {
                .Orientation = Orientation.Horizontal,
                .HorizontalAlignment = HorizontalAlignment.Right,
                .Margin = New Thickness(0, 10, 0, 0)
            }
            Dim addButton As New Button With {.Content = "Add", .MinWidth = 80, .Margin = New Thickness(0, 0, 8, 0)}
            Dim cancelButton As New Button With {.Content = "Cancel", .MinWidth = 80}
            ' Setting DialogResult on a window opened with ShowDialog closes it, and this value
            ' becomes ShowDialog's result.
            AddHandler addButton.Click, Sub()
                                             dialog.DialogResult = True
                                         End Sub
            AddHandler cancelButton.Click, Sub()
                                               dialog.DialogResult = False
                                           End Sub
            buttons.Children.Add(addButton)
            buttons.Children.Add(cancelButton)

            ' The buttons are docked to the bottom and added before the text box, so the text box,
            ' as the last child, fills the rest of the dialog.
            DockPanel.SetDock(buttons, Dock.Bottom)
            dialogPanel.Children.Add(buttons)
            dialogPanel.Children.Add(tokenTextBox)
            dialog.SetResourceReference(Control.BackgroundProperty, "PanelBackgroundBrush")
            dialogPanel.SetResourceReference(Panel.BackgroundProperty, "PanelBackgroundBrush")
            tokenTextBox.SetResourceReference(Control.BackgroundProperty, "InputBackgroundBrush")
            tokenTextBox.SetResourceReference(Control.ForegroundProperty, "PrimaryTextBrush")
            tokenTextBox.SetResourceReference(Control.BorderBrushProperty, "BorderBrush")
            dialog.Content = dialogPanel

            ' ShowDialog returns a nullable Boolean. GetValueOrDefault turns a missing result into
            ' False, so only the Add button yields the text.
            If Not dialog.ShowDialog().GetValueOrDefault() Then
                Return String.Empty
            End If

            Return tokenTextBox.Text
        End Function

        ''' <summary>
        ''' Copies the selected licence's raw token to the clipboard. A missing selection or a blank
        ''' token shows an information message instead.
        ''' </summary>
        Private Sub CopySelectedCode()
            Dim selected = TryCast(_licenceGrid.SelectedItem, InstalledLicenceRow)
            If selected Is Nothing OrElse String.IsNullOrWhiteSpace(selected.RawToken) Then
                MessageBox.Show(_owner, "Select an installed licence first.", "Copy Licence Code", MessageBoxButton.OK, MessageBoxImage.Information)
                Return
            End If

            Clipboard.SetText(selected.RawToken)
        End Sub

        ''' <summary>
        ''' An Async Sub, so callers cannot await it. Failures are caught and reported inside
        ''' LoadSummaryAsync.
        ''' </summary>
        Public Async Sub RefreshLicensing()
            Await LoadSummaryAsync()
        End Sub

        ''' <summary>
        ''' Any exception, including cancellation through the token, is shown in an error box. The
        ''' view keeps whatever it showed before.
        ''' </summary>
        Private Async Function LoadSummaryAsync() As Task
            Try
                Dim summary = Await _connection.GetLicenceSummaryAsync(_cancellationToken)
                _lastSummary = summary
                ApplySummary(summary)
            Catch ex As Exception
                MessageBox.Show(_owner, $"Licensing could not be loaded. {ex.Message}", "Licensing", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End Function

        ''' <summary>
        ''' Returns without calling the server when the dialog gives back blank or whitespace text.
        ''' </summary>
        Private Async Function AddLicenceAsync() As Task
            Dim licenceToken = ShowLicenceTokenDialog()
            If String.IsNullOrWhiteSpace(licenceToken) Then
                Return
            End If

            Try
                Dim response = Await _connection.AddLicenceAsync(licenceToken, _cancellationToken)
                ' A rejection still lets a returned summary be applied below. When the response is
                ' Nothing, the If operator evaluates only its first branch, so response.Message is
                ' never read.
                If response Is Nothing OrElse Not response.Success Then
                    MessageBox.Show(_owner,
                              If(String.IsNullOrWhiteSpace(response?.Message), "Licence was not accepted.", response.Message),
                              "Add Licence",
                              MessageBoxButton.OK,
                              MessageBoxImage.Warning)
                End If
                ' Prefers the summary carried in the response. Without one, the full summary is
                ' reloaded from the server.
                If response?.Summary IsNot Nothing Then
                    _lastSummary = response.Summary
                    ApplySummary(response.Summary)
                Else
                    Await LoadSummaryAsync()
                End If
            Catch ex As Exception
                MessageBox.Show(_owner, ex.Message, "Add Licence", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End Function

        Private Async Function RemoveSelectedLicenceAsync() As Task
            Dim selected = TryCast(_licenceGrid.SelectedItem, InstalledLicenceRow)
            If selected Is Nothing Then
                MessageBox.Show(_owner, "Select an installed licence first.", "Remove Licence", MessageBoxButton.OK, MessageBoxImage.Information)
                Return
            End If

            ' The confirmation shows the LicenceId, which is empty when the DTO had none. Any
            ' answer other than Yes leaves the licences unchanged.
            If MessageBox.Show(_owner, $"Remove licence {selected.LicenceId}?", "Remove Licence", MessageBoxButton.YesNo, MessageBoxImage.Warning) <> MessageBoxResult.Yes Then
                Return
            End If

            Dim response = Await _connection.RemoveLicenceAsync(selected.LicenceId, _cancellationToken)
            ' As with add, a summary in the response is applied directly, and a response without
            ' one triggers a full reload.
            If response?.Summary IsNot Nothing Then
                _lastSummary = response.Summary
                ApplySummary(response.Summary)
            Else
                Await LoadSummaryAsync()
            End If
        End Function

        ''' <summary>
        ''' The Async Sub handler awaits the task, so the UI thread stays free during the server
        ''' call.
        ''' </summary>
        Private Async Sub AddLicence_Click(sender As Object, e As RoutedEventArgs)
            Await AddLicenceAsync()
        End Sub

        Private Async Sub RemoveSelectedLicence_Click(sender As Object, e As RoutedEventArgs)
            Await RemoveSelectedLicenceAsync()
        End Sub

        Private Sub CopySelectedCode_Click(sender As Object, e As RoutedEventArgs)
            CopySelectedCode()
        End Sub

        ''' <summary>
        ''' Every selection change, including the one caused by refilling the collection,
        ''' re-evaluates whether remove and copy are enabled.
        ''' </summary>
        Private Sub LicenceGrid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            UpdateActionButtonStates()
        End Sub

    End Class

End Namespace
