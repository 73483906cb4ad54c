' Builds the inventory screen's three-pane layout and switches its shared workspace grid between
' four sections: software, hardware, changes and exposure lookup. Each Configure…View method
' follows the same order: set the active section, rebuild the toolbar, point the grid at that
' section's row collection, refill the column spec list, rebuild columns and apply the default
' sort, restore the section's remembered selection, show the details placeholder and update the
' status text. Toolbars are rebuilt from scratch on every switch but reuse the same long-lived
' input controls, so those controls are detached from their old parent before being placed again.
' Small static helpers build the labelled fields, toolbar buttons and icon buttons.
Imports System.Threading
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports Alverix.Studio.Core
Imports Microsoft.Win32
Imports NLog
Imports WpfPoint = System.Windows.Point
Imports WpfVerticalAlignment = System.Windows.VerticalAlignment

Namespace Shell

    Partial Friend Class InventoryOverviewControl
        Inherits UserControl

        ''' <summary>
        ''' Lays out five columns: a 176-unit navigation pane, a 16-unit gutter, a star-sized
        ''' workspace (at least 420), another 16-unit gutter and a 360-unit details pane (at least
        ''' 320). With a window 1000 units wide, the workspace gets 1000 - 176 - 16 - 16 - 360 =
        ''' 432. The method only arranges fields created elsewhere, so those fields must already
        ''' exist when it runs.
        ''' </summary>
        Private Function BuildLayout() As UIElement
            Dim contentGrid As New Grid With {
                .Margin = New Thickness(6, 24, 0, 0)
            }
            contentGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(176)})
            contentGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(16)})
            contentGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star), .MinWidth = 420})
            contentGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(16)})
            contentGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(360), .MinWidth = 320})

            ' No column is set on this border, so it stays in column 0, the 176-unit navigation
            ' column.
            Dim navigationBorder As New Border With {
                .CornerRadius = New CornerRadius(6),
                .BorderThickness = New Thickness(1)
            }
            navigationBorder.SetResourceReference(Border.BackgroundProperty, "PanelBackgroundBrush")
            navigationBorder.SetResourceReference(Border.BorderBrushProperty, "BorderBrush")
            navigationBorder.Child = _sectionList
            contentGrid.Children.Add(navigationBorder)

            ' Row 0 holds the toolbar and row 1 the status line, both sized to their content. Row
            ' 2 is star-sized, so the data grid takes all remaining height.
            Dim workspaceGrid As New Grid
            workspaceGrid.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
            workspaceGrid.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
            workspaceGrid.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})
            Grid.SetColumn(workspaceGrid, 2)
            Grid.SetRow(_toolbarHost, 0)
            Grid.SetRow(_statusText, 1)
            ' The data grid is added through its frame, so the frame gets the row assignment, not
            ' the grid itself.
            Dim gridFrame = CreateGridFrame(_aggregateGrid)
            Grid.SetRow(gridFrame, 2)
            workspaceGrid.Children.Add(_toolbarHost)
            workspaceGrid.Children.Add(_statusText)
            workspaceGrid.Children.Add(gridFrame)
            contentGrid.Children.Add(workspaceGrid)

            Dim detailsBorder As New Border With {
                .CornerRadius = New CornerRadius(6),
                .BorderThickness = New Thickness(1),
                .ClipToBounds = True
            }
            detailsBorder.SetResourceReference(Border.BackgroundProperty, "PanelAltBackgroundBrush")
            detailsBorder.SetResourceReference(Border.BorderBrushProperty, "BorderBrush")

            ' The placeholder and the content share the single cell of this grid. Content is added
            ' second, so it draws over the placeholder when both are visible.
            Dim detailsGrid As New Grid()
            detailsGrid.Children.Add(_detailsPlaceholder)
            detailsGrid.Children.Add(_detailsContent)
            detailsBorder.Child = detailsGrid
            Grid.SetColumn(detailsBorder, 4)
            contentGrid.Children.Add(detailsBorder)

            Return contentGrid
        End Function

        ''' <summary>
        ''' Switches the workspace to software rows. The spec list is cleared and refilled before
        ''' RebuildAggregateColumns and ApplyDefaultAggregateSort run, so both calls see only this
        ''' section's columns.
        ''' </summary>
        Private Sub ConfigureSoftwareView()
            _activeSection = SectionSoftware
            _toolbarHost.Content = CreateSoftwareToolbar()
            _aggregateGrid.ItemsSource = _softwareRows

            _aggregateColumnSpecs.Clear()
            ' The Software column reuses the section name as its key, header and member. It is the
            ' only spec here given 12 as its seventh argument instead of 6.
            _aggregateColumnSpecs.Add(New InventoryColumnSpec(SectionSoftware, SectionSoftware, SectionSoftware, 260, InventoryColumnDataType.Text, True, 12, Nothing))
            _aggregateColumnSpecs.Add(New InventoryColumnSpec("Publisher", "Publisher", "Publisher", 220, InventoryColumnDataType.Text, False, 6, Nothing))
            ' The view-mode setting picks the third column. Product-versions mode gets a plain
            ' Version column. Otherwise a Versions column is added whose member argument is "."
            ' and which uses the versions-summary converter.
            If IsSoftwareProductVersionsMode() Then
                _aggregateColumnSpecs.Add(New InventoryColumnSpec("Version", "Version", "Version", 150, InventoryColumnDataType.Text, True, 6, Nothing))
            Else
                _aggregateColumnSpecs.Add(New InventoryColumnSpec("Versions", "Versions", ".", 150, InventoryColumnDataType.Text, False, 6, InventoryVersionsSummaryConverter.Instance))
            End If
            _aggregateColumnSpecs.Add(New InventoryColumnSpec("Devices", "Devices", "Devices", 80, InventoryColumnDataType.Number, True, 6, Nothing))
            ' The key and header say LastSeen, but the member argument is LastSeenUtc. The
            ' date-time display converter formats the value.
            _aggregateColumnSpecs.Add(New InventoryColumnSpec("LastSeen", "Last Seen", "LastSeenUtc", 140, InventoryColumnDataType.DateTime, False, 6, InventoryDateTimeDisplayConverter.Instance))
            _aggregateColumnSpecs.Add(New InventoryColumnSpec("Status", "Status", "Status", 100, InventoryColumnDataType.Status, False, 6, Nothing))

            RebuildAggregateColumns()
            ApplyDefaultAggregateSort()
            ' Changing ItemsSource can drop the grid's selection, so the row remembered for this
            ' section is put back after the columns and sort are rebuilt.
            _aggregateGrid.SelectedItem = _selectedSoftwareRow
            ConfigureSoftwareDetailsGrid()
            ShowDetailsPlaceholder()
            ' The count is read from the row collection itself, so it includes rows that filters
            ' may hide in the grid.
            _statusText.Text = $"Software rows: {_softwareRows.Count}"
        End Sub

        ''' <summary>
        ''' Unlike the other sections, the hardware columns are not fixed. They depend on the item
        ''' chosen in the component box, read after the toolbar has been rebuilt around that same
        ''' box.
        ''' </summary>
        Private Sub ConfigureHardwareView()
            _activeSection = SectionHardware
            _toolbarHost.Content = CreateHardwareToolbar()
            _aggregateGrid.ItemsSource = _hardwareRows

            _aggregateColumnSpecs.Clear()
            Dim selectedHardwareComponent = SelectedComboText(_hardwareComponentBox)
            AddHardwareAggregateColumns(selectedHardwareComponent)

            RebuildAggregateColumns()
            ApplyDefaultAggregateSort()
            _aggregateGrid.SelectedItem = _selectedHardwareRow
            ConfigureHardwareDetailsGrid()
            ShowDetailsPlaceholder()
            _statusText.Text = $"Hardware rows: {_hardwareRows.Count}"
        End Sub

        ''' <summary>
        ''' The changes view, like the exposure view, configures no section-specific details grid.
        ''' It only resets the details pane to its placeholder.
        ''' </summary>
        Private Sub ConfigureChangesView()
            _activeSection = SectionChanges
            _toolbarHost.Content = CreateChangesToolbar()
            _aggregateGrid.ItemsSource = _changeRows

            _aggregateColumnSpecs.Clear()
            ' The Date column reads EventUtc through the date-time display converter. Like the
            ' first column of every other section, it is given 12 as its seventh argument.
            _aggregateColumnSpecs.Add(New InventoryColumnSpec("Date", "Date", "EventUtc", 140, InventoryColumnDataType.DateTime, True, 12, InventoryDateTimeDisplayConverter.Instance))
            _aggregateColumnSpecs.Add(New InventoryColumnSpec("Device", "Device", "Device", 150, InventoryColumnDataType.Text, True, 6, Nothing))
            _aggregateColumnSpecs.Add(New InventoryColumnSpec("Group", "Group", "Group", 170, InventoryColumnDataType.Text, False, 6, Nothing))
            _aggregateColumnSpecs.Add(New InventoryColumnSpec("Area", "Area", "Area", 90, InventoryColumnDataType.Text, False, 6, Nothing))
            _aggregateColumnSpecs.Add(New InventoryColumnSpec("Change", "Change", "Change", 100, InventoryColumnDataType.Status, False, 6, Nothing))
            _aggregateColumnSpecs.Add(New InventoryColumnSpec("Item", "Item", "Item", 220, InventoryColumnDataType.Text, True, 6, Nothing))
            _aggregateColumnSpecs.Add(New InventoryColumnSpec("Previous", "Previous", "Previous", 160, InventoryColumnDataType.Text, False, 6, Nothing))
            _aggregateColumnSpecs.Add(New InventoryColumnSpec("Current", "Current", "Current", 160, InventoryColumnDataType.Text, False, 6, Nothing))

            RebuildAggregateColumns()
            ApplyDefaultAggregateSort()
            _aggregateGrid.SelectedItem = _selectedChangeRow
            ShowDetailsPlaceholder()
            _statusText.Text = $"Change rows: {_changeRows.Count}"
        End Sub

        ''' <summary>
        ''' Switches the workspace to exposure-lookup results. The toolbar built here is the
        ''' collapsible criteria panel, not a single-line wrap panel.
        ''' </summary>
        Private Sub ConfigureExposureLookupView()
            _activeSection = SectionExposureLookup
            _toolbarHost.Content = CreateExposureToolbar()
            _aggregateGrid.ItemsSource = _exposureRows

            _aggregateColumnSpecs.Clear()
            ' Called after the specs are cleared but before they are refilled. It passes the view
            ' key and the keys FirstSeen, LastSeen and Removed, which match the first argument of
            ' the last three specs below.
            EnsureDefaultHiddenColumns("Inventory.ExposureLookup", New String() {"FirstSeen", "LastSeen", "Removed"})
            _aggregateColumnSpecs.Add(New InventoryColumnSpec("Device", "Device", "Device", 150, InventoryColumnDataType.Text, True, 12, Nothing))
            _aggregateColumnSpecs.Add(New InventoryColumnSpec("Group", "Group", "Group", 170, InventoryColumnDataType.Text, False, 6, Nothing))
            _aggregateColumnSpecs.Add(New InventoryColumnSpec(SectionSoftware, SectionSoftware, SectionSoftware, 220, InventoryColumnDataType.Text, True, 6, Nothing))
            _aggregateColumnSpecs.Add(New InventoryColumnSpec("Publisher", "Publisher", "Publisher", 170, InventoryColumnDataType.Text, False, 6, Nothing))
            _aggregateColumnSpecs.Add(New InventoryColumnSpec("Version", "Version", "Version", 130, InventoryColumnDataType.Text, False, 6, Nothing))
            ' The Exposure Start and Exposure End columns read the Utc-suffixed members through
            ' the same date-time converter as the other date columns.
            _aggregateColumnSpecs.Add(New InventoryColumnSpec("ExposureStart", "Exposure Start", "ExposureStartUtc", 140, InventoryColumnDataType.DateTime, False, 6, InventoryDateTimeDisplayConverter.Instance))
            _aggregateColumnSpecs.Add(New InventoryColumnSpec("ExposureEnd", "Exposure End", "ExposureEndUtc", 140, InventoryColumnDataType.DateTime, False, 6, InventoryDateTimeDisplayConverter.Instance))
            _aggregateColumnSpecs.Add(New InventoryColumnSpec("ExposureStatus", "Exposure Status", "ExposureStatus", 210, InventoryColumnDataType.Status, False, 6, Nothing))
            _aggregateColumnSpecs.Add(New InventoryColumnSpec("FirstSeen", "First Seen", "FirstSeenUtc", 140, InventoryColumnDataType.DateTime, False, 6, InventoryDateTimeDisplayConverter.Instance))
            _aggregateColumnSpecs.Add(New InventoryColumnSpec("LastSeen", "Last Seen", "LastSeenUtc", 140, InventoryColumnDataType.DateTime, False, 6, InventoryDateTimeDisplayConverter.Instance))
            _aggregateColumnSpecs.Add(New InventoryColumnSpec("Removed", "Removed", "RemovedUtc", 140, InventoryColumnDataType.DateTime, False, 6, InventoryDateTimeDisplayConverter.Instance))

            RebuildAggregateColumns()
            ApplyDefaultAggregateSort()
            _aggregateGrid.SelectedItem = _selectedExposureRow
            ShowDetailsPlaceholder()
            _statusText.Text = $"Exposure results: {_exposureRows.Count}"
        End Sub

        ''' <summary>
        ''' The search, status and view-mode boxes are long-lived fields. AddToolbarField moves them
        ''' into this new panel each time the section is shown.
        ''' </summary>
        Private Function CreateSoftwareToolbar() As UIElement
            Dim panel = CreateToolbarPanel()
            AddToolbarField(panel, "View", _softwareViewModeBox)
            AddToolbarField(panel, "Search", _softwareSearchBox)
            AddToolbarField(panel, "Status", _softwareStatusBox)
            ' Refresh and Clear Filters are always enabled. Export CSV is governed by _canExport,
            ' and AddToolbarButton leaves it out entirely when export is not allowed.
            AddToolbarButton(panel, "Refresh", AddressOf RefreshSoftware_Click, True)
            AddToolbarButton(panel, "Clear Filters", AddressOf ClearFilters_Click, True)
            AddToolbarButton(panel, "Export CSV", AddressOf ExportSoftware_Click, _canExport)
            Return panel
        End Function

        Private Function CreateHardwareToolbar() As UIElement
            Dim panel = CreateToolbarPanel()
            AddToolbarField(panel, "Component", _hardwareComponentBox)
            AddToolbarField(panel, "Search", _hardwareSearchBox)
            AddToolbarButton(panel, "Refresh", AddressOf RefreshHardware_Click, True)
            ' Every non-exposure toolbar wires Clear Filters to the same ClearFilters_Click
            ' handler.
            AddToolbarButton(panel, "Clear Filters", AddressOf ClearFilters_Click, True)
            AddToolbarButton(panel, "Export CSV", AddressOf ExportHardware_Click, _canExport)
            Return panel
        End Function

        Private Function CreateChangesToolbar() As UIElement
            Dim panel = CreateToolbarPanel()
            AddToolbarField(panel, "Date range", _changesDateRangeBox)
            AddToolbarField(panel, "Area", _changesAreaBox)
            AddToolbarField(panel, "Change", _changesTypeBox)
            AddToolbarField(panel, "Search", _changesSearchBox)
            AddToolbarButton(panel, "Refresh", AddressOf RefreshChanges_Click, True)
            AddToolbarButton(panel, "Clear Filters", AddressOf ClearFilters_Click, True)
            AddToolbarButton(panel, "Export CSV", AddressOf ExportChanges_Click, _canExport)
            Return panel
        End Function

        ''' <summary>
        ''' Builds a bordered panel with three auto-height rows: a header with a collapse toggle,
        ''' the criteria grid and the action buttons. Each expand or collapse rebuilds the panel
        ''' through this method, so its output depends on _isExposureCriteriaExpanded at the time of
        ''' the call.
        ''' </summary>
        Private Function CreateExposureToolbar() As UIElement
            Dim panel As New Border With {
                .CornerRadius = New CornerRadius(6),
                .BorderThickness = New Thickness(1),
                .Padding = New Thickness(14),
                .Margin = New Thickness(0, 0, 0, 4)
            }
            panel.SetResourceReference(Border.BackgroundProperty, "PanelAltBackgroundBrush")
            panel.SetResourceReference(Border.BorderBrushProperty, "BorderBrush")

            Dim layout As New Grid()
            layout.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
            layout.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
            layout.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})

            Dim criteriaHeader As New Grid()
            criteriaHeader.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
            criteriaHeader.ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})
            ' The 12-unit gap under the header appears only when the criteria below it are shown.
            ' A collapsed panel ends right after the header.
            criteriaHeader.Margin = New Thickness(0, 0, 0, If(_isExposureCriteriaExpanded, 12, 0))

            Dim criteriaTitle As New TextBlock With {
                .Text = "Exposure Criteria",
                .FontWeight = FontWeights.SemiBold,
                .VerticalAlignment = WpfVerticalAlignment.Center
            }
            criteriaTitle.SetResourceReference(TextBlock.ForegroundProperty, "PrimaryTextBrush")
            criteriaHeader.Children.Add(criteriaTitle)

            ' The two path strings draw triangles in an 8-by-5 box. "M 0 5 L 4 0 L 8 5 Z" points
            ' up when expanded and "M 0 0 L 4 5 L 8 0 Z" points down when collapsed. The tooltip
            ' names the action the click will take.
            Dim toggleButton = FilledIconButton(If(_isExposureCriteriaExpanded, "M 0 5 L 4 0 L 8 5 Z", "M 0 0 L 4 5 L 8 0 Z"), If(_isExposureCriteriaExpanded, "Collapse criteria", "Expand criteria"), 34, 30)
            AddHandler toggleButton.Click, AddressOf ExposureCriteriaHeader_Click
            Grid.SetColumn(toggleButton, 1)
            criteriaHeader.Children.Add(toggleButton)
            layout.Children.Add(criteriaHeader)

            ' When collapsed, only the header row is filled. The criteria grid and the action
            ' buttons are not built, so Lookup, Clear and Export CSV are not on screen.
            If Not _isExposureCriteriaExpanded Then
                panel.Child = layout
                Return panel
            End If

            ' Two star columns with a 14-unit gutter give the criteria a two-column form. Fields
            ' go in columns 0 and 2, and column 1 stays empty.
            Dim criteriaGrid As New Grid()
            criteriaGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
            criteriaGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(14)})
            criteriaGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
            ' Rows 0 to 3 hold the eight labelled fields in pairs. Row 4 holds the two include
            ' checkboxes.
            For i As Integer = 0 To 4
                criteriaGrid.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
            Next

            AddCriteriaField(criteriaGrid, SectionSoftware, _exposureSoftwareBox, 0, 0)
            AddCriteriaField(criteriaGrid, "Publisher", _exposurePublisherBox, 0, 2)
            AddCriteriaField(criteriaGrid, "Version", _exposureVersionBox, 1, 0)
            AddCriteriaField(criteriaGrid, "Version match", _exposureVersionModeBox, 1, 2)
            AddCriteriaField(criteriaGrid, "Group", _exposureGroupBox, 2, 0)
            AddCriteriaField(criteriaGrid, "Range", _exposureRangeBox, 2, 2)
            AddCriteriaField(criteriaGrid, "Date range From", _exposureFromInput, 3, 0)
            AddCriteriaField(criteriaGrid, "Date range To", _exposureToInput, 3, 2)

            Dim includeBoxes As New StackPanel With {
                .Orientation = Orientation.Horizontal,
                .VerticalAlignment = WpfVerticalAlignment.Center,
                .Margin = New Thickness(0, 4, 0, 0)
            }
            ' The checkboxes are added directly rather than through AddCriteriaField, so they must
            ' be detached here. Otherwise an earlier build of this panel would still own them.
            DetachFromParent(_exposureIncludeCurrentBox)
            DetachFromParent(_exposureIncludeRemovedBox)
            includeBoxes.Children.Add(_exposureIncludeCurrentBox)
            includeBoxes.Children.Add(_exposureIncludeRemovedBox)
            Grid.SetRow(includeBoxes, 4)
            ' Spanning all three columns lets the checkbox row run across both field columns and
            ' the gutter.
            Grid.SetColumnSpan(includeBoxes, 3)
            criteriaGrid.Children.Add(includeBoxes)
            Grid.SetRow(criteriaGrid, 1)
            layout.Children.Add(criteriaGrid)

            Dim actionPanel As New StackPanel With {
                .Orientation = Orientation.Horizontal,
                .HorizontalAlignment = HorizontalAlignment.Right,
                .Margin = New Thickness(0, 12, 0, 0)
            }
            ' Buttons are added in this order inside a right-aligned horizontal panel, so Export
            ' CSV, when present, ends up rightmost.
            AddToolbarButton(actionPanel, "Clear", AddressOf ClearExposure_Click, True)
            AddToolbarButton(actionPanel, "Lookup", AddressOf LookupExposure_Click, True)
            AddToolbarButton(actionPanel, "Export CSV", AddressOf ExportExposure_Click, _canExport)
            Grid.SetRow(actionPanel, 2)
            layout.Children.Add(actionPanel)
            panel.Child = layout
            Return panel
        End Function

        ''' <summary>
        ''' A WrapPanel moves toolbar fields onto a new line when the workspace narrows toward its
        ''' 420-unit minimum, instead of clipping them.
        ''' </summary>
        Private Shared Function CreateToolbarPanel() As Panel
            Return New WrapPanel With {
                .Orientation = Orientation.Horizontal,
                .VerticalAlignment = WpfVerticalAlignment.Center
            }
        End Function

        ''' <summary>
        ''' Returns a dispatcher timer with a 250 ms interval and the given Tick handler. It is not
        ''' started here. A DispatcherTimer keeps firing every interval until stopped, so the caller
        ''' must start and stop it.
        ''' </summary>
        Private Shared Function CreateSearchDebounceTimer(handler As EventHandler) As System.Windows.Threading.DispatcherTimer
            Dim timer As New System.Windows.Threading.DispatcherTimer With {
                .Interval = TimeSpan.FromMilliseconds(250)
            }
            AddHandler timer.Tick, handler
            Return timer
        End Function

        ''' <summary>
        ''' Wraps a control in a horizontal label-plus-control field with 10 units of trailing space
        ''' and appends it to the toolbar panel.
        ''' </summary>
        Private Shared Sub AddToolbarField(panel As Panel, label As String, control As Control)
            Dim field As New StackPanel With {
                .Orientation = Orientation.Horizontal,
                .VerticalAlignment = WpfVerticalAlignment.Center,
                .Margin = New Thickness(0, 0, 10, 0)
            }
            Dim labelText As New TextBlock With {
                .Text = label,
                .VerticalAlignment = WpfVerticalAlignment.Center,
                .Margin = New Thickness(0, 0, 6, 0)
            }
            labelText.SetResourceReference(TextBlock.ForegroundProperty, "SecondaryTextBrush")
            field.Children.Add(labelText)
            ' A WPF element can have only one logical parent, and adding it to a second one
            ' throws. The input controls survive toolbar rebuilds, so they are detached first.
            DetachFromParent(control)
            field.Children.Add(control)
            panel.Children.Add(field)
        End Sub

        ''' <summary>
        ''' Places a control under its label in a two-row field at the given row and column of the
        ''' target grid. The field's 10-unit bottom margin spaces out consecutive criteria rows.
        ''' </summary>
        Private Shared Sub AddCriteriaField(targetGrid As Grid, label As String, control As FrameworkElement, row As Integer, column As Integer)
            Dim field As New Grid With {
                .Margin = New Thickness(0, 0, 0, 10)
            }
            field.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
            field.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
            Dim labelText As New TextBlock With {
                .Text = label,
                .Margin = New Thickness(0, 0, 0, 4)
            }
            labelText.SetResourceReference(TextBlock.ForegroundProperty, "SecondaryTextBrush")
            field.Children.Add(labelText)
            DetachFromParent(control)
            ' Stretch makes each input fill its star-sized criteria column instead of keeping its
            ' own width.
            control.HorizontalAlignment = HorizontalAlignment.Stretch
            Grid.SetRow(control, 1)
            field.Children.Add(control)
            Grid.SetRow(field, row)
            Grid.SetColumn(field, column)
            targetGrid.Children.Add(field)
        End Sub

        ''' <summary>
        ''' Removes an element from whatever parent it currently has, so it can be added somewhere
        ''' else. It handles two parent kinds: any Panel, which drops the element from its children,
        ''' and a ContentControl whose Content is that exact element. Any other parent is left
        ''' untouched, and an element with no parent is ignored.
        ''' </summary>
        Private Shared Sub DetachFromParent(element As FrameworkElement)
            Dim parent = element.Parent
            If parent Is Nothing Then
                Return
            End If

            Dim parentPanel = TryCast(parent, Panel)
            If parentPanel IsNot Nothing Then
                parentPanel.Children.Remove(element)
                Return
            End If

            Dim contentControl = TryCast(parent, ContentControl)
            ' The reference check ensures a ContentControl's content is cleared only if it
            ' actually holds this element, not something else.
            If contentControl IsNot Nothing AndAlso Object.ReferenceEquals(contentControl.Content, element) Then
                contentControl.Content = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Appends a button with a minimum width of 86 and 8 units of trailing space, and wires the
        ''' handler to its Click event.
        ''' </summary>
        Private Shared Sub AddToolbarButton(panel As Panel, label As String, handler As RoutedEventHandler, isEnabled As Boolean)
            ' Any button whose label starts with "Export" (case-insensitive) is skipped entirely
            ' when disabled, so a user without export rights sees no export button. Other disabled
            ' buttons are still added, just greyed out.
            If label.StartsWith("Export", StringComparison.OrdinalIgnoreCase) AndAlso Not isEnabled Then
                Return
            End If

            Dim button As New Button() With {
                .Content = label,
                .MinWidth = 86,
                .Margin = New Thickness(0, 0, 8, 0)
            }
            button.IsEnabled = isEnabled
            AddHandler button.Click, handler
            panel.Children.Add(button)
        End Sub

        ''' <summary>
        ''' Builds a fixed-size button showing a 14-by-14 stroked icon parsed from path markup, with
        ''' rounded caps and joins. The stroke brush is a resource reference, so it follows theme
        ''' changes. No Click handler is attached, so the caller wires it.
        ''' </summary>
        Private Shared Function IconButton(pathData As String, toolTipText As String, width As Double, height As Double, Optional strokeThickness As Double = 1.8) As Button
            ' Geometry.Parse throws on malformed path markup, so pathData must be valid WPF path
            ' syntax.
            Dim icon = New Path With {
                .Data = Media.Geometry.Parse(pathData),
                .Stretch = Stretch.Uniform,
                .StrokeThickness = strokeThickness,
                .StrokeStartLineCap = PenLineCap.Round,
                .StrokeEndLineCap = PenLineCap.Round,
                .StrokeLineJoin = PenLineJoin.Round,
                .Width = 14,
                .Height = 14
            }
            icon.SetResourceReference(Path.StrokeProperty, "PrimaryTextBrush")

            Dim button As New Button() With {
                .Content = icon,
                .Width = width,
                .Height = height,
                .Padding = New Thickness(0),
                .ToolTip = toolTipText,
                .HorizontalContentAlignment = HorizontalAlignment.Center,
                .VerticalContentAlignment = WpfVerticalAlignment.Center
            }
            Return button
        End Function

        ''' <summary>
        ''' Like IconButton, but the icon is a filled 8-by-5 shape with no stroke, sized for the
        ''' triangle arrows used by the exposure criteria toggle.
        ''' </summary>
        Private Shared Function FilledIconButton(pathData As String, toolTipText As String, width As Double, height As Double) As Button
            Dim icon = New Path With {
                .Data = Media.Geometry.Parse(pathData),
                .Stretch = Stretch.Uniform,
                .Width = 8,
                .Height = 5
            }
            ' The fill uses the combo box foreground brush, so the arrow matches the drop-down
            ' glyphs of the neighbouring combo boxes.
            icon.SetResourceReference(Path.FillProperty, "ComboBoxForegroundBrush")

            Dim button As New Button() With {
                .Content = icon,
                .Width = width,
                .Height = height,
                .Padding = New Thickness(0),
                .ToolTip = toolTipText,
                .HorizontalContentAlignment = HorizontalAlignment.Center,
                .VerticalContentAlignment = WpfVerticalAlignment.Center
            }
            Return button
        End Function
    End Class

End Namespace
