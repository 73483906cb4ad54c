Namespace Services
    Public NotInheritable Class PackageDraftSummary
        ''' <summary>
        ''' Each string property starts as an empty string, so an unassigned property reads as empty
        ''' rather than Nothing.
        ''' </summary>
        Public Property DraftPath As String = String.Empty
        Public Property DraftId As String = String.Empty
        Public Property Product As String = String.Empty
        Public Property Version As String = String.Empty
        Public Property Description As String = String.Empty
        Public Property Notes As String = String.Empty
        Public Property Publisher As String = String.Empty
        Public Property PackageType As String = String.Empty
        Public Property Architecture As String = String.Empty
        ''' <summary>
        ''' This has no initializer, so until it is set it holds the DateTimeOffset default,
        ''' MinValue with a zero offset.
        ''' </summary>
        Public Property ModifiedUtc As DateTimeOffset

        ''' <summary>
        ''' Falls back from Product to Description to a fixed label. Whitespace-only values count as
        ''' missing.
        ''' </summary>
        Public ReadOnly Property DisplayName As String
            Get
                ' Product wins even when Description is also filled: Product "Tools" with
                ' Description "Helper" yields "Tools". The value comes back untrimmed.
                If Not String.IsNullOrWhiteSpace(Me.Product) Then
                    Return Me.Product
                End If

                If Not String.IsNullOrWhiteSpace(Me.Description) Then
                    Return Me.Description
                End If

                ' This is reached only when Product and Description are both Nothing, empty or
                ' whitespace.
                Return "Untitled package"
            End Get
        End Property
    End Class
End Namespace
