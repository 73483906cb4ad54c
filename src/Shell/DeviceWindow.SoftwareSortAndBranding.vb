' Sorts the software inventory rows by the chosen column and keeps the grid's sort arrows in step
' with the same `_softwareSortMember` and `_softwareSortDirection` fields. It also picks
' manufacturer and operating-system logos from a branding catalog read from an embedded JSON
' resource. `ApplyBrandingBadges` matches the catalog entries and stores them in fields, then
' calls `RefreshBrandingLogos`. That method re-resolves the theme-specific file for each stored
' entry and loads it through a list of fallback resource paths. Last, the summary layout shows the
' badge panel only if at least one logo loaded and the hardware section is wide enough.
Imports System.ComponentModel
Imports System.IO
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports System.Windows.Resources

Namespace Shell

    Partial Public Class DeviceWindow
        Inherits System.Windows.Window

        ''' <summary>
        ''' Always returns a new list; a Nothing input gives an empty list, and any unrecognised
        ''' sort member falls back to `Name`. LINQ ordering is stable, so tied rows keep their input
        ''' order. `Version` is compared as text, so "10.0" sorts before "9.1", because '1' comes
        ''' before '9'.
        ''' </summary>
        Private Function ApplySoftwareSort(rows As List(Of SoftwareInventoryRow)) As List(Of SoftwareInventoryRow)
            If rows Is Nothing Then Return New List(Of SoftwareInventoryRow)
            Dim descending = _softwareSortDirection = ListSortDirection.Descending
            Select Case _softwareSortMember
                Case NameOf(SoftwareInventoryRow.Publisher)
                    Return If(descending,
                              rows.OrderByDescending(Function(item) item.Publisher, StringComparer.OrdinalIgnoreCase).ToList(),
                              rows.OrderBy(Function(item) item.Publisher, StringComparer.OrdinalIgnoreCase).ToList())
                Case NameOf(SoftwareInventoryRow.Version)
                    Return If(descending,
                              rows.OrderByDescending(Function(item) item.Version, StringComparer.OrdinalIgnoreCase).ToList(),
                              rows.OrderBy(Function(item) item.Version, StringComparer.OrdinalIgnoreCase).ToList())
                ' The first key puts dated rows in group 0 and undated rows in group 1, so rows
                ' without an install date stay last in both directions. `GetValueOrDefault` only
                ' orders rows within each group.
                Case NameOf(SoftwareInventoryRow.InstallDateSortKey)
                    If descending Then
                        Return rows _
                            .OrderBy(Function(item) If(item.InstallDateSortKey.HasValue, 0, 1)) _
                            .ThenByDescending(Function(item) item.InstallDateSortKey.GetValueOrDefault()) _
                            .ToList()
                    End If

                    Return rows _
                        .OrderBy(Function(item) If(item.InstallDateSortKey.HasValue, 0, 1)) _
                        .ThenBy(Function(item) item.InstallDateSortKey.GetValueOrDefault()) _
                        .ToList()
                Case NameOf(SoftwareInventoryRow.InstallLocation)
                    Return If(descending,
                              rows.OrderByDescending(Function(item) item.InstallLocation, StringComparer.OrdinalIgnoreCase).ToList(),
                              rows.OrderBy(Function(item) item.InstallLocation, StringComparer.OrdinalIgnoreCase).ToList())
                Case NameOf(SoftwareInventoryRow.SourceLocation)
                    Return If(descending,
                              rows.OrderByDescending(Function(item) item.SourceLocation, StringComparer.OrdinalIgnoreCase).ToList(),
                              rows.OrderBy(Function(item) item.SourceLocation, StringComparer.OrdinalIgnoreCase).ToList())
                Case Else
                    Return If(descending,
                              rows.OrderByDescending(Function(item) item.Name, StringComparer.OrdinalIgnoreCase).ToList(),
                              rows.OrderBy(Function(item) item.Name, StringComparer.OrdinalIgnoreCase).ToList())
            End Select
        End Function

        ''' <summary>
        ''' Matches columns case-insensitively on `SortMemberPath` and clears every other column, so
        ''' only one column shows an arrow. Does nothing while the grid is Nothing.
        ''' </summary>
        Private Sub UpdateSoftwareSortIndicators()
            If SoftwareInventoryGrid Is Nothing Then Exit Sub
            For Each column In SoftwareInventoryGrid.Columns
                If String.Equals(column.SortMemberPath, _softwareSortMember, StringComparison.OrdinalIgnoreCase) Then
                    column.SortDirection = _softwareSortDirection
                Else
                    column.SortDirection = Nothing
                End If
            Next
        End Sub

        ''' <summary>
        ''' Passes both the raw value and the formatted name, and `FindBrandingEntry` tries them in
        ''' that order. The matched entries are kept in fields so logos can be reloaded later
        ''' without matching again.
        ''' </summary>
        Private Sub ApplyBrandingBadges(manufacturer As String, osName As String, osVersion As String, osBuild As String)
            Dim manufacturerDisplayName = FormatManufacturerName(manufacturer)
            _currentManufacturerBrandEntry = FindBrandingEntry(_brandingCatalog.Manufacturers, manufacturer, manufacturerDisplayName)

            Dim osDisplayName = FormatWindowsBadgeName(osName, osVersion, osBuild)
            _currentOperatingSystemBrandEntry = FindBrandingEntry(_brandingCatalog.OperatingSystems, osName, osDisplayName)

            RefreshBrandingLogos()
        End Sub

        ''' <summary>
        ''' Can run on its own. Each call re-reads the active theme, so the light or dark file is
        ''' chosen again from the stored entries.
        ''' </summary>
        Private Sub RefreshBrandingLogos()
            ApplyBrandLogo(ManufacturerLogoImage, _currentManufacturerBrandEntry, "Manufacturers")
            ApplyBrandLogo(OperatingSystemLogoImage, _currentOperatingSystemBrandEntry, "OperatingSystems")
            UpdateSummaryBrandingLayout()
        End Sub

        ''' <summary>
        ''' The badges show only if a logo loaded and the section is unmeasured (`ActualWidth` 0) or
        ''' at least 500 wide. For example, a width of 420 hides them, while 0 before layout shows
        ''' them. The 168 right margin keeps the details grid clear of the badge panel.
        ''' </summary>
        Private Sub UpdateSummaryBrandingLayout()
            If SummaryBrandingPanel Is Nothing OrElse SummaryHardwareDetailsGrid Is Nothing OrElse HardwareSection Is Nothing Then Exit Sub

            Dim hasVisibleLogo = (ManufacturerLogoImage IsNot Nothing AndAlso ManufacturerLogoImage.Source IsNot Nothing) OrElse
                                 (OperatingSystemLogoImage IsNot Nothing AndAlso OperatingSystemLogoImage.Source IsNot Nothing)
            Dim hardwareSectionWidth = HardwareSection.ActualWidth
            Dim shouldShowBadges = hasVisibleLogo AndAlso
                                   (hardwareSectionWidth <= 0 OrElse hardwareSectionWidth >= 500.0R)

            SummaryBrandingPanel.Visibility = If(shouldShowBadges, Visibility.Visible, Visibility.Collapsed)
            SummaryHardwareDetailsGrid.Margin = If(shouldShowBadges, New Thickness(0, 0, 168, 0), New Thickness(0))
        End Sub

        ''' <summary>
        ''' Clears the image first, so a missing file or a failed load leaves it hidden instead of
        ''' showing the previous logo.
        ''' </summary>
        Private Sub ApplyBrandLogo(targetImage As Image, entry As BrandingEntry, folderName As String)
            If targetImage Is Nothing Then Exit Sub

            targetImage.Source = Nothing
            targetImage.Visibility = Visibility.Collapsed

            Dim fileName = GetBrandingFileName(entry, IsDarkThemeActive())
            If String.IsNullOrWhiteSpace(fileName) Then Exit Sub

            Dim logoImage = TryCreateBrandImage(fileName, folderName)
            If logoImage Is Nothing Then Exit Sub

            targetImage.Source = logoImage
            targetImage.Visibility = Visibility.Visible
        End Sub

        ''' <summary>
        ''' The theme-specific file wins if it is set. Otherwise it uses the plain `FileName`. The
        ''' result is trimmed and is an empty string when there is no entry or no name.
        ''' </summary>
        Private Shared Function GetBrandingFileName(entry As BrandingEntry, useDarkTheme As Boolean) As String
            If entry Is Nothing Then Return String.Empty

            Dim themedFileName = If(useDarkTheme, entry.DarkFileName, entry.LightFileName)
            If Not String.IsNullOrWhiteSpace(themedFileName) Then
                Return themedFileName.Trim()
            End If

            Return If(entry.FileName, String.Empty).Trim()
        End Function

        ''' <summary>
        ''' The first merged dictionary whose source contains "DarkTheme" or "LightTheme" decides
        ''' the result. No application, no dictionaries or no match means light.
        ''' </summary>
        Private Shared Function IsDarkThemeActive() As Boolean
            Dim mergedDictionaries = Application.Current?.Resources?.MergedDictionaries
            If mergedDictionaries Is Nothing Then Return False

            For Each dictionary In mergedDictionaries
                Dim source = dictionary.Source?.OriginalString
                If String.IsNullOrWhiteSpace(source) Then Continue For

                If source.IndexOf("DarkTheme", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
                If source.IndexOf("LightTheme", StringComparison.OrdinalIgnoreCase) >= 0 Then Return False
            Next

            Return False
        End Function

        ''' <summary>
        ''' Tries the name as given, plus a .png version for .jpg or .jpeg names. Each is tried in
        ''' the folder and then in the branding root, in its original, lower-case, upper-case and
        ''' first-letter-capitalised forms. For example, "dell.jpg" in "Manufacturers" tries
        ''' Manufacturers/dell.jpg, dell.jpg, the DELL.JPG pair and the Dell.jpg pair, then the same
        ''' set for dell.png.
        ''' </summary>
        Private Shared Function TryCreateBrandImage(fileName As String, folderName As String) As BitmapImage
            fileName = fileName.Trim()

            Dim candidateNames As New List(Of String) From {
                fileName
            }

            Dim extension = Path.GetExtension(fileName)
            If extension.Equals(".jpg", StringComparison.OrdinalIgnoreCase) OrElse extension.Equals(".jpeg", StringComparison.OrdinalIgnoreCase) Then
                candidateNames.Add(Path.ChangeExtension(fileName, ".png"))
            End If

            Dim resourceCandidates As New List(Of String)
            For Each candidateName In candidateNames.Distinct(StringComparer.OrdinalIgnoreCase)
                resourceCandidates.Add($"Assets/Branding/{folderName}/{candidateName}")
                resourceCandidates.Add($"Assets/Branding/{candidateName}")
                If Not String.Equals(candidateName, candidateName.ToLowerInvariant(), StringComparison.Ordinal) Then
                    resourceCandidates.Add($"Assets/Branding/{folderName}/{candidateName.ToLowerInvariant()}")
                    resourceCandidates.Add($"Assets/Branding/{candidateName.ToLowerInvariant()}")
                End If
                If Not String.Equals(candidateName, candidateName.ToUpperInvariant(), StringComparison.Ordinal) Then
                    resourceCandidates.Add($"Assets/Branding/{folderName}/{candidateName.ToUpperInvariant()}")
                    resourceCandidates.Add($"Assets/Branding/{candidateName.ToUpperInvariant()}")
                End If

                ' One-character names skip the capitalised form. When the capitalised form equals
                ' the original, as with "Dell.png", the `Distinct` below removes the repeat.
                If candidateName.Length > 1 Then
                    Dim titleCaseName = Char.ToUpperInvariant(candidateName(0)) & candidateName.Substring(1)
                    resourceCandidates.Add($"Assets/Branding/{folderName}/{titleCaseName}")
                    resourceCandidates.Add($"Assets/Branding/{titleCaseName}")
                End If
            Next

            ' The first path that yields a decodable image wins; the rest are never opened.
            For Each resourcePath In resourceCandidates.Distinct(StringComparer.Ordinal)
                Dim resourceStream = TryGetResourceStream(New Uri(resourcePath, UriKind.Relative))
                If resourceStream Is Nothing Then Continue For
                Try
                    Using imageStream = resourceStream.Stream
                        Dim bitmap = New BitmapImage()
                        bitmap.BeginInit()
                        ' `OnLoad` reads the whole stream during `EndInit`, so the `Using` can
                        ' dispose it afterwards. `Freeze` makes the bitmap read-only and usable
                        ' from other threads.
                        bitmap.CacheOption = BitmapCacheOption.OnLoad
                        bitmap.StreamSource = imageStream
                        bitmap.EndInit()
                        bitmap.Freeze()
                        Return bitmap
                    End Using
                Catch ex As NotSupportedException
                Catch ex As IO.IOException
                Catch ex As InvalidOperationException
                End Try
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Turns an `IOException` from the resource lookup into Nothing, so the candidate loop
        ''' treats an unreadable path like a missing one.
        ''' </summary>
        Private Shared Function TryGetResourceStream(resourceUri As Uri) As StreamResourceInfo
            Try
                Return Application.GetResourceStream(resourceUri)
            Catch ex As IOException
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Every entry is checked against one value before the next value is tried, so the raw
        ''' value beats the formatted one. Within an entry, the display name must match exactly,
        ''' while an alias also matches when contained in the value. For example, "Dell Inc."
        ''' normalises to "dellinc" and contains the alias "dell". When several entries fit, catalog
        ''' order decides.
        ''' </summary>
        Private Shared Function FindBrandingEntry(entries As IEnumerable(Of BrandingEntry), ParamArray values() As String) As BrandingEntry
            If entries Is Nothing Then Return Nothing

            For Each value In values
                Dim normalizedValue = NormalizeBrandingKey(value)
                ' A blank value is skipped, so an empty manufacturer or OS name never matches an
                ' entry.
                If String.IsNullOrWhiteSpace(normalizedValue) Then Continue For

                For Each entry In entries
                    If entry Is Nothing Then Continue For
                    If String.Equals(NormalizeBrandingKey(entry.DisplayName), normalizedValue, StringComparison.OrdinalIgnoreCase) Then
                        Return entry
                    End If

                    For Each aliasName In If(entry.Aliases, New List(Of String))
                        Dim normalizedAlias = NormalizeBrandingKey(aliasName)
                        ' An empty alias is contained in every string, so without this check it
                        ' would match any value.
                        If String.IsNullOrWhiteSpace(normalizedAlias) Then Continue For
                        If String.Equals(normalizedAlias, normalizedValue, StringComparison.OrdinalIgnoreCase) OrElse
                           normalizedValue.Contains(normalizedAlias) Then
                            Return entry
                        End If
                    Next
                Next
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Lower-cases the text and keeps only letters and digits, so "Microsoft Windows 11 Pro"
        ''' becomes "microsoftwindows11pro" and spacing or punctuation differences don't matter.
        ''' </summary>
        Private Shared Function NormalizeBrandingKey(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then Return String.Empty

            Dim lower = value.ToLowerInvariant()
            Dim characters = lower.Where(Function(character) Char.IsLetterOrDigit(character)).ToArray()
            Return New String(characters)
        End Function

        ''' <summary>
        ''' Returns an empty catalog instead of Nothing when the resource is absent, the JSON is
        ''' invalid, the read fails or deserialisation yields Nothing. JSON property names match
        ''' case-insensitively.
        ''' </summary>
        Private Shared Function LoadBrandingCatalog() As BrandingCatalog
            Try
                Dim resourceStream = Application.GetResourceStream(New Uri("Assets/Branding/branding-map.json", UriKind.Relative))
                If resourceStream Is Nothing Then Return New BrandingCatalog()

                Using catalogStream = resourceStream.Stream
                    Dim options As New JsonSerializerOptions With {
                        .PropertyNameCaseInsensitive = True
                    }
                    Return If(JsonSerializer.Deserialize(Of BrandingCatalog)(catalogStream, options), New BrandingCatalog())
                End Using
            Catch ex As JsonException
                Return New BrandingCatalog()
            Catch ex As IOException
                Return New BrandingCatalog()
            End Try
        End Function

    End Class

End Namespace
