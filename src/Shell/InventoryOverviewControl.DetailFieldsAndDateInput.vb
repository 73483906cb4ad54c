' Turns inventory rows into label and value pairs for a details popup, renders one column of a row
' as text for column filtering, and hosts a date picker with a half-hour time list. The software,
' hardware, change and exposure builders each pass raw row values through DetailField, and every
' timestamp goes through InventoryDateTimeDisplayConverter.Format. The software builder also reads
' the view-mode combo, so its labels depend on UI state at call time. In the date input,
' _selectedDate, _displayMonth and _isMonthYearSelectorOpen are shared by the popup handlers. Each
' handler changes that state and then calls RefreshCalendar to redraw. The combined value is read
' through SelectedDateTime and announced by ValueChanged.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input

Namespace Shell

    Partial Friend Class InventoryOverviewControl
        Inherits UserControl

        ''' <summary>
        ''' Immutable pair for one popup line. A null label or value is stored as an empty string,
        ''' so anything bound to Label or Value never receives Nothing.
        ''' </summary>
        Private NotInheritable Class DetailFieldItem
            Public Sub New(label As String, value As String)
                Me.Label = If(label, String.Empty)
                Me.Value = If(value, String.Empty)
            End Sub

            Public ReadOnly Property Label As String
            Public ReadOnly Property Value As String
        End Class

