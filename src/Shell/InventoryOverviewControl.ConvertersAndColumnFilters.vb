' Draws the inventory date picker's calendar and supplies the inventory grid's display converters,
' column descriptions and per-column filters. RefreshCalendar and RefreshMonthYearSelector take
' turns filling the same _daysGrid: seven columns for a day view, four for a month picker. The
' three IValueConverter classes are one-way and throw from ConvertBack. Column filtering runs from
' InventoryColumnFilterDialog, which returns an InventoryColumnFilter or Nothing. That filter's
' Matches then tests a cell's displayed text according to the column's InventoryColumnDataType.
Imports System.Globalization
Imports System.Windows.Data
Imports Alverix.Protocol.Admin
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Namespace Shell
Friend Partial Class InventoryOverviewControl
    Inherits UserControl

    Partial Private NotInheritable Class InventoryDateTimeInput
        Inherits Grid

        ''' <summary>
        ''' Rebuilds _daysGrid from _displayMonth and _selectedDate, and does nothing while either
        ''' control field is unset. When the month/year selector is open, the header shows only the
        ''' year and the month grid is drawn instead of days.
        ''' </summary>
        Private Sub RefreshCalendar()
            If _monthButton Is Nothing OrElse _daysGrid Is Nothing Then
                Return
            End If

            If _isMonthYearSelectorOpen Then
                _monthButton.Content = _displayMonth.Year.ToString(CultureInfo.CurrentCulture)
                RefreshMonthYearSelector()
                Return
            End If

            ' The day view is one row of seven weekday initials followed by 42 day cells, which is
            ' six full weeks. That is enough for any month however its first day falls, and
            ' Columns = 7 makes the uniform grid wrap them into rows.
            _monthButton.Content = _displayMonth.ToString("MMMM yyyy", CultureInfo.CurrentCulture)
            _daysGrid.Children.Clear()
            _daysGrid.Columns = 7

            Dim dayNames = CultureInfo.CurrentCulture.DateTimeFormat.AbbreviatedDayNames
            Dim firstDay = CultureInfo.CurrentCulture.DateTimeFormat.FirstDayOfWeek
            For i = 0 To 6
                ' Rotates the culture's day names so the first column is the culture's
                ' FirstDayOfWeek. With Monday (1) first, i = 0 picks index 1 (Monday) and i = 6
                ' picks (1 + 6) Mod 7 = 0 (Sunday).
                Dim dayName = dayNames((CInt(firstDay) + i) Mod 7)
                Dim label As New TextBlock() With {
                    .Text = dayName.Substring(0, 1),
                    .HorizontalAlignment = HorizontalAlignment.Center,
                    .Margin = New Thickness(0, 2, 0, 4),
                    .FontWeight = FontWeights.SemiBold
                }
                label.SetResourceReference(TextBlock.ForegroundProperty, "SecondaryTextBrush")
                _daysGrid.Children.Add(label)
            Next

            ' _displayMonth is used directly as the first day of the month, and its weekday
            ' decides how many leading cells come from the previous month.
            Dim firstOfMonth = _displayMonth
            ' Counts the cells before day 1 in the first row, and the + 7 keeps the value
            ' non-negative. Wednesday (3) with a Monday start gives (3 - 1 + 7) Mod 7 = 2. Sunday
            ' (0) with a Monday start gives (0 - 1 + 7) Mod 7 = 6.
            Dim offset = (CInt(firstOfMonth.DayOfWeek) - CInt(firstDay) + 7) Mod 7
            Dim gridStart = firstOfMonth.AddDays(-offset)

            For i = 0 To 41
                Dim current = gridStart.AddDays(i)
                ' Tag carries the cell's date so DayButton_Click can tell which day was clicked
                ' without keeping a lookup of its own.
                Dim dayCell As New Border() With {
                    .Tag = current,
                    .Width = 35,
                    .Height = 32,
                    .CornerRadius = New CornerRadius(3),
                    .Margin = New Thickness(2),
                    .BorderThickness = New Thickness(1)
                }
                dayCell.SetResourceReference(Border.BorderBrushProperty, "BorderBrush")

                ' The selected-date highlight is checked first, so it wins over the today
                ' highlight when both fall on the same day.
                If _selectedDate IsNot Nothing AndAlso current.Date = CType(_selectedDate, Date).Date Then
                    dayCell.SetResourceReference(Border.BackgroundProperty, "GridSelectedRowBackgroundBrush")
                ElseIf current.Date = Date.Today Then
                    dayCell.SetResourceReference(Border.BackgroundProperty, "DeviceQuietButtonHoverBrush")
                Else
                    dayCell.SetResourceReference(Border.BackgroundProperty, "PanelAltBackgroundBrush")
                End If

                Dim dayText As New TextBlock() With {
                    .Text = current.Day.ToString(CultureInfo.CurrentCulture),
                    .HorizontalAlignment = HorizontalAlignment.Center,
                    .VerticalAlignment = VerticalAlignment.Center
                }
                ' Leading and trailing days from the neighbouring months are dimmed with the
                ' secondary text brush.
                dayText.SetResourceReference(TextBlock.ForegroundProperty, If(current.Month = _displayMonth.Month, "PrimaryTextBrush", "SecondaryTextBrush"))
                dayCell.Child = dayText
                AddHandler dayCell.MouseLeftButtonUp, AddressOf DayButton_Click
                _daysGrid.Children.Add(dayCell)
            Next
        End Sub

        ''' <summary>
        ''' Lays out the twelve months as three rows of four in the same grid. Each cell's Tag is
        ''' the month number 1 to 12 for MonthChoice_Click, and the current display month is
        ''' highlighted.
        ''' </summary>
        Private Sub RefreshMonthYearSelector()
            _daysGrid.Children.Clear()
            _daysGrid.Columns = 4

            Dim monthNames = CultureInfo.CurrentCulture.DateTimeFormat.AbbreviatedMonthNames
            For month As Integer = 1 To 12
                Dim monthCell As New Border() With {
                    .Tag = month,
                    .Height = 38,
                    .CornerRadius = New CornerRadius(3),
                    .Margin = New Thickness(3),
                    .BorderThickness = New Thickness(1)
                }
                monthCell.SetResourceReference(Border.BorderBrushProperty, "BorderBrush")
                If month = _displayMonth.Month Then
                    monthCell.SetResourceReference(Border.BackgroundProperty, "GridSelectedRowBackgroundBrush")
                Else
                    monthCell.SetResourceReference(Border.BackgroundProperty, "PanelAltBackgroundBrush")
                End If

                ' AbbreviatedMonthNames is zero-based, hence month - 1.
                Dim label As New TextBlock() With {
                    .Text = monthNames(month - 1),
                    .HorizontalAlignment = HorizontalAlignment.Center,
                    .VerticalAlignment = VerticalAlignment.Center
                }
                label.SetResourceReference(TextBlock.ForegroundProperty, "PrimaryTextBrush")
                monthCell.Child = label
                AddHandler monthCell.MouseLeftButtonUp, AddressOf MonthChoice_Click
                _daysGrid.Children.Add(monthCell)
            Next
        End Sub

        ''' <summary>
        ''' The layout is always day first whatever the culture. Because the culture is passed, each
        ''' "/" becomes that culture's date separator, so the text matches what
        ''' TryParseDisplayedDate expects.
        ''' </summary>
        Private Sub UpdateDateText()
            _dateText.Text = If(_selectedDate Is Nothing,
                                String.Empty,
                                CType(_selectedDate, Date).ToString("dd/MM/yyyy", CultureInfo.CurrentCulture))
        End Sub

        ''' <summary>
        ''' A change of time notifies listeners at once, through the same suppression check as every
        ''' other change.
        ''' </summary>
        Private Sub TimeBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            RaiseValueChanged()
        End Sub

        Private Sub RaiseValueChanged()
            ' While _suppressValueChanged is set, value changes are made silently and no
            ' ValueChanged is raised.
            If _suppressValueChanged Then
                Return
            End If
            RaiseEvent ValueChanged(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>
    ''' Shows DateTimeOffset and Date values in local time as day/month/year hours:minutes. Nothing
    ''' becomes an empty string, and any other type is passed through Convert.ToString with the
    ''' binding culture.
    ''' </summary>
    Private NotInheritable Class InventoryDateTimeDisplayConverter
        Implements IValueConverter

        Public Shared ReadOnly Instance As New InventoryDateTimeDisplayConverter()

        ''' <summary>
        ''' Used outside bindings: a missing value reads "Unknown" here, while the binding path
        ''' shows it as an empty string.
        ''' </summary>
        Public Shared Function Format(value As DateTimeOffset?) As String
            If Not value.HasValue Then
                Return "Unknown"
            End If

            Dim localValue = value.Value.ToLocalTime()
            Return localValue.ToString("dd/MM/yyyy HH:mm", CultureInfo.CurrentCulture)
        End Function

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If value Is Nothing Then
                Return String.Empty
            End If

            If TypeOf value Is DateTimeOffset Then
                Dim dateTimeOffsetValue = CType(value, DateTimeOffset).ToLocalTime()
                Return dateTimeOffsetValue.ToString("dd/MM/yyyy HH:mm", culture)
            End If

            If TypeOf value Is Date Then
                ' Date.ToLocalTime treats an Unspecified kind as UTC and leaves a Local kind
                ' unchanged.
                Dim dateValue = CType(value, Date).ToLocalTime()
                Return dateValue.ToString("dd/MM/yyyy HH:mm", culture)
            End If

            Return System.Convert.ToString(value, culture)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class

    ''' <summary>
    ''' Turns installed-date strings into day/month/year text. A compact eight-digit year-month-day
    ''' string is tried first, then any layout the invariant culture can parse, and unparseable text
    ''' is returned trimmed but otherwise unchanged.
    ''' </summary>
    Private NotInheritable Class InventoryInstallDateDisplayConverter
        Implements IValueConverter

        Public Shared ReadOnly Instance As New InventoryInstallDateDisplayConverter()

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' Non-string values become Nothing through TryCast and so display as an empty string.
            Dim text = If(TryCast(value, String), String.Empty)
            If String.IsNullOrWhiteSpace(text) Then
                Return String.Empty
            End If

            Dim normalized = text.Trim()
            Dim parsedDate As Date

            ' The exact compact layout is tried before the general parse because TryParse does not
            ' take a bare run of eight digits as a date.
            If normalized.Length = 8 AndAlso
               Date.TryParseExact(normalized, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, parsedDate) Then

                Return parsedDate.ToString("dd/MM/yyyy", culture)
            End If

            If Date.TryParse(normalized, CultureInfo.InvariantCulture, DateTimeStyles.None, parsedDate) Then
                Return parsedDate.ToString("dd/MM/yyyy", culture)
            End If

            Return normalized
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class

    ''' <summary>
    ''' Hands the bound row to FormatVersionsSummary. A value that is not an
    ''' InventorySoftwareAggregateItemDto arrives there as Nothing.
    ''' </summary>
    Private NotInheritable Class InventoryVersionsSummaryConverter
        Implements IValueConverter

        Public Shared ReadOnly Instance As New InventoryVersionsSummaryConverter()

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return FormatVersionsSummary(TryCast(value, InventorySoftwareAggregateItemDto))
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class

    ''' <summary>
    ''' Immutable description of one inventory grid column: its binding, sort path, width, filter
    ''' data type, padding and optional converter.
    ''' </summary>
    Private NotInheritable Class InventoryColumnSpec
        Public Sub New(key As String,
                       header As String,
                       bindingPath As String,
                       width As Double,
                       dataType As InventoryColumnDataType,
                       Optional required As Boolean = False,
                       Optional leftPadding As Double = 6,
                       Optional converter As IValueConverter = Nothing)
            Me.Key = key
            Me.Header = header
            Me.BindingPath = bindingPath
            ' A "." binding is the whole row, which has no property to sort on, so its sort path
            ' is left empty.
            Me.SortPath = If(String.Equals(bindingPath, ".", StringComparison.Ordinal), String.Empty, bindingPath)
            Me.Width = width
            Me.DataType = dataType
            Me.Required = required
            Me.LeftPadding = leftPadding
            Me.Converter = converter
        End Sub

        Public ReadOnly Property Key As String
        Public ReadOnly Property Header As String
        Public ReadOnly Property BindingPath As String
        Public ReadOnly Property SortPath As String
        Public ReadOnly Property Width As Double
        Public ReadOnly Property DataType As InventoryColumnDataType
        Public ReadOnly Property Required As Boolean
        Public ReadOnly Property LeftPadding As Double
        Public ReadOnly Property Converter As IValueConverter

        ''' <summary>
        ''' The row's raw value for this column, as the CSV export writes it: the bound property,
        ''' or the converter's text for a whole-row ("." path) column.
        ''' </summary>
        Public Function Value(row As Object) As Object
            ' Returns Nothing for no row. A whole-row column yields the converter's text, or the
            ' row itself when there is no converter.
            If row Is Nothing Then Return Nothing
            If String.Equals(BindingPath, ".", StringComparison.Ordinal) Then
                Return If(Converter Is Nothing, row, Converter.Convert(row, GetType(String), Nothing, CultureInfo.CurrentCulture))
            End If
            ' Reads only a public property named exactly BindingPath on the row's runtime type. A
            ' dotted or unknown path finds no property and gives Nothing.
            Return row.GetType().GetProperty(BindingPath)?.GetValue(row)
        End Function
    End Class

    ''' <summary>
    ''' Operator holds one of the names offered by InventoryColumnFilterDialog.GetOperators. Only
    ''' Value1 takes part in matching.
    ''' </summary>
    Private NotInheritable Class InventoryColumnFilter
        Public Property [Operator] As String = String.Empty
        Public Property Value1 As String = String.Empty
        Public Property Value2 As String = String.Empty

        ''' <summary>
        ''' Works on the cell's displayed text, with Nothing treated as empty. Status and any other
        ''' non-number, non-date type use the text rules.
        ''' </summary>
        Public Function Matches(displayValue As String, dataType As InventoryColumnDataType) As Boolean
            Dim text = If(displayValue, String.Empty)

            Select Case dataType
                Case InventoryColumnDataType.Number
                    Return MatchesNumber(text)
                Case InventoryColumnDataType.DateTime
                    Return MatchesDate(text)
                Case Else
                    Return MatchesText(text)
            End Select
        End Function

        ''' <summary>
        ''' Both comparisons ignore case. Any operator other than "Equals" or "Starts with",
        ''' including "Contains" and an empty operator, is a substring test, so an empty Value1
        ''' matches every row.
        ''' </summary>
        Private Function MatchesText(text As String) As Boolean
            Select Case Me.Operator
                Case "Equals"
                    Return String.Equals(text, Value1, StringComparison.OrdinalIgnoreCase)
                Case "Starts with"
                    Return text.StartsWith(If(Value1, String.Empty), StringComparison.OrdinalIgnoreCase)
                Case Else
                    Return text.IndexOf(If(Value1, String.Empty), StringComparison.OrdinalIgnoreCase) >= 0
            End Select
        End Function

        ''' <summary>
        ''' If either the cell or Value1 fails to parse, the row does not match, so empty cells drop
        ''' out of every numeric filter. NumberStyles.Any also accepts currency symbols, group
        ''' separators and exponents in the current culture.
        ''' </summary>
        Private Function MatchesNumber(text As String) As Boolean
            Dim actual As Double
            Dim expected As Double
            If Not Double.TryParse(text, NumberStyles.Any, CultureInfo.CurrentCulture, actual) OrElse
               Not Double.TryParse(Value1, NumberStyles.Any, CultureInfo.CurrentCulture, expected) Then
                Return False
            End If

            Select Case Me.Operator
                Case "Greater than"
                    Return actual > expected
                Case "Less than"
                    Return actual < expected
                Case Else
                    ' Equality allows for floating-point noise: 2.00005 equals 2 because the
                    ' difference 0.00005 is under 0.0001.
                    Return Math.Abs(actual - expected) < 0.0001
            End Select
        End Function

        ''' <summary>
        ''' Only "After" is tested by name, and every other operator counts as "Before". Both
        ''' comparisons are strict, and a date-only Value1 parses as midnight. A cell at 10:30 on
        ''' that same day therefore counts as After and not as Before.
        ''' </summary>
        Private Function MatchesDate(text As String) As Boolean
            Dim actual As Date
            Dim expected As Date
            If Not TryParseDisplayedDate(text, actual) OrElse
               Not Date.TryParse(Value1, CultureInfo.CurrentCulture, DateTimeStyles.None, expected) Then
                Return False
            End If

            Select Case Me.Operator
                Case "After"
                    Return actual > expected
                Case Else
                    Return actual < expected
            End Select
        End Function

        ''' <summary>
        ''' The day-first layouts use the current culture, so "/" matches the separator the
        ''' converters wrote into the cell.
        ''' </summary>
        Private Shared Function TryParseDisplayedDate(text As String, ByRef result As Date) As Boolean
            ' Cells are shown day first, so that layout is tried before the culture's own order.
            If Date.TryParseExact(text, {"dd/MM/yyyy HH:mm", "dd/MM/yyyy"}, CultureInfo.CurrentCulture, DateTimeStyles.None, result) Then
                Return True
            End If
            Return Date.TryParse(text, CultureInfo.CurrentCulture, DateTimeStyles.None, result)
        End Function
    End Class

    ''' <summary>
    ''' Modal editor for one column's filter. Setting DialogResult closes the window. After Clear or
    ''' Apply the result is True, and ResultFilter is either Nothing (remove the filter) or the new
    ''' filter. After Cancel the result is False and ResultFilter is left untouched.
    ''' </summary>
    Private NotInheritable Class InventoryColumnFilterDialog
        Inherits Window

        Private ReadOnly _operatorBox As ComboBox
        Private ReadOnly _valueBox As TextBox

        Public Property ResultFilter As InventoryColumnFilter

        Public Sub New(columnHeader As String, dataType As InventoryColumnDataType, existing As InventoryColumnFilter)
            Title = $"Filter {columnHeader}"
            Width = 360
            Height = 245
            MinHeight = 245
            WindowStartupLocation = WindowStartupLocation.CenterOwner
            ResizeMode = ResizeMode.NoResize
            SetResourceReference(BackgroundProperty, "PanelBackgroundBrush")
            SetResourceReference(ForegroundProperty, "PrimaryTextBrush")

            Dim root As New Grid() With {
                .Margin = New Thickness(16)
            }
            root.SetResourceReference(Panel.BackgroundProperty, "PanelBackgroundBrush")
            root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
            root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
            root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
            root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})

            Dim headerText As New TextBlock() With {
                .Text = columnHeader,
                .FontWeight = FontWeights.SemiBold,
                .Margin = New Thickness(0, 0, 0, 10)
            }
            headerText.SetResourceReference(TextBlock.ForegroundProperty, "PrimaryTextBrush")
            root.Children.Add(headerText)

            _operatorBox = New ComboBox() With {.Height = 30, .Margin = New Thickness(0, 0, 0, 8)}
            _operatorBox.SetResourceReference(BackgroundProperty, "InputBackgroundBrush")
            _operatorBox.SetResourceReference(ForegroundProperty, "PrimaryTextBrush")
            _operatorBox.SetResourceReference(BorderBrushProperty, "BorderBrush")
            For Each operatorName In GetOperators(dataType)
                _operatorBox.Items.Add(operatorName)
            Next
            ' Selects the first operator by default. An existing filter's operator is applied
            ' further down, once the list has been filled, because an item can only be selected
            ' after it has been added.
            _operatorBox.SelectedIndex = 0
            Grid.SetRow(_operatorBox, 1)
            root.Children.Add(_operatorBox)

            ' Only Value1 is restored from the existing filter, since the dialog has a single
            ' value box.
            _valueBox = New TextBox() With {.Height = 30, .VerticalContentAlignment = VerticalAlignment.Center, .Text = If(existing?.Value1, String.Empty)}
            _valueBox.SetResourceReference(BackgroundProperty, "InputBackgroundBrush")
            _valueBox.SetResourceReference(ForegroundProperty, "PrimaryTextBrush")
            _valueBox.SetResourceReference(BorderBrushProperty, "BorderBrush")
            Grid.SetRow(_valueBox, 2)
            root.Children.Add(_valueBox)

            If existing IsNot Nothing Then
                _operatorBox.SelectedItem = existing.Operator
            End If

            Dim buttonsPanel As New StackPanel() With {
                .Orientation = Orientation.Horizontal,
                .HorizontalAlignment = HorizontalAlignment.Right,
                .Margin = New Thickness(0, 18, 0, 0)
            }
            Dim clearButton As New Button() With {.Content = "Clear", .MinWidth = 76, .Margin = New Thickness(0, 0, 8, 0)}
            AddHandler clearButton.Click, AddressOf ClearButton_Click
            Dim applyButton As New Button() With {.Content = "Apply", .MinWidth = 76, .Margin = New Thickness(0, 0, 8, 0)}
            AddHandler applyButton.Click, AddressOf ApplyButton_Click
            Dim cancelButton As New Button() With {.Content = "Cancel", .MinWidth = 76}
            AddHandler cancelButton.Click, AddressOf CancelButton_Click
            buttonsPanel.Children.Add(clearButton)
            buttonsPanel.Children.Add(applyButton)
            buttonsPanel.Children.Add(cancelButton)
            Grid.SetRow(buttonsPanel, 3)
            root.Children.Add(buttonsPanel)

            Content = root
        End Sub

        ''' <summary>
        ''' Gives the operator names offered for each data type, with the first one as the default.
        ''' These strings must match the cases tested in InventoryColumnFilter. Status offers
        ''' "Contains", which reaches the substring branch of MatchesText.
        ''' </summary>
        Private Shared Function GetOperators(dataType As InventoryColumnDataType) As IEnumerable(Of String)
            Select Case dataType
                Case InventoryColumnDataType.Number
                    Return {"Equals", "Greater than", "Less than"}
                Case InventoryColumnDataType.DateTime
                    Return {"Before", "After"}
                Case InventoryColumnDataType.Status
                    Return {"Equals", "Contains"}
                Case Else
                    Return {"Contains", "Equals", "Starts with"}
            End Select
        End Function

        ''' <summary>
        ''' Closes with True and a Nothing result, which the caller reads as removing the column's
        ''' filter.
        ''' </summary>
        Private Sub ClearButton_Click(sender As Object, e As RoutedEventArgs)
            ResultFilter = Nothing
            DialogResult = True
        End Sub

        ''' <summary>
        ''' With no selection, Convert.ToString gives an empty operator. Matching then falls to its
        ''' default branch: substring for text, near-equality for numbers, Before for dates.
        ''' </summary>
        Private Sub ApplyButton_Click(sender As Object, e As RoutedEventArgs)
            ResultFilter = New InventoryColumnFilter() With {
                .Operator = Convert.ToString(_operatorBox.SelectedItem, CultureInfo.InvariantCulture),
                .Value1 = _valueBox.Text
            }
            DialogResult = True
        End Sub

        Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
            DialogResult = False
        End Sub
    End Class

End Class
End Namespace
