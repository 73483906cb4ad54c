Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Threading
Imports Alverix.Studio.Controls

Namespace Shell
Partial Public Class MainWindow
    Inherits Window
    Implements IComponentConnector, IStyleConnector

    ''' <summary>
    ''' Binds each named element of the window's layout to its field and attaches its handlers. The
    ''' loader calls it once per connection id as it creates each element. Every branch returns as
    ''' soon as it has handled its id, so exactly one branch serves each id. DebuggerNonUserCode
    ''' makes the debugger step over this method, and EditorBrowsable Never keeps it out of editor
    ''' completion lists.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode(),
     System.CodeDom.Compiler.GeneratedCode("PresentationBuildTasks", "10.0.9.0"),
     System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Public Sub Connect(connectionId As Integer, target As Object) Implements IComponentConnector.Connect
        ' The ids are tested one after another, so an id near the end, such as 524, is compared
        ' against every earlier branch before it matches. An id that no branch handles falls
        ' through to the last statement of the method.
        If connectionId = 3 Then
            ' The CType casts throw InvalidCastException if the element carrying this id is of
            ' another type. If an element's type changes in the layout, the cast here must change
            ' with it.
            Me.StudioVersionText = CType(target, System.Windows.Controls.TextBlock)
            ' Returning here leaves _contentLoaded untouched for a handled id. Without the Return,
            ' id 3 would be compared against every later branch, match none, and fall through to
            ' the closing assignment that sets _contentLoaded to True.
            Return
        End If
        If connectionId = 4 Then
            ' Only the field is set. The thumb gets no handler, and nothing in this method moves
            ' it, so any visual link between it and the three theme buttons (ids 5 to 7) is made
            ' by code that uses this field.
            Me.ThemeModeThumb = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 5 Then
            ' A RadioButton clears the other buttons in its group by itself. The group is its
            ' GroupName or, if none is set, its parent panel. No handler here has to uncheck the
            ' previous theme button, and each change raises Checked only on the button that
            ' becomes checked.
            Me.ThemeDarkButton = CType(target, System.Windows.Controls.RadioButton)
            ' Only Checked is wired, never Unchecked, so the handler runs for the button that
            ' becomes checked and not for the one being cleared. The cast to ToggleButton only
            ' names the class that declares Checked and changes nothing at run time. If the layout
            ' marks a button as checked, Checked can be raised while loading, before the other
            ' theme buttons are assigned, so the handler must cope with those fields being
            ' Nothing.
            AddHandler CType(Me.ThemeDarkButton, System.Windows.Controls.Primitives.ToggleButton).Checked, New System.Windows.RoutedEventHandler(AddressOf Me.ThemeModeButton_Checked)
            Return
        End If
        ' Checking a button that is already checked leaves IsChecked unchanged and raises no
        ' Checked. Setting IsChecked to True from code on the current choice therefore does not
        ' run ThemeModeButton_Checked a second time.
        If connectionId = 6 Then
            Me.ThemeSystemButton = CType(target, System.Windows.Controls.RadioButton)
            ' All three theme buttons share one handler, so it must tell the chosen mode from the
            ' sender rather than from a fixed field.
            AddHandler CType(Me.ThemeSystemButton, System.Windows.Controls.Primitives.ToggleButton).Checked, New System.Windows.RoutedEventHandler(AddressOf Me.ThemeModeButton_Checked)
            Return
        End If
        ' Setting IsChecked to True from code raises Checked just as a click does. Suppose code
        ' updates these buttons from StudioThemeModeComboBox (id 417) while that box's handler
        ' updates them back. The round trip still ends, because a value that does not change
        ' raises no further event.
        If connectionId = 7 Then
            Me.ThemeLightButton = CType(target, System.Windows.Controls.RadioButton)
            AddHandler CType(Me.ThemeLightButton, System.Windows.Controls.Primitives.ToggleButton).Checked, New System.Windows.RoutedEventHandler(AddressOf Me.ThemeModeButton_Checked)
            Return
        End If
        If connectionId = 8 Then
            ' Collapsed frees the banner's layout space, while Hidden keeps that space reserved.
            ' The banner and its text (id 9) are separate fields, so showing the banner and
            ' setting its message are two separate assignments for code that uses them.
            Me.LicenceComplianceBanner = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 9 Then
            Me.LicenceComplianceBannerText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        ' A ColumnDefinition's Width is a GridLength, not a Double. New GridLength(240) gives 240
        ' pixels, and New GridLength(1, GridUnitType.Star) gives a proportional share. ActualWidth
        ' reports the size the grid really laid out after measuring.
        If connectionId = 10 Then
            ' Column and row definitions are not visual elements. These fields only let code read
            ' or set the size of a grid track.
            Me.ScopePaneColumn = CType(target, System.Windows.Controls.ColumnDefinition)
            Return
        End If
        If connectionId = 11 Then
            ' Setting a definition's Width to New GridLength(0) takes away that column's space
            ' while its contents stay in the grid. A pane and its splitter can therefore be hidden
            ' by width alone.
            Me.ScopeSplitterColumn = CType(target, System.Windows.Controls.ColumnDefinition)
            Return
        End If
        If connectionId = 12 Then
            ' A GridSplitter dragged between two columns writes new Width values into the
            ' definitions on each side. A Width set on such a column from code is replaced by the
            ' next drag.
            Me.NotificationsSplitterColumn = CType(target, System.Windows.Controls.ColumnDefinition)
            Return
        End If
        If connectionId = 13 Then
            ' Star widths divide whatever fixed and Auto columns leave. With 800 pixels left over
            ' and columns of 3* and 1*, the grid gives 600 and 200 pixels.
            Me.NotificationsPaneColumn = CType(target, System.Windows.Controls.ColumnDefinition)
            Return
        End If
        If connectionId = 14 Then
            ' AddHandler appends a delegate, and nothing in this method removes one, so all five
            ' handlers below stay attached for the list's whole life. The first SizeChanged event
            ' has a PreviousSize of 0 by 0, which tells the first layout apart from later resizes.
            Me.RailList = CType(target, System.Windows.Controls.ListBox)
            ' If an item is preselected in the layout, SelectionChanged can fire while loading,
            ' before fields with higher ids such as ScopeList are assigned.
            AddHandler CType(Me.RailList, System.Windows.Controls.Primitives.Selector).SelectionChanged, New System.Windows.Controls.SelectionChangedEventHandler(AddressOf Me.RailList_SelectionChanged)
            ' Loaded is raised after the whole layout has been built and connected, so this
            ' handler may use any field set in this method.
            AddHandler CType(Me.RailList, System.Windows.FrameworkElement).Loaded, New System.Windows.RoutedEventHandler(AddressOf Me.RailList_Loaded)
            ' SizeChanged also fires on the first layout pass, not only on later resizes.
            AddHandler CType(Me.RailList, System.Windows.FrameworkElement).SizeChanged, New System.Windows.SizeChangedEventHandler(AddressOf Me.RailList_SizeChanged)
            ' The Preview event tunnels down from the window, so this handler runs before the
            ' list's own ScrollViewer consumes the wheel. Setting Handled there stops the list's
            ' own scroll.
            AddHandler CType(Me.RailList, System.Windows.UIElement).PreviewMouseWheel, New System.Windows.Input.MouseWheelEventHandler(AddressOf Me.RailList_PreviewMouseWheel)
            ' ListBox has no CLR event for scroll changes. ScrollChangedEvent is raised by the
            ' ScrollViewer inside the list's template and bubbles up, so the handler is attached
            ' through UIElement.AddHandler with the routed event. Because handledEventsToo is not
            ' passed, any ScrollChanged already marked handled further down does not reach this
            ' handler.
            CType(Me.RailList, System.Windows.UIElement).AddHandler(System.Windows.Controls.ScrollViewer.ScrollChangedEvent, New System.Windows.Controls.ScrollChangedEventHandler(AddressOf Me.RailList_ScrollChanged))
            ' Loaded is raised again whenever the list leaves and rejoins the visual tree, so
            ' RailList_Loaded can run more than once. The wheel handler's e.Delta is 120 per notch
            ' on a standard wheel, positive when rolled away from the user. One notch toward the
            ' user gives -120, and two quick notches can arrive together as -240.
            Return
        End If
        ' The test compares against the named constant MonitorAutoRefreshIntervalSeconds rather
        ' than a literal. The element bound here is whichever one carries that constant's value as
        ' its connection id. Changing the constant changes which element becomes
        ' RailOverflowTopIndicator. If its value equals an id tested above, that earlier branch
        ' returns first and this method never assigns the field.
        If connectionId = MonitorAutoRefreshIntervalSeconds Then
            ' Only the field is set, and nothing in this method shows or hides this border or its
            ' partner at id 16. ScrollChanged supplies the figures such a choice can use. Content
            ' hidden below the view is ExtentHeight minus ViewportHeight minus VerticalOffset, so
            ' 600, 400 and 150 leave 50 pixels below. VerticalOffset alone is the amount hidden
            ' above.
            Me.RailOverflowTopIndicator = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 16 Then
            ' When the extent is no taller than the viewport, say 300 against 400, the list cannot
            ' scroll and VerticalOffset stays 0. ScrollChanged is still raised on the first
            ' layout, with ExtentHeightChange and ViewportHeightChange carrying the initial sizes.
            Me.RailOverflowBottomIndicator = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 17 Then
            ' If ScopePaneColumn (id 10) has a fixed pixel Width, collapsing this border leaves an
            ' empty column of that width. A column sized Auto shrinks to fit once the border is
            ' Collapsed.
            Me.ScopePane = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 18 Then
            Me.ScopePaneTitleText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 19 Then
            Me.ScopePaneSubtitleText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 20 Then
            ' SelectionChanged is a bubbling routed event. A selector inside a scope item's
            ' template, such as a combo box, would therefore also raise
            ' ScopeList_SelectionChanged. e.OriginalSource tells which control's selection
            ' actually changed.
            Me.ScopeList = CType(target, System.Windows.Controls.ListBox)
            ' Selection set from code raises this handler just as a user click does.
            AddHandler CType(Me.ScopeList, System.Windows.Controls.Primitives.Selector).SelectionChanged, New System.Windows.Controls.SelectionChangedEventHandler(AddressOf Me.ScopeList_SelectionChanged)
            Return
        End If
        ' MenuItem.Click bubbles. If this item has sub-items, their clicks also reach
        ' AddGroupMenuItem_Click, with e.OriginalSource naming the item actually chosen. An item
        ' that has sub-items opens them instead of raising Click for itself.
        If connectionId = 21 Then
            ' This menu item has no field, so its handler can reach it only through the sender.
            AddHandler CType(target, System.Windows.Controls.MenuItem).Click, New System.Windows.RoutedEventHandler(AddressOf Me.AddGroupMenuItem_Click)
            Return
        End If
        If connectionId = 46 Then
            ' CollapsedScopeStrip and ScopePane (id 17) are separate elements. Showing one and
            ' hiding the other are two separate Visibility changes for code that holds both
            ' fields.
            Me.CollapsedScopeStrip = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 47 Then
            ' HorizontalChange in DragCompletedEventArgs is the total pointer movement over the
            ' whole drag. A press at x 200 released at x 260 gives 60, and a drag to the left
            ' gives a negative value.
            Me.ScopeSplitter = CType(target, System.Windows.Controls.GridSplitter)
            ' GridSplitter derives from Thumb, which declares DragStarted and DragCompleted. Each
            ' drag raises both once, and the DragDelta events in between are not handled here.
            AddHandler CType(Me.ScopeSplitter, System.Windows.Controls.Primitives.Thumb).DragStarted, New System.Windows.Controls.Primitives.DragStartedEventHandler(AddressOf Me.ScopeSplitter_DragStarted)
            ' DragCompletedEventArgs.Canceled is True when the drag ended by cancellation rather
            ' than by releasing the mouse. ScopeSplitter_DragCompleted can use it to tell an
            ' abandoned resize from a finished one.
            AddHandler CType(Me.ScopeSplitter, System.Windows.Controls.Primitives.Thumb).DragCompleted, New System.Windows.Controls.Primitives.DragCompletedEventHandler(AddressOf Me.ScopeSplitter_DragCompleted)
            ' MouseDoubleClick is declared on Control. A double-click on the splitter also presses
            ' and releases the thumb, so the drag handlers can run around this one.
            AddHandler CType(Me.ScopeSplitter, System.Windows.Controls.Control).MouseDoubleClick, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.ScopeSplitter_MouseDoubleClick)
            Return
        End If
        If connectionId = 48 Then
            ' Grid.SetRow and Grid.SetColumn move a child between cells from code. A row index
            ' past the last RowDefinition is clamped to the last row rather than rejected, so a
            ' wrong index misplaces the child without any error.
            Me.WorkspaceDockGrid = CType(target, System.Windows.Controls.Grid)
            Return
        End If
        If connectionId = 49 Then
            ' These rows size the bottom dock and the restore strip. Code that collapses or
            ' restores those areas works through these definitions.
            Me.BottomSplitterRow = CType(target, System.Windows.Controls.RowDefinition)
            Return
        End If
        If connectionId = 50 Then
            ' Star heights share what fixed and Auto rows leave. With 700 pixels left and rows of
            ' 3* and 1*, the rows get 525 and 175. Setting either to New GridLength(0) gives the
            ' other star row all 700.
            Me.BottomDockRow = CType(target, System.Windows.Controls.RowDefinition)
            Return
        End If
        If connectionId = 51 Then
            ' A row sized Auto shrinks to zero when all its content is Collapsed. If this row is
            ' Auto, hiding RestoreStrip (id 240) frees the space. With a fixed pixel Height, the
            ' row keeps its space whatever its content.
            Me.RestoreStripRow = CType(target, System.Windows.Controls.RowDefinition)
            Return
        End If
        If connectionId = 52 Then
            ' A Panel draws later children over earlier ones unless Panel.ZIndex says otherwise.
            ' Children that overlap in one cell of this grid show the last visible one on top.
            Me.WorkspaceContentGrid = CType(target, System.Windows.Controls.Grid)
            Return
        End If
        If connectionId = 53 Then
            Me.WorkspaceHeading = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 54 Then
            Me.WorkspaceSubheading = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 55 Then
            ' A horizontal StackPanel gives each child unlimited width. A TextBox inside one is
            ' only as wide as its own Width, MinWidth or content, and it is never stretched to
            ' fill the panel.
            Me.DeviceSearchPanel = CType(target, System.Windows.Controls.StackPanel)
            Return
        End If
        If connectionId = 56 Then
            ' Typing "abc" raises TextChanged three times, once per keystroke, while pasting "abc"
            ' raises it once. Any search started from each event therefore runs once per key.
            ' e.Changes lists what each event altered.
            Me.SearchBox = CType(target, System.Windows.Controls.TextBox)
            ' TextChanged fires for every change to Text, including text set from code, so
            ' assigning SearchBox.Text programmatically also runs the search handler.
            AddHandler CType(Me.SearchBox, System.Windows.Controls.Primitives.TextBoxBase).TextChanged, New System.Windows.Controls.TextChangedEventHandler(AddressOf Me.SearchBox_TextChanged)
            Return
        End If
        If connectionId = 57 Then
            Me.SecurityPostureHeaderPanel = CType(target, System.Windows.Controls.StackPanel)
            Return
        End If
        If connectionId = 58 Then
            Me.SecurityPostureGeneratedText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 59 Then
            ' A quick double-click raises Click twice, once per press and release, and a disabled
            ' button raises none. IsEnabled therefore decides whether a second refresh can be
            ' requested while an earlier one is still running.
            Me.SecurityPostureRefreshButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.SecurityPostureRefreshButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.SecurityPostureRefreshButton_Click)
            Return
        End If
        ' Like id 110 above, this branch matches on the value of a named constant,
        ' MonitorSparklineHistoryLimit. The element that becomes DashboardPanel is fixed by that
        ' constant. A change made to the constant for its own use moves this binding with it, and
        ' a value that no element carries leaves DashboardPanel unassigned here.
        If connectionId = MonitorSparklineHistoryLimit Then
            Me.DashboardPanel = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 61 Then
            Me.DashboardLastUpdatedText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 62 Then
            ' Suppose the popup (id 63) has StaysOpen set to False. A press on this button while
            ' the popup is open first closes it as an outside click. The Click that follows on
            ' release then reaches the handler with the popup already closed.
            Me.DashboardCardsButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.DashboardCardsButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.DashboardCardsButton_Click)
            Return
        End If
        If connectionId = 63 Then
            ' A Popup shows its child in a separate top-level window, so the card picker is not
            ' clipped by the window's layout. IsOpen is its only switch. With StaysOpen at its
            ' default of True, the popup stays open until code sets IsOpen to False.
            Me.DashboardCardsPopup = CType(target, System.Windows.Controls.Primitives.Popup)
            Return
        End If
        ' Here the id is again the value of a named constant, ScanResultFlushBatchSize. If that
        ' value equals the value behind MonitorAutoRefreshIntervalSeconds or
        ' MonitorSparklineHistoryLimit, or any id tested earlier, the earlier branch takes it and
        ' DashboardCardPickerItems stays Nothing.
        If connectionId = ScanResultFlushBatchSize Then
            ' An ItemsControl is filled either through Items or through ItemsSource, not both.
            ' Adding to Items while ItemsSource is set throws InvalidOperationException.
            Me.DashboardCardPickerItems = CType(target, System.Windows.Controls.ItemsControl)
            Return
        End If
        If connectionId = 66 Then
            ' The reset button has no field and is reachable only as the sender of its Click.
            AddHandler CType(CType(target, System.Windows.Controls.Button), System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.DashboardCardsResetButton_Click)
            Return
        End If
        If connectionId = 67 Then
            ' With Rows and Columns left at 0, a UniformGrid skips Collapsed children and uses the
            ' ceiling of the square root of the remaining count as its column count. For example,
            ' 7 visible cards give 3 columns and 3 rows. Hiding two leaves 5 cards in 3 columns
            ' and 2 rows.
            Me.DashboardOperationalCardsPanel = CType(target, System.Windows.Controls.Primitives.UniformGrid)
            Return
        End If
        If connectionId = 68 Then
            ' Click is also raised from the keyboard, by Space or Enter while the card has focus.
            ' The metric texts connected after it are TextBlocks, which take no focus, so they can
            ' be used only with the mouse.
            Me.DashboardEstateCard = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.DashboardEstateCard, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.DashboardEstateCard_Click)
            Return
        End If
        If connectionId = 69 Then
            Me.DashboardDevicesTotalText = CType(target, System.Windows.Controls.TextBlock)
            ' TextBlock has no Click event, so these metric texts use MouseLeftButtonUp. Each has
            ' a handler of its own, separate from the Click handler of its card button.
            AddHandler CType(Me.DashboardDevicesTotalText, System.Windows.UIElement).MouseLeftButtonUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.DashboardDevicesTotalText_MouseLeftButtonUp)
            Return
        End If
        If connectionId = 70 Then
            Me.DashboardEstateDonut = CType(target, Alverix.Studio.Controls.DashboardDonutChart)
            Return
        End If
        If connectionId = 71 Then
            ' A ProgressBar fills by (Value - Minimum) / (Maximum - Minimum). With Minimum 0,
            ' Maximum 40 and Value 30, the bar is 75% full. Value is coerced into that range, so
            ' with the defaults of 0 and 100, a Value of 130 shows as full.
            Me.DashboardDevicesOnlineBar = CType(target, System.Windows.Controls.ProgressBar)
            Return
        End If
        If connectionId = 72 Then
            Me.DashboardDevicesOnlineText = CType(target, System.Windows.Controls.TextBlock)
            ' MouseLeftButtonUp fires on the element under the pointer at release, unless another
            ' element holds mouse capture, and no matching press is required. A drag that starts
            ' elsewhere and ends over this text therefore also runs its handler. A Button's Click
            ' would not fire in that case.
            AddHandler CType(Me.DashboardDevicesOnlineText, System.Windows.UIElement).MouseLeftButtonUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.DashboardDevicesOnlineText_MouseLeftButtonUp)
            Return
        End If
        If connectionId = 73 Then
            Me.DashboardDevicesOfflineText = CType(target, System.Windows.Controls.TextBlock)
            ' Ids 69 and 72 to 76 each have a handler of their own, one per metric. The security
            ' posture texts (ids 121 to 125) differ: they share a single handler.
            AddHandler CType(Me.DashboardDevicesOfflineText, System.Windows.UIElement).MouseLeftButtonUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.DashboardDevicesOfflineText_MouseLeftButtonUp)
            Return
        End If
        If connectionId = 74 Then
            Me.DashboardDevicesUnknownText = CType(target, System.Windows.Controls.TextBlock)
            AddHandler CType(Me.DashboardDevicesUnknownText, System.Windows.UIElement).MouseLeftButtonUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.DashboardDevicesUnknownText_MouseLeftButtonUp)
            Return
        End If
        If connectionId = 75 Then
            Me.DashboardDevicesStaleText = CType(target, System.Windows.Controls.TextBlock)
            AddHandler CType(Me.DashboardDevicesStaleText, System.Windows.UIElement).MouseLeftButtonUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.DashboardDevicesStaleText_MouseLeftButtonUp)
            Return
        End If
        If connectionId = 76 Then
            Me.DashboardDevicesRecentText = CType(target, System.Windows.Controls.TextBlock)
            AddHandler CType(Me.DashboardDevicesRecentText, System.Windows.UIElement).MouseLeftButtonUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.DashboardDevicesRecentText_MouseLeftButtonUp)
            Return
        End If
        If connectionId = 77 Then
            Me.DashboardMonitorCard = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.DashboardMonitorCard, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.DashboardMonitorCard_Click)
            Return
        End If
        If connectionId = 78 Then
            Me.DashboardMonitorsTotalText = CType(target, System.Windows.Controls.TextBlock)
            AddHandler CType(Me.DashboardMonitorsTotalText, System.Windows.UIElement).MouseLeftButtonUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.DashboardMonitorsTotalText_MouseLeftButtonUp)
            Return
        End If
        If connectionId = 79 Then
            ' Unlike the monitor count texts around it, the availability text gets no handler, so
            ' clicking it runs nothing.
            Me.DashboardMonitorAvailabilityText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 80 Then
            Me.DashboardMonitorDonut = CType(target, Alverix.Studio.Controls.DashboardDonutChart)
            Return
        End If
        If connectionId = 81 Then
            ' Value is a Double. In Visual Basic, dividing two Integer counts with / already
            ' yields a Double, so 30 healthy out of 40 gives 0.75. A bar whose Maximum is 100
            ' needs that scaled to 75.
            Me.DashboardMonitorsHealthyBar = CType(target, System.Windows.Controls.ProgressBar)
            Return
        End If
        If connectionId = 82 Then
            Me.DashboardMonitorsUpText = CType(target, System.Windows.Controls.TextBlock)
            AddHandler CType(Me.DashboardMonitorsUpText, System.Windows.UIElement).MouseLeftButtonUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.DashboardMonitorsUpText_MouseLeftButtonUp)
            Return
        End If
        If connectionId = 83 Then
            Me.DashboardMonitorsWarningText = CType(target, System.Windows.Controls.TextBlock)
            AddHandler CType(Me.DashboardMonitorsWarningText, System.Windows.UIElement).MouseLeftButtonUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.DashboardMonitorsWarningText_MouseLeftButtonUp)
            Return
        End If
        If connectionId = 84 Then
            Me.DashboardMonitorsDownText = CType(target, System.Windows.Controls.TextBlock)
            AddHandler CType(Me.DashboardMonitorsDownText, System.Windows.UIElement).MouseLeftButtonUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.DashboardMonitorsDownText_MouseLeftButtonUp)
            Return
        End If
        If connectionId = 85 Then
            Me.DashboardMonitorsPausedText = CType(target, System.Windows.Controls.TextBlock)
            AddHandler CType(Me.DashboardMonitorsPausedText, System.Windows.UIElement).MouseLeftButtonUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.DashboardMonitorsPausedText_MouseLeftButtonUp)
            Return
        End If
        If connectionId = 86 Then
            Me.DashboardAlertsCard = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.DashboardAlertsCard, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.DashboardAlertsCard_Click)
            Return
        End If
        If connectionId = 87 Then
            Me.DashboardAlertsActiveText = CType(target, System.Windows.Controls.TextBlock)
            AddHandler CType(Me.DashboardAlertsActiveText, System.Windows.UIElement).MouseLeftButtonUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.DashboardAlertsActiveText_MouseLeftButtonUp)
            Return
        End If
        If connectionId = 88 Then
            ' With IsIndeterminate True, a ProgressBar ignores Value and shows a moving pattern. A
            ' bar switched to indeterminate and back keeps the Value it had before.
            Me.DashboardAlertsCriticalBar = CType(target, System.Windows.Controls.ProgressBar)
            Return
        End If
        If connectionId = 89 Then
            Me.DashboardAlertsUnackText = CType(target, System.Windows.Controls.TextBlock)
            AddHandler CType(Me.DashboardAlertsUnackText, System.Windows.UIElement).MouseLeftButtonUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.DashboardAlertsUnackText_MouseLeftButtonUp)
            Return
        End If
        If connectionId = 90 Then
            Me.DashboardAlertsWarningText = CType(target, System.Windows.Controls.TextBlock)
            AddHandler CType(Me.DashboardAlertsWarningText, System.Windows.UIElement).MouseLeftButtonUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.DashboardAlertsWarningText_MouseLeftButtonUp)
            Return
        End If
        If connectionId = 91 Then
            Me.DashboardAlertsDownText = CType(target, System.Windows.Controls.TextBlock)
            AddHandler CType(Me.DashboardAlertsDownText, System.Windows.UIElement).MouseLeftButtonUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.DashboardAlertsDownText_MouseLeftButtonUp)
            Return
        End If
        If connectionId = 92 Then
            Me.DashboardTasksCard = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.DashboardTasksCard, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.DashboardTasksCard_Click)
            Return
        End If
        If connectionId = 93 Then
            Me.DashboardTasksRunningText = CType(target, System.Windows.Controls.TextBlock)
            AddHandler CType(Me.DashboardTasksRunningText, System.Windows.UIElement).MouseLeftButtonUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.DashboardTasksRunningText_MouseLeftButtonUp)
            Return
        End If
        If connectionId = 94 Then
            ' Only the field is set for the success-rate text, so clicking it runs nothing.
            Me.DashboardTasksSuccessRateText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 95 Then
            ' RangeBase rejects NaN and infinity for Value with an ArgumentException. In Double
            ' arithmetic, 0 / 0 is NaN, so a rate computed with no finished tasks cannot be
            ' assigned to this bar as it stands.
            Me.DashboardTasksSuccessBar = CType(target, System.Windows.Controls.ProgressBar)
            Return
        End If
        If connectionId = 96 Then
            Me.DashboardTasksPendingText = CType(target, System.Windows.Controls.TextBlock)
            AddHandler CType(Me.DashboardTasksPendingText, System.Windows.UIElement).MouseLeftButtonUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.DashboardTasksPendingText_MouseLeftButtonUp)
            Return
        End If
        If connectionId = 97 Then
            Me.DashboardTasksSuccessText = CType(target, System.Windows.Controls.TextBlock)
            AddHandler CType(Me.DashboardTasksSuccessText, System.Windows.UIElement).MouseLeftButtonUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.DashboardTasksSuccessText_MouseLeftButtonUp)
            Return
        End If
        If connectionId = 98 Then
            Me.DashboardTasksFailedText = CType(target, System.Windows.Controls.TextBlock)
            AddHandler CType(Me.DashboardTasksFailedText, System.Windows.UIElement).MouseLeftButtonUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.DashboardTasksFailedText_MouseLeftButtonUp)
            Return
        End If
        If connectionId = 99 Then
            Me.DashboardTasksCancelledText = CType(target, System.Windows.Controls.TextBlock)
            AddHandler CType(Me.DashboardTasksCancelledText, System.Windows.UIElement).MouseLeftButtonUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.DashboardTasksCancelledText_MouseLeftButtonUp)
            Return
        End If
        If connectionId = 100 Then
            ' The card's Click and the clicks on its metric texts (ids 101, 102, 104, 106, 107 and
            ' 108) run different handlers. A click on the card's background and a click on a
            ' metric can therefore lead to different results.
            Me.DashboardInventoryCard = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.DashboardInventoryCard, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.DashboardInventoryCard_Click)
            Return
        End If
        If connectionId = 101 Then
            Me.DashboardInventoryCoverageText = CType(target, System.Windows.Controls.TextBlock)
            AddHandler CType(Me.DashboardInventoryCoverageText, System.Windows.UIElement).MouseLeftButtonUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.DashboardInventoryCoverageText_MouseLeftButtonUp)
            Return
        End If
        If connectionId = 102 Then
            Me.DashboardInventoryHardwareLabelText = CType(target, System.Windows.Controls.TextBlock)
            AddHandler CType(Me.DashboardInventoryHardwareLabelText, System.Windows.UIElement).MouseLeftButtonUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.DashboardInventoryHardwareLabelText_MouseLeftButtonUp)
            Return
        End If
        If connectionId = 103 Then
            ' The hardware bar here and the software bar at id 105 are separate ProgressBars with
            ' separate values. Each has its own Maximum, so equal Values can show different fills.
            Me.DashboardInventoryHardwareBar = CType(target, System.Windows.Controls.ProgressBar)
            Return
        End If
        If connectionId = 104 Then
            Me.DashboardInventorySoftwareLabelText = CType(target, System.Windows.Controls.TextBlock)
            AddHandler CType(Me.DashboardInventorySoftwareLabelText, System.Windows.UIElement).MouseLeftButtonUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.DashboardInventorySoftwareLabelText_MouseLeftButtonUp)
            Return
        End If
        If connectionId = 105 Then
            Me.DashboardInventorySoftwareBar = CType(target, System.Windows.Controls.ProgressBar)
            Return
        End If
        If connectionId = 106 Then
            Me.DashboardInventoryHardwareMissingText = CType(target, System.Windows.Controls.TextBlock)
            AddHandler CType(Me.DashboardInventoryHardwareMissingText, System.Windows.UIElement).MouseLeftButtonUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.DashboardInventoryHardwareMissingText_MouseLeftButtonUp)
            Return
        End If
        If connectionId = 107 Then
            Me.DashboardInventorySoftwareMissingText = CType(target, System.Windows.Controls.TextBlock)
            AddHandler CType(Me.DashboardInventorySoftwareMissingText, System.Windows.UIElement).MouseLeftButtonUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.DashboardInventorySoftwareMissingText_MouseLeftButtonUp)
            Return
        End If
        If connectionId = 108 Then
            Me.DashboardInventoryStaleText = CType(target, System.Windows.Controls.TextBlock)
            AddHandler CType(Me.DashboardInventoryStaleText, System.Windows.UIElement).MouseLeftButtonUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.DashboardInventoryStaleText_MouseLeftButtonUp)
            Return
        End If
        If connectionId = 109 Then
            ' Like the other dashboard cards, this one raises Click on release by default.
            ' Pressing on the card and releasing outside it raises no Click.
            Me.DashboardWatchedObjectsCard = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.DashboardWatchedObjectsCard, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.DashboardWatchedObjectsCard_Click)
            Return
        End If
        If connectionId = 110 Then
            ' The watched devices and watched users donuts (ids 110 and 112) each have their own
            ' text (ids 111 and 113) and no handlers. If they sit inside the card, a press on them
            ' captures the mouse for the card, and the card's Click runs.
            Me.DashboardWatchedDevicesDonut = CType(target, Alverix.Studio.Controls.DashboardDonutChart)
            Return
        End If
        If connectionId = 111 Then
            Me.DashboardWatchedDevicesText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 112 Then
            Me.DashboardWatchedUsersDonut = CType(target, Alverix.Studio.Controls.DashboardDonutChart)
            Return
        End If
        If connectionId = 113 Then
            Me.DashboardWatchedUsersText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 114 Then
            Me.DashboardScanCard = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.DashboardScanCard, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.DashboardScanCard_Click)
            Return
        End If
        If connectionId = 115 Then
            Me.DashboardScanPrimaryText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 116 Then
            Me.DashboardScanSecondaryText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 117 Then
            Me.DashboardSecurityPostureCard = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.DashboardSecurityPostureCard, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.DashboardSecurityPostureCard_Click)
            Return
        End If
        If connectionId = 118 Then
            Me.DashboardSecurityPostureStateText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 119 Then
            Me.DashboardSecurityPostureSubtext = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 120 Then
            Me.DashboardSecurityPostureDonut = CType(target, Alverix.Studio.Controls.DashboardDonutChart)
            Return
        End If
        If connectionId = 121 Then
            Me.DashboardSecurityPostureCriticalText = CType(target, System.Windows.Controls.TextBlock)
            ' The five posture metric texts, ids 121 to 125, share one handler, so it must tell
            ' from the sender which metric was clicked.
            AddHandler CType(Me.DashboardSecurityPostureCriticalText, System.Windows.UIElement).MouseLeftButtonUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.DashboardSecurityPostureMetric_MouseLeftButtonUp)
            Return
        End If
        If connectionId = 122 Then
            Me.DashboardSecurityPostureAtRiskText = CType(target, System.Windows.Controls.TextBlock)
            AddHandler CType(Me.DashboardSecurityPostureAtRiskText, System.Windows.UIElement).MouseLeftButtonUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.DashboardSecurityPostureMetric_MouseLeftButtonUp)
            Return
        End If
        If connectionId = 123 Then
            Me.DashboardSecurityPostureAttentionText = CType(target, System.Windows.Controls.TextBlock)
            AddHandler CType(Me.DashboardSecurityPostureAttentionText, System.Windows.UIElement).MouseLeftButtonUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.DashboardSecurityPostureMetric_MouseLeftButtonUp)
            Return
        End If
        If connectionId = 124 Then
            Me.DashboardSecurityPostureUnknownText = CType(target, System.Windows.Controls.TextBlock)
            AddHandler CType(Me.DashboardSecurityPostureUnknownText, System.Windows.UIElement).MouseLeftButtonUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.DashboardSecurityPostureMetric_MouseLeftButtonUp)
            Return
        End If
        If connectionId = 125 Then
            Me.DashboardSecurityPostureHealthyText = CType(target, System.Windows.Controls.TextBlock)
            AddHandler CType(Me.DashboardSecurityPostureHealthyText, System.Windows.UIElement).MouseLeftButtonUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.DashboardSecurityPostureMetric_MouseLeftButtonUp)
            Return
        End If
        If connectionId = 126 Then
            Me.DashboardSecurityPostureFindingsText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 127 Then
            Me.DashboardSecurityPostureTopIssueText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 128 Then
            Me.DashboardEstateInsightsCards = CType(target, System.Windows.Controls.ItemsControl)
            Return
        End If
        If connectionId = 129 Then
            ' Collapsed removes an element from both layout and hit testing, while Opacity 0
            ' leaves it catching clicks. An unavailable panel laid over the dashboard must be
            ' Collapsed, not just transparent, to let clicks reach what is beneath.
            Me.DashboardUnavailablePanel = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 130 Then
            Me.DashboardUnavailableTitleText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 131 Then
            Me.DashboardUnavailableBodyText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 132 Then
            Me.DeviceWorkspacePanel = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 133 Then
            ' A DockPanel with LastChildFill, which is True by default, stretches its last child
            ' over the remaining space. The element added last decides which part of the filter
            ' row grows with the window.
            Me.WatchedObjectsFilterPanel = CType(target, System.Windows.Controls.DockPanel)
            Return
        End If
        If connectionId = 134 Then
            Me.WatchedObjectsFilterBox = CType(target, System.Windows.Controls.ComboBox)
            ' When the choice moves from one filter to another, e.AddedItems and e.RemovedItems
            ' each hold one item. The first selection made during loading has an empty
            ' RemovedItems, since nothing was selected before.
            AddHandler CType(Me.WatchedObjectsFilterBox, System.Windows.Controls.Primitives.Selector).SelectionChanged, New System.Windows.Controls.SelectionChangedEventHandler(AddressOf Me.WatchedObjectsFilterBox_SelectionChanged)
            Return
        End If
        If connectionId = 135 Then
            ' DeviceGrid gets no SelectionChanged handler here, so code that needs the chosen rows
            ' reads SelectedItems when it runs. With several rows selected, SelectedItem is only
            ' the first one in the selection.
            Me.DeviceGrid = CType(target, System.Windows.Controls.DataGrid)
            ' MouseDoubleClick is raised for a double-click anywhere on the grid, including
            ' headers and empty space below the rows, so the handler must check that a row was
            ' hit.
            AddHandler CType(Me.DeviceGrid, System.Windows.Controls.Control).MouseDoubleClick, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.DeviceGrid_MouseDoubleClick)
            ' The tunnelling right-button event runs before the grid's own mouse handling and
            ' before its context menu opens on release. The handler can therefore act on the row
            ' under the pointer before the menu is shown.
            AddHandler CType(Me.DeviceGrid, System.Windows.UIElement).PreviewMouseRightButtonDown, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.DeviceGrid_PreviewMouseRightButtonDown)
            Return
        End If
        If connectionId = 136 Then
            ' Opened is raised every time the menu is shown, so work done in this handler repeats
            ' on each opening rather than running once.
            AddHandler CType(target, System.Windows.Controls.ContextMenu).Opened, New System.Windows.RoutedEventHandler(AddressOf Me.DeviceGridContextMenu_Opened)
            Return
        End If
        If connectionId = 137 Then
            ' Only the field is set. The restricted-mode entry has no Click handler, so choosing
            ' it raises Click with nothing listening.
            Me.DeviceGridRestrictedModeMenuItem = CType(target, System.Windows.Controls.MenuItem)
            Return
        End If
        If connectionId = 138 Then
            ' A Separator stays visible even when every item around it is Collapsed. It needs its
            ' own Visibility change along with the items it divides.
            Me.DeviceGridRestrictedModeSeparator = CType(target, System.Windows.Controls.Separator)
            Return
        End If
        If connectionId = 139 Then
            ' A ContextMenu lives in its own popup, outside the grid's visual tree. A handler for
            ' these items cannot walk up to DeviceGrid through visual parents. It reaches the grid
            ' through this class's fields or through the menu's PlacementTarget.
            Me.DeviceGridApproveMenuItem = CType(target, System.Windows.Controls.MenuItem)
            ' MenuItem declares Click itself, so no cast to a base type is needed before
            ' attaching.
            AddHandler Me.DeviceGridApproveMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.ApproveSelectedDevicesMenuItem_Click)
            Return
        End If
        If connectionId = 140 Then
            Me.DeviceGridApproveAsRebuildMenuItem = CType(target, System.Windows.Controls.MenuItem)
            ' MenuItem.Click is raised for a mouse click, for Enter on the highlighted item and
            ' for the item's access key. Each handler here runs the same way whatever input chose
            ' the item.
            AddHandler Me.DeviceGridApproveAsRebuildMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.ApproveSelectedDeviceAsRebuildMenuItem_Click)
            Return
        End If
        If connectionId = 141 Then
            Me.DeviceGridRejectMenuItem = CType(target, System.Windows.Controls.MenuItem)
            ' Approve (id 139), approve as rebuild (id 140) and reject (id 141) each have a
            ' separate handler. Nothing in this method makes them mutually exclusive or enables
            ' them according to the selection.
            AddHandler Me.DeviceGridRejectMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.RejectSelectedDevicesMenuItem_Click)
            Return
        End If
        If connectionId = 142 Then
            Me.DeviceGridApprovalSeparator = CType(target, System.Windows.Controls.Separator)
            Return
        End If
        If connectionId = 143 Then
            ' Only the field is set. A MenuItem whose Items are filled becomes a submenu header
            ' and opens its items instead of raising Click. Every item placed under it therefore
            ' needs a handler of its own.
            Me.DeviceGridAddToGroupMenuItem = CType(target, System.Windows.Controls.MenuItem)
            Return
        End If
        If connectionId = 144 Then
            ' The remove-from-group item is bound the same way, with a field and no handler.
            Me.DeviceGridRemoveFromGroupMenuItem = CType(target, System.Windows.Controls.MenuItem)
            Return
        End If
        If connectionId = 145 Then
            Me.DeviceGridManageGroupsMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.DeviceGridManageGroupsMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.ManageDeviceGroupsMenuItem_Click)
            Return
        End If
        If connectionId = 146 Then
            Me.DeviceGridGroupsSeparator = CType(target, System.Windows.Controls.Separator)
            Return
        End If
        If connectionId = 147 Then
            Me.DeviceGridAddToMonitorMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.DeviceGridAddToMonitorMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.AddSelectedDevicesToMonitorMenuItem_Click)
            Return
        End If
        If connectionId = 148 Then
            Me.DeviceGridMonitorSeparator = CType(target, System.Windows.Controls.Separator)
            Return
        End If
        If connectionId = 149 Then
            Me.DeviceGridSendFileMenuItem = CType(target, System.Windows.Controls.MenuItem)
            ' Ids 149 to 152 and 154 to 161 each get both a field and a Click handler. Each field
            ' lets code hide or disable its own item.
            AddHandler Me.DeviceGridSendFileMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.SendFileMenuItem_Click)
            Return
        End If
        If connectionId = 150 Then
            Me.DeviceGridSendMessageMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.DeviceGridSendMessageMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.SendMessageMenuItem_Click)
            Return
        End If
        If connectionId = 151 Then
            Me.DeviceGridRemoteExecuteMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.DeviceGridRemoteExecuteMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.RemoteExecuteSelectedDeviceMenuItem_Click)
            Return
        End If
        If connectionId = 152 Then
            Me.DeviceGridRefreshInventoryMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.DeviceGridRefreshInventoryMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.RefreshInventorySelectedDevicesMenuItem_Click)
            Return
        End If
        If connectionId = 153 Then
            ' Unlike the items connected around it, the tools item gets no handler; ids 154 to
            ' 161, connected after it, each get their own. Because MenuItem.Click bubbles, a
            ' handler later attached here would also run for clicks on any item nested under this
            ' one.
            Me.DeviceGridToolsMenuItem = CType(target, System.Windows.Controls.MenuItem)
            Return
        End If
        If connectionId = 154 Then
            Me.DeviceGridRenameDeviceMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.DeviceGridRenameDeviceMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.RenameSelectedDeviceMenuItem_Click)
            Return
        End If
        If connectionId = 155 Then
            Me.DeviceGridWindowsUpdateScanMenuItem = CType(target, System.Windows.Controls.MenuItem)
            ' The Windows Update scan and install items (ids 155 and 156) are separate items with
            ' separate handlers. Enabling or hiding one does not affect the other.
            AddHandler Me.DeviceGridWindowsUpdateScanMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.DeviceGridWindowsUpdateScanMenuItem_Click)
            Return
        End If
        If connectionId = 156 Then
            Me.DeviceGridWindowsUpdateInstallMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.DeviceGridWindowsUpdateInstallMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.DeviceGridWindowsUpdateInstallMenuItem_Click)
            Return
        End If
        If connectionId = 157 Then
            Me.DeviceGridSpeedTestMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.DeviceGridSpeedTestMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.SpeedTestSelectedDeviceMenuItem_Click)
            Return
        End If
        If connectionId = 158 Then
            Me.DeviceGridClearPrintQueueMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.DeviceGridClearPrintQueueMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.ClearPrintQueueSelectedDevicesMenuItem_Click)
            Return
        End If
        If connectionId = 159 Then
            Me.DeviceGridFlushDnsCacheMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.DeviceGridFlushDnsCacheMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.FlushDnsCacheSelectedDevicesMenuItem_Click)
            Return
        End If
        If connectionId = 160 Then
            Me.DeviceGridRenewDhcpLeaseMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.DeviceGridRenewDhcpLeaseMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.RenewDhcpLeaseSelectedDevicesMenuItem_Click)
            Return
        End If
        If connectionId = 161 Then
            Me.DeviceGridConnectCShareMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.DeviceGridConnectCShareMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.ConnectCShareSelectedDeviceMenuItem_Click)
            Return
        End If
        If connectionId = 162 Then
            ' Only the field is set for the external tools item. It has no handler, like the tools
            ' item at id 153.
            Me.DeviceGridExternalToolsMenuItem = CType(target, System.Windows.Controls.MenuItem)
            Return
        End If
        If connectionId = 163 Then
            Me.DeviceGridSendFileSeparator = CType(target, System.Windows.Controls.Separator)
            Return
        End If
        If connectionId = 164 Then
            Me.DeviceGridRebootMenuItem = CType(target, System.Windows.Controls.MenuItem)
            ' Nothing in this method asks for confirmation before
            ' RebootSelectedDevicesMenuItem_Click runs. Reboot, shutdown, logout and lock (ids 164
            ' to 167) each raise Click as soon as they are chosen.
            AddHandler Me.DeviceGridRebootMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.RebootSelectedDevicesMenuItem_Click)
            Return
        End If
        If connectionId = 165 Then
            Me.DeviceGridShutdownMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.DeviceGridShutdownMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.ShutdownSelectedDevicesMenuItem_Click)
            Return
        End If
        If connectionId = 166 Then
            Me.DeviceGridLogoutMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.DeviceGridLogoutMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.LogoutSelectedDevicesMenuItem_Click)
            Return
        End If
        If connectionId = 167 Then
            Me.DeviceGridLockDeviceMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.DeviceGridLockDeviceMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.LockSelectedDevicesMenuItem_Click)
            Return
        End If
        If connectionId = 168 Then
            Me.DeviceGridPowerSeparator = CType(target, System.Windows.Controls.Separator)
            Return
        End If
        If connectionId = 169 Then
            Me.DeviceGridWakeMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.DeviceGridWakeMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.WakeSelectedDevicesMenuItem_Click)
            Return
        End If
        If connectionId = 170 Then
            Me.DeviceGridWakeSeparator = CType(target, System.Windows.Controls.Separator)
            Return
        End If
        If connectionId = 171 Then
            Me.DeviceGridRemoveWatchedUserMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.DeviceGridRemoveWatchedUserMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.RemoveSelectedWatchedUsersMenuItem_Click)
            Return
        End If
        If connectionId = 172 Then
            Me.DeviceGridDeleteDeviceMenuItem = CType(target, System.Windows.Controls.MenuItem)
            ' Removing an item from a collection that raises change notifications, such as an
            ' ObservableCollection bound as the grid's source, removes its row at once. With a
            ' plain List as the source, the row stays until the source is set again.
            AddHandler Me.DeviceGridDeleteDeviceMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.DeleteSelectedDeviceMenuItem_Click)
            Return
        End If
        If connectionId = 173 Then
            Me.DeviceGridPropertiesMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.DeviceGridPropertiesMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.DeviceGridPropertiesMenuItem_Click)
            Return
        End If
        If connectionId = 174 Then
            Me.DeviceEmptyStateText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 175 Then
            Me.ActiveTasksPanel = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 176 Then
            Me.ActiveTaskFilterBox = CType(target, System.Windows.Controls.ComboBox)
            ' If the layout preselects a filter, this handler can run while loading, before
            ' ActiveTasksGrid and the later fields are assigned.
            AddHandler CType(Me.ActiveTaskFilterBox, System.Windows.Controls.Primitives.Selector).SelectionChanged, New System.Windows.Controls.SelectionChangedEventHandler(AddressOf Me.ActiveTaskFilterBox_SelectionChanged)
            Return
        End If
        If connectionId = 177 Then
            Me.ActiveTasksGrid = CType(target, System.Windows.Controls.DataGrid)
            ' ActiveTasksGrid and ActiveTasksPaneGrid (id 236) share these four handlers. Each
            ' handler must work on the grid passed as sender, not on either field.
            AddHandler CType(Me.ActiveTasksGrid, System.Windows.Controls.Control).MouseDoubleClick, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.ActiveTasksGrid_MouseDoubleClick)
            ' PreviewKeyDown runs before the grid's own key handling, such as Enter moving to the
            ' next row. Keys the handler marks as handled never reach the grid.
            AddHandler CType(Me.ActiveTasksGrid, System.Windows.UIElement).PreviewKeyDown, New System.Windows.Input.KeyEventHandler(AddressOf Me.ActiveTasksGrid_PreviewKeyDown)
            AddHandler CType(Me.ActiveTasksGrid, System.Windows.UIElement).PreviewMouseRightButtonDown, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.ActiveTasksGrid_PreviewMouseRightButtonDown)
            ' Both the right-button down and the up event are handled. The down event runs before
            ' the grid's own selection handling, and the up event runs before the context menu
            ' opens on release.
            AddHandler CType(Me.ActiveTasksGrid, System.Windows.UIElement).PreviewMouseRightButtonUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.ActiveTasksGrid_PreviewMouseRightButtonUp)
            Return
        End If
        If connectionId = 178 Then
            ' ActiveTasksEmptyStateText and ActiveTasksPaneEmptyStateText (id 237) are separate
            ' texts for the two task grids. Updating one leaves the other as it was.
            Me.ActiveTasksEmptyStateText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 179 Then
            Me.MonitorWorkspacePanel = CType(target, System.Windows.Controls.Grid)
            Return
        End If
        If connectionId = 180 Then
            Me.MonitorStatusFilterBox = CType(target, System.Windows.Controls.ComboBox)
            ' The status, check type and source filters share MonitorFilter_Changed, so the
            ' handler cannot assume which filter changed unless it inspects the sender. They are
            ' connected in the order 180, 181, 182. A preselected item in the first box can
            ' therefore raise the handler while the other two fields are still Nothing.
            AddHandler CType(Me.MonitorStatusFilterBox, System.Windows.Controls.Primitives.Selector).SelectionChanged, New System.Windows.Controls.SelectionChangedEventHandler(AddressOf Me.MonitorFilter_Changed)
            Return
        End If
        If connectionId = 181 Then
            ' Setting all three filter boxes from code raises MonitorFilter_Changed once for each
            ' box whose selection actually changes. Resetting all three can run the handler three
            ' times, and a box already on the target item adds no run.
            Me.MonitorCheckTypeFilterBox = CType(target, System.Windows.Controls.ComboBox)
            AddHandler CType(Me.MonitorCheckTypeFilterBox, System.Windows.Controls.Primitives.Selector).SelectionChanged, New System.Windows.Controls.SelectionChangedEventHandler(AddressOf Me.MonitorFilter_Changed)
            Return
        End If
        If connectionId = 182 Then
            Me.MonitorSourceFilterBox = CType(target, System.Windows.Controls.ComboBox)
            AddHandler CType(Me.MonitorSourceFilterBox, System.Windows.Controls.Primitives.Selector).SelectionChanged, New System.Windows.Controls.SelectionChangedEventHandler(AddressOf Me.MonitorFilter_Changed)
            Return
        End If
        If connectionId = 183 Then
            Me.MonitorSearchBox = CType(target, System.Windows.Controls.TextBox)
            ' Like the device search box, this one raises TextChanged for text set from code as
            ' well as for typing.
            AddHandler CType(Me.MonitorSearchBox, System.Windows.Controls.Primitives.TextBoxBase).TextChanged, New System.Windows.Controls.TextChangedEventHandler(AddressOf Me.MonitorSearchBox_TextChanged)
            Return
        End If
        If connectionId = 184 Then
            Me.MonitorFilteredCountText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 185 Then
            ' Clear on Items throws InvalidOperationException while ItemsSource is set. Setting
            ' ItemsSource to Nothing first hands the control back to its Items collection.
            Me.MonitorSummaryCards = CType(target, System.Windows.Controls.ItemsControl)
            Return
        End If
        If connectionId = 186 Then
            ' A combo box or other selector inside a grid cell raises a SelectionChanged that
            ' bubbles up to this grid. MonitorTargetsGrid_SelectionChanged can therefore run for a
            ' cell's change as well as a row's. Comparing e.OriginalSource with the grid tells
            ' them apart.
            Me.MonitorTargetsGrid = CType(target, System.Windows.Controls.DataGrid)
            ' Removing the selected target from the grid's items also raises SelectionChanged,
            ' with no added items. The handler must therefore allow for no selection.
            AddHandler CType(Me.MonitorTargetsGrid, System.Windows.Controls.Primitives.Selector).SelectionChanged, New System.Windows.Controls.SelectionChangedEventHandler(AddressOf Me.MonitorTargetsGrid_SelectionChanged)
            ' Double-clicks on the grid's scroll bar raise MouseDoubleClick too, so the row under
            ' the pointer has to be found before anything acts on it.
            AddHandler CType(Me.MonitorTargetsGrid, System.Windows.Controls.Control).MouseDoubleClick, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.MonitorTargetsGrid_MouseDoubleClick)
            ' Sorting fires before the grid sorts. If the handler sets e.Handled, the grid skips
            ' its default sort and the handler takes over both the order and the sort direction
            ' shown in the header.
            AddHandler Me.MonitorTargetsGrid.Sorting, New System.Windows.Controls.DataGridSortingEventHandler(AddressOf Me.MonitorTargetsGrid_Sorting)
            ' If the handler leaves e.Handled False, the grid's own sort toggles the direction. A
            ' column sorted Ascending becomes Descending, and any other state becomes Ascending.
            ' The other columns lose their sort unless Shift is held.
            Return
        End If
        If connectionId = 187 Then
            ' This context menu has no field. Its items are reached through their own fields, ids
            ' 188 to 196.
            AddHandler CType(target, System.Windows.Controls.ContextMenu).Opened, New System.Windows.RoutedEventHandler(AddressOf Me.MonitorTargetsContextMenu_Opened)
            Return
        End If
        If connectionId = 188 Then
            Me.MonitorContextAddMenuItem = CType(target, System.Windows.Controls.MenuItem)
            ' These context items reuse handlers named for buttons, so those handlers receive a
            ' MenuItem as sender and cannot cast it to Button.
            AddHandler Me.MonitorContextAddMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.MonitorAddButton_Click)
            Return
        End If
        If connectionId = 189 Then
            Me.MonitorContextDetailsMenuItem = CType(target, System.Windows.Controls.MenuItem)
            ' MenuItem and Button share FrameworkElement as a common base. A handler used by both
            ' can cast the sender to FrameworkElement and read its Tag or DataContext, whichever
            ' control raised it.
            AddHandler Me.MonitorContextDetailsMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.MonitorDetailsButton_Click)
            Return
        End If
        If connectionId = 190 Then
            Me.MonitorContextEditMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.MonitorContextEditMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.MonitorEditButton_Click)
            Return
        End If
        If connectionId = 191 Then
            Me.MonitorContextDeleteMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.MonitorContextDeleteMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.MonitorDeleteButton_Click)
            Return
        End If
        If connectionId = 192 Then
            Me.MonitorContextManageSeparator = CType(target, System.Windows.Controls.Separator)
            Return
        End If
        If connectionId = 193 Then
            Me.MonitorContextPauseMenuItem = CType(target, System.Windows.Controls.MenuItem)
            ' Pause (id 193) and resume (id 194) are two items with two handlers. Nothing here
            ' ties their Visibility or IsEnabled together, so both can show at once unless code
            ' sets them.
            AddHandler Me.MonitorContextPauseMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.MonitorPauseButton_Click)
            Return
        End If
        If connectionId = 194 Then
            Me.MonitorContextResumeMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.MonitorContextResumeMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.MonitorResumeButton_Click)
            Return
        End If
        If connectionId = 195 Then
            Me.MonitorContextRefreshSeparator = CType(target, System.Windows.Controls.Separator)
            Return
        End If
        If connectionId = 196 Then
            Me.MonitorContextRefreshMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.MonitorContextRefreshMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.MonitorRefreshButton_Click)
            Return
        End If
        If connectionId = 197 Then
            Me.MonitorEmptyStatePanel = CType(target, System.Windows.Controls.StackPanel)
            Return
        End If
        If connectionId = 198 Then
            Me.MonitorEmptyStateTitleText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 199 Then
            Me.MonitorEmptyStateBodyText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 200 Then
            Me.MonitorAlertsSummaryText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 201 Then
            Me.MonitorAlertAcknowledgeSelectedButton = CType(target, System.Windows.Controls.Button)
            ' Acknowledge-selected and acknowledge-all are separate buttons with separate
            ' handlers. The selection in MonitorAlertsGrid (id 205) changes before any click on
            ' these buttons. That grid's SelectionChanged handler has therefore already seen the
            ' current selection when one of them is clicked.
            AddHandler CType(Me.MonitorAlertAcknowledgeSelectedButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.MonitorAlertAcknowledgeSelectedButton_Click)
            Return
        End If
        If connectionId = 202 Then
            Me.MonitorAlertAcknowledgeAllButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.MonitorAlertAcknowledgeAllButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.MonitorAlertAcknowledgeAllButton_Click)
            Return
        End If
        ' A three-state toggle set to Nothing raises Indeterminate, which is not wired.
        ' MonitorAlertsToggle_Changed does not run for that change.
        If connectionId = 203 Then
            Me.MonitorAlertsToggle = CType(target, System.Windows.Controls.Primitives.ToggleButton)
            ' One handler serves both Checked and Unchecked, so it must read IsChecked rather than
            ' infer the state from which event fired.
            AddHandler Me.MonitorAlertsToggle.Checked, New System.Windows.RoutedEventHandler(AddressOf Me.MonitorAlertsToggle_Changed)
            AddHandler Me.MonitorAlertsToggle.Unchecked, New System.Windows.RoutedEventHandler(AddressOf Me.MonitorAlertsToggle_Changed)
            Return
        End If
        If connectionId = 204 Then
            Me.MonitorAlertsContent = CType(target, System.Windows.Controls.Grid)
            Return
        End If
        If connectionId = 205 Then
            Me.MonitorAlertsGrid = CType(target, System.Windows.Controls.DataGrid)
            ' Acknowledging or refreshing alerts can remove the selected row, which raises
            ' SelectionChanged with nothing selected.
            AddHandler CType(Me.MonitorAlertsGrid, System.Windows.Controls.Primitives.Selector).SelectionChanged, New System.Windows.Controls.SelectionChangedEventHandler(AddressOf Me.MonitorAlertsGrid_SelectionChanged)
            Return
        End If
        If connectionId = 206 Then
            Me.MonitorAlertsEmptyText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 207 Then
            Me.ScanWorkspacePanel = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 208 Then
            Me.ScanTargetComboBox = CType(target, System.Windows.Controls.ComboBox)
            ' KeyDown bubbles, so a key already handled by the ComboBox or its editable text part
            ' does not reach this handler.
            AddHandler CType(Me.ScanTargetComboBox, System.Windows.UIElement).KeyDown, New System.Windows.Input.KeyEventHandler(AddressOf Me.ScanTargetComboBox_KeyDown)
            Return
        End If
        If connectionId = 210 Then
            ' ProgressBar.Value can be set only from the thread that owns the window. Progress
            ' reported from background work has to reach it through Dispatcher.Invoke,
            ' Dispatcher.BeginInvoke or a Progress(Of T) created on the UI thread. Otherwise the
            ' setter throws InvalidOperationException.
            Me.ScanProgressBar = CType(target, System.Windows.Controls.ProgressBar)
            Return
        End If
        If connectionId = 211 Then
            Me.StartScanButton = CType(target, System.Windows.Controls.Button)
            ' A disabled button raises no Click. Enabling and disabling StartScanButton and
            ' CancelScanButton from code therefore fully decides which of their handlers can run.
            AddHandler CType(Me.StartScanButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.StartScanButton_Click)
            Return
        End If
        If connectionId = 212 Then
            Me.CancelScanButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.CancelScanButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.CancelScanButton_Click)
            Return
        End If
        If connectionId = 213 Then
            Me.ScanProfileComboBox = CType(target, System.Windows.Controls.ComboBox)
            ' If the layout preselects a profile, this handler can run while loading, before
            ' ScanMaxConcurrencyBox, ScanTimeoutBox and the host name fields (ids 214 to 217) are
            ' assigned.
            AddHandler CType(Me.ScanProfileComboBox, System.Windows.Controls.Primitives.Selector).SelectionChanged, New System.Windows.Controls.SelectionChangedEventHandler(AddressOf Me.ScanProfileComboBox_SelectionChanged)
            Return
        End If
        If connectionId = 214 Then
            ' With default settings, Integer.TryParse accepts "8" and " 8 " as 8. It returns False
            ' with 0 for "8.5" or an empty box. The TextBox itself accepts any characters, so
            ' whatever reads it gets raw text.
            Me.ScanMaxConcurrencyBox = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If connectionId = 215 Then
            ' Integer.TryParse also accepts a sign, so "-5" parses as -5. Any range check on the
            ' timeout belongs to the code that reads the box.
            Me.ScanTimeoutBox = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If connectionId = 216 Then
            ' CheckBox.IsChecked is a Nullable Boolean. User clicks give only True or False unless
            ' IsThreeState is set, but code can set Nothing. A test written as IsChecked = True
            ' treats Nothing as off.
            Me.HostNameLookupCheckBox = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If connectionId = 217 Then
            ' Nothing in this method ties this box's IsEnabled to HostNameLookupCheckBox (id 216).
            ' Without a binding in the layout or code that sets it, the timeout stays editable
            ' while lookups are off.
            Me.HostNameTimeoutBox = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If connectionId = 218 Then
            Me.RefreshOuiButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.RefreshOuiButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.RefreshOuiButton_Click)
            Return
        End If
        If connectionId = 219 Then
            ' OuiStatusText (id 219) and OuiRefreshStatusText (id 220) are separate texts. A
            ' status written to one leaves the other showing its previous value.
            Me.OuiStatusText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 220 Then
            Me.OuiRefreshStatusText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 221 Then
            Me.ScanResultsGrid = CType(target, System.Windows.Controls.DataGrid)
            ' Only the right-button preview is handled on the grid. The grid's context menu and
            ' its Opened handler are connected under id 222.
            AddHandler CType(Me.ScanResultsGrid, System.Windows.UIElement).PreviewMouseRightButtonDown, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.ScanResultsGrid_PreviewMouseRightButtonDown)
            Return
        End If
        If connectionId = 222 Then
            ' ScanResultsContextMenu is the only context menu this method keeps in a field. The
            ' menus at ids 136, 187, 246 and 519 are reachable only as the sender of their Opened
            ' events.
            Me.ScanResultsContextMenu = CType(target, System.Windows.Controls.ContextMenu)
            AddHandler Me.ScanResultsContextMenu.Opened, New System.Windows.RoutedEventHandler(AddressOf Me.ScanResultsContextMenu_Opened)
            Return
        End If
        If connectionId = 223 Then
            Me.ScanResultsOpenDeviceMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.ScanResultsOpenDeviceMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.ScanResultsOpenDeviceMenuItem_Click)
            Return
        End If
        If connectionId = 224 Then
            Me.ScanResultsExternalToolsSeparator = CType(target, System.Windows.Controls.Separator)
            Return
        End If
        If connectionId = 225 Then
            ' A DataGridTextColumn is not part of the visual tree. The field is still set here so
            ' code can change the column directly.
            Me.ScanIpAddressColumn = CType(target, System.Windows.Controls.DataGridTextColumn)
            Return
        End If
        If connectionId = 226 Then
            Me.ScanEmptyStateText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 227 Then
            ' Unlike ScopeSplitter (id 47) and NotificationsSplitter (id 503), this splitter and
            ' LowerPanelSplitter (id 238) get no handlers. Dragging them changes the grid's sizes
            ' without any code being told.
            Me.BottomSplitter = CType(target, System.Windows.Controls.GridSplitter)
            Return
        End If
        If connectionId = 228 Then
            Me.BottomDockHost = CType(target, System.Windows.Controls.Grid)
            Return
        End If
        If connectionId = 229 Then
            ' Star rows share what an Auto or pixel row between them leaves. With 305 pixels, a
            ' 5-pixel splitter row between star rows of 1* and 2* leaves 300 to share, giving 100
            ' and 200.
            Me.ActiveTasksDockPanelRow = CType(target, System.Windows.Controls.RowDefinition)
            Return
        End If
        If connectionId = 230 Then
            Me.LowerPanelSplitterRow = CType(target, System.Windows.Controls.RowDefinition)
            Return
        End If
        If connectionId = 231 Then
            Me.ConsoleDockPanelRow = CType(target, System.Windows.Controls.RowDefinition)
            Return
        End If
        If connectionId = 232 Then
            Me.ActiveTasksDockPanel = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 233 Then
            Me.ActiveTasksDockBottomButton = CType(target, System.Windows.Controls.Button)
            ' Dock-bottom, float and collapse (ids 233 to 235) are separate buttons with separate
            ' handlers. The panel's state after each one is whatever that handler leaves.
            AddHandler CType(Me.ActiveTasksDockBottomButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.ActiveTasksDockBottomButton_Click)
            Return
        End If
        If connectionId = 234 Then
            Me.ActiveTasksFloatButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.ActiveTasksFloatButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.ActiveTasksFloatButton_Click)
            Return
        End If
        If connectionId = 235 Then
            Me.ActiveTasksCollapseButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.ActiveTasksCollapseButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.ActiveTasksCollapseButton_Click)
            Return
        End If
        If connectionId = 236 Then
            Me.ActiveTasksPaneGrid = CType(target, System.Windows.Controls.DataGrid)
            ' Same four handlers as ActiveTasksGrid (id 177). Both grids raise them with
            ' themselves as sender.
            AddHandler CType(Me.ActiveTasksPaneGrid, System.Windows.Controls.Control).MouseDoubleClick, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.ActiveTasksGrid_MouseDoubleClick)
            AddHandler CType(Me.ActiveTasksPaneGrid, System.Windows.UIElement).PreviewKeyDown, New System.Windows.Input.KeyEventHandler(AddressOf Me.ActiveTasksGrid_PreviewKeyDown)
            AddHandler CType(Me.ActiveTasksPaneGrid, System.Windows.UIElement).PreviewMouseRightButtonDown, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.ActiveTasksGrid_PreviewMouseRightButtonDown)
            AddHandler CType(Me.ActiveTasksPaneGrid, System.Windows.UIElement).PreviewMouseRightButtonUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.ActiveTasksGrid_PreviewMouseRightButtonUp)
            Return
        End If
        If connectionId = 237 Then
            Me.ActiveTasksPaneEmptyStateText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 238 Then
            Me.LowerPanelSplitter = CType(target, System.Windows.Controls.GridSplitter)
            Return
        End If
        If connectionId = 239 Then
            ' A UIElement can have only one logical parent. Putting an element into this host's
            ' Content while another element still holds it throws InvalidOperationException, so
            ' the element has to be removed from its old place first.
            Me.BottomConsoleHost = CType(target, System.Windows.Controls.ContentControl)
            Return
        End If
        If connectionId = 240 Then
            Me.RestoreStrip = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 241 Then
            Me.RestoreConsoleButton = CType(target, System.Windows.Controls.Button)
            ' Restore-console and restore-active-tasks (ids 241 and 242) have separate handlers.
            ' The strip (id 240) is its own element, so showing or hiding it is a step apart from
            ' what either button does.
            AddHandler CType(Me.RestoreConsoleButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.RestoreConsoleButton_Click)
            Return
        End If
        If connectionId = 242 Then
            Me.RestoreActiveTasksButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.RestoreActiveTasksButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.RestoreActiveTasksButton_Click)
            Return
        End If
        If connectionId = 243 Then
            Me.PackagesPanel = CType(target, System.Windows.Controls.Grid)
            Return
        End If
        If connectionId = 244 Then
            Me.PackageListSummaryText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 245 Then
            Me.PackageList = CType(target, System.Windows.Controls.ListBox)
            ' MouseDoubleClick fires for a double-click anywhere in the list, including empty
            ' space below the items, so the handler must check that an item was hit.
            AddHandler CType(Me.PackageList, System.Windows.Controls.Control).MouseDoubleClick, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.PackageList_MouseDoubleClick)
            ' The tunnelling right-button event runs before the list's own selection handling and
            ' before the context menu connected under id 246 opens.
            AddHandler CType(Me.PackageList, System.Windows.UIElement).PreviewMouseRightButtonDown, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.PackageList_PreviewMouseRightButtonDown)
            ' On a double-click, the first press selects the item and raises SelectionChanged
            ' before MouseDoubleClick arrives. PackageList_SelectionChanged has therefore already
            ' run for that item when PackageList_MouseDoubleClick runs.
            AddHandler CType(Me.PackageList, System.Windows.Controls.Primitives.Selector).SelectionChanged, New System.Windows.Controls.SelectionChangedEventHandler(AddressOf Me.PackageList_SelectionChanged)
            Return
        End If
        If connectionId = 246 Then
            AddHandler CType(target, System.Windows.Controls.ContextMenu).Opened, New System.Windows.RoutedEventHandler(AddressOf Me.PackageListContextMenu_Opened)
            Return
        End If
        If connectionId = 247 Then
            Me.PackageNewMenuItem = CType(target, System.Windows.Controls.MenuItem)
            ' Import, edit and export each come in a server form and a draft form, and each form
            ' has its own handler.
            AddHandler Me.PackageNewMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.PackageNewMenuItem_Click)
            Return
        End If
        If connectionId = 248 Then
            Me.PackageImportToServerMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.PackageImportToServerMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.PackageImportToServerMenuItem_Click)
            Return
        End If
        If connectionId = 249 Then
            Me.PackageImportAsDraftMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.PackageImportAsDraftMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.PackageImportAsDraftMenuItem_Click)
            Return
        End If
        If connectionId = 250 Then
            Me.PackageEditMetadataMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.PackageEditMetadataMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.PackageEditMetadataMenuItem_Click)
            Return
        End If
        If connectionId = 251 Then
            Me.PackageEditAsDraftMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.PackageEditAsDraftMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.PackageEditAsDraftMenuItem_Click)
            Return
        End If
        If connectionId = 252 Then
            Me.PackageExportMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.PackageExportMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.PackageExportMenuItem_Click)
            Return
        End If
        If connectionId = 253 Then
            Me.PackageApprovalSeparator = CType(target, System.Windows.Controls.Separator)
            Return
        End If
        If connectionId = 254 Then
            Me.PackageApproveVersionMenuItem = CType(target, System.Windows.Controls.MenuItem)
            ' Approve, retire, block, import and delete version (ids 254 to 258) each get their
            ' own item and handler. Any hiding of the items that do not fit the selected package
            ' is done by code holding these fields.
            AddHandler Me.PackageApproveVersionMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.PackageApproveVersionMenuItem_Click)
            Return
        End If
        If connectionId = 255 Then
            Me.PackageRetireVersionMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.PackageRetireVersionMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.PackageRetireVersionMenuItem_Click)
            Return
        End If
        If connectionId = 256 Then
            Me.PackageBlockVersionMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.PackageBlockVersionMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.PackageBlockVersionMenuItem_Click)
            Return
        End If
        If connectionId = 257 Then
            Me.PackageImportVersionMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.PackageImportVersionMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.PackageImportVersionMenuItem_Click)
            Return
        End If
        If connectionId = 258 Then
            Me.PackageDeleteVersionMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.PackageDeleteVersionMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.PackageDeleteVersionMenuItem_Click)
            Return
        End If
        If connectionId = 259 Then
            Me.PackageRenameProductMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.PackageRenameProductMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.PackageRenameProductMenuItem_Click)
            Return
        End If
        If connectionId = 260 Then
            Me.PackageDeleteProductMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.PackageDeleteProductMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.PackageDeleteProductMenuItem_Click)
            Return
        End If
        If connectionId = 261 Then
            Me.PackageOpenDraftMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.PackageOpenDraftMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.PackageOpenDraftMenuItem_Click)
            Return
        End If
        If connectionId = 262 Then
            Me.PackageDeleteDraftMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.PackageDeleteDraftMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.PackageDeleteDraftMenuItem_Click)
            Return
        End If
        If connectionId = 263 Then
            Me.PackageContextSeparator = CType(target, System.Windows.Controls.Separator)
            Return
        End If
        If connectionId = 264 Then
            Me.PackageRefreshMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.PackageRefreshMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.PackageRefreshMenuItem_Click)
            Return
        End If
        If connectionId = 266 Then
            Me.PackageListEmptyStateText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 267 Then
            Me.PackageDetailsHeading = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 268 Then
            Me.PackageDetailsSubheading = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 269 Then
            ' The package detail texts (ids 269 to 284) are TextBlocks with no handlers, and each
            ' shows a single string. A list such as exit codes 0 and 1 has to be joined first:
            ' String.Join(", ", codes) gives "0, 1".
            Me.PackageIdText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 270 Then
            Me.PackageVersionText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 271 Then
            Me.PackageNameText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 272 Then
            Me.PackagePublisherText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 273 Then
            Me.PackageTypeText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 274 Then
            Me.PackageArchitectureText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 275 Then
            Me.PackageApprovalStateText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 276 Then
            Me.PackageDeployableText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 277 Then
            Me.PackageLatestApprovedText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 278 Then
            Me.PackageCreatedText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 279 Then
            Me.PackageUpdatedText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 280 Then
            Me.PackageDescriptionText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 281 Then
            Me.PackageInstallCommandText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 282 Then
            Me.PackageInstallExitCodesText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 283 Then
            Me.PackageUninstallCommandText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 284 Then
            Me.PackageUninstallExitCodesText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 285 Then
            ' Unlike the TextBlock details above, these four are TextBox elements. Their casts
            ' fail if the layout turns them into TextBlocks.
            Me.PackageDetectionText = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If connectionId = 286 Then
            ' Unlike a TextBlock, a TextBox lets the user select and copy its text. IsReadOnly, if
            ' set in the layout, blocks edits but still allows selection.
            Me.PackageRebootText = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If connectionId = 287 Then
            Me.PackageDeliveryText = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If connectionId = 288 Then
            Me.PackageDependenciesText = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If connectionId = 289 Then
            Me.PackageStatusText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 290 Then
            ' A Grid or Border with Background Nothing is not hit-testable in its empty parts, so
            ' clicks pass through it to what lies beneath. With any Background set, even
            ' Transparent, the overlay blocks clicks over its whole area.
            Me.PackageProgressOverlay = CType(target, System.Windows.Controls.Grid)
            Return
        End If
        If connectionId = 291 Then
            Me.PackageProgressTitleText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 292 Then
            Me.PackageProgressMessageText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 293 Then
            Me.PackageProgressBar = CType(target, System.Windows.Controls.ProgressBar)
            Return
        End If
        If connectionId = 294 Then
            Me.DeploymentsPanel = CType(target, System.Windows.Controls.Grid)
            Return
        End If
        If connectionId = 295 Then
            ' Like BottomConsoleHost (id 239), this ContentControl shows one Content at a time.
            ' Assigning a new Content replaces the old one, which leaves the logical tree and can
            ' then be hosted elsewhere.
            Me.DeploymentsOverviewHost = CType(target, System.Windows.Controls.ContentControl)
            Return
        End If
        If connectionId = 296 Then
            Me.SettingsPanel = CType(target, System.Windows.Controls.Grid)
            Return
        End If
        If connectionId = 297 Then
            Me.SettingsAreaList = CType(target, System.Windows.Controls.ListBox)
            ' If an area is preselected in the layout, this handler can run while loading, before
            ' the settings page grids with higher ids are assigned.
            AddHandler CType(Me.SettingsAreaList, System.Windows.Controls.Primitives.Selector).SelectionChanged, New System.Windows.Controls.SelectionChangedEventHandler(AddressOf Me.SettingsAreaList_SelectionChanged)
            Return
        End If
        If connectionId = 298 Then
            ' Setting IsSelected to True on one of these items selects it in SettingsAreaList and
            ' raises that list's SelectionChanged, just as a click would. A single-selection list
            ' deselects the previous item in the same step.
            Me.SettingsServerAreaItem = CType(target, System.Windows.Controls.ListBoxItem)
            Return
        End If
        If connectionId = 299 Then
            Me.SettingsMyAccountAreaItem = CType(target, System.Windows.Controls.ListBoxItem)
            Return
        End If
        If connectionId = 300 Then
            Me.SettingsSecurityAccessAreaItem = CType(target, System.Windows.Controls.ListBoxItem)
            Return
        End If
        If connectionId = 301 Then
            Me.SettingsStudioAreaItem = CType(target, System.Windows.Controls.ListBoxItem)
            Return
        End If
        If connectionId = 302 Then
            ' A Collapsed item drops out of view but can still be selected from code. If it is
            ' selected, it remains the list's SelectedItem.
            Me.SettingsLicensingAreaItem = CType(target, System.Windows.Controls.ListBoxItem)
            Return
        End If
        If connectionId = 303 Then
            Me.SettingsExternalToolsAreaItem = CType(target, System.Windows.Controls.ListBoxItem)
            Return
        End If
        If connectionId = 304 Then
            Me.SettingsHardwareSupportLinksAreaItem = CType(target, System.Windows.Controls.ListBoxItem)
            Return
        End If
        If connectionId = 305 Then
            Me.SettingsClientAreaItem = CType(target, System.Windows.Controls.ListBoxItem)
            Return
        End If
        If connectionId = 306 Then
            Me.SettingsAgentAreaItem = CType(target, System.Windows.Controls.ListBoxItem)
            Return
        End If
        If connectionId = 307 Then
            ' The settings pages (ids 307, 308, 326, 328, 330, 412, 452, 464, 473 and 484) are
            ' separate grids, and none hides the others by itself. Showing one page means setting
            ' Visibility on each of them.
            Me.SettingsNoAccessPage = CType(target, System.Windows.Controls.Grid)
            Return
        End If
        If connectionId = 308 Then
            Me.SettingsMyAccountPage = CType(target, System.Windows.Controls.Grid)
            Return
        End If
        If connectionId = 309 Then
            Me.MyAccountSummaryText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 310 Then
            Me.MyAccountChangePasswordButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.MyAccountChangePasswordButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.MyAccountChangePasswordButton_Click)
            Return
        End If
        If connectionId = 311 Then
            ' The two-factor texts (ids 311 to 315) have no handlers. They change only when code
            ' assigns their Text again.
            Me.MyAccountTwoFactorStatusText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 312 Then
            Me.MyAccountTwoFactorEnrolledText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 313 Then
            Me.MyAccountTwoFactorLastVerifiedText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 314 Then
            Me.MyAccountTwoFactorRecoveryCountText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 315 Then
            Me.MyAccountTwoFactorTrustedDevicesText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 316 Then
            Me.MyAccountTwoFactorEnableButton = CType(target, System.Windows.Controls.Button)
            ' Enable, regenerate codes and forget trusted devices (ids 316 to 318) each have their
            ' own handler. A quick double-click on any of them raises Click twice.
            AddHandler CType(Me.MyAccountTwoFactorEnableButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.MyAccountTwoFactorEnableButton_Click)
            Return
        End If
        If connectionId = 317 Then
            Me.MyAccountTwoFactorRegenerateCodesButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.MyAccountTwoFactorRegenerateCodesButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.MyAccountTwoFactorRegenerateCodesButton_Click)
            Return
        End If
        If connectionId = 318 Then
            Me.MyAccountTwoFactorForgetTrustedDevicesButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.MyAccountTwoFactorForgetTrustedDevicesButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.MyAccountTwoFactorForgetTrustedDevicesButton_Click)
            Return
        End If
        If connectionId = 319 Then
            Me.MyAccountRecoveryCodesPanel = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 320 Then
            Me.MyAccountRecoveryCodesBox = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If connectionId = 321 Then
            ' Nothing in this method connects the checkbox to the dismiss button (id 323). Whether
            ' dismissing waits for the checkbox depends on
            ' MyAccountDismissRecoveryCodesButton_Click reading IsChecked.
            Me.MyAccountRecoveryCodesSavedCheckBox = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If connectionId = 322 Then
            Me.MyAccountCopyRecoveryCodesButton = CType(target, System.Windows.Controls.Button)
            ' Copy handlers that use Clipboard.SetText can meet a COMException when another
            ' process has the clipboard open at that moment.
            AddHandler CType(Me.MyAccountCopyRecoveryCodesButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.MyAccountCopyRecoveryCodesButton_Click)
            Return
        End If
        If connectionId = 323 Then
            Me.MyAccountDismissRecoveryCodesButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.MyAccountDismissRecoveryCodesButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.MyAccountDismissRecoveryCodesButton_Click)
            Return
        End If
        If connectionId = 324 Then
            Me.MyAccountLogoutButton = CType(target, System.Windows.Controls.Button)
            ' This button and LogoutButton (id 424) share LogoutButton_Click, so the handler
            ' cannot depend on which of them was pressed.
            AddHandler CType(Me.MyAccountLogoutButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.LogoutButton_Click)
            Return
        End If
        If connectionId = 325 Then
            Me.MyAccountStatusText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 326 Then
            Me.SettingsSecurityAccessPage = CType(target, System.Windows.Controls.Grid)
            Return
        End If
        If connectionId = 327 Then
            Me.SettingsSecurityAccessContentHost = CType(target, System.Windows.Controls.ContentControl)
            Return
        End If
        If connectionId = 328 Then
            Me.SettingsLicensingPage = CType(target, System.Windows.Controls.Grid)
            Return
        End If
        If connectionId = 329 Then
            Me.SettingsLicensingContentHost = CType(target, System.Windows.Controls.ContentControl)
            Return
        End If
        If connectionId = 330 Then
            Me.SettingsServerPage = CType(target, System.Windows.Controls.Grid)
            Return
        End If
        If connectionId = 331 Then
            Me.SettingsServerSectionList = CType(target, System.Windows.Controls.ListBox)
            ' The server, studio, client and agent section lists (ids 331, 413, 474, 485) share
            ' SettingsSectionList_SelectionChanged. The handler must act on the list given as
            ' sender, since any of the four can raise it.
            AddHandler CType(Me.SettingsServerSectionList, System.Windows.Controls.Primitives.Selector).SelectionChanged, New System.Windows.Controls.SelectionChangedEventHandler(AddressOf Me.SettingsSectionList_SelectionChanged)
            Return
        End If
        If connectionId = 332 Then
            ' ServerFileCacheManagementNavItem is the only item of SettingsServerSectionList
            ' connected in this method. It is therefore the one server section entry that code can
            ' show, hide or select by name.
            Me.ServerFileCacheManagementNavItem = CType(target, System.Windows.Controls.ListBoxItem)
            Return
        End If
        If connectionId = 333 Then
            ' A ScrollViewer field lets code read VerticalOffset or call ScrollToVerticalOffset,
            ' both in device-independent pixels. Calling BringIntoView on a section inside the
            ' viewer scrolls the viewer to that section instead.
            Me.SettingsServerContentScrollViewer = CType(target, System.Windows.Controls.ScrollViewer)
            Return
        End If
        If connectionId = 334 Then
            Me.SettingsReloadButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.SettingsReloadButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.SettingsReloadButton_Click)
            Return
        End If
        If connectionId = 335 Then
            Me.SettingsSaveServerConfigButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.SettingsSaveServerConfigButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.SettingsSaveServerConfigButton_Click)
            Return
        End If
        If connectionId = 336 Then
            Me.SettingsApplyServerSettingsButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.SettingsApplyServerSettingsButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.SettingsApplyServerSettingsButton_Click)
            Return
        End If
        If connectionId = 337 Then
            Me.ServerStartupCopyPathButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.ServerStartupCopyPathButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.ServerStartupCopyPathButton_Click)
            Return
        End If
        If connectionId = 338 Then
            Me.ServerStartupCopyAllButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.ServerStartupCopyAllButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.ServerStartupCopyAllButton_Click)
            Return
        End If
        If connectionId = 339 Then
            Me.SettingsSaveButton = CType(target, System.Windows.Controls.Button)
            ' Three save-style buttons are bound: SettingsSaveServerConfigButton (id 335),
            ' SettingsApplyServerSettingsButton (id 336) and SettingsSaveButton (id 339). Each has
            ' its own handler, so what each one sends is decided only by that handler.
            AddHandler CType(Me.SettingsSaveButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.SettingsSaveButton_Click)
            Return
        End If
        If connectionId = 340 Then
            Me.ServerConfigSettingsStatusText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 341 Then
            Me.ServerStartupConfigSection = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 342 Then
            ' The startup config path, modified time, size and hash texts (ids 342 to 345) are
            ' plain TextBlocks. Nothing here updates them when the editor's text changes.
            Me.ServerStartupConfigPathText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 343 Then
            Me.ServerStartupConfigModifiedText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 344 Then
            Me.ServerStartupConfigSizeText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 345 Then
            Me.ServerStartupConfigHashText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 346 Then
            ' The line-number box has no handler. Nothing in this method keeps it in step with the
            ' editor connected next.
            Me.ServerStartupConfigLineNumbersTextBox = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        ' TextBox.LineCount counts wrapped display lines rather than line breaks, and it returns
        ' -1 before the box is laid out. Counted from the text instead, "a" & vbCrLf & "b" holds
        ' one break and therefore two lines.
        If connectionId = 347 Then
            Me.ServerStartupConfigTextBox = CType(target, System.Windows.Controls.TextBox)
            ' TextChanged fires when code loads text into the editor as well as when the user
            ' edits it. Filling the box programmatically therefore also runs this handler.
            AddHandler CType(Me.ServerStartupConfigTextBox, System.Windows.Controls.Primitives.TextBoxBase).TextChanged, New System.Windows.Controls.TextChangedEventHandler(AddressOf Me.ServerStartupConfigTextBox_TextChanged)
            ' Each TextBox has its own ScrollViewer. The line-number box and the editor scroll
            ' independently unless code matches their offsets.
            Return
        End If
        If connectionId = 348 Then
            Me.ServerStartupConfigEditorStatusText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 349 Then
            Me.ServerFileCacheManagementSection = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 350 Then
            Me.ServerFileCacheRefreshButton = CType(target, System.Windows.Controls.Button)
            ' Refresh, upload, delete and copy-hash (ids 350 to 353) each get their own handler
            ' and a field. Code can therefore disable any of them, for example while no cache row
            ' is selected.
            AddHandler CType(Me.ServerFileCacheRefreshButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.ServerFileCacheRefreshButton_Click)
            Return
        End If
        If connectionId = 351 Then
            Me.ServerFileCacheUploadButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.ServerFileCacheUploadButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.ServerFileCacheUploadButton_Click)
            Return
        End If
        If connectionId = 352 Then
            Me.ServerFileCacheDeleteButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.ServerFileCacheDeleteButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.ServerFileCacheDeleteButton_Click)
            Return
        End If
        If connectionId = 353 Then
            Me.ServerFileCacheCopyHashButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.ServerFileCacheCopyHashButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.ServerFileCacheCopyHashButton_Click)
            Return
        End If
        If connectionId = 354 Then
            ' A nested ScrollViewer inside a scrolling page marks every wheel event it sees as
            ' handled, even at the end of its range. Without the preview handler, the page around
            ' the grid would stop scrolling while the pointer is over the grid.
            Me.ServerFileCacheGrid = CType(target, System.Windows.Controls.DataGrid)
            AddHandler CType(Me.ServerFileCacheGrid, System.Windows.Controls.Primitives.Selector).SelectionChanged, New System.Windows.Controls.SelectionChangedEventHandler(AddressOf Me.ServerFileCacheGrid_SelectionChanged)
            ' PreviewMouseWheel runs before the grid's own ScrollViewer handles the wheel. Setting
            ' Handled there stops the grid from scrolling itself.
            AddHandler CType(Me.ServerFileCacheGrid, System.Windows.UIElement).PreviewMouseWheel, New System.Windows.Input.MouseWheelEventHandler(AddressOf Me.ServerFileCacheGrid_PreviewMouseWheel)
            Return
        End If
        If connectionId = 355 Then
            Me.ServerFileCacheDetailsTextBox = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If connectionId = 356 Then
            Me.ServerFileCacheStatusText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 357 Then
            Me.ServerNotificationsSection = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 358 Then
            ' The five notification checkboxes (ids 358 to 362) have no handlers, so a click
            ' changes only IsChecked. The choices take effect only when code reads them.
            Me.WatchedNotificationsEnabledCheckBox = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If connectionId = 359 Then
            Me.WatchedNotifyInStudioCheckBox = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If connectionId = 360 Then
            Me.WatchedPopupEnabledCheckBox = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If connectionId = 361 Then
            Me.TransferNotificationsEnabledCheckBox = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If connectionId = 362 Then
            Me.PackageNotificationsEnabledCheckBox = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If connectionId = 363 Then
            Me.SettingsStatusText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 364 Then
            Me.ServerTrustedServersSection = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 365 Then
            Me.StudioTrustedServersGridHidden = CType(target, System.Windows.Controls.DataGrid)
            ' This grid and StudioTrustedServersGrid (id 433) share both handlers, so the handlers
            ' must act on the sender. Code that reads either field directly sees two separate
            ' grids.
            AddHandler CType(Me.StudioTrustedServersGridHidden, System.Windows.Controls.Primitives.Selector).SelectionChanged, New System.Windows.Controls.SelectionChangedEventHandler(AddressOf Me.StudioTrustedServersGrid_SelectionChanged)
            AddHandler CType(Me.StudioTrustedServersGridHidden, System.Windows.UIElement).PreviewMouseWheel, New System.Windows.Input.MouseWheelEventHandler(AddressOf Me.StudioTrustedServersGrid_PreviewMouseWheel)
            Return
        End If
        If connectionId = 366 Then
            Me.RemoveTrustedServerButtonHidden = CType(target, System.Windows.Controls.Button)
            ' This button and RemoveTrustedServerButton (id 434) share one Click handler.
            AddHandler CType(Me.RemoveTrustedServerButtonHidden, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.RemoveTrustedServerButton_Click)
            Return
        End If
        If connectionId = 367 Then
            ' Ids 367 and 435 are unnamed buttons wired to the same refresh handler.
            AddHandler CType(CType(target, System.Windows.Controls.Button), System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.RefreshTrustedServersButton_Click)
            Return
        End If
        If connectionId = 368 Then
            ' TrustedServersStatusTextHidden and TrustedServersStatusText (id 436) are separate
            ' TextBlocks. Writing a status into one leaves the other unchanged.
            Me.TrustedServersStatusTextHidden = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 369 Then
            Me.ServerNetworkSection = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 370 Then
            Me.SettingsNetworkDiagnosticsItems = CType(target, System.Windows.Controls.ItemsControl)
            Return
        End If
        If connectionId = 371 Then
            Me.SettingsNetworkMetadataItems = CType(target, System.Windows.Controls.ItemsControl)
            Return
        End If
        If connectionId = 372 Then
            Me.ServerDeviceStateSection = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 373 Then
            Me.ServerStatusMonitorIntervalTextBox = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If connectionId = 374 Then
            ' ServerTimedOutAfterTextBox and ServerLostAfterTextBox are independent boxes, and
            ' nothing in this method compares their values. The controls accept 300 in the first
            ' and 120 in the second.
            Me.ServerTimedOutAfterTextBox = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If connectionId = 375 Then
            Me.ServerLostAfterTextBox = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If connectionId = 376 Then
            Me.SettingsDeviceStateMetadataItems = CType(target, System.Windows.Controls.ItemsControl)
            Return
        End If
        If connectionId = 377 Then
            Me.ServerWakeSection = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 378 Then
            Me.ServerWakeBroadcastAddressTextBox = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If connectionId = 379 Then
            ' TCP and UDP ports run from 0 to 65535. Text such as "70000" parses as an Integer yet
            ' is not a port, and the box accepts it as text like any other.
            Me.ServerWakePortTextBox = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If connectionId = 380 Then
            Me.ServerWakeFollowUpTextBox = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If connectionId = 381 Then
            Me.SettingsWakeMetadataItems = CType(target, System.Windows.Controls.ItemsControl)
            Return
        End If
        If connectionId = 382 Then
            Me.ServerAuditSection = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 383 Then
            Me.SettingsAuditDiagnosticsItems = CType(target, System.Windows.Controls.ItemsControl)
            Return
        End If
        If connectionId = 384 Then
            ' When the items are written directly in the layout, a ComboBox's SelectedItem is the
            ' ComboBoxItem itself, not its text. The text is in that item's Content, and
            ' SelectedIndex is -1 when nothing is chosen.
            Me.ServerAuditModeComboBox = CType(target, System.Windows.Controls.ComboBox)
            Return
        End If
        If connectionId = 385 Then
            Me.ServerAuditRetentionDaysTextBox = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If connectionId = 386 Then
            Me.ServerAuditRequireReasonCheckBox = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If connectionId = 387 Then
            Me.ServerAuditMinimumReasonLengthTextBox = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If connectionId = 388 Then
            Me.SettingsAuditMetadataItems = CType(target, System.Windows.Controls.ItemsControl)
            Return
        End If
        If connectionId = 389 Then
            Me.ServerAuthSection = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 390 Then
            Me.ServerTwoFactorModeComboBox = CType(target, System.Windows.Controls.ComboBox)
            Return
        End If
        If connectionId = 391 Then
            Me.SettingsAuthMetadataItems = CType(target, System.Windows.Controls.ItemsControl)
            Return
        End If
        If connectionId = 392 Then
            Me.ServerFileCacheSection = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 393 Then
            Me.SettingsStorageDiagnosticsItems = CType(target, System.Windows.Controls.ItemsControl)
            Return
        End If
        If connectionId = 394 Then
            Me.SettingsFileCacheMetadataItems = CType(target, System.Windows.Controls.ItemsControl)
            Return
        End If
        If connectionId = 395 Then
            Me.ServerTasksSection = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 396 Then
            Me.SettingsTasksMetadataItems = CType(target, System.Windows.Controls.ItemsControl)
            Return
        End If
        If connectionId = 397 Then
            Me.ServerPackagePolicySection = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 398 Then
            Me.ServerPackagePolicyAutoEnforcementEnabledCheckBox = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If connectionId = 399 Then
            ' The interval and max-tasks boxes (ids 399 and 401) are plain text boxes beside two
            ' checkboxes. Nothing here disables them when
            ' ServerPackagePolicyAutoEnforcementEnabledCheckBox is cleared.
            Me.ServerPackagePolicyAutoEnforcementIntervalTextBox = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If connectionId = 400 Then
            Me.ServerPackagePolicyAutoEnforcementOnlineCheckBox = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If connectionId = 401 Then
            Me.ServerPackagePolicyAutoEnforcementMaxTasksTextBox = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If connectionId = 402 Then
            ' The metadata and diagnostics ItemsControls in these sections show whatever
            ' collection they are given. An ObservableCollection updates them as it changes. A
            ' List shows only what it held when assigned, until ItemsSource is set again or
            ' Items.Refresh is called.
            Me.SettingsPackagePolicyMetadataItems = CType(target, System.Windows.Controls.ItemsControl)
            Return
        End If
        If connectionId = 403 Then
            Me.ServerUploadsSection = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 404 Then
            Me.SettingsUploadsMetadataItems = CType(target, System.Windows.Controls.ItemsControl)
            Return
        End If
        If connectionId = 405 Then
            Me.ServerTransfersSection = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 406 Then
            Me.SettingsTransfersMetadataItems = CType(target, System.Windows.Controls.ItemsControl)
            Return
        End If
        If connectionId = 407 Then
            Me.ServerStartupSection = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 408 Then
            Me.SettingsStartupDiagnosticsItems = CType(target, System.Windows.Controls.ItemsControl)
            Return
        End If
        If connectionId = 409 Then
            Me.ServerDiagnosticsSection = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 410 Then
            Me.SettingsServerPathDiagnosticsItems = CType(target, System.Windows.Controls.ItemsControl)
            Return
        End If
        If connectionId = 411 Then
            Me.SettingsCertificateDiagnosticsItems = CType(target, System.Windows.Controls.ItemsControl)
            Return
        End If
        If connectionId = 412 Then
            Me.SettingsStudioPage = CType(target, System.Windows.Controls.Grid)
            Return
        End If
        If connectionId = 413 Then
            Me.SettingsStudioSectionList = CType(target, System.Windows.Controls.ListBox)
            ' All four section lists share this handler. A list's selection can fall to
            ' SelectedIndex -1 when its items are replaced, so the handler can be raised with
            ' nothing selected in the sender.
            AddHandler CType(Me.SettingsStudioSectionList, System.Windows.Controls.Primitives.Selector).SelectionChanged, New System.Windows.Controls.SelectionChangedEventHandler(AddressOf Me.SettingsSectionList_SelectionChanged)
            Return
        End If
        If connectionId = 414 Then
            Me.SettingsStudioContentScrollViewer = CType(target, System.Windows.Controls.ScrollViewer)
            Return
        End If
        If connectionId = 415 Then
            Me.StudioSettingsSaveButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.StudioSettingsSaveButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.StudioSettingsSaveButton_Click)
            Return
        End If
        If connectionId = 416 Then
            Me.StudioAppearanceSection = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 417 Then
            Me.StudioThemeModeComboBox = CType(target, System.Windows.Controls.ComboBox)
            ' This combo box and the three theme buttons (ids 5 to 7) each have their own handler.
            ' Nothing here links them, so any syncing between the two controls depends on those
            ' handlers.
            AddHandler CType(Me.StudioThemeModeComboBox, System.Windows.Controls.Primitives.Selector).SelectionChanged, New System.Windows.Controls.SelectionChangedEventHandler(AddressOf Me.StudioThemeModeComboBox_SelectionChanged)
            Return
        End If
        If connectionId = 418 Then
            Me.StudioConnectionSection = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 419 Then
            Me.StudioServerHostTextBox = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If connectionId = 420 Then
            ' The admin port is free text. " 5000 " passes Integer.TryParse as 5000, while "5000x"
            ' fails and returns 0. Neither the box nor TryParse checks the result against the 0 to
            ' 65535 port range.
            Me.StudioAdminPortTextBox = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If connectionId = 421 Then
            Me.StudioLastUsernameText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 422 Then
            ' The buttons connected without a field, here and under ids 438 to 447, 454 and 466,
            ' are reachable only as the sender of their Click.
            AddHandler CType(CType(target, System.Windows.Controls.Button), System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.StudioClearLastUsernameButton_Click)
            Return
        End If
        If connectionId = 423 Then
            Me.StudioRememberCredentialsCheckBox = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If connectionId = 424 Then
            Me.LogoutButton = CType(target, System.Windows.Controls.Button)
            ' LogoutButton shares LogoutButton_Click with MyAccountLogoutButton (id 324), while
            ' TrayUsernameLogoutMenuItem (id 521) has a handler of its own. Logout can therefore
            ' start through two different handlers.
            AddHandler CType(Me.LogoutButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.LogoutButton_Click)
            Return
        End If
        If connectionId = 425 Then
            Me.StudioRefreshSection = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 426 Then
            Me.StudioAutoRefreshEnabledCheckBox = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If connectionId = 427 Then
            Me.StudioAutoRefreshIntervalTextBox = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If connectionId = 428 Then
            Me.StudioConsoleSection = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 429 Then
            Me.StudioConsoleAutocompleteCheckBox = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If connectionId = 430 Then
            Me.StudioConsoleHelpHintsCheckBox = CType(target, System.Windows.Controls.CheckBox)
            Return
        End If
        If connectionId = 431 Then
            Me.StudioConsoleHelpHintDelayTextBox = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If connectionId = 432 Then
            Me.StudioTrustedServersSection = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 433 Then
            ' Both trusted-server grids raise the same SelectionChanged handler. A selection made
            ' in one selects nothing in the other, since each grid keeps its own SelectedItem.
            Me.StudioTrustedServersGrid = CType(target, System.Windows.Controls.DataGrid)
            AddHandler CType(Me.StudioTrustedServersGrid, System.Windows.Controls.Primitives.Selector).SelectionChanged, New System.Windows.Controls.SelectionChangedEventHandler(AddressOf Me.StudioTrustedServersGrid_SelectionChanged)
            AddHandler CType(Me.StudioTrustedServersGrid, System.Windows.UIElement).PreviewMouseWheel, New System.Windows.Input.MouseWheelEventHandler(AddressOf Me.StudioTrustedServersGrid_PreviewMouseWheel)
            Return
        End If
        If connectionId = 434 Then
            Me.RemoveTrustedServerButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.RemoveTrustedServerButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.RemoveTrustedServerButton_Click)
            Return
        End If
        If connectionId = 435 Then
            AddHandler CType(CType(target, System.Windows.Controls.Button), System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.RefreshTrustedServersButton_Click)
            Return
        End If
        If connectionId = 436 Then
            Me.TrustedServersStatusText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 437 Then
            Me.StudioDashboardSection = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 438 Then
            ' Without fields, these buttons cannot be disabled or hidden from code by name.
            ' Disabling a parent element disables every element inside it, which is one way code
            ' can still reach them.
            AddHandler CType(CType(target, System.Windows.Controls.Button), System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.SettingsResetDashboardCardsButton_Click)
            Return
        End If
        If connectionId = 439 Then
            Me.StudioDeviceListSection = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 440 Then
            AddHandler CType(CType(target, System.Windows.Controls.Button), System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.SettingsResetDeviceColumnsButton_Click)
            Return
        End If
        If connectionId = 441 Then
            AddHandler CType(CType(target, System.Windows.Controls.Button), System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.SettingsResetDeviceSortButton_Click)
            Return
        End If
        If connectionId = 442 Then
            Me.StudioScanSection = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 443 Then
            AddHandler CType(CType(target, System.Windows.Controls.Button), System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.SettingsClearScanHistoryButton_Click)
            Return
        End If
        If connectionId = 444 Then
            Me.StudioLayoutSection = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 445 Then
            AddHandler CType(CType(target, System.Windows.Controls.Button), System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.SettingsResetLayoutButton_Click)
            Return
        End If
        If connectionId = 446 Then
            Me.StudioDiagnosticsSection = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 447 Then
            AddHandler CType(CType(target, System.Windows.Controls.Button), System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.StudioCopySettingsPathButton_Click)
            Return
        End If
        If connectionId = 448 Then
            Me.StudioSettingsPathText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 449 Then
            Me.StudioSettingsExistsText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 450 Then
            Me.StudioSettingsModifiedText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 451 Then
            Me.StudioSettingsStatusText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 452 Then
            Me.SettingsExternalToolsPage = CType(target, System.Windows.Controls.Grid)
            Return
        End If
        If connectionId = 453 Then
            Me.SettingsExternalToolsContentScrollViewer = CType(target, System.Windows.Controls.ScrollViewer)
            Return
        End If
        If connectionId = 454 Then
            AddHandler CType(CType(target, System.Windows.Controls.Button), System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.ExternalToolsRefreshButton_Click)
            Return
        End If
        If connectionId = 455 Then
            ' The tools grid handles its selection, double-click and wheel, each with its own
            ' handler. Its buttons (ids 456 to 462) are separate controls with fields, so code can
            ' enable them according to the grid's selection.
            Me.ExternalToolsGrid = CType(target, System.Windows.Controls.DataGrid)
            AddHandler CType(Me.ExternalToolsGrid, System.Windows.Controls.Primitives.Selector).SelectionChanged, New System.Windows.Controls.SelectionChangedEventHandler(AddressOf Me.ExternalToolsGrid_SelectionChanged)
            AddHandler CType(Me.ExternalToolsGrid, System.Windows.Controls.Control).MouseDoubleClick, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.ExternalToolsGrid_MouseDoubleClick)
            ' As with the other settings grids, the wheel preview runs before the grid scrolls
            ' itself.
            AddHandler CType(Me.ExternalToolsGrid, System.Windows.UIElement).PreviewMouseWheel, New System.Windows.Input.MouseWheelEventHandler(AddressOf Me.ExternalToolsGrid_PreviewMouseWheel)
            Return
        End If
        If connectionId = 456 Then
            Me.ExternalToolsAddButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.ExternalToolsAddButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.ExternalToolsAddButton_Click)
            Return
        End If
        If connectionId = 457 Then
            Me.ExternalToolsEditButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.ExternalToolsEditButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.ExternalToolsEditButton_Click)
            Return
        End If
        If connectionId = 458 Then
            Me.ExternalToolsRemoveButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.ExternalToolsRemoveButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.ExternalToolsRemoveButton_Click)
            Return
        End If
        If connectionId = 459 Then
            Me.ExternalToolsHideButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.ExternalToolsHideButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.ExternalToolsHideButton_Click)
            Return
        End If
        If connectionId = 460 Then
            Me.ExternalToolsMoveUpButton = CType(target, System.Windows.Controls.Button)
            ' With five tools at indexes 0 to 4, index 0 has no row above it and index 4 has none
            ' below. A move up from index 0, or down from index 4, has no place to go.
            AddHandler CType(Me.ExternalToolsMoveUpButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.ExternalToolsMoveUpButton_Click)
            Return
        End If
        If connectionId = 461 Then
            Me.ExternalToolsMoveDownButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.ExternalToolsMoveDownButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.ExternalToolsMoveDownButton_Click)
            Return
        End If
        If connectionId = 462 Then
            Me.ExternalToolsFavouriteButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.ExternalToolsFavouriteButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.ExternalToolsFavouriteButton_Click)
            Return
        End If
        If connectionId = 463 Then
            Me.ExternalToolsStatusText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 464 Then
            Me.SettingsHardwareSupportLinksPage = CType(target, System.Windows.Controls.Grid)
            Return
        End If
        If connectionId = 465 Then
            Me.SettingsHardwareSupportLinksContentScrollViewer = CType(target, System.Windows.Controls.ScrollViewer)
            Return
        End If
        If connectionId = 466 Then
            AddHandler CType(CType(target, System.Windows.Controls.Button), System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.HardwareSupportLinksRefreshButton_Click)
            Return
        End If
        If connectionId = 467 Then
            ' This grid wires the same three events as the tools grid (id 455): selection,
            ' double-click and wheel preview, each with a handler of its own.
            Me.HardwareSupportLinksGrid = CType(target, System.Windows.Controls.DataGrid)
            AddHandler CType(Me.HardwareSupportLinksGrid, System.Windows.Controls.Primitives.Selector).SelectionChanged, New System.Windows.Controls.SelectionChangedEventHandler(AddressOf Me.HardwareSupportLinksGrid_SelectionChanged)
            AddHandler CType(Me.HardwareSupportLinksGrid, System.Windows.Controls.Control).MouseDoubleClick, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.HardwareSupportLinksGrid_MouseDoubleClick)
            AddHandler CType(Me.HardwareSupportLinksGrid, System.Windows.UIElement).PreviewMouseWheel, New System.Windows.Input.MouseWheelEventHandler(AddressOf Me.HardwareSupportLinksGrid_PreviewMouseWheel)
            Return
        End If
        If connectionId = 468 Then
            Me.HardwareSupportLinksAddButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.HardwareSupportLinksAddButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.HardwareSupportLinksAddButton_Click)
            Return
        End If
        If connectionId = 469 Then
            Me.HardwareSupportLinksEditButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.HardwareSupportLinksEditButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.HardwareSupportLinksEditButton_Click)
            Return
        End If
        If connectionId = 470 Then
            Me.HardwareSupportLinksDeleteButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.HardwareSupportLinksDeleteButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.HardwareSupportLinksDeleteButton_Click)
            Return
        End If
        If connectionId = 471 Then
            Me.HardwareSupportLinksEnableButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.HardwareSupportLinksEnableButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.HardwareSupportLinksEnableButton_Click)
            Return
        End If
        If connectionId = 472 Then
            Me.HardwareSupportLinksStatusText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 473 Then
            Me.SettingsClientPage = CType(target, System.Windows.Controls.Grid)
            Return
        End If
        If connectionId = 474 Then
            Me.SettingsClientSectionList = CType(target, System.Windows.Controls.ListBox)
            AddHandler CType(Me.SettingsClientSectionList, System.Windows.Controls.Primitives.Selector).SelectionChanged, New System.Windows.Controls.SelectionChangedEventHandler(AddressOf Me.SettingsSectionList_SelectionChanged)
            Return
        End If
        If connectionId = 475 Then
            Me.SettingsClientContentScrollViewer = CType(target, System.Windows.Controls.ScrollViewer)
            Return
        End If
        If connectionId = 476 Then
            Me.ClientConnectionSection = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 477 Then
            Me.ClientRemoteDesktopSection = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 478 Then
            ' The default port is typed as text. " 4000 " parses to 4000 with Integer.TryParse,
            ' while "4000a" fails and returns 0.
            Me.ClientRemoteDesktopDefaultPortTextBox = CType(target, System.Windows.Controls.TextBox)
            Return
        End If
        If connectionId = 479 Then
            Me.ClientRemoteDesktopSaveButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.ClientRemoteDesktopSaveButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.ClientRemoteDesktopSaveButton_Click)
            Return
        End If
        If connectionId = 480 Then
            Me.ClientRemoteDesktopStatusText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 481 Then
            Me.ClientInventorySection = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 482 Then
            Me.ClientTransferSection = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 483 Then
            Me.ClientSecuritySection = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 484 Then
            Me.SettingsAgentPage = CType(target, System.Windows.Controls.Grid)
            Return
        End If
        If connectionId = 485 Then
            Me.SettingsAgentSectionList = CType(target, System.Windows.Controls.ListBox)
            AddHandler CType(Me.SettingsAgentSectionList, System.Windows.Controls.Primitives.Selector).SelectionChanged, New System.Windows.Controls.SelectionChangedEventHandler(AddressOf Me.SettingsSectionList_SelectionChanged)
            Return
        End If
        If connectionId = 486 Then
            Me.SettingsAgentContentScrollViewer = CType(target, System.Windows.Controls.ScrollViewer)
            Return
        End If
        If connectionId = 487 Then
            Me.AgentPolicySection = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 488 Then
            Me.GlobalAgentPolicyEffectiveText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 489 Then
            ' The nine agent policy combo boxes (ids 489 to 497) have no handlers, so changing one
            ' raises nothing here. Their choices leave the window only when code reads them.
            Me.GlobalAgentPolicyShowTrayIconComboBox = CType(target, System.Windows.Controls.ComboBox)
            Return
        End If
        If connectionId = 490 Then
            Me.GlobalAgentPolicyAllowTrayExitComboBox = CType(target, System.Windows.Controls.ComboBox)
            Return
        End If
        If connectionId = 491 Then
            Me.GlobalAgentPolicyAllowAgentOpenComboBox = CType(target, System.Windows.Controls.ComboBox)
            Return
        End If
        If connectionId = 492 Then
            Me.GlobalAgentPolicyAllowRemoteViewComboBox = CType(target, System.Windows.Controls.ComboBox)
            Return
        End If
        If connectionId = 493 Then
            Me.GlobalAgentPolicyAllowRemoteControlComboBox = CType(target, System.Windows.Controls.ComboBox)
            Return
        End If
        If connectionId = 494 Then
            Me.GlobalAgentPolicyShowRemoteViewNotificationComboBox = CType(target, System.Windows.Controls.ComboBox)
            Return
        End If
        If connectionId = 495 Then
            Me.GlobalAgentPolicyShowRemoteControlNotificationComboBox = CType(target, System.Windows.Controls.ComboBox)
            Return
        End If
        If connectionId = 496 Then
            Me.GlobalAgentPolicyAllowUserRemoteViewDeclineComboBox = CType(target, System.Windows.Controls.ComboBox)
            Return
        End If
        If connectionId = 497 Then
            Me.GlobalAgentPolicyAllowUserRemoteControlDeclineComboBox = CType(target, System.Windows.Controls.ComboBox)
            Return
        End If
        If connectionId = 498 Then
            Me.GlobalAgentPolicySaveButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.GlobalAgentPolicySaveButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.GlobalAgentPolicySaveButton_Click)
            Return
        End If
        If connectionId = 499 Then
            Me.GlobalAgentPolicyStatusText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 500 Then
            Me.AgentUserExperienceSection = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 501 Then
            Me.AgentConnectionSection = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 502 Then
            Me.AgentPathsSection = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 503 Then
            Me.NotificationsSplitter = CType(target, System.Windows.Controls.GridSplitter)
            ' Wired the same way as ScopeSplitter (id 47): start and end of a drag, plus
            ' double-click.
            AddHandler CType(Me.NotificationsSplitter, System.Windows.Controls.Primitives.Thumb).DragStarted, New System.Windows.Controls.Primitives.DragStartedEventHandler(AddressOf Me.NotificationsSplitter_DragStarted)
            ' HorizontalChange is negative for a drag to the left. A splitter moved from x 900 to
            ' x 860 reports -40 when the drag completes.
            AddHandler CType(Me.NotificationsSplitter, System.Windows.Controls.Primitives.Thumb).DragCompleted, New System.Windows.Controls.Primitives.DragCompletedEventHandler(AddressOf Me.NotificationsSplitter_DragCompleted)
            AddHandler CType(Me.NotificationsSplitter, System.Windows.Controls.Control).MouseDoubleClick, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.NotificationsSplitter_MouseDoubleClick)
            Return
        End If
        If connectionId = 504 Then
            ' NotificationsPane, NotificationsCollapsedRail and NotificationsExpandedContent (ids
            ' 504, 505 and 508) are separate elements. Switching between the collapsed and
            ' expanded views means changing the Visibility of each one, not of a single element.
            Me.NotificationsPane = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 505 Then
            Me.NotificationsCollapsedRail = CType(target, System.Windows.Controls.Grid)
            Return
        End If
        If connectionId = 506 Then
            Me.NotificationsExpandButton = CType(target, System.Windows.Controls.Button)
            ' Expand and collapse are separate buttons with separate handlers. Each must leave the
            ' pane in the state the other expects.
            AddHandler CType(Me.NotificationsExpandButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.NotificationsExpandButton_Click)
            Return
        End If
        If connectionId = 507 Then
            Me.NotificationsCollapsedSummaryText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 508 Then
            Me.NotificationsExpandedContent = CType(target, System.Windows.Controls.Grid)
            Return
        End If
        If connectionId = 509 Then
            Me.NotificationsCollapseButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.NotificationsCollapseButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.NotificationsCollapseButton_Click)
            Return
        End If
        If connectionId = 510 Then
            Me.NotificationsSummaryText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 511 Then
            Me.NotificationsMarkAllReadButton = CType(target, System.Windows.Controls.Button)
            ' Mark-all-read and clear-all (ids 511 and 512) have separate handlers. Clearing the
            ' list's items also clears its selection.
            AddHandler CType(Me.NotificationsMarkAllReadButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.NotificationsMarkAllReadButton_Click)
            Return
        End If
        If connectionId = 512 Then
            Me.NotificationsClearAllButton = CType(target, System.Windows.Controls.Button)
            AddHandler CType(Me.NotificationsClearAllButton, System.Windows.Controls.Primitives.ButtonBase).Click, New System.Windows.RoutedEventHandler(AddressOf Me.NotificationsClearAllButton_Click)
            Return
        End If
        If connectionId = 513 Then
            Me.NotificationsList = CType(target, System.Windows.Controls.ListBox)
            ' Clearing the list or removing the selected notification also raises SelectionChanged
            ' with no added items, so the handler must allow no selection.
            AddHandler CType(Me.NotificationsList, System.Windows.Controls.Primitives.Selector).SelectionChanged, New System.Windows.Controls.SelectionChangedEventHandler(AddressOf Me.NotificationsList_SelectionChanged)
            Return
        End If
        If connectionId = 515 Then
            Me.NotificationsEmptyStateText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 516 Then
            ' Status texts are DependencyObjects owned by the UI thread, and setting Text from a
            ' background thread throws InvalidOperationException. Status from network work has to
            ' go through Dispatcher.BeginInvoke, which queues the update, or Dispatcher.Invoke,
            ' which waits for it.
            Me.ConnectionStatusText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 517 Then
            Me.TrayRoleText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 518 Then
            Me.TrayUsernameText = CType(target, System.Windows.Controls.TextBlock)
            ' TrayUsernameText is a TextBlock, so a left-button release stands in for Click. Its
            ' context menu's Opened handler is connected under id 519.
            AddHandler CType(Me.TrayUsernameText, System.Windows.UIElement).MouseLeftButtonUp, New System.Windows.Input.MouseButtonEventHandler(AddressOf Me.TrayUsernameText_MouseLeftButtonUp)
            Return
        End If
        If connectionId = 519 Then
            ' If code opens this menu by setting IsOpen on a left click, PlacementTarget stays
            ' Nothing unless it is set first. A menu opened by a right-click on its owner gets
            ' PlacementTarget set automatically.
            AddHandler CType(target, System.Windows.Controls.ContextMenu).Opened, New System.Windows.RoutedEventHandler(AddressOf Me.TrayUsernameContextMenu_Opened)
            Return
        End If
        If connectionId = 520 Then
            Me.TrayUsernameChangePasswordMenuItem = CType(target, System.Windows.Controls.MenuItem)
            ' This change-password item and MyAccountChangePasswordButton (id 310) are separate
            ' entry points with separate handlers.
            AddHandler Me.TrayUsernameChangePasswordMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.TrayUsernameChangePasswordMenuItem_Click)
            Return
        End If
        If connectionId = 521 Then
            Me.TrayUsernameLogoutMenuItem = CType(target, System.Windows.Controls.MenuItem)
            AddHandler Me.TrayUsernameLogoutMenuItem.Click, New System.Windows.RoutedEventHandler(AddressOf Me.TrayUsernameLogoutMenuItem_Click)
            Return
        End If
        If connectionId = 522 Then
            Me.StatusText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 523 Then
            ' Like the package overlay, this Border blocks clicks over its whole area only when it
            ' has a Background. While it is Visible with a Background set, nothing under it can be
            ' clicked.
            Me.LoginGateOverlay = CType(target, System.Windows.Controls.Border)
            Return
        End If
        If connectionId = 524 Then
            Me.LoginGateTitleText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        If connectionId = 525 Then
            Me.LoginGateMessageText = CType(target, System.Windows.Controls.TextBlock)
            Return
        End If
        ' Reached only when connectionId matched none of the branches above, since each of them
        ' returns early.
        Me._contentLoaded = True
    End Sub

End Class
End Namespace
