' Builds a modal WPF dialog entirely in code that lists group options as three-state checkboxes
' and records the user's choices back onto those option objects. The constructor lays out a
' header, a scrolling option list and OK/Cancel buttons. BuildOptionsPanel splits options into a
' flat "Special" section and a "Custom Groups" section, which is nested by parent id. Each
' checkbox writes its state into the option it carries in Tag. After the dialog closes with OK,
' the caller reads GetChangedOptions to get the options whose new state is definite.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports Alverix.Studio.Services

Namespace Shell
    Friend NotInheritable Class ManageGroupsDialog
        Inherits Window

        ''' <summary>
        ''' Holds the caller's options in their original order; later methods filter and sort only
        ''' copies of this list, and GetChangedOptions reads the states the checkbox handler writes
        ''' back into these same objects.
        ''' </summary>
        Private ReadOnly _options As List(Of ManageGroupsOption)

        Public Sub New(targetDisplay As String, options As IEnumerable(Of ManageGroupsOption))
            ' The chrome theme service is attached before any other property is set.
            NativeWindowChromeThemeService.Attach(Me)
            ' A Nothing argument becomes an empty list, so every later use of _options can rely on
            ' a list being present.
            _options = If(options Is Nothing, New List(Of ManageGroupsOption)(), options.ToList())

            Title = "Manage Groups"
            Width = 460
            Height = 540
            MinWidth = 360
            MinHeight = 320
            WindowStartupLocation = WindowStartupLocation.CenterOwner
            ResizeMode = ResizeMode.CanResizeWithGrip
            ' SetResourceReference binds to the named brush resource by lookup rather than copying
            ' a value, so the window and the panels below follow theme resource changes while the
            ' dialog is open.
            SetResourceReference(BackgroundProperty, "PanelBackgroundBrush")

            Dim root As New Grid With {.Margin = New Thickness(18)}
            root.SetResourceReference(BackgroundProperty, "PanelBackgroundBrush")
            root.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
            root.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})
            root.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
            Content = root

            ' The two-argument If substitutes "selected devices" only when targetDisplay is
            ' Nothing; an empty string is used as given.
            Dim header As New TextBlock With {
                .Text = $"Choose group memberships for {If(targetDisplay, "selected devices")}",
                .FontSize = 15,
                .FontWeight = FontWeights.SemiBold,
                .Margin = New Thickness(0, 0, 0, 14),
                .TextWrapping = TextWrapping.Wrap
            }
            header.SetResourceReference(ForegroundProperty, "PrimaryTextBrush")
            Grid.SetRow(header, 0)
            root.Children.Add(header)

            Dim optionsPanel As New StackPanel With {.Margin = New Thickness(0, 2, 0, 2)}
            ' A single Style instance is parsed once per dialog and shared by every checkbox row.
            Dim triStateCheckBoxStyle As Style = CreateTriStateCheckBoxStyle()

            ' With no options the section builder is skipped entirely and a single message is
            ' shown in its place.
            If _options.Count = 0 Then
                Dim emptyText As New TextBlock With {.Text = "No groups are available.", .Margin = New Thickness(0, 4, 0, 0)}
                emptyText.SetResourceReference(ForegroundProperty, "SecondaryTextBrush")
                optionsPanel.Children.Add(emptyText)
            Else
                BuildOptionsPanel(optionsPanel, triStateCheckBoxStyle)
            End If

            Dim optionsScroller As New ScrollViewer With {
                .VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
                .Content = optionsPanel
            }

            Dim optionsBorder As New Border With {
                .Padding = New Thickness(12, 10, 12, 10),
                .BorderThickness = New Thickness(1),
                .CornerRadius = New CornerRadius(3),
                .Child = optionsScroller
            }
            optionsBorder.SetResourceReference(Border.BorderBrushProperty, "BorderBrush")
            optionsBorder.SetResourceReference(Border.BackgroundProperty, "PanelBackgroundBrush")
            Grid.SetRow(optionsBorder, 1)
            root.Children.Add(optionsBorder)

            Dim buttonsPanel As New StackPanel With {
                .Orientation = Orientation.Horizontal,
                .HorizontalAlignment = HorizontalAlignment.Right,
                .Margin = New Thickness(0, 12, 0, 0)
            }
            Dim okButton As New Button With {
                .Content = "OK",
                .MinWidth = 80,
                .Margin = New Thickness(0, 0, 8, 0),
                .IsDefault = True
            }
            ' Setting DialogResult to True marks the dialog as confirmed, so a ShowDialog caller
            ' receives True.
            AddHandler okButton.Click, Sub()
                                           DialogResult = True
                                           Close()
                                       End Sub
            ' IsCancel makes this button and the Escape key dismiss the dialog without the True
            ' result; the states already written into the options stay as they are.
            Dim cancelButton As New Button With {.Content = "Cancel", .MinWidth = 80, .IsCancel = True}
            buttonsPanel.Children.Add(okButton)
            buttonsPanel.Children.Add(cancelButton)
            Grid.SetRow(buttonsPanel, 2)
            root.Children.Add(buttonsPanel)
        End Sub

        Private Sub BuildOptionsPanel(targetPanel As Panel, checkBoxStyle As Style)
            ' Watched targets form the "Special" section, sorted by name regardless of case and
            ' shown flat at level 0 with no expander glyph.
            Dim specialOptions = _options _
                .Where(Function(optionItem) optionItem.Target.IsWatched) _
                .OrderBy(Function(optionItem) optionItem.Target.Name, StringComparer.OrdinalIgnoreCase) _
                .ToList()

            If specialOptions.Count > 0 Then
                ' The header gets no top margin when it is the first child of the panel, and 12
                ' otherwise.
                targetPanel.Children.Add(CreateSectionHeader("Special", If(targetPanel.Children.Count = 0, 0, 12)))
                For Each optionItem In specialOptions
                    AddOptionRow(targetPanel, optionItem, checkBoxStyle, 0, False)
                Next
            End If

            ' Every option that is not watched falls into the custom section in its original
            ' order; sorting happens per parent in AddCustomGroupRows.
            Dim customGroups = _options.Where(Function(optionItem) Not optionItem.Target.IsWatched).ToList()
            If customGroups.Count = 0 Then
                Return
            End If

            ' The top margin is 14 when the Special section has already added rows above, and 0
            ' when this header is first.
            targetPanel.Children.Add(CreateSectionHeader("Custom Groups", If(targetPanel.Children.Count = 0, 0, 14)))
            AddCustomGroupRows(targetPanel, customGroups, checkBoxStyle)
        End Sub

        Private Shared Function CreateSectionHeader(headerText As String, topMargin As Double) As TextBlock
            Dim header As New TextBlock With {
                .Text = headerText,
                .FontWeight = FontWeights.SemiBold,
                .Margin = New Thickness(0, topMargin, 0, 6)
            }
            header.SetResourceReference(ForegroundProperty, "SecondaryTextBrush")
            Return header
        End Function

        Private Sub AddCustomGroupRows(targetPanel As Panel, options As List(Of ManageGroupsOption), checkBoxStyle As Style)
            ' Only ids of options that are actually in the dialog count as valid parents.
            Dim optionIdsInDialog = New HashSet(Of Guid)(options.Select(Function(optionItem) optionItem.Target.GroupId))
            ' Options are keyed by parent id, and Guid.Empty stands for the top level. For
            ' example, with A (no parent), B (parent A) and C (parent X, not offered), the result
            ' is Empty → [A, C] and A → [B]. Each list is sorted by name without regard to case,
            ' and GroupBy keys are unique, so ToDictionary cannot meet a duplicate key.
            Dim childrenByParent = options _
                .GroupBy(Function(optionItem)
                             Dim parentGroupId = optionItem.Target.ParentGroupId
                             Return If(parentGroupId IsNot Nothing AndAlso optionIdsInDialog.Contains(parentGroupId.Value),
                                       parentGroupId.Value,
                                       Guid.Empty)
                         End Function) _
                .ToDictionary(
                    Function(group) group.Key,
                    Function(group) group.OrderBy(Function(optionItem) optionItem.Target.Name, StringComparer.OrdinalIgnoreCase).ToList())

            ' Rows are reached only by walking down from Guid.Empty, so an option whose chain of
            ' parents never leads to a top-level option gets no row.
            AddCustomGroupRowsForParent(targetPanel, childrenByParent, Guid.Empty, 0, checkBoxStyle)
        End Sub

        Private Sub AddCustomGroupRowsForParent(targetPanel As Panel,
                                                childrenByParent As Dictionary(Of Guid, List(Of ManageGroupsOption)),
                                                parentGroupId As Guid,
                                                level As Integer,
                                                checkBoxStyle As Style)
            Dim children As List(Of ManageGroupsOption) = Nothing
            ' A parent with no entry in the dictionary is a leaf, which ends this branch of the
            ' recursion.
            If Not childrenByParent.TryGetValue(parentGroupId, children) Then
                Return
            End If

            For Each optionItem In children
                ' A group has children exactly when its own id is a key in the dictionary; this
                ' flag only decides whether the expander glyph is drawn.
                Dim hasChildren = childrenByParent.ContainsKey(optionItem.Target.GroupId)
                AddOptionRow(targetPanel, optionItem, checkBoxStyle, level, hasChildren)
                ' The walk is depth-first: each row is followed immediately by its whole subtree,
                ' one level deeper, before its next sibling is added.
                AddCustomGroupRowsForParent(targetPanel, childrenByParent, optionItem.Target.GroupId, level + 1, checkBoxStyle)
            Next
        End Sub

        Private Sub AddOptionRow(targetPanel As Panel, optionItem As ManageGroupsOption, checkBoxStyle As Style, level As Integer, hasChildren As Boolean)
            ' Indentation grows by 22 per level, so a level-2 row starts 44 units in.
            Dim optionGrid As New Grid With {
                .Margin = New Thickness(level * 22, 2, 0, 2)
            }
            optionGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(16)})
            optionGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})

            ' The fixed 16-wide first column holds a static marker for rows with children and
            ' stays empty for leaves, so checkbox text lines up at each level.
            Dim expander As New TextBlock With {
                .Text = If(hasChildren, "▾", String.Empty),
                .VerticalAlignment = VerticalAlignment.Center,
                .HorizontalAlignment = HorizontalAlignment.Left,
                .FontSize = 10
            }
            expander.SetResourceReference(ForegroundProperty, "SecondaryTextBrush")
            Grid.SetColumn(expander, 0)
            optionGrid.Children.Add(expander)

            ' IsChecked is set from CurrentState before the handlers are attached, so the initial
            ' state does not fire CheckBox_StateChanged. With IsThreeState, user clicks cycle the
            ' box through checked, indeterminate and unchecked.
            Dim optionCheckBox As New CheckBox With {
                .Content = optionItem.Target.Name,
                .IsThreeState = True,
                .IsChecked = optionItem.CurrentState,
                .Style = checkBoxStyle,
                .Tag = optionItem
            }
            optionCheckBox.SetResourceReference(ForegroundProperty, "PrimaryTextBrush")
            ' All three state events go to one shared handler, which finds the option through Tag.
            AddHandler optionCheckBox.Checked, AddressOf CheckBox_StateChanged
            AddHandler optionCheckBox.Unchecked, AddressOf CheckBox_StateChanged
            AddHandler optionCheckBox.Indeterminate, AddressOf CheckBox_StateChanged
            Grid.SetColumn(optionCheckBox, 1)
            optionGrid.Children.Add(optionCheckBox)

            targetPanel.Children.Add(optionGrid)
        End Sub

        Public Function GetChangedOptions() As List(Of ManageGroupsOption)
            ' Indeterminate options are excluded even when changed. For example, an option that
            ' starts Nothing and is clicked to True is returned, while one that starts True and is
            ' cycled back to Nothing is not.
            Return _options.Where(Function(optionItem) optionItem.HasChanged AndAlso optionItem.CurrentState IsNot Nothing).ToList()
        End Function

        Private Shared Sub CheckBox_StateChanged(sender As Object, e As RoutedEventArgs)
            Dim senderCheckBox = TryCast(sender, CheckBox)
            ' Non-checkbox senders and checkboxes without an option in Tag fall through and change
            ' nothing.
            Dim optionItem As ManageGroupsOption = TryCast(senderCheckBox?.Tag, ManageGroupsOption)
            If optionItem IsNot Nothing Then
                optionItem.CurrentState = senderCheckBox.IsChecked
            End If
        End Sub

        Private Shared Function CreateTriStateCheckBoxStyle() As Style
            ' The template replaces the standard checkbox look with a bordered box. Its triggers
            ' show the tick path when IsChecked is True, show the filled square when IsChecked is
            ' Nothing, recolor the border on hover and dim the control when it is disabled. The
            ' border brush is a DynamicResource, so it follows theme changes.
            Dim markup =
                "<Style xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation"" xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml"" TargetType=""{x:Type CheckBox}"">" &
                "<Setter Property=""Template"">" &
                "<Setter.Value>" &
                "<ControlTemplate TargetType=""{x:Type CheckBox}"">" &
                "<StackPanel Orientation=""Horizontal"">" &
                "<Grid Width=""16"" Height=""16"" Margin=""0,0,7,0"" VerticalAlignment=""Center"">" &
                "<Border x:Name=""Box"" Background=""Transparent"" BorderBrush=""{DynamicResource BorderBrush}"" BorderThickness=""1"" CornerRadius=""2""/>" &
                "<Path x:Name=""CheckMark"" Data=""M 3 8 L 6.5 11.5 L 13 4"" Stroke=""#4EA3FF"" StrokeThickness=""2"" StrokeStartLineCap=""Square"" StrokeEndLineCap=""Square"" Visibility=""Collapsed""/>" &
                "<Rectangle x:Name=""IndeterminateMark"" Width=""8"" Height=""8"" Fill=""#4EA3FF"" HorizontalAlignment=""Center"" VerticalAlignment=""Center"" Visibility=""Collapsed""/>" &
                "</Grid>" &
                "<ContentPresenter RecognizesAccessKey=""True"" VerticalAlignment=""Center""/>" &
                "</StackPanel>" &
                "<ControlTemplate.Triggers>" &
                "<Trigger Property=""IsChecked"" Value=""True"">" &
                "<Setter TargetName=""CheckMark"" Property=""Visibility"" Value=""Visible""/>" &
                "</Trigger>" &
                "<Trigger Property=""IsChecked"" Value=""{x:Null}"">" &
                "<Setter TargetName=""IndeterminateMark"" Property=""Visibility"" Value=""Visible""/>" &
                "</Trigger>" &
                "<Trigger Property=""IsMouseOver"" Value=""True"">" &
                "<Setter TargetName=""Box"" Property=""BorderBrush"" Value=""#4EA3FF""/>" &
                "</Trigger>" &
                "<Trigger Property=""IsEnabled"" Value=""False"">" &
                "<Setter Property=""Opacity"" Value=""0.55""/>" &
                "</Trigger>" &
                "</ControlTemplate.Triggers>" &
                "</ControlTemplate>" &
                "</Setter.Value>" &
                "</Setter>" &
                "</Style>"

            ' XamlReader.Parse builds the Style at run time from the markup above; malformed
            ' markup would throw here, during dialog construction.
            Return CType(XamlReader.Parse(markup), Style)
        End Function
    End Class
End Namespace
