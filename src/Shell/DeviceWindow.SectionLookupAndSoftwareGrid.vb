' Partial class of the device window that ties the scrollable section panes to the navigation list
' and drives the software inventory grid. Section keys map to named section elements. The scroll
' position picks which section counts as current, and that choice selects the matching navigation
' item under a guard flag. The two optional software columns are driven by two boolean fields:
' these are loaded from and saved to the settings store, and they decide column visibility, the
' grid's minimum width, and the metrics of a separate horizontal scrollbar kept in step with the
' table's scroll viewer. The wheel handlers swap default grid scrolling for fixed-step outer
' scrolling or Shift-driven horizontal scrolling.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Controls.Primitives
Imports Alverix.Studio.Services

Namespace Shell
Partial Public Class DeviceWindow
    Inherits Window

    ''' <summary>
    ''' Does nothing for a null element. Otherwise it restarts a three-second opacity pulse on the
    ''' element: deep dips to 0.35 at 0.25s and 0.75s, then shallower dips to 0.45 at 1.35s and 0.6
    ''' at 2.25s. Each dip returns to 1.0, so the pulse fades out rather than stopping abruptly.
    ''' </summary>
    Private Shared Sub PulseElement(ByVal element As UIElement)
        If element Is Nothing Then
            Return
        End If
        ' Removing any running opacity animation first makes a repeated call start the pulse from
        ' its beginning instead of layering on an older one.
        element.BeginAnimation(UIElement.OpacityProperty, Nothing)
        element.Opacity = 1.0
        
        Dim pulseAnimation As New DoubleAnimationUsingKeyFrames With {
            .Duration = System.TimeSpan.FromSeconds(3)
        }
        pulseAnimation.KeyFrames.Add(New LinearDoubleKeyFrame(1.0, KeyTime.FromTimeSpan(System.TimeSpan.Zero)))
        pulseAnimation.KeyFrames.Add(New LinearDoubleKeyFrame(0.35, KeyTime.FromTimeSpan(System.TimeSpan.FromSeconds(0.25))))
        pulseAnimation.KeyFrames.Add(New LinearDoubleKeyFrame(1.0, KeyTime.FromTimeSpan(System.TimeSpan.FromSeconds(0.5))))
        pulseAnimation.KeyFrames.Add(New LinearDoubleKeyFrame(0.35, KeyTime.FromTimeSpan(System.TimeSpan.FromSeconds(0.75))))
        pulseAnimation.KeyFrames.Add(New LinearDoubleKeyFrame(1.0, KeyTime.FromTimeSpan(System.TimeSpan.FromSeconds(1.0))))
        pulseAnimation.KeyFrames.Add(New LinearDoubleKeyFrame(0.45, KeyTime.FromTimeSpan(System.TimeSpan.FromSeconds(1.35))))
        pulseAnimation.KeyFrames.Add(New LinearDoubleKeyFrame(1.0, KeyTime.FromTimeSpan(System.TimeSpan.FromSeconds(1.7))))
        pulseAnimation.KeyFrames.Add(New LinearDoubleKeyFrame(0.6, KeyTime.FromTimeSpan(System.TimeSpan.FromSeconds(2.25))))
        pulseAnimation.KeyFrames.Add(New LinearDoubleKeyFrame(1.0, KeyTime.FromTimeSpan(System.TimeSpan.FromSeconds(3.0))))
        ' With Stop, the animated value is dropped when the timeline ends and opacity falls back
        ' to the local value 1.0 set above. The Completed handler then removes the animation from
        ' the property.
        pulseAnimation.FillBehavior = FillBehavior.Stop
        AddHandler pulseAnimation.Completed, Sub(s, args) element.BeginAnimation(UIElement.OpacityProperty, Nothing)
        
        element.BeginAnimation(UIElement.OpacityProperty, pulseAnimation)
    End Sub

    ''' <summary>
    ''' Walks up the visual tree starting with start itself, so start is returned if it is already a
    ''' T. Returns Nothing when start is Nothing or when no ancestor matches.
    ''' </summary>
    Private Shared Function FindAncestor(Of T As DependencyObject)(ByVal start As DependencyObject) As T
        Dim current As DependencyObject = start
        
        While current IsNot Nothing
            Dim typed As T = TryCast(current, T)
            If typed IsNot Nothing Then
                Return typed
            End If
            current = VisualTreeHelper.GetParent(current)
        End While
        
        Return Nothing
    End Function

    Private Sub UpdateSelectedSectionFromScroll(ByVal scrollViewer As ScrollViewer, ByVal sectionKeys As IReadOnlyList(Of String))
        If scrollViewer Is Nothing OrElse sectionKeys Is Nothing OrElse sectionKeys.Count = 0 OrElse _isScrollingToSection Then
            Return
        End If
        
        Dim nearestKey As String = String.Empty
        Dim nearestDistance As Double = Double.MaxValue
        
        For Each key As String In sectionKeys
            Dim element As FrameworkElement = GetSectionElement(key)
            If element Is Nothing OrElse Not element.IsVisible Then
                Continue For
            End If
            
            ' TransformToAncestor throws InvalidOperationException when the element is not a
            ' visual descendant of the scroll viewer. Such a section is skipped and the others are
            ' still measured.
            Try
                Dim point As Point = element.TransformToAncestor(scrollViewer).Transform(New Point(0, 0))
                Dim distance As Double = Math.Abs(point.Y - 24.0)
                ' Sections at or above the line count at half their distance, which favours the
                ' section just scrolled past. For example, A at Y=-40 scores 64*0.5=32 and B at
                ' Y=60 scores 36, so A wins.
                If point.Y <= 24.0 Then
                    distance = Math.Abs(point.Y - 24.0) * 0.5
                End If
                
                ' The empty check accepts the first measurable section outright. Later sections
                ' replace it only when strictly closer, so a tie keeps the key that comes earlier
                ' in sectionKeys.
                If String.IsNullOrWhiteSpace(nearestKey) OrElse distance < nearestDistance Then
                    nearestKey = key
                    nearestDistance = distance
                End If
            Catch ex As InvalidOperationException
            End Try
        Next
        
        ' When no section is visible or every transform failed, the current navigation selection
        ' is left unchanged.
        If Not String.IsNullOrWhiteSpace(nearestKey) Then
            SelectNavigationItemByTag(nearestKey)
        End If
    End Sub

    ''' <summary>
    ''' Returns early when the item is missing or already selected, so no redundant selection change
    ''' or BringIntoView happens.
    ''' </summary>
    Private Sub SelectNavigationItemByTag(ByVal tag As String)
        If NavigationList Is Nothing OrElse String.IsNullOrWhiteSpace(tag) Then
            Return
        End If
        
        Dim item As ListBoxItem = FindNavigationItemByTag(tag)
        If item Is Nothing OrElse Object.ReferenceEquals(NavigationList.SelectedItem, item) Then
            Return
        End If
        
        ' The flag is raised only around the assignment so code reacting to the selection can tell
        ' it came from scrolling. Finally clears it even if that code throws.
        _isSelectingNavigationFromScroll = True
        Try
            NavigationList.SelectedItem = item
            item.BringIntoView()
        Finally
            _isSelectingNavigationFromScroll = False
        End Try
    End Sub

    ''' <summary>
    ''' Compares each ListBoxItem's Tag as a string, ignoring case, and returns the first match.
    ''' Entries that are not ListBoxItem are skipped, and a null Tag is read as empty.
    ''' NavigationList must be non-null, which the caller checks.
    ''' </summary>
    Private Function FindNavigationItemByTag(ByVal tag As String) As ListBoxItem
        For Each item As Object In NavigationList.Items
            Dim listItem As ListBoxItem = TryCast(item, ListBoxItem)
            If listItem Is Nothing Then
                Continue For
            End If
            
            Dim itemTag As String = If(listItem.Tag, String.Empty).ToString()
            If String.Equals(itemTag, tag, StringComparison.OrdinalIgnoreCase) Then
                Return listItem
            End If
        Next
        
        Return Nothing
    End Function

    ''' <summary>
    ''' A new list is built on each call. Every key must have a case in GetSectionElement, otherwise
    ''' the scroll tracker gets Nothing for it and never selects it.
    ''' </summary>
    Private Shared Function GetSummarySectionKeys() As IReadOnlyList(Of String)
        Return New List(Of String) From {
            "Summary:Hardware",
            "Summary:DiskSummary",
            "Summary:Network",
            "Summary:User",
            "Summary:Uptime",
            "Summary:OperatingSystem",
            "Summary:Security",
            "Summary:Alverix",
            "Summary:Groups",
            "Summary:UserDefinedFields"
        }
    End Function

    ''' <summary>
    ''' Same contract as the summary keys. Note that "Hardware:Disks" resolves to the volumes
    ''' section, not the physical disks section.
    ''' </summary>
    Private Shared Function GetHardwareSectionKeys() As IReadOnlyList(Of String)
        Return New List(Of String) From {
            "Hardware:System",
            "Hardware:Os",
            "Hardware:CpuMemory",
            "Hardware:MemoryModules",
            "Hardware:PhysicalDisks",
            "Hardware:Disks",
            "Hardware:Network",
            "Hardware:VideoCards",
            "Hardware:Monitors",
            "Hardware:Printers",
            "Hardware:Battery",
            "Hardware:Security",
            "Hardware:DriverWarnings",
            "Hardware:Metadata"
        }
    End Function

    ''' <summary>
    ''' Translates a section key into its named element. Any unknown key returns Nothing, which
    ''' callers treat as a section to skip.
    ''' </summary>
    Private Function GetSectionElement(ByVal sectionKey As String) As FrameworkElement
        Select Case sectionKey
            Case "Summary:Hardware"
                Return HardwareSection
            Case "Summary:DiskSummary"
                Return DiskSummarySection
            Case "Summary:Network"
                Return NetworkSection
            Case "Summary:User"
                Return UserSection
            Case "Summary:Uptime"
                Return UptimeSection
            Case "Summary:OperatingSystem"
                Return OperatingSystemSection
            Case "Summary:Security"
                Return SecuritySection
            Case "Summary:Alverix"
                Return AlverixSection
            Case "Summary:Groups"
                Return GroupsSection
            Case "Summary:UserDefinedFields"
                Return UserDefinedFieldsSection
            Case "Hardware:System"
                Return HardwareSystemSection
            Case "Hardware:Os"
                Return HardwareOsSection
            Case "Hardware:CpuMemory"
                Return HardwareCpuMemorySection
            Case "Hardware:MemoryModules"
                Return HardwareMemoryModulesSection
            Case "Hardware:PhysicalDisks"
                Return HardwarePhysicalDisksSection
            Case "Hardware:Disks"
                Return HardwareVolumesSection
            Case "Hardware:Network"
                Return HardwareNetworkSection
            Case "Hardware:VideoCards"
                Return HardwareVideoCardsSection
            Case "Hardware:Monitors"
                Return HardwareMonitorsSection
            Case "Hardware:Printers"
                Return HardwarePrintersSection
            Case "Hardware:Battery"
                Return HardwareBatterySection
            Case "Hardware:Security"
                Return HardwareSecuritySection
            Case "Hardware:DriverWarnings"
                Return HardwareDriverWarningsSection
            Case "Hardware:Metadata"
                Return HardwareMetadataSection
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Every text change re-runs the full inventory filter.
    ''' </summary>
    Private Sub SoftwareSearchBox_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        ApplySoftwareInventoryFilter()
    End Sub

    ''' <summary>
    ''' Only headers whose containing DataGrid is SoftwareInventoryGrid open the column menu. For
    ''' headers of other grids the event is left unhandled and continues normally.
    ''' </summary>
    Private Sub DeviceWindowGridColumnHeader_PreviewMouseRightButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Dim header As DataGridColumnHeader = TryCast(sender, DataGridColumnHeader)
        If header IsNot Nothing AndAlso Object.ReferenceEquals(FindAncestor(Of DataGrid)(header), SoftwareInventoryGrid) Then
            OpenSoftwareInventoryColumnMenu(header)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' A fresh menu is built on every right-click, so the check marks always reflect the current
    ''' column flags. Resource references keep the menu colours following the active theme.
    ''' </summary>
    Private Sub OpenSoftwareInventoryColumnMenu(ByVal header As DataGridColumnHeader)
        Dim menu As New ContextMenu()
        menu.SetResourceReference(Control.BackgroundProperty, "MenuBackgroundBrush")
        menu.SetResourceReference(Control.ForegroundProperty, "MenuForegroundBrush")
        menu.SetResourceReference(Control.BorderBrushProperty, "MenuBorderBrush")
        
        ' IsCheckable lets the item flip its own check mark on click. The handler then flips the
        ' backing field through the toggle method.
        Dim installLocationItem As New MenuItem() With { .Header = "Install location", .IsCheckable = True, .IsChecked = _showSoftwareInstallLocationColumn }
        AddHandler installLocationItem.Click, Sub(s, ev) ToggleSoftwareInventoryInstallLocationColumn()
        
        Dim registryItem As New MenuItem() With { .Header = "Registry key", .IsCheckable = True, .IsChecked = _showSoftwareRegistryColumn }
        AddHandler registryItem.Click, Sub(s, ev) ToggleSoftwareInventoryRegistryColumn()
        
        menu.Items.Add(installLocationItem)
        menu.Items.Add(registryItem)
        menu.PlacementTarget = header
        menu.Placement = PlacementMode.Bottom
        menu.IsOpen = True
    End Sub

    ''' <summary>
    ''' Any failure while loading falls back to both optional columns hidden, which matches the
    ''' 760-pixel base minimum width.
    ''' </summary>
    Private Sub LoadSoftwareInventoryColumnSettings()
        Try
            Dim settings As StudioSettings = _settingsStore.Load()
            _showSoftwareInstallLocationColumn = settings.ShowSoftwareInventoryInstallLocationColumn
            _showSoftwareRegistryColumn = settings.ShowSoftwareInventoryRegistryColumn
        Catch ex As System.Exception
            _showSoftwareInstallLocationColumn = False
            _showSoftwareRegistryColumn = False
        End Try
    End Sub

    ''' <summary>
    ''' Loads the whole settings object, changes only the two column flags and saves it back, so
    ''' other stored settings are kept. A failure is logged and not thrown, so the in-memory flags
    ''' stay as they are but are not persisted.
    ''' </summary>
    Private Sub SaveSoftwareInventoryColumnSettings()
        Try
            Dim settings As StudioSettings = _settingsStore.Load()
            settings.ShowSoftwareInventoryInstallLocationColumn = _showSoftwareInstallLocationColumn
            settings.ShowSoftwareInventoryRegistryColumn = _showSoftwareRegistryColumn
            _settingsStore.Save(settings)
        Catch ex As System.Exception
            Logger.Warn(ex, "Software inventory column settings could not be saved.")
        End Try
    End Sub

    ''' <summary>
    ''' Order matters here: the columns are shown or hidden first, then the minimum width is
    ''' recomputed from the same flags, and only then are the table width and scrollbar recalculated
    ''' from it.
    ''' </summary>
    Private Sub ApplySoftwareInventoryColumnVisibility()
        If SoftwareInstallLocationColumn IsNot Nothing Then
            SoftwareInstallLocationColumn.Visibility = If(_showSoftwareInstallLocationColumn, Visibility.Visible, Visibility.Collapsed)
        End If
        
        If SoftwareRegistryColumn IsNot Nothing Then
            SoftwareRegistryColumn.Visibility = If(_showSoftwareRegistryColumn, Visibility.Visible, Visibility.Collapsed)
        End If
        
        If SoftwareInventoryGrid IsNot Nothing Then
            SoftwareInventoryGrid.MinWidth = GetSoftwareInventoryMinimumWidth()
        End If
        
        UpdateSoftwareTableWidth()
        UpdateSoftwareHorizontalScrollBar()
    End Sub

    ''' <summary>
    ''' Handled=True suppresses the DataGrid's built-in sort. Clicking the current sort column
    ''' (compared ignoring case) flips the direction; a different column starts ascending. A column
    ''' without a SortMemberPath is ignored entirely.
    ''' </summary>
    Private Sub SoftwareInventoryGrid_Sorting(ByVal sender As Object, ByVal e As DataGridSortingEventArgs)
        e.Handled = True
        Dim member As String = e.Column.SortMemberPath
        
        If Not String.IsNullOrWhiteSpace(member) Then
            If String.Equals(_softwareSortMember, member, StringComparison.OrdinalIgnoreCase) Then
                _softwareSortDirection = If(_softwareSortDirection = System.ComponentModel.ListSortDirection.Ascending, System.ComponentModel.ListSortDirection.Descending, System.ComponentModel.ListSortDirection.Ascending)
            Else
                _softwareSortMember = member
                _softwareSortDirection = System.ComponentModel.ListSortDirection.Ascending
            End If
            
            ApplySoftwareInventoryFilter()
            UpdateSoftwareSortIndicators()
        End If
    End Sub

    ''' <summary>
    ''' Applies a default header arrow to the other grids only where no column already shows a
    ''' direction.
    ''' </summary>
    Private Sub ApplyDefaultGridSortIndicators()
        UpdateSoftwareSortIndicators()
        EnsureGridSortIndicator(EventViewerGrid, "TimestampSortKey", System.ComponentModel.ListSortDirection.Descending)
        EnsureGridSortIndicator(AuditLogGrid, "TimestampSortKey", System.ComponentModel.ListSortDirection.Descending)
        EnsureGridSortIndicator(TaskListGrid, "ProcessName", System.ComponentModel.ListSortDirection.Ascending)
        EnsureGridSortIndicator(ServicesGrid, "DisplayName", System.ComponentModel.ListSortDirection.Ascending)
    End Sub

    ''' <summary>
    ''' If any column already has a SortDirection, the grid is left alone so an existing choice
    ''' survives. Otherwise the column whose SortMemberPath matches (ignoring case) gets the default
    ''' direction and all other columns are cleared. Setting SortDirection only changes the header
    ''' glyph; it does not reorder items.
    ''' </summary>
    Private Shared Sub EnsureGridSortIndicator(ByVal grid As DataGrid, ByVal defaultSortMember As String, ByVal defaultDirection As System.ComponentModel.ListSortDirection)
        If grid Is Nothing OrElse String.IsNullOrWhiteSpace(defaultSortMember) Then
            Return
        End If
        
        For Each column As DataGridColumn In grid.Columns
            If column.SortDirection.HasValue Then
                Return
            End If
        Next
        
        For Each column As DataGridColumn In grid.Columns
            If String.Equals(column.SortMemberPath, defaultSortMember, StringComparison.OrdinalIgnoreCase) Then
                column.SortDirection = New System.Nullable(Of System.ComponentModel.ListSortDirection)(defaultDirection)
            Else
                column.SortDirection = Nothing
            End If
        Next
    End Sub

    ''' <summary>
    ''' Scrolls the outer SoftwareScrollViewer a fixed 72 pixels per wheel event, whatever the delta
    ''' size. The offset is clamped between 0 and ScrollableHeight. Marking the event handled keeps
    ''' the grid's own scrolling from also acting on it.
    ''' </summary>
    Private Sub SoftwareInventoryGrid_PreviewMouseWheel(ByVal sender As Object, ByVal e As MouseWheelEventArgs)
        If SoftwareScrollViewer Is Nothing Then
            Return
        End If
        
        If e.Delta > 0 Then
            SoftwareScrollViewer.ScrollToVerticalOffset(Math.Max(0.0, SoftwareScrollViewer.VerticalOffset - 72.0))
        Else
            SoftwareScrollViewer.ScrollToVerticalOffset(Math.Min(SoftwareScrollViewer.ScrollableHeight, SoftwareScrollViewer.VerticalOffset + 72.0))
        End If
        
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Shift+wheel turns into horizontal scrolling: one notch up (Delta 120) gives -120/120*96 =
    ''' -96 pixels (left), and one notch down gives +96. Without Shift, or when the check declines,
    ''' the grid scrolls vertically as usual.
    ''' </summary>
    Private Sub TaskListGrid_PreviewMouseWheel(ByVal sender As Object, ByVal e As MouseWheelEventArgs)
        If (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift AndAlso ShouldHandleTaskListHorizontalMouseWheel() Then
            ScrollTaskListHorizontally(-e.Delta / 120.0 * 96.0)
            e.Handled = True
        End If
    End Sub

    Private Sub ServicesGrid_PreviewMouseWheel(ByVal sender As Object, ByVal e As MouseWheelEventArgs)
        If (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift AndAlso ShouldHandleServicesHorizontalMouseWheel() Then
            ScrollServicesHorizontally(-e.Delta / 120.0 * 96.0)
            e.Handled = True
        End If
    End Sub

    Private Sub EventViewerGrid_PreviewMouseWheel(ByVal sender As Object, ByVal e As MouseWheelEventArgs)
        If (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift AndAlso ShouldHandleEventViewerHorizontalMouseWheel() Then
            ScrollEventViewerHorizontally(-e.Delta / 120.0 * 96.0)
            e.Handled = True
        End If
    End Sub

    Private Sub AuditLogGrid_PreviewMouseWheel(ByVal sender As Object, ByVal e As MouseWheelEventArgs)
        If (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift AndAlso ShouldHandleAuditLogHorizontalMouseWheel() Then
            ScrollAuditLogHorizontally(-e.Delta / 120.0 * 96.0)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Shift+wheel scrolls the findings horizontally like the other grids. Any other wheel event
    ''' moves the outer security posture viewer by 72 pixels, clamped like the software grid's.
    ''' </summary>
    Private Sub SecurityPostureFindingsGrid_PreviewMouseWheel(ByVal sender As Object, ByVal e As MouseWheelEventArgs)
        If (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift AndAlso ShouldHandleSecurityPostureFindingsHorizontalMouseWheel() Then
            ScrollSecurityPostureFindingsHorizontally(-e.Delta / 120.0 * 96.0)
            e.Handled = True
            ' Returning here keeps a horizontal scroll from also scrolling the outer viewer
            ' vertically.
            Return
        End If
        If SecurityPostureScrollViewer Is Nothing Then
            Return
        End If
        
        If e.Delta > 0 Then
            SecurityPostureScrollViewer.ScrollToVerticalOffset(Math.Max(0.0, SecurityPostureScrollViewer.VerticalOffset - 72.0))
        Else
            SecurityPostureScrollViewer.ScrollToVerticalOffset(Math.Min(SecurityPostureScrollViewer.ScrollableHeight, SecurityPostureScrollViewer.VerticalOffset + 72.0))
        End If
        
        e.Handled = True
    End Sub

    Private Sub SoftwareTableScrollViewer_ScrollChanged(ByVal sender As Object, ByVal e As ScrollChangedEventArgs)
        UpdateSoftwareHorizontalScrollBar()
    End Sub

    ''' <summary>
    ''' A resize changes the viewport, so the grid width is recomputed before the scrollbar metrics
    ''' that depend on it.
    ''' </summary>
    Private Sub SoftwareTableScrollViewer_SizeChanged(ByVal sender As Object, ByVal e As SizeChangedEventArgs)
        UpdateSoftwareTableWidth()
        UpdateSoftwareHorizontalScrollBar()
    End Sub

    Private Sub SoftwareInventoryGrid_SizeChanged(ByVal sender As Object, ByVal e As SizeChangedEventArgs)
        UpdateSoftwareHorizontalScrollBar()
    End Sub

    ''' <summary>
    ''' Moves the table to the bar's new value. The flag stops UpdateSoftwareHorizontalScrollBar
    ''' from writing Value back while the offset is being applied.
    ''' </summary>
    Private Sub SoftwareHorizontalScrollBar_Scroll(ByVal sender As Object, ByVal e As ScrollEventArgs)
        If SoftwareTableScrollViewer Is Nothing OrElse _isUpdatingSoftwareHorizontalScroll Then
            Return
        End If
        
        _isUpdatingSoftwareHorizontalScroll = True
        SoftwareTableScrollViewer.ScrollToHorizontalOffset(e.NewValue)
        _isUpdatingSoftwareHorizontalScroll = False
    End Sub

    ''' <summary>
    ''' Mirrors the scroll viewer's horizontal metrics onto the standalone bar. The bar is hidden
    ''' unless more than half a pixel can scroll, so sub-pixel overflow never shows it. LargeChange
    ''' is 80% of the viewport with a floor of 48, for example 800 for a 1000-pixel viewport.
    ''' </summary>
    Private Sub UpdateSoftwareHorizontalScrollBar()
        If SoftwareTableScrollViewer Is Nothing OrElse SoftwareHorizontalScrollBar Is Nothing Then
            Return
        End If
        
        UpdateSoftwareTableWidth()
        Dim scrollableWidth As Double = SoftwareTableScrollViewer.ScrollableWidth
        SoftwareHorizontalScrollBar.Visibility = If(scrollableWidth > 0.5, Visibility.Visible, Visibility.Collapsed)
        SoftwareHorizontalScrollBar.Maximum = Math.Max(0.0, scrollableWidth)
        SoftwareHorizontalScrollBar.ViewportSize = Math.Max(0.0, SoftwareTableScrollViewer.ViewportWidth)
        SoftwareHorizontalScrollBar.SmallChange = 24.0
        SoftwareHorizontalScrollBar.LargeChange = Math.Max(48.0, SoftwareTableScrollViewer.ViewportWidth * 0.8)
        
        ' Value is clamped into 0..Maximum and written under the flag, so the Scroll handler
        ' ignores anything that fires during this write.
        If Not _isUpdatingSoftwareHorizontalScroll Then
            _isUpdatingSoftwareHorizontalScroll = True
            SoftwareHorizontalScrollBar.Value = Math.Max(0.0, Math.Min(SoftwareHorizontalScrollBar.Maximum, SoftwareTableScrollViewer.HorizontalOffset))
            _isUpdatingSoftwareHorizontalScroll = False
        End If
    End Sub

    ''' <summary>
    ''' Sizes the grid to the larger of its column minimum and the viewport, so it fills the space
    ''' but overflows when columns need more. For example, with both columns shown the minimum is
    ''' 1340; in an 1100-pixel viewport the width becomes 1340, leaving 240 pixels to scroll. An
    ''' unmeasured or non-finite viewport is skipped.
    ''' </summary>
    Private Sub UpdateSoftwareTableWidth()
        If SoftwareTableScrollViewer Is Nothing OrElse SoftwareInventoryGrid Is Nothing Then
            Return
        End If
        
        Dim viewportWidth As Double = SoftwareTableScrollViewer.ViewportWidth
        If Double.IsNaN(viewportWidth) OrElse Double.IsInfinity(viewportWidth) OrElse viewportWidth <= 0 Then
            Return
        End If
        
        Dim desiredWidth As Double = Math.Max(GetSoftwareInventoryMinimumWidth(), viewportWidth)
        ' The half-pixel tolerance avoids setting Width again for negligible differences, which
        ' would trigger another layout pass and another size change.
        If Double.IsNaN(SoftwareInventoryGrid.Width) OrElse Math.Abs(SoftwareInventoryGrid.Width - desiredWidth) > 0.5 Then
            SoftwareInventoryGrid.Width = desiredWidth
        End If
    End Sub

    ''' <summary>
    ''' Base 760 pixels, plus 220 when the install location column is shown and 360 when the
    ''' registry column is shown, for a range of 760 to 1340.
    ''' </summary>
    Private Function GetSoftwareInventoryMinimumWidth() As Double
        Dim requiredWidth As Double = 760.0
        If _showSoftwareInstallLocationColumn Then
            requiredWidth += 220.0
        End If
        If _showSoftwareRegistryColumn Then
            requiredWidth += 360.0
        End If
        Return Math.Max(760.0, requiredWidth)
    End Function

End Class
End Namespace
