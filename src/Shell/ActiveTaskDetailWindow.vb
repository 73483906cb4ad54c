' Shows a read-only detail window for one active task row, with the whole visual tree built in
' code. The constructor checks the row, makes it the DataContext, sets size and chrome, registers
' an implicit ProgressBar style, and then builds the content through CreateContent. CreateContent
' lays out a header, a scrolling body and a footer. It hands each labelled value to AddField,
' CreateCompactLine, CreateProgressPanel or CreateLargeFieldPanel. These helpers bind by property
' name against the row and pass text through EmptyStringConverter, so blank values show a
' placeholder. Most colours are dynamic resource keys, so a theme change restyles the open window.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Media
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services

Namespace Shell
Friend NotInheritable Class ActiveTaskDetailWindow
    Inherits Window

    ''' <summary>
    ''' The row this window describes. It is also the DataContext, so every binding path below, such
    ''' as "ItemName", "IsFailed" or "ProgressBarValue", resolves against this object.
    ''' </summary>
    Private ReadOnly _task As ActiveTaskRow

    Public Sub New(task As ActiveTaskRow)
        ' Every binding depends on this row, so a missing row is rejected at once instead of
        ' producing a window full of placeholders.
        If task Is Nothing Then
            Throw New ArgumentNullException(NameOf(task))
        End If

        _task = task
        DataContext = task

        NativeWindowChromeThemeService.Attach(Me)
        ' BuildTitle trims the task type and falls back to a generic title, so a blank type never
        ' yields a title of just " Details".
        Title = BuildTitle(task)
        Width = 820
        Height = 640
        ' The minimum size keeps the four-column compact row and the three-column rows readable.
        ' Below this width the wrapped values would become very narrow.
        MinWidth = 680
        MinHeight = 520
        WindowStartupLocation = WindowStartupLocation.CenterScreen
        ShowInTaskbar = False
        ResizeMode = ResizeMode.CanResizeWithGrip
        ' A resource reference rather than a fixed brush, so the background follows the
        ' "PanelBackgroundBrush" entry if the theme dictionary is swapped while the window is
        ' open.
        SetResourceReference(BackgroundProperty, "PanelBackgroundBrush")
        AddLocalStyles()
        Content = CreateContent()
    End Sub

    Private Sub AddLocalStyles()
        ' The style is keyed by type with no explicit key, so it applies implicitly to every
        ' ProgressBar inside this window and to no bar outside it.
        Resources.Add(GetType(ProgressBar), CreateProgressBarStyle())
    End Sub

    Private Shared Function CreateProgressBarStyle() As Style
        Dim progressStyle As New Style(GetType(ProgressBar))
        ' Brushes are dynamic resource references, so the track, fill and border pick up theme
        ' changes. The fill uses Foreground because the template paints the indicator with it.
        progressStyle.Setters.Add(New Setter(Control.BackgroundProperty, DynamicResource("InputBackgroundBrush")))
        progressStyle.Setters.Add(New Setter(Control.ForegroundProperty, DynamicResource("AccentBrush")))
        progressStyle.Setters.Add(New Setter(Control.BorderBrushProperty, DynamicResource("BorderBrush")))
        progressStyle.Setters.Add(New Setter(Control.BorderThicknessProperty, New Thickness(1)))
        progressStyle.Setters.Add(New Setter(Control.TemplateProperty, CreateProgressBarTemplate()))

        ' The binding has no source of its own, so it reads IsFailed from the bar's inherited
        ' DataContext, which is the task row. While that value is True the fill switches to a
        ' fixed RGB brush that does not follow the theme.
        Dim failedTrigger As New DataTrigger() With {
            .Binding = New Binding("IsFailed"),
            .Value = True
        }
        failedTrigger.Setters.Add(New Setter(Control.ForegroundProperty, New SolidColorBrush(Color.FromRgb(&HDC, &H26, &H26))))
        progressStyle.Triggers.Add(failedTrigger)

        Return progressStyle
    End Function

    Private Shared Function CreateProgressBarTemplate() As ControlTemplate
        ' A minimal template: a rounded border holding a track grid with the indicator inside it.
        ' WPF's ProgressBar looks up the parts by the names PART_Track and PART_Indicator and
        ' sizes the indicator's width as Value's share of the track width.
        Dim progressTemplate As New ControlTemplate(GetType(ProgressBar))
        Dim borderFactory As New FrameworkElementFactory(GetType(Border))
        borderFactory.SetValue(Border.BackgroundProperty, New TemplateBindingExtension(Control.BackgroundProperty))
        borderFactory.SetValue(Border.BorderBrushProperty, New TemplateBindingExtension(Control.BorderBrushProperty))
        borderFactory.SetValue(Border.BorderThicknessProperty, New TemplateBindingExtension(Control.BorderThicknessProperty))
        borderFactory.SetValue(Border.CornerRadiusProperty, New CornerRadius(4))
        ' Clipping stops the indicator from painting past the border's box.
        borderFactory.SetValue(UIElement.ClipToBoundsProperty, True)

        Dim track As New FrameworkElementFactory(GetType(Grid), "PART_Track")
        Dim indicator As New FrameworkElementFactory(GetType(Border), "PART_Indicator")
        ' Left alignment is needed so the width that ProgressBar assigns to the indicator shows as
        ' a partial fill from the left. Stretch alignment would fill the whole track.
        indicator.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Left)
        indicator.SetValue(Border.BackgroundProperty, New TemplateBindingExtension(Control.ForegroundProperty))
        indicator.SetValue(Border.CornerRadiusProperty, New CornerRadius(3))
        track.AppendChild(indicator)
        borderFactory.AppendChild(track)
        progressTemplate.VisualTree = borderFactory
        Return progressTemplate
    End Function

    ''' <summary>
    ''' A small helper so the setters read as resource keys; each call makes a new
    ''' DynamicResourceExtension for the given key.
    ''' </summary>
    Private Shared Function DynamicResource(resourceKey As String) As DynamicResourceExtension
        Return New DynamicResourceExtension(resourceKey)
    End Function

    Private Function CreateContent() As UIElement
        ' Root layout: row 0 is the auto-height header, row 1 is the star-sized body that takes
        ' the leftover height, and row 2 is the auto-height footer with the Close button.
        Dim root As New Grid() With {
            .Margin = New Thickness(18)
        }
        root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        root.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})
        root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        root.SetResourceReference(BackgroundProperty, "PanelBackgroundBrush")

        Dim header As New TextBlock() With {
            .FontSize = 16,
            .FontWeight = FontWeights.SemiBold,
            .Margin = New Thickness(0, 0, 0, 14),
            .TextWrapping = TextWrapping.Wrap
        }
        header.SetResourceReference(TextBlock.ForegroundProperty, "PrimaryTextBrush")
        ' The header reads TaskType through StringFormat and not through EmptyStringConverter, so
        ' it gets no "(blank)" placeholder.
        header.SetBinding(TextBlock.TextProperty, New Binding("TaskType") With {
            .StringFormat = "Active task details - {0}"
        })
        Grid.SetRow(header, 0)
        root.Children.Add(header)

        Dim body As New Border() With {
            .Padding = New Thickness(14),
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(3)
        }
        body.SetResourceReference(Border.BorderBrushProperty, "BorderBrush")
        body.SetResourceReference(Border.BackgroundProperty, "PanelBackgroundBrush")
        Grid.SetRow(body, 1)
        root.Children.Add(body)

        ' Turning off horizontal scrolling limits the content to the viewport width, which lets
        ' the wrapping text blocks and text box wrap instead of growing sideways.
        Dim bodyScroll As New ScrollViewer() With {
            .VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
            .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled
        }
        body.Child = bodyScroll

        Dim bodyGrid As New Grid()
        bodyGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        bodyGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        ' Inside a ScrollViewer the height is unbounded, so this star row sizes like an auto row.
        ' The body scrolls as a whole rather than stretching the result box.
        bodyGrid.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})
        bodyScroll.Content = bodyGrid

        Dim infoGrid As New StackPanel() With {.Margin = New Thickness(0, 0, 0, 14)}
        Dim identityGrid As New Grid()
        identityGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        identityGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        identityGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        identityGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        AddField(identityGrid, 0, 0, "File / Item", "ItemName", 1)
        ' The identity grid has three equal columns. Task ID starts in column 1 and spans two, so
        ' it gets twice the width of File / Item.
        AddField(identityGrid, 0, 1, "Task ID", "TaskId", 2)
        infoGrid.Children.Add(identityGrid)

        Dim compactGrid As New Grid()
        Dim compactColumn As Integer = 0
        ' Do…Loop While runs the body before the test. Starting from 0 with "<= 3" it adds four
        ' columns (counter 0, 1, 2, 3), one for each of the four fields below.
        Do
            compactGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
            compactColumn += 1
        Loop While compactColumn <= 3
        compactGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        AddField(compactGrid, 0, 0, "Type", "TaskType", 1)
        AddField(compactGrid, 0, 1, "Status", "Status", 1)
        AddField(compactGrid, 0, 2, "Direction", "Direction", 1)
        AddField(compactGrid, 0, 3, "Source", "Source", 1)
        infoGrid.Children.Add(compactGrid)
        Grid.SetRow(infoGrid, 0)
        bodyGrid.Children.Add(infoGrid)

        Dim operationGrid As New Grid() With {.Margin = New Thickness(0, 0, 0, 14)}
        Dim operationColumn As Integer = 0
        ' With the same pattern and "<= 2" this loop adds three columns, for Target, Started and
        ' Updated.
        Do
            operationGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
            operationColumn += 1
        Loop While operationColumn <= 2
        operationGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        AddField(operationGrid, 0, 0, "Target", "Target", 1)
        AddField(operationGrid, 0, 1, "Started", "StartedText", 1)
        AddField(operationGrid, 0, 2, "Updated", "UpdatedText", 1)
        Grid.SetRow(operationGrid, 1)
        bodyGrid.Children.Add(operationGrid)

        Dim transferGrid As New Grid()
        Dim transferColumn As Integer = 0
        ' Three equal columns again. The progress card and the result box each span columns 0 and
        ' 1, so they take two thirds of the width.
        Do
            transferGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
            transferColumn += 1
        Loop While transferColumn <= 2
        transferGrid.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        ' Row 1 holds the result box. Like the body grid's last row, it is star-sized inside the
        ' ScrollViewer.
        transferGrid.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})

        Dim progressPanel As Border = CreateProgressPanel()
        Grid.SetRow(progressPanel, 0)
        Grid.SetColumn(progressPanel, 0)
        Grid.SetColumnSpan(progressPanel, 2)
        transferGrid.Children.Add(progressPanel)

        Dim resultPanel As StackPanel = CreateLargeFieldPanel("Result / Error", "ResultSummary", 150)
        Grid.SetRow(resultPanel, 1)
        Grid.SetColumn(resultPanel, 0)
        Grid.SetColumnSpan(resultPanel, 2)
        transferGrid.Children.Add(resultPanel)

        Grid.SetRow(transferGrid, 2)
        bodyGrid.Children.Add(transferGrid)

        Dim footerPanel As New StackPanel() With {
            .Orientation = Orientation.Horizontal,
            .HorizontalAlignment = HorizontalAlignment.Right,
            .Margin = New Thickness(0, 12, 0, 0)
        }
        ' IsDefault and IsCancel are both set, so Enter and Escape also trigger this button when
        ' the key reaches it.
        Dim closeButton As New Button() With {
            .Content = "Close",
            .MinWidth = 92,
            .Height = 30,
            .IsDefault = True,
            .IsCancel = True
        }
        AddHandler closeButton.Click, Sub() Close()
        footerPanel.Children.Add(closeButton)
        Grid.SetRow(footerPanel, 2)
        root.Children.Add(footerPanel)

        Return root
    End Function

    ''' <summary>
    ''' Builds the progress card: a percentage caption, a 0–100 bar, a status line and a file-size
    ''' line that can be hidden, all bound to the row.
    ''' </summary>
    Private Function CreateProgressPanel() As Border
        Dim outer As Border = CreateCard("Progress")
        outer.Margin = New Thickness(0, 0, 0, 14)

        Dim stack As New StackPanel()
        outer.Child = stack

        Dim percentLabel As New TextBlock() With {
            .Margin = New Thickness(0, 0, 0, 8)
        }
        percentLabel.SetResourceReference(TextBlock.ForegroundProperty, "PrimaryTextBrush")
        ' When ProgressText is null or whitespace, the converter puts the parameter text in its
        ' place, so a task that reports no percentage reads as such rather than showing an empty
        ' line.
        percentLabel.SetBinding(TextBlock.TextProperty, New Binding("ProgressText") With {
            .Converter = EmptyStringConverter.Instance,
            .ConverterParameter = "No percentage reported"
        })
        stack.Children.Add(percentLabel)

        Dim bar As New ProgressBar() With {
            .Minimum = 0,
            .Maximum = 100,
            .Height = 18,
            .Margin = New Thickness(0, 0, 0, 10)
        }
        ' RangeBase.Value binds two-way by default, and OneWay stops the bar from writing back
        ' into the row. RangeBase coerces values into Minimum..Maximum, so 120 shows a full bar
        ' and -5 an empty one.
        bar.SetBinding(RangeBase.ValueProperty, New Binding("ProgressBarValue") With {
            .Mode = BindingMode.OneWay
        })
        stack.Children.Add(bar)

        ' String.Empty replaces the "(blank)" default, so in this card a missing value leaves the
        ' line empty instead of showing a placeholder.
        stack.Children.Add(CreateCompactLine("Status", "DetailStateText", String.Empty))
        Dim sizeLine As Grid = CreateCompactLine("File size", "TotalBytesText", String.Empty)
        ' The whole line, label included, takes its Visibility from the row's FileSizeVisibility
        ' property.
        sizeLine.SetBinding(VisibilityProperty, New Binding("FileSizeVisibility"))
        stack.Children.Add(sizeLine)

        Return outer
    End Function

    ''' <summary>
    ''' Returns a bordered card whose Child is a StackPanel holding only a title label. Callers such
    ''' as CreateProgressPanel must replace Child with their own stack, which also drops this title.
    ''' </summary>
    Private Function CreateCard(title As String) As Border
        Dim cardBorder As New Border() With {
            .Padding = New Thickness(12),
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(3)
        }
        cardBorder.SetResourceReference(Border.BorderBrushProperty, "BorderBrush")
        cardBorder.SetResourceReference(Border.BackgroundProperty, "InputBackgroundBrush")

        Dim stack As New StackPanel()
        Dim label As New TextBlock() With {
            .Text = title,
            .FontWeight = FontWeights.SemiBold,
            .Margin = New Thickness(0, 0, 0, 10)
        }
        label.SetResourceReference(TextBlock.ForegroundProperty, "SecondaryTextBrush")
        stack.Children.Add(label)
        cardBorder.Child = stack
        Return cardBorder
    End Function

    ''' <summary>
    ''' Adds a caption above a bordered value box to targetGrid at the given cell. The caller must
    ''' already have defined enough rows and columns for row, column and column + columnSpan - 1.
    ''' </summary>
    Private Sub AddField(targetGrid As Grid, row As Integer, column As Integer, labelText As String, bindingPath As String, Optional columnSpan As Integer = 1)
        Dim panel As New StackPanel() With {.Margin = CreateFieldMargin(column)}
        Dim label As New TextBlock() With {
            .Text = labelText,
            .Margin = New Thickness(0, 0, 0, 5)
        }
        label.SetResourceReference(TextBlock.ForegroundProperty, "SecondaryTextBrush")
        panel.Children.Add(label)

        Dim valueBorder As New Border() With {
            .MinHeight = 34,
            .Padding = New Thickness(10, 7, 10, 7),
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(1)
        }
        valueBorder.SetResourceReference(Border.BackgroundProperty, "InputBackgroundBrush")
        valueBorder.SetResourceReference(Border.BorderBrushProperty, "BorderBrush")

        Dim value As New TextBlock() With {
            .TextWrapping = TextWrapping.Wrap,
            .VerticalAlignment = VerticalAlignment.Center
        }
        value.SetResourceReference(TextBlock.ForegroundProperty, "PrimaryTextBrush")
        ' The value text goes through EmptyStringConverter, so null, empty or whitespace values
        ' show "(blank)". Non-string values appear through their ToString text.
        value.SetBinding(TextBlock.TextProperty, New Binding(bindingPath) With {
            .Converter = EmptyStringConverter.Instance,
            .ConverterParameter = "(blank)"
        })
        valueBorder.Child = value
        panel.Children.Add(valueBorder)

        Grid.SetRow(panel, row)
        Grid.SetColumn(panel, column)
        ' Span 1 is the attached property's default, so it is only set for wider fields.
        If columnSpan > 1 Then
            Grid.SetColumnSpan(panel, columnSpan)
        End If
        targetGrid.Children.Add(panel)
    End Sub

    Private Function CreateCompactLine(labelText As String, bindingPath As String, Optional emptyText As String = "(blank)") As Grid
        Dim lineGrid As New Grid()
        ' A fixed 84-pixel label column lines up labels across stacked compact lines, and the
        ' value takes the rest of the width and wraps.
        lineGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(84)})
        lineGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})

        Dim label As TextBlock = CreateSmallLabel(labelText)
        Grid.SetColumn(label, 0)
        lineGrid.Children.Add(label)

        Dim value As New TextBlock() With {.TextWrapping = TextWrapping.Wrap}
        value.SetResourceReference(TextBlock.ForegroundProperty, "PrimaryTextBrush")
        value.SetBinding(TextBlock.TextProperty, New Binding(bindingPath) With {
            .Converter = EmptyStringConverter.Instance,
            .ConverterParameter = emptyText
        })
        Grid.SetColumn(value, 1)
        lineGrid.Children.Add(value)

        Return lineGrid
    End Function

    Private Function CreateSmallLabel(text As String) As TextBlock
        Dim label As New TextBlock() With {
            .Text = text,
            .Margin = New Thickness(0, 0, 8, 4)
        }
        label.SetResourceReference(TextBlock.ForegroundProperty, "SecondaryTextBrush")
        Return label
    End Function

    ''' <summary>
    ''' Builds a captioned, read-only, multi-line text box for long text such as results or errors.
    ''' minHeight sets both the starting height and the floor of the height cap.
    ''' </summary>
    Private Function CreateLargeFieldPanel(labelText As String, bindingPath As String, minHeight As Double) As StackPanel
        Dim panel As New StackPanel()
        Dim label As New TextBlock() With {
            .Text = labelText,
            .Margin = New Thickness(0, 0, 0, 5)
        }
        label.SetResourceReference(TextBlock.ForegroundProperty, "SecondaryTextBrush")
        panel.Children.Add(label)

        Dim valueBox As New TextBox() With {
            .MinHeight = minHeight,
            .MaxHeight = Math.Max(minHeight, 260),
            .IsReadOnly = True,
            .TextWrapping = TextWrapping.Wrap,
            .AcceptsReturn = True,
            .VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
            .Padding = New Thickness(10, 8, 10, 8)
        }
        valueBox.SetResourceReference(Control.BackgroundProperty, "InputBackgroundBrush")
        valueBox.SetResourceReference(Control.ForegroundProperty, "PrimaryTextBrush")
        valueBox.SetResourceReference(Control.BorderBrushProperty, "BorderBrush")
        valueBox.SetBinding(TextBox.TextProperty, New Binding(bindingPath) With {
            .Converter = EmptyStringConverter.Instance,
            .ConverterParameter = "(blank)"
        })
        panel.Children.Add(valueBox)
        Return panel
    End Function

    Private Shared Function CreateFieldMargin(column As Integer) As Thickness
        ' Every field gets the same right and bottom gap, which works as the column gutter and the
        ' row spacing inside the field grids.
        Return New Thickness(0, 0, 12, 10)
    End Function

    Private Shared Function BuildTitle(task As ActiveTaskRow) As String
        ' The null-conditional read and the Trim mean " Upload " gives "Upload Details", while a
        ' null or whitespace type falls back to the fixed title.
        Dim taskType As String = If(task?.TaskType, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(taskType) Then
            Return "Active Task Details"
        End If

        Return $"{taskType} Details"
    End Function

    ''' <summary>
    ''' Shared one-way converter that swaps blank text for the string given as ConverterParameter.
    ''' Every binding that uses it reuses the single Instance.
    ''' </summary>
    Private NotInheritable Class EmptyStringConverter
        Implements IValueConverter

        Public Shared ReadOnly Instance As New EmptyStringConverter()

        Public Sub New()
        End Sub

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' A null value becomes an empty string before the check. If ConverterParameter is
            ' missing or not a string, blank input converts to an empty string rather than null.
            Dim text As String = If(value, String.Empty).ToString()
            If String.IsNullOrWhiteSpace(text) Then
                Return If(TryCast(parameter, String), String.Empty)
            End If

            Return text
        End Function

        ''' <summary>
        ''' Only one-way display is supported; any attempt to push text back through this converter
        ''' throws NotSupportedException.
        ''' </summary>
        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class
End Class
End Namespace
