' Builds a modal window in code that lets the user pick which Devices grid columns are visible,
' then reports the chosen column keys. The constructor sorts the supplied options by category and
' then header, adds a heading each time the category changes, and stores each option's check box
' in a dictionary keyed by column key. OK sets DialogResult to True, and Cancel closes the dialog
' through IsCancel. The caller then reads GetVisibleColumnKeys, which walks the same dictionary,
' so the result matches the check boxes as they stood when the window closed. The check-box and
' scroll-bar looks come from XAML strings parsed during construction, with colours taken from
' dynamic resources.
Imports System.Windows
Imports System.Windows.Controls
Imports Alverix.Studio.Services

Namespace Shell
    Friend NotInheritable Class DeviceGridColumnsDialog
        Inherits Window

        ''' <summary>
        ''' Keys are matched case-insensitively. If two options have keys that differ only in case,
        ''' the later one in sort order replaces the earlier entry, although both check boxes are
        ''' still shown.
        ''' </summary>
        Private ReadOnly _checkBoxes As New Dictionary(Of String, CheckBox)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(columns As IEnumerable(Of DeviceGridColumnOption))
            NativeWindowChromeThemeService.Attach(Me)

            Title = "More Columns"
            Width = 360
            Height = 460
            MinWidth = 320
            MinHeight = 360
            WindowStartupLocation = WindowStartupLocation.CenterOwner
            ResizeMode = ResizeMode.CanResizeWithGrip
            ' SetResourceReference looks the brush up dynamically, so if the theme replaces
            ' PanelBackgroundBrush, the open window is recoloured.
            SetResourceReference(Control.BackgroundProperty, "PanelBackgroundBrush")

            Dim root As New Grid() With {
                .Margin = New Thickness(18)
            }
            root.SetResourceReference(Control.BackgroundProperty, "PanelBackgroundBrush")
            ' The prompt and button rows size to their content, and the star row takes the
            ' remaining height, so resizing the window only changes the height of the list.
            root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
            root.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})
            root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
            Content = root

            Dim prompt As New TextBlock() With {
                .Text = "Choose the columns shown in the Devices grid.",
                .FontSize = 15,
                .FontWeight = FontWeights.SemiBold,
                .Margin = New Thickness(0, 0, 0, 14),
                .TextWrapping = TextWrapping.Wrap
            }
            prompt.SetResourceReference(Control.ForegroundProperty, "PrimaryTextBrush")
            Grid.SetRow(prompt, 0)
            root.Children.Add(prompt)

            Dim choicesPanel As New StackPanel() With {.Margin = New Thickness(0, 2, 0, 2)}
            Dim checkBoxStyle = CreateCheckBoxStyle()
            ' Starts empty, so options whose category is null or empty sort first and get no
            ' heading. A whitespace-only category differs from empty and gets a "Columns" heading.
            ' For example, with categories Nothing and "Status", the uncategorised items come
            ' first without a label, followed by a "Status" heading.
            Dim currentCategory = String.Empty
            ' A null sequence is treated as empty, and null categories or headers sort as empty
            ' strings. Sorting is case-insensitive, like the comparison below, so "status" and
            ' "Status" end up in one group.
            For Each column In If(columns, Enumerable.Empty(Of DeviceGridColumnOption)()).OrderBy(Function(item) If(item.Category, String.Empty), StringComparer.OrdinalIgnoreCase).ThenBy(Function(item) If(item.Header, String.Empty), StringComparer.OrdinalIgnoreCase)
                ' The key is what identifies the column in the result, so an option without a key
                ' is not shown at all.
                If column Is Nothing OrElse String.IsNullOrWhiteSpace(column.Key) Then
                    Continue For
                End If

                Dim category = If(column.Category, String.Empty)
                If Not String.Equals(category, currentCategory, StringComparison.OrdinalIgnoreCase) Then
                    currentCategory = category
                    ' The heading uses the casing of the first option in its group. Only the very
                    ' first element in the panel gets no top margin, so every later heading is
                    ' spaced 14 units from the item above it.
                    Dim categoryLabel As New TextBlock() With {
                        .Text = If(String.IsNullOrWhiteSpace(currentCategory), "Columns", currentCategory),
                        .FontWeight = FontWeights.SemiBold,
                        .Margin = New Thickness(0, If(choicesPanel.Children.Count = 0, 0, 14), 0, 6)
                    }
                    categoryLabel.SetResourceReference(Control.ForegroundProperty, "SecondaryTextBrush")
                    choicesPanel.Children.Add(categoryLabel)
                End If

                ' Required columns are disabled so the user cannot change them. Tag holds the key,
                ' but lookups go through _checkBoxes instead.
                Dim [option] As New CheckBox() With {
                    .Content = column.Header,
                    .IsChecked = column.IsVisible,
                    .IsEnabled = Not column.IsRequired,
                    .Margin = New Thickness(0, 2, 0, 2),
                    .Style = checkBoxStyle,
                    .Tag = column.Key
                }
                [option].SetResourceReference(Control.ForegroundProperty, "PrimaryTextBrush")
                ' The indexer assignment overwrites an entry with a duplicate key where Add would
                ' throw.
                _checkBoxes(column.Key) = [option]
                choicesPanel.Children.Add([option])
            Next

            Dim scrollViewer As New ScrollViewer() With {
                .VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
                .Content = choicesPanel
            }
            ' Keying the style by the ScrollBar type makes it an implicit style that applies only
            ' to scroll bars inside this viewer.
            scrollViewer.Resources.Add(GetType(Primitives.ScrollBar), CreateScrollBarStyle())
            Dim listContainer As New Border() With {
                .Child = scrollViewer,
                .Padding = New Thickness(12, 10, 12, 10),
                .BorderThickness = New Thickness(1),
                .CornerRadius = New CornerRadius(3)
            }
            listContainer.SetResourceReference(Border.BorderBrushProperty, "BorderBrush")
            listContainer.SetResourceReference(Border.BackgroundProperty, "PanelBackgroundBrush")
            Grid.SetRow(listContainer, 1)
            root.Children.Add(listContainer)

            Dim buttons As New StackPanel() With {
                .Orientation = Orientation.Horizontal,
                .HorizontalAlignment = HorizontalAlignment.Right,
                .Margin = New Thickness(0, 12, 0, 0)
            }

            Dim okButton As New Button() With {
                .Content = "OK",
                .MinWidth = 80,
                .Margin = New Thickness(0, 0, 8, 0),
                .IsDefault = True
            }
            ' Setting DialogResult on a window shown with ShowDialog already closes it, and the
            ' call to Close comes after that.
            AddHandler okButton.Click, Sub()
                                           DialogResult = True
                                           Close()
                                       End Sub

            Dim cancelButton As New Button() With {
                .Content = "Cancel",
                .MinWidth = 80,
                .IsCancel = True
            }

            buttons.Children.Add(okButton)
            buttons.Children.Add(cancelButton)
            Grid.SetRow(buttons, 2)
            root.Children.Add(buttons)
        End Sub

        ''' <summary>
        ''' The template draws a 16x16 box. The check mark is shown only when IsChecked is True, so
        ''' the indeterminate state looks unchecked. Disabled (required) options are drawn at 55%
        ''' opacity, and hovering tints the border.
        ''' </summary>
        Private Shared Function CreateCheckBoxStyle() As Style
            Dim xaml = "<Style xmlns='http://schemas.microsoft.com/winfx/2006/xaml/presentation' " &
                "xmlns:x='http://schemas.microsoft.com/winfx/2006/xaml' TargetType='{x:Type CheckBox}'>" &
                "<Setter Property='Template'>" &
                "<Setter.Value>" &
                "<ControlTemplate TargetType='{x:Type CheckBox}'>" &
                "<StackPanel Orientation='Horizontal'>" &
                "<Grid Width='16' Height='16' Margin='0,0,7,0' VerticalAlignment='Center'>" &
                "<Border x:Name='Box' Background='Transparent' BorderBrush='{DynamicResource BorderBrush}' BorderThickness='1' CornerRadius='2'/>" &
                "<Path x:Name='CheckMark' Data='M 3 8 L 6.5 11.5 L 13 4' Stroke='#4EA3FF' StrokeThickness='2' StrokeStartLineCap='Square' StrokeEndLineCap='Square' Visibility='Collapsed'/>" &
                "</Grid>" &
                "<ContentPresenter RecognizesAccessKey='True' VerticalAlignment='Center'/>" &
                "</StackPanel>" &
                "<ControlTemplate.Triggers>" &
                "<Trigger Property='IsChecked' Value='True'><Setter TargetName='CheckMark' Property='Visibility' Value='Visible'/></Trigger>" &
                "<Trigger Property='IsMouseOver' Value='True'><Setter TargetName='Box' Property='BorderBrush' Value='#4EA3FF'/></Trigger>" &
                "<Trigger Property='IsEnabled' Value='False'><Setter Property='Opacity' Value='0.55'/></Trigger>" &
                "</ControlTemplate.Triggers>" &
                "</ControlTemplate>" &
                "</Setter.Value>" &
                "</Setter>" &
                "</Style>"
            Return DirectCast(Markup.XamlReader.Parse(xaml), Style)
        End Function

        ''' <summary>
        ''' The repeat buttons have zero height and are transparent, so only the rounded thumb is
        ''' visible in the 12-unit-wide bar. Reversing the track direction places the minimum value
        ''' at the top for vertical scrolling.
        ''' </summary>
        Private Shared Function CreateScrollBarStyle() As Style
            Dim xaml = "<Style xmlns='http://schemas.microsoft.com/winfx/2006/xaml/presentation' " &
                "xmlns:x='http://schemas.microsoft.com/winfx/2006/xaml' TargetType='{x:Type ScrollBar}'>" &
                "<Setter Property='Width' Value='12'/>" &
                "<Setter Property='Background' Value='Transparent'/>" &
                "<Setter Property='Template'>" &
                "<Setter.Value>" &
                "<ControlTemplate TargetType='{x:Type ScrollBar}'>" &
                "<Grid Background='{TemplateBinding Background}'>" &
                "<Track x:Name='PART_Track' IsDirectionReversed='True'>" &
                "<Track.DecreaseRepeatButton><RepeatButton Command='{x:Static ScrollBar.LineUpCommand}' Opacity='0' Height='0' IsTabStop='False'/></Track.DecreaseRepeatButton>" &
                "<Track.Thumb><Thumb><Thumb.Template><ControlTemplate TargetType='{x:Type Thumb}'>" &
                "<Border Background='{DynamicResource SummaryScrollBarThumbBrush}' BorderBrush='{DynamicResource SummaryScrollBarThumbBorderBrush}' BorderThickness='1' CornerRadius='4' Margin='2'/>" &
                "</ControlTemplate></Thumb.Template></Thumb></Track.Thumb>" &
                "<Track.IncreaseRepeatButton><RepeatButton Command='{x:Static ScrollBar.LineDownCommand}' Opacity='0' Height='0' IsTabStop='False'/></Track.IncreaseRepeatButton>" &
                "</Track>" &
                "</Grid>" &
                "</ControlTemplate>" &
                "</Setter.Value>" &
                "</Setter>" &
                "</Style>"
            Return DirectCast(Markup.XamlReader.Parse(xaml), Style)
        End Function

        ''' <summary>
        ''' Returns a new case-insensitive set on each call. It contains every checked key plus
        ''' every disabled key, so required columns are always included whatever their IsVisible
        ''' value. For example, if A is checked, B is unchecked and C is required with IsVisible
        ''' False, the result is {A, C}.
        ''' </summary>
        Public Function GetVisibleColumnKeys() As HashSet(Of String)
            Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each entry In _checkBoxes
                ' GetValueOrDefault(False) counts a null (indeterminate) state as unchecked.
                If entry.Value.IsChecked.GetValueOrDefault(False) OrElse Not entry.Value.IsEnabled Then
                    result.Add(entry.Key)
                End If
            Next

            Return result
        End Function
    End Class
End Namespace
