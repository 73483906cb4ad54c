' Immutable event data carrying a product name and its latest approved version, both plain strings
' set only in the constructor.
Namespace Shell
    Public NotInheritable Class DeploymentPackageNavigationEventArgs
        Inherits EventArgs

        Private ReadOnly _Product As String
        Private ReadOnly _LatestApprovedVersion As String

        Public Sub New(product As String, latestApprovedVersion As String)
            ' Both strings are coalesced to empty, so neither property ever returns Nothing; the
            ' version text is stored as given and not parsed.
            _Product = If(product, String.Empty)
            _LatestApprovedVersion = If(latestApprovedVersion, String.Empty)
        End Sub

        Public ReadOnly Property Product As String
            Get
                Return _Product
            End Get
        End Property

        Public ReadOnly Property LatestApprovedVersion As String
            Get
                Return _LatestApprovedVersion
            End Get
        End Property
    End Class
End Namespace
