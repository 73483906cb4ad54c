' Describes one row of a flattened package browser list in which section headers, package headers,
' version rows, draft rows and empty placeholders all share a single type. Boolean flags and
' SectionKey choose the row kind, and read-only properties derive the display text from them. The
' class raises no change notifications, so derived text reflects the flags at the moment it is
' read.
Namespace Models
Public NotInheritable Class PackageBrowserRow
    Public Property Product As String = String.Empty
    Public Property Version As String = String.Empty
    Public Property Description As String = String.Empty
    Public Property ApprovalState As String = String.Empty
    Public Property LatestApprovedVersion As String = String.Empty
    Public Property PackageType As String = String.Empty
    Public Property Architecture As String = String.Empty
    Public Property DraftPath As String = String.Empty
    Public Property DisplayLabel As String = String.Empty
    Public Property IsSectionHeader As Boolean
    Public Property SectionKey As String = String.Empty
    Public Property IsPackageHeader As Boolean
    Public Property IsVersionRow As Boolean
    Public Property IsDraftRow As Boolean
    Public Property IsEmptyRow As Boolean
    Public Property HasMultipleVersions As Boolean
    Public Property IsExpanded As Boolean
    ''' <summary>
    ''' Checked in order, and the first match wins: a non-blank DisplayLabel overrides everything;
    ''' headers and empty rows show Product; a draft row shows Version or "No version"; a version
    ''' row whose package has only one version shows Product; any other row shows Version. Example:
    ''' IsVersionRow True, HasMultipleVersions False and Version "2.1" give Product, not "2.1".
    ''' </summary>
    Public ReadOnly Property DisplayName As String
        Get
            If Not String.IsNullOrWhiteSpace(DisplayLabel) Then
                Return DisplayLabel
            End If

            If IsSectionHeader Then
                Return Product
            End If

            If IsPackageHeader Then
                Return Product
            End If

            If IsDraftRow Then
                Return If(Not String.IsNullOrWhiteSpace(Version), Version, "No version")
            End If

            If IsEmptyRow Then
                Return Product
            End If

            If IsVersionRow AndAlso Not HasMultipleVersions Then
                Return Product
            End If

            If IsServerRow AndAlso IsVersionRow Then
                Return Version
            End If

            Return Version
        End Get
    End Property

    Public ReadOnly Property ApprovalStateDisplay As String
        Get
            Return If(String.IsNullOrWhiteSpace(ApprovalState), "-", ApprovalState)
        End Get
    End Property

    Public ReadOnly Property DeployableDisplay As String
        Get
            ' Only server-section version rows carry deployability text; every other row gets an
            ' empty string, which VersionSummary then leaves out.
            If Not IsServerRow OrElse Not IsVersionRow Then
                Return String.Empty
            End If

            ' Case-insensitive, so "approved" also counts. Example: ApprovalState "Pending" yields
            ' "Deployable: No, package version is Pending".
            If String.Equals(ApprovalState, "Approved", StringComparison.OrdinalIgnoreCase) Then
                Return "Deployable: Yes"
            End If

            If String.IsNullOrWhiteSpace(ApprovalState) Then
                Return "Deployable: No"
            End If

            Return $"Deployable: No, package version is {ApprovalState}"
        End Get
    End Property

    Public ReadOnly Property LatestApprovedDisplay As String
        Get
            Return If(String.IsNullOrWhiteSpace(LatestApprovedVersion), "No approved version", $"Latest approved: {LatestApprovedVersion}")
        End Get
    End Property

    Public ReadOnly Property VersionSummary As String
        Get
            ' Joins only the non-blank parts with " - ". Example: type "msi" and architecture
            ' "x64" on an approved server version give "msi - x64 - Deployable: Yes"; with nothing
            ' set, the result is empty.
            Dim parts As New List(Of String)()

            If Not String.IsNullOrWhiteSpace(PackageType) Then
                parts.Add(PackageType)
            End If

            If Not String.IsNullOrWhiteSpace(Architecture) Then
                parts.Add(Architecture)
            End If

            If Not String.IsNullOrWhiteSpace(DeployableDisplay) Then
                parts.Add(DeployableDisplay)
            End If

            Return String.Join(" - ", parts)
        End Get
    End Property

    Public ReadOnly Property ExpandGlyph As String
        Get
            ' Only header rows get a glyph: a down-pointing triangle when expanded and a
            ' right-pointing one when collapsed.
            If Not IsSectionHeader AndAlso Not IsPackageHeader Then
                Return String.Empty
            End If

            Return If(IsExpanded, "▾", "▸")
        End Get
    End Property

    Public ReadOnly Property IsServerRow As Boolean
        Get
            ' True for any row whose SectionKey is "server" in any letter case, headers included,
            ' not only version rows.
            Return String.Equals(SectionKey, "server", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property IsDraftSection As Boolean
        Get
            Return IsSectionHeader AndAlso String.Equals(SectionKey, "draft", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property IsSingleVersionRow As Boolean
        Get
            Return IsServerRow AndAlso IsVersionRow AndAlso Not HasMultipleVersions
        End Get
    End Property

    Public ReadOnly Property IsDraftVersionRow As Boolean
        Get
            Return IsDraftRow AndAlso IsVersionRow
        End Get
    End Property
End Class
End Namespace
