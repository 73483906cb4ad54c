' Turns security-posture DTOs into read-only row objects for binding, so views never see a null
' row or null text. The category, finding and finding-detail rows copy their values once in the
' constructor, replacing a missing DTO or string with an empty string and a missing count with
' zero. Each of their display strings is built by passing the already-normalized raw value to
' SecurityPostureOverviewControl.DisplayStatusOrCategory. The device row instead keeps its DTO and
' derives every display value on each property read, using "-" for absent titles and timestamps.
Imports System.Globalization
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin

Namespace Shell

    ''' <summary>
    ''' Summary for one category; a Nothing row yields empty text and zero counts.
    ''' </summary>
    Friend NotInheritable Class SecurityPostureCategoryRow
        Public Sub New(row As SecurityPostureCategorySummaryDto)
            _Category = If(row?.Category, String.Empty)
            ' Reads the Category property assigned just above, so the display helper gets an empty
            ' string rather than Nothing when the DTO has no category; this must stay after that
            ' assignment.
            _CategoryDisplay = SecurityPostureOverviewControl.DisplayStatusOrCategory(Category)
            ActiveFindingCount = If(row Is Nothing, 0, row.ActiveFindingCount)
            AffectedDeviceCount = If(row Is Nothing, 0, row.AffectedDeviceCount)
            _WorstSeverity = If(row?.WorstSeverity, String.Empty)
            _WorstSeverityDisplay = SecurityPostureOverviewControl.DisplayStatusOrCategory(WorstSeverity)
        End Sub

        Public ReadOnly Property Category As String
        Public ReadOnly Property CategoryDisplay As String
        Public ReadOnly Property ActiveFindingCount As Integer
        Public ReadOnly Property AffectedDeviceCount As Integer
        Public ReadOnly Property WorstSeverity As String
        Public ReadOnly Property WorstSeverityDisplay As String
    End Class

    ''' <summary>
    ''' One finding summary row; strings fall back to empty and the device count to zero when the
    ''' row is Nothing.
    ''' </summary>
    Friend NotInheritable Class SecurityPostureFindingRow
        Public Sub New(row As SecurityPostureFindingSummaryDto)
            _FindingKey = If(row?.FindingKey, String.Empty)
            _Severity = If(row?.Severity, String.Empty)
            _SeverityDisplay = SecurityPostureOverviewControl.DisplayStatusOrCategory(Severity)
            _Category = If(row?.Category, String.Empty)
            _CategoryDisplay = SecurityPostureOverviewControl.DisplayStatusOrCategory(Category)
            _Title = If(row?.Title, String.Empty)
            AffectedDeviceCount = If(row Is Nothing, 0, row.AffectedDeviceCount)
            _Recommendation = If(row?.Recommendation, String.Empty)
        End Sub

        Public ReadOnly Property FindingKey As String
        Public ReadOnly Property Severity As String
        Public ReadOnly Property SeverityDisplay As String
        Public ReadOnly Property Category As String
        Public ReadOnly Property CategoryDisplay As String
        Public ReadOnly Property Title As String
        Public ReadOnly Property AffectedDeviceCount As Integer
        Public ReadOnly Property Recommendation As String
    End Class

    ''' <summary>
    ''' Detail row with only severity, category, title and recommendation, normalized the same way
    ''' as the summary rows.
    ''' </summary>
    Friend NotInheritable Class SecurityPostureFindingDetailRow
        Public Sub New(row As SecurityPostureFindingDto)
            _Severity = If(row?.Severity, String.Empty)
            _SeverityDisplay = SecurityPostureOverviewControl.DisplayStatusOrCategory(Severity)
            _Category = If(row?.Category, String.Empty)
            _CategoryDisplay = SecurityPostureOverviewControl.DisplayStatusOrCategory(Category)
            _Title = If(row?.Title, String.Empty)
            _Recommendation = If(row?.Recommendation, String.Empty)
        End Sub

        Public ReadOnly Property Severity As String
        Public ReadOnly Property SeverityDisplay As String
        Public ReadOnly Property Category As String
        Public ReadOnly Property CategoryDisplay As String
        Public ReadOnly Property Title As String
        Public ReadOnly Property Recommendation As String
    End Class

    ''' <summary>
    ''' Wraps the search result instead of copying it, so each getter reads the DTO at binding time;
    ''' a Nothing row is swapped for a newly constructed DTO so no getter needs a null check on
    ''' _row.
    ''' </summary>
    Friend NotInheritable Class SecurityPostureDeviceRow
        Public Sub New(row As SecurityPostureDeviceSearchResultDto)
            _row = If(row, New SecurityPostureDeviceSearchResultDto())
        End Sub

        Public ReadOnly Property DeviceId As Guid
            Get
                Return _row.DeviceId
            End Get
        End Property

        Public ReadOnly Property DeviceName As String
            Get
                Return _row.DeviceName
            End Get
        End Property

        Public ReadOnly Property PostureStatusDisplay As String
            Get
                Return SecurityPostureOverviewControl.DisplayStatusOrCategory(_row.PostureStatus)
            End Get
        End Property

        Public ReadOnly Property WorstFindingTitle As String
            Get
                ' Blank or whitespace-only titles show as a dash so the column never looks empty.
                Return If(String.IsNullOrWhiteSpace(_row.WorstFindingTitle), "-", _row.WorstFindingTitle)
            End Get
        End Property

        Public ReadOnly Property ActiveFindingCount As Integer
            Get
                Return _row.ActiveFindingCount
            End Get
        End Property

        Public ReadOnly Property LastPostureCollectedDisplay As String
            Get
                Return FormatDateTime(_row.LastPostureCollectedUtc)
            End Get
        End Property

        Public ReadOnly Property LastSeenDisplay As String
            Get
                Return FormatDateTime(_row.LastSeenUtc)
            End Get
        End Property

        ''' <summary>
        ''' Missing timestamps become "-"; present ones are converted to the machine's local time
        ''' and formatted with the current culture's short date and short time pattern ("g"), so one
        ''' instant reads differently per locale and time zone.
        ''' </summary>
        Private Shared Function FormatDateTime(value As DateTimeOffset?) As String
            If Not value.HasValue Then Return "-"
            Return value.Value.ToLocalTime().ToString("g", CultureInfo.CurrentCulture)
        End Function

        Private ReadOnly _row As SecurityPostureDeviceSearchResultDto
    End Class

End Namespace
