Namespace Controls
''' <summary>
''' Draws a path geometry scaled into its box, filled with Background, or with Hover while the
''' pointer is over it. ScriptFolderMoveDialog uses it as the expander chevron of its folder tree.
''' </summary>
Public NotInheritable Class PathIcon
    Inherits Control

    Public Shared ReadOnly DataProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(Data), GetType(Geometry), GetType(PathIcon),
                                    New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender))

    Public Shared ReadOnly HoverProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(Hover), GetType(Brush), GetType(PathIcon),
                                    New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender))

    Shared Sub New()
        ' Control leaves Background to its template; this control paints it itself.
        BackgroundProperty.OverrideMetadata(GetType(PathIcon), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender))
    End Sub

    Public Property Data As Geometry
        Get
            Return CType(GetValue(DataProperty), Geometry)
        End Get
        Set(value As Geometry)
            SetValue(DataProperty, value)
        End Set
    End Property

    Public Property Hover As Brush
        Get
            Return CType(GetValue(HoverProperty), Brush)
        End Get
        Set(value As Brush)
            SetValue(HoverProperty, value)
        End Set
    End Property

    Protected Overrides Sub OnMouseEnter(e As MouseEventArgs)
        MyBase.OnMouseEnter(e)
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As MouseEventArgs)
        MyBase.OnMouseLeave(e)
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnRender(drawingContext As DrawingContext)
        MyBase.OnRender(drawingContext)

        ' The transparent box makes the whole area hit-testable, not only the drawn strokes.
        drawingContext.DrawRectangle(Brushes.Transparent, Nothing, New Rect(RenderSize))

        Dim geometry = Data
        If geometry Is Nothing OrElse geometry.Bounds.IsEmpty OrElse RenderSize.Width <= 0 OrElse RenderSize.Height <= 0 Then Return

        ' Uniform scale, centred, so the icon keeps its proportions in any box.
        Dim bounds = geometry.Bounds
        Dim scale = Math.Min(RenderSize.Width / Math.Max(bounds.Width, 0.0001), RenderSize.Height / Math.Max(bounds.Height, 0.0001))
        Dim transform As New TransformGroup()
        transform.Children.Add(New TranslateTransform(-bounds.X, -bounds.Y))
        transform.Children.Add(New ScaleTransform(scale, scale))
        transform.Children.Add(New TranslateTransform((RenderSize.Width - bounds.Width * scale) / 2, (RenderSize.Height - bounds.Height * scale) / 2))

        Dim fill = If(IsMouseOver AndAlso Hover IsNot Nothing, Hover, Background)
        drawingContext.PushTransform(transform)
        drawingContext.DrawGeometry(fill, Nothing, geometry)
        drawingContext.Pop()
    End Sub

End Class
End Namespace