#Region "Details popup"

        ''' <summary>
        ''' In "Product versions" mode the row stands for one version, so the field shows
        ''' row.Version under the label "Version". In any other mode it shows the summary from
        ''' FormatVersionsSummary under "Versions". The device count uses the invariant culture, so
        ''' the same digits appear whatever the user's locale.
        ''' </summary>
        Private Function BuildSoftwareDetailsFields(row As Alverix.Protocol.Admin.InventorySoftwareAggregateItemDto, devices As IEnumerable(Of Alverix.Protocol.Admin.InventorySoftwareDeviceItemDto)) As IEnumerable(Of DetailFieldItem)
            Return New List(Of DetailFieldItem) From {
                DetailField("Publisher", row.Publisher),
                DetailField(If(IsSoftwareProductVersionsMode(), "Version", "Versions"), If(IsSoftwareProductVersionsMode(), row.Version, FormatVersionsSummary(row))),
                DetailField("Devices", row.Devices.ToString(CultureInfo.InvariantCulture)),
                DetailField("Last Seen", InventoryDateTimeDisplayConverter.Format(row.LastSeenUtc)),
                DetailField("Status", row.Status)
            }
        End Function

        ''' <summary>
        ''' Hardware rows reuse the generic Component, Value1 and Value2 columns, and their meaning
        ''' depends on the type. For BIOS/Firmware, Component holds the version. For
        ''' Manufacturer/Model, Component is the manufacturer and Value1 is the model. The type is
        ''' normalised before the exact string match. Any type that matches no case falls back to
        ''' one "Details" line.
        ''' </summary>
        Private Shared Function BuildHardwareDetailsFields(row As Alverix.Protocol.Admin.InventoryHardwareAggregateItemDto) As IEnumerable(Of DetailFieldItem)
            Dim fields As List(Of DetailFieldItem) = New List(Of DetailFieldItem)()
            Dim componentType As String = NormalizeComponentType(row.ComponentType)

            Select Case componentType
                Case "Processor"
                    fields.Add(DetailField("Processor", row.Component))
                    fields.Add(DetailField("Manufacturer", row.Manufacturer))
                    fields.Add(DetailField("Architecture", row.Value1))
                Case "Memory"
                    fields.Add(DetailField("Total Memory", row.Component))
                Case "OS"
                    fields.Add(DetailField("Operating System", row.Component))
                    fields.Add(DetailField("Version", row.Value1))
                    fields.Add(DetailField("Build", row.Value2))
                Case "BIOS/Firmware"
                    fields.Add(DetailField("Manufacturer", row.Manufacturer))
                    fields.Add(DetailField("Version", row.Component))
                Case "Manufacturer/Model"
                    fields.Add(DetailField("Manufacturer", row.Component))
                    fields.Add(DetailField("Model", row.Value1))
                Case "Storage"
                    fields.Add(DetailField("Storage", row.Component))
                Case "TPM"
                    fields.Add(DetailField("TPM Status", row.Component))
                Case "Network Adapter"
                    fields.Add(DetailField("Adapter", row.Component))
                Case "Graphics Adapter"
                    fields.Add(DetailField("Adapter", row.Component))
                Case Else
                    fields.Add(DetailField("Details", row.Component))
            End Select

            ' Devices and Last Seen are added after the Select, so every component type ends with
            ' these two lines in this order.
            fields.Add(DetailField("Devices", row.Devices.ToString(CultureInfo.InvariantCulture)))
            fields.Add(DetailField("Last Seen", InventoryDateTimeDisplayConverter.Format(row.LastSeenUtc)))
            Return fields
        End Function

        ''' <summary>
        ''' The fields are listed in the same fixed order the popup shows them. Only Date is
        ''' formatted here; the other values are passed through as they come from the row.
        ''' </summary>
        Private Shared Function BuildChangeDetailsFields(row As Alverix.Protocol.Admin.InventoryChangeItemDto) As IEnumerable(Of DetailFieldItem)
            Return New List(Of DetailFieldItem) From {
                DetailField("Device", row.Device),
                DetailField("Group", row.Group),
                DetailField("Area", row.Area),
                DetailField("Change", row.Change),
                DetailField("Item", row.Item),
                DetailField("Previous", row.Previous),
                DetailField("Current", row.Current),
                DetailField("Date", InventoryDateTimeDisplayConverter.Format(row.EventUtc))
            }
        End Function

        ''' <summary>
        ''' Five timestamp fields are formatted the same way. How an empty value such as a missing
        ''' Removed time is shown is left to the date formatter.
        ''' </summary>
        Private Shared Function BuildExposureDetailsFields(row As Alverix.Protocol.Admin.InventoryExposureLookupItemDto) As IEnumerable(Of DetailFieldItem)
            Return New List(Of DetailFieldItem) From {
                DetailField("Device", row.Device),
                DetailField("Group", row.Group),
                DetailField("Publisher", row.Publisher),
                DetailField("Version", row.Version),
                DetailField("Exposure Start", InventoryDateTimeDisplayConverter.Format(row.ExposureStartUtc)),
                DetailField("Exposure End", InventoryDateTimeDisplayConverter.Format(row.ExposureEndUtc)),
                DetailField("First Seen", InventoryDateTimeDisplayConverter.Format(row.FirstSeenUtc)),
                DetailField("Last Seen", InventoryDateTimeDisplayConverter.Format(row.LastSeenUtc)),
                DetailField("Removed", InventoryDateTimeDisplayConverter.Format(row.RemovedUtc)),
                DetailField("Exposure Status", row.ExposureStatus)
            }
        End Function

#End Region

#Region "Column filters"

        ''' <summary>
        ''' Produces the text the filter compares for one cell. A null row or null spec gives an
        ''' empty string.
        ''' </summary>
        Private Shared Function GetColumnDisplayValue(row As Object, spec As InventoryColumnSpec) As String
            If row Is Nothing OrElse spec Is Nothing Then Return String.Empty

            ' A BindingPath of "." means the column is bound to the whole row, so the converter
            ' receives the row object itself rather than a property value.
            If spec.Converter IsNot Nothing AndAlso String.Equals(spec.BindingPath, ".", StringComparison.Ordinal) Then
                Return Convert.ToString(spec.Converter.Convert(row, GetType(String), Nothing, CultureInfo.CurrentCulture), CultureInfo.CurrentCulture)
            End If

            ' The path is looked up as a single public property name. A dotted path such as "A.B"
            ' finds no property and gives an empty string instead of being walked.
            Dim prop As PropertyInfo = row.GetType().GetProperty(spec.BindingPath)
            If prop Is Nothing Then Return String.Empty

            Dim value As Object = prop.GetValue(row)
            ' When a converter exists it is applied even to a null property value, so it decides
            ' how empty cells read.
            If spec.Converter IsNot Nothing Then
                Return Convert.ToString(spec.Converter.Convert(value, GetType(String), Nothing, CultureInfo.CurrentCulture), CultureInfo.CurrentCulture)
            End If
            If value Is Nothing Then Return String.Empty
            ' A Nullable DateTimeOffset that has a value is boxed as a plain DateTimeOffset, so it
            ' also takes this branch. Under CurrentCulture the "/" in the pattern is replaced by
            ' the culture's own date separator.
            If TypeOf value Is DateTimeOffset Then
                Return DirectCast(value, DateTimeOffset).ToLocalTime().ToString("dd/MM/yyyy HH:mm", CultureInfo.CurrentCulture)
            End If

            Return Convert.ToString(value, CultureInfo.CurrentCulture)
        End Function

        ''' <summary>
        ''' Builds titles such as "Agent removed" from Item "Agent" and Change "Removed". A blank
        ''' item reads "Unknown", and a blank change falls back to "changed".
        ''' </summary>
        Private Shared Function BuildChangeTitle(row As Protocol.Admin.InventoryChangeItemDto) As String
            If row Is Nothing Then Return "Inventory change"

            Return $"{DisplayValue(row.Item)} {If(String.IsNullOrWhiteSpace(row.Change), "changed", row.Change.ToLowerInvariant())}"
        End Function

#End Region

#Region "Aggregate view and version filters"

        ''' <summary>
        ''' The selected entry's text decides whether software rows are treated as single product
        ''' versions.
        ''' </summary>
        Private ReadOnly _softwareViewModeBox As ComboBox

        ''' <summary>
        ''' A combo with no selection gives an empty string, because Convert.ToString returns empty
        ''' for Nothing.
        ''' </summary>
        Private Shared Function SelectedComboText(combo As ComboBox) As String
            Return Convert.ToString(combo.SelectedItem, CultureInfo.InvariantCulture)
        End Function

        Private Function SelectedSoftwareViewMode() As String
            Return SelectedComboText(_softwareViewModeBox)
        End Function

        ''' <summary>
        ''' The comparison ignores case, so "product versions" also switches on the per-version
        ''' labels.
        ''' </summary>
        Private Function IsSoftwareProductVersionsMode() As Boolean
            Return String.Equals(SelectedSoftwareViewMode(), "Product versions", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' A count of 0 or 1 shows a single version, taken from Version first, then Versions, then
        ''' "Unknown". A count of 3 gives "3 versions".
        ''' </summary>
        Private Shared Function FormatVersionsSummary(row As Alverix.Protocol.Admin.InventorySoftwareAggregateItemDto) As String
            If row Is Nothing Then Return "Unknown"
            If row.VersionCount <= 1 Then Return DisplayValue(If(String.IsNullOrWhiteSpace(row.Version), row.Versions, row.Version))
            Return $"{row.VersionCount} versions"
        End Function

        Private Shared Function DisplayValue(value As String) As String
            Return If(String.IsNullOrWhiteSpace(value), "Unknown", value)
        End Function


        ''' <summary>
        ''' Values that are blank or whitespace-only are dropped before joining. With ", " as the
        ''' separator, ("A", " ", "B") gives "A, B". If every value is blank the result is "(not
        ''' reported)" rather than an empty string.
        ''' </summary>
        Private Shared Function JoinNonEmpty(separator As String, ParamArray values() As String) As String
            Dim parts As List(Of String) = New List(Of String)()
            For Each value As String In values
                If Not String.IsNullOrWhiteSpace(value) Then parts.Add(value)
            Next
            If parts.Count = 0 Then Return "(not reported)"
            Return String.Join(separator, parts)
        End Function

