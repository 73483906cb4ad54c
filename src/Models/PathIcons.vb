Namespace Models
    ''' <summary>
    ''' Shared icon geometries for PathIcon; the folder picker's tree expander shows the chevrons.
    ''' Frozen, so every window can use the same instances.
    ''' </summary>
    Public NotInheritable Class PathIcons
        Private Sub New()
        End Sub

        Public Shared ReadOnly ChevronDown As Geometry = Frozen("M 0,0 L 5,5 L 10,0 L 8.5,0 L 5,3.5 L 1.5,0 Z")
        Public Shared ReadOnly ChevronUp As Geometry = Frozen("M 0,5 L 5,0 L 10,5 L 8.5,5 L 5,1.5 L 1.5,5 Z")

        Private Shared Function Frozen(pathData As String) As Geometry
            Dim geometry = Media.Geometry.Parse(pathData)
            geometry.Freeze()
            Return geometry
        End Function
    End Class
End Namespace
