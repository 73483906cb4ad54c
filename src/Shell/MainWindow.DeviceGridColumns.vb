Imports Alverix.Studio.Services

Namespace Shell

    Partial Public Class MainWindow
        Inherits Window

#Region "Device grid column layout"

        ''' <summary>
        ''' One read-only text column per definition. Its Visibility and Width start at the
        ''' defaults; ApplySavedDeviceGridColumnLayout then applies what the user saved.
        ''' </summary>
        Private Function CreateDeviceGridColumn(definition As DeviceGridColumnDefinition) As DataGridColumn
            Dim cellStyle As New Style(GetType(TextBlock))
            cellStyle.Setters.Add(New Setter(TextBlock.TextTrimmingProperty, TextTrimming.CharacterEllipsis))
            cellStyle.Setters.Add(New Setter(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center))
            If definition.StrongText Then
                cellStyle.Setters.Add(New Setter(TextBlock.FontWeightProperty, FontWeights.SemiBold))
            End If
            ' The watched indicator is a private-use glyph, so its column uses the icon font.
            If String.Equals(definition.BindingPath, "WatchedIndicatorGlyph", StringComparison.Ordinal) Then
                cellStyle.Setters.Add(New Setter(TextBlock.FontFamilyProperty, New FontFamily("Segoe MDL2 Assets")))
                cellStyle.Setters.Add(New Setter(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Center))
            End If

            Return New DataGridTextColumn() With {
                .Header = definition.Header,
                .Binding = New Binding(definition.BindingPath) With {.Mode = BindingMode.OneWay},
                .SortMemberPath = definition.BindingPath,
                .IsReadOnly = True,
                .Width = New DataGridLength(definition.DefaultWidth),
                .Visibility = If(definition.DefaultVisible OrElse definition.IsRequired, Visibility.Visible, Visibility.Collapsed),
                .ElementStyle = cellStyle
            }
        End Function

        ''' <summary>
        ''' Keys compare case-insensitively; an unknown key gives Nothing.
        ''' </summary>
        Private Function FindDeviceGridColumn(key As String) As DataGridColumn
            If String.IsNullOrWhiteSpace(key) Then Return Nothing
            For Each pair In _deviceGridColumnKeys
                If String.Equals(pair.Value, key, StringComparison.OrdinalIgnoreCase) Then
                    Return pair.Key
                End If
            Next
            Return Nothing
        End Function

        Private Function GetDeviceGridColumnDefinition(column As DataGridColumn) As DeviceGridColumnDefinition
            Dim key As String = Nothing
            If column Is Nothing OrElse Not _deviceGridColumnKeys.TryGetValue(column, key) Then Return Nothing
            Return DeviceGridColumnDefinitions.FirstOrDefault(Function(definition) String.Equals(definition.Key, key, StringComparison.OrdinalIgnoreCase))
        End Function

        Private Sub EnsureRequiredDeviceGridColumnsVisible()
            For Each definition In DeviceGridColumnDefinitions.Where(Function(item) item.IsRequired)
                Dim column = FindDeviceGridColumn(definition.Key)
                If column IsNot Nothing Then
                    column.Visibility = Visibility.Visible
                End If
            Next
        End Sub

        ''' <summary>
        ''' Restores visibility, width and order from the settings. Saved keys that no longer
        ''' exist are skipped, and columns with no saved entry keep their defaults. Display
        ''' indexes are applied in ascending order, because WPF shifts the other columns on each
        ''' change.
        ''' </summary>
        Private Sub ApplySavedDeviceGridColumnLayout()
            Dim saved = _settingsStore.Load().DeviceGridColumns
            If saved Is Nothing OrElse saved.Count = 0 Then
                EnsureRequiredDeviceGridColumnsVisible()
                Return
            End If

            Dim maxIndex = DeviceGrid.Columns.Count - 1
            For Each item In saved.Where(Function(entry) entry IsNot Nothing).OrderBy(Function(entry) entry.DisplayIndex)
                Dim column = FindDeviceGridColumn(item.Key)
                If column Is Nothing Then Continue For

                column.Visibility = If(item.IsVisible, Visibility.Visible, Visibility.Collapsed)
                If item.Width.HasValue AndAlso item.Width.Value > 0 Then
                    column.Width = New DataGridLength(item.Width.Value)
                End If
                column.DisplayIndex = Math.Max(0, Math.Min(maxIndex, item.DisplayIndex))
            Next

            EnsureRequiredDeviceGridColumnsVisible()
        End Sub

        ''' <summary>
        ''' Writes every keyed column's visibility, display index and pixel width (the width set by
        ''' a resize or a reset, else the one on screen). Nothing is
        ''' written while the compact Pending Approval layout is shown, because that layout is not
        ''' the user's.
        ''' </summary>
        Private Sub SaveDeviceGridColumnLayout()
            _deviceGridColumnSaveTimer?.Stop()
            If _pendingApprovalLayoutActive OrElse DeviceGrid Is Nothing OrElse _deviceGridColumnKeys.Count = 0 Then Return

            Dim settings = _settingsStore.Load()
            settings.DeviceGridColumns = DeviceGrid.Columns.
                Where(Function(column) _deviceGridColumnKeys.ContainsKey(column)).
                Select(Function(column) New StudioDeviceGridColumnSetting() With {
                    .Key = _deviceGridColumnKeys(column),
                    .IsVisible = column.Visibility = Visibility.Visible,
                    .DisplayIndex = column.DisplayIndex,
                    .Width = If(column.Width.IsAbsolute, column.Width.Value, If(column.ActualWidth > 0, column.ActualWidth, CType(Nothing, Double?)))
                }).
                ToList()
            _settingsStore.Save(settings)
        End Sub

        ''' <summary>
        ''' Drags and resizes raise many changes; the timer saves once they settle.
        ''' </summary>
        Private Sub ScheduleDeviceGridColumnLayoutSave()
            If _isApplyingDeviceGridColumns OrElse _pendingApprovalLayoutActive Then Return
            If _deviceGridColumnSaveTimer Is Nothing Then
                SaveDeviceGridColumnLayout()
                Return
            End If

            _deviceGridColumnSaveTimer.Stop()
            _deviceGridColumnSaveTimer.Start()
        End Sub

        Private Sub DeviceGridColumnSaveTimer_Tick(sender As Object, e As EventArgs)
            _deviceGridColumnSaveTimer?.Stop()
            SaveDeviceGridColumnLayout()
        End Sub

        Private Sub DeviceGridColumnWidthChanged(sender As Object, e As EventArgs)
            ScheduleDeviceGridColumnLayoutSave()
        End Sub

        Private Sub DeviceGrid_ColumnReordered(sender As Object, e As DataGridColumnEventArgs)
            ScheduleDeviceGridColumnLayoutSave()
        End Sub

        Private Sub DeviceGrid_ColumnDisplayIndexChanged(sender As Object, e As DataGridColumnEventArgs)
            ScheduleDeviceGridColumnLayoutSave()
        End Sub

#End Region

    End Class

End Namespace