#End Region

        Partial Private NotInheritable Class InventoryDateTimeInput
            Inherits Grid

            Private ReadOnly _dateText As TextBox
            Private ReadOnly _dateButton As Button
            Private ReadOnly _datePopup As Popup
            Private ReadOnly _monthButton As Button
            Private ReadOnly _daysGrid As UniformGrid
            Private ReadOnly _timeBox As ComboBox
            ''' <summary>
            ''' Holds only the calendar day, with no time part. The time lives in _timeBox and is
            ''' combined with the day in SelectedDateTime.
            ''' </summary>
            Private _selectedDate As Date?
            ''' <summary>
            ''' Always the first day of a month. Because the day is 1, AddMonths and AddYears never
            ''' clamp the day; for example, stepping back from March 1 gives February 1.
            ''' </summary>
            Private _displayMonth As Date = New Date(Date.Today.Year, Date.Today.Month, 1)
            ''' <summary>
            ''' When true, the month header shows month choices and the arrow buttons step by whole
            ''' years instead of months.
            ''' </summary>
            Private _isMonthYearSelectorOpen As Boolean
            ''' <summary>
            ''' Set by the SelectedDateTime setter while it changes _timeBox, so that one
            ''' ValueChanged follows a programmatic set.
            ''' </summary>
            Private _suppressValueChanged As Boolean

            Public Event ValueChanged As EventHandler

            Public Sub New()
                ' The layout has three columns: the date area fills the remaining width, then an
                ' 8-pixel gap, then an 86-pixel time combo.
                ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
                ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(8)})
                ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(86)})
                MinWidth = 210

                Dim dateGrid = New Grid()
                dateGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
                dateGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})

                ' The box is read-only and cannot take focus, so a date can only be chosen through
                ' the calendar popup.
                Dim dateText = New TextBox() With {
                .Height = 30,
                .IsReadOnly = True,
                .Padding = New Thickness(8, 2, 8, 2),
                .VerticalContentAlignment = VerticalAlignment.Center,
                .Focusable = False
            }
                _dateText = dateText
                _dateText.SetResourceReference(Control.BackgroundProperty, "InputBackgroundBrush")
                _dateText.SetResourceReference(Control.ForegroundProperty, "PrimaryTextBrush")
                _dateText.SetResourceReference(Control.BorderBrushProperty, "BorderBrush")
                dateGrid.Children.Add(_dateText)

                _dateButton = IconButton("M7,4 L7,7 M17,4 L17,7 M5,9 L19,9 M6,6 L18,6 Q20,6 20,8 L20,18 Q20,20 18,20 L6,20 Q4,20 4,18 L4,8 Q4,6 6,6 M7,12 L9,12 M11,12 L13,12 M15,12 L17,12 M7,15 L9,15 M11,15 L13,15 M15,15 L17,15", "Select date", 34, 26, 1.15)
                _dateButton.Margin = New Thickness(0, 2, 2, 2)
                AddHandler _dateButton.Click, AddressOf DateButton_Click
                Grid.SetColumn(_dateButton, 1)
                dateGrid.Children.Add(_dateButton)

                Children.Add(dateGrid)

                ' The month button and the days grid must be created before BuildCalendarPopup
                ' runs. That method places both of them in the popup header and body and calls
                ' RefreshCalendar, which draws into them.
                _monthButton = New Button() With {
                .Padding = New Thickness(10, 2, 10, 2),
                .MinHeight = 28,
                .HorizontalAlignment = HorizontalAlignment.Center,
                .FontWeight = FontWeights.SemiBold
            }
                AddHandler _monthButton.Click, AddressOf MonthButton_Click

                _daysGrid = New UniformGrid() With {
                .Columns = 7,
                .Margin = New Thickness(10, 8, 10, 10)
            }
                ' The popup is anchored to dateGrid, so it opens under both the text box and the
                ' calendar button.
                _datePopup = BuildCalendarPopup(dateGrid)

                _timeBox = New ComboBox() With {
                .Height = 30,
                .VerticalContentAlignment = VerticalAlignment.Center,
                .IsEditable = False
            }
                _timeBox.SetResourceReference(Control.BackgroundProperty, "InputBackgroundBrush")
                _timeBox.SetResourceReference(Control.ForegroundProperty, "PrimaryTextBrush")
                _timeBox.SetResourceReference(Control.BorderBrushProperty, "BorderBrush")
                ' Fills 48 entries from "00:00" to "23:30" in half-hour steps. "hh" on a TimeSpan
                ' pads hours with a zero, matching the "HH:mm" strings the setter looks for.
                For hour As Integer = 0 To 23
                    For minute As Integer = 0 To 30 Step 30
                        _timeBox.Items.Add(New TimeSpan(hour, minute, 0).ToString("hh\:mm", CultureInfo.InvariantCulture))
                    Next
                Next
                AddHandler _timeBox.SelectionChanged, AddressOf TimeBox_SelectionChanged
                Grid.SetColumn(_timeBox, 2)
                Children.Add(_timeBox)
            End Sub

            ''' <summary>
            ''' Returns Nothing unless both a day and a parseable time are selected. For example, a
            ''' selected day plus the item "14:30" gives that day at 14:30.
            ''' </summary>
            Public Property SelectedDateTime As Date?
                Get
                    If Not _selectedDate.HasValue Then Return Nothing

                    Dim timeValue As TimeSpan
                    If Not TimeSpan.TryParseExact(Convert.ToString(_timeBox.SelectedItem, CultureInfo.InvariantCulture), "hh\:mm", CultureInfo.InvariantCulture, timeValue) Then Return Nothing

                    Return _selectedDate.Value.Date.Add(timeValue)
                End Get
                Set(value As Date?)
                    _suppressValueChanged = True
                    ' _displayMonth moves to the value's month, so the calendar opens on the month
                    ' of the date that was set.
                    If value.HasValue Then
                        _selectedDate = value.Value.Date
                        _displayMonth = New Date(value.Value.Year, value.Value.Month, 1)
                        ' Seconds are dropped by "HH:mm", so 09:30:45 matches "09:30". A time that
                        ' is not in the list, such as "09:47", leaves SelectedItem as Nothing in
                        ' this non-editable combo.
                        _timeBox.SelectedItem = value.Value.ToString("HH:mm", CultureInfo.InvariantCulture)
                        If _timeBox.SelectedItem Is Nothing Then
                            ' Rounds down to the half hour at or before the given time, so 09:47
                            ' becomes 09:30 and 09:12 becomes 09:00.
                            Dim roundedTime As TimeSpan = New TimeSpan(value.Value.Hour, If(value.Value.Minute < 30, 0, 30), 0)
                            _timeBox.SelectedItem = roundedTime.ToString("hh\:mm", CultureInfo.InvariantCulture)
                        End If
                    Else
                        _selectedDate = Nothing
                        _timeBox.SelectedItem = Nothing
                    End If
                    UpdateDateText()
                    RefreshCalendar()
                    ' The flag is cleared before raising the event, so exactly one ValueChanged
                    ' reports the whole update, even when the value is set to Nothing.
                    _suppressValueChanged = False
                    RaiseValueChanged()
                End Set
            End Property

            Private Function BuildCalendarPopup(placementTarget As UIElement) As Popup
                ' With StaysOpen False, a click outside the popup closes it. AllowsTransparency
                ' must be true for the fade animation and the rounded border to render.
                Dim popup = New Popup() With {
                .PlacementTarget = placementTarget,
                .Placement = PlacementMode.Bottom,
                .StaysOpen = False,
                .AllowsTransparency = True,
                .PopupAnimation = PopupAnimation.Fade
            }

                Dim popupBorder = New Border() With {
                .CornerRadius = New CornerRadius(6),
                .BorderThickness = New Thickness(1),
                .Padding = New Thickness(8),
                .MinWidth = 298
            }
                popupBorder.SetResourceReference(Border.BackgroundProperty, "ComboBoxPopupBackgroundBrush")
                popupBorder.SetResourceReference(Border.BorderBrushProperty, "BorderBrush")
                ' Row 0 holds the header with previous, month and next buttons. Row 1 holds the
                ' days grid, which RefreshCalendar fills.
                Dim root = New Grid()
                root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
                root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})

                Dim header = New Grid() With {.Margin = New Thickness(2, 0, 2, 4)}
                header.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})
                header.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
                header.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})

                Dim previousMonth = CalendarNavButton("M15,5 L8,12 L15,19", "Previous")
                AddHandler previousMonth.Click, AddressOf PreviousMonth_Click
                header.Children.Add(previousMonth)

                Grid.SetColumn(_monthButton, 1)
                header.Children.Add(_monthButton)

                Dim nextMonth = CalendarNavButton("M9,5 L16,12 L9,19", "Next")
                AddHandler nextMonth.Click, AddressOf NextMonth_Click
                Grid.SetColumn(nextMonth, 2)
                header.Children.Add(nextMonth)

                root.Children.Add(header)

                Grid.SetRow(_daysGrid, 1)
                root.Children.Add(_daysGrid)

                popupBorder.Child = root
                popup.Child = popupBorder
                RefreshCalendar()
                Return popup
            End Function

            Private Shared Function CalendarNavButton(pathData As String, toolTipText As String) As Button
                Dim button = IconButton(pathData, toolTipText, 34, 30, 1.8)
                button.Margin = New Thickness(2)
                Return button
            End Function
            ''' <summary>
            ''' Each time the popup opens it starts in day view, even if the month selector was left
            ''' open before the popup closed.
            ''' </summary>
            Private Sub DateButton_Click(sender As Object, e As RoutedEventArgs)
                _isMonthYearSelectorOpen = False
                RefreshCalendar()
                _datePopup.IsOpen = True
            End Sub

            ''' <summary>
            ''' The same arrow moves back by one year while the month selector is open, and by one
            ''' month otherwise.
            ''' </summary>
            Private Sub PreviousMonth_Click(sender As Object, e As RoutedEventArgs)
                If _isMonthYearSelectorOpen Then
                    _displayMonth = _displayMonth.AddYears(-1)
                Else
                    _displayMonth = _displayMonth.AddMonths(-1)
                End If
                RefreshCalendar()
            End Sub

            Private Sub NextMonth_Click(sender As Object, e As RoutedEventArgs)
                If _isMonthYearSelectorOpen Then
                    _displayMonth = _displayMonth.AddYears(1)
                Else
                    _displayMonth = _displayMonth.AddMonths(1)
                End If
                RefreshCalendar()
            End Sub

            ''' <summary>
            ''' Toggles between the day grid and the month choices. RefreshCalendar redraws
            ''' whichever view is now active.
            ''' </summary>
            Private Sub MonthButton_Click(sender As Object, e As RoutedEventArgs)
                _isMonthYearSelectorOpen = Not _isMonthYearSelectorOpen
                RefreshCalendar()
            End Sub

            ''' <summary>
            ''' The clicked month tile must carry an Integer month in its Tag. The year and day 1
            ''' are kept, and the calendar returns to day view without selecting a date.
            ''' </summary>
            Private Sub MonthChoice_Click(sender As Object, e As MouseButtonEventArgs)
                Dim border = TryCast(sender, Border)
                If border Is Nothing OrElse border.Tag Is Nothing OrElse Not TypeOf border.Tag Is Integer Then Return

                Dim month As Integer = CInt(border.Tag)
                _displayMonth = New Date(_displayMonth.Year, month, 1)
                _isMonthYearSelectorOpen = False
                RefreshCalendar()
            End Sub

            ''' <summary>
            ''' Day tiles carry their Date in Tag. Picking a day also moves _displayMonth to that
            ''' day's month, so the calendar reopens there.
            ''' </summary>
            Private Sub DayButton_Click(sender As Object, e As MouseButtonEventArgs)
                Dim border = TryCast(sender, Border)
                If border Is Nothing OrElse border.Tag Is Nothing OrElse Not TypeOf border.Tag Is Date Then Return

                Dim selectedDate As Date = CDate(border.Tag)
                _selectedDate = selectedDate.Date
                _displayMonth = New Date(selectedDate.Year, selectedDate.Month, 1)
                ' When no time has been chosen yet, 00:00 is selected so that SelectedDateTime can
                ' parse a time and return a value instead of Nothing.
                If _timeBox.SelectedItem Is Nothing Then _timeBox.SelectedItem = "00:00"
                UpdateDateText()
                RefreshCalendar()
                ' The popup closes before ValueChanged is raised, so listeners run after the
                ' choice is complete.
                _datePopup.IsOpen = False
                RaiseValueChanged()
            End Sub

        End Class

    End Class

End Namespace
