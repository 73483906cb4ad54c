' Nested helper types and one event handler for the main window. The grid snapshot classes hold
' each column's key, visibility, display order and width, plus the active sort column and
' direction. The dashboard view models back insight cards, their count buckets and the card
' visibility options, and notify the UI only when a card's visibility changes. Two comparers order
' monitor rows by a chosen column and package version strings numerically. The click handler opens
' the external tool editor, sends the new tool to the admin connection and reloads the tool list
' around the created tool's id.
Imports System.ComponentModel
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.Collections.ObjectModel
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Connectivity
Imports Alverix.Studio.Controls
Imports Alverix.Studio.Formatting
Imports Alverix.Studio.Models
Imports Alverix.Studio.Services

Namespace Shell
Partial Public Class MainWindow
    Inherits Window

    Partial Private NotInheritable Class DeviceGridColumnDefinition
        Public Property Category As String
        Public Property IsRequired As Boolean
        Public Property IsCommon As Boolean
        Public Property StrongText As Boolean
    End Class

    ''' <summary>
    ''' Captures one column's state. Key starts as an empty string rather than Nothing, so code
    ''' reading a new snapshot gets a usable string.
    ''' </summary>
    Private NotInheritable Class DeviceGridColumnSnapshot
        Public Property Key As String = String.Empty
        Public Property IsVisible As Boolean
        Public Property DisplayIndex As Integer
        Public Property Width As DataGridLength
    End Class

    ''' <summary>
    ''' Columns starts as an empty list, not Nothing. A Nothing SortDirection can stand for "no
    ''' sort", alongside an empty SortColumnKey.
    ''' </summary>
    Private NotInheritable Class DeviceGridLayoutSnapshot
        Public Property Columns As New List(Of DeviceGridColumnSnapshot)()
        Public Property SortColumnKey As String = String.Empty
        Public Property SortDirection As ListSortDirection?
    End Class

    ''' <summary>
    ''' Only IsVisible raises PropertyChanged. Setting any other property after binding sends no
    ''' notification, so bound views will not see that change.
    ''' </summary>
    Private NotInheritable Class DashboardInsightCardViewModel
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Cards start visible, unlike card options, whose initial visibility comes from the
        ''' constructor.
        ''' </summary>
        Private _isVisible As Boolean = True

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Public Property CardKey As String = String.Empty
        Public Property Title As String = String.Empty
        Public Property EmptyText As String = String.Empty
        Public Property Buckets As New ObservableCollection(Of DashboardInsightBucketViewModel)()
        Public Property DonutSlices As New ObservableCollection(Of DashboardChartSlice)()
        Public Property UsesDonutChart As Boolean
        Public Property DonutCenterPrimaryText As String = String.Empty
        Public Property DonutCenterSecondaryText As String = String.Empty
        Public Property IsVisible As Boolean
            Get
                Return _isVisible
            End Get
            Set(ByVal value As Boolean)
                ' The equality guard keeps a no-op assignment from raising PropertyChanged and
                ' refreshing bindings needlessly.
                If _isVisible = value Then
                    Return
                End If

                _isVisible = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsVisible)))
            End Set
        End Property

        ''' <summary>
        ''' Computed from Buckets.Count on each read and never announced through PropertyChanged.
        ''' Adding buckets to the collection after binding does not by itself update a binding to
        ''' this property.
        ''' </summary>
        Public ReadOnly Property HasBuckets As Boolean
            Get
                Return Buckets.Count > 0
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Key and DisplayName are fixed at construction and only IsVisible can change, with
    ''' notification.
    ''' </summary>
    Private NotInheritable Class DashboardCardOptionViewModel
        Implements INotifyPropertyChanged

        Private _isVisible As Boolean

        ''' <summary>
        ''' Assigns the backing fields directly, so no PropertyChanged fires while the object is
        ''' being built.
        ''' </summary>
        Public Sub New(ByVal key As String, ByVal displayName As String, ByVal isVisible As Boolean)
            _Key = key
            _DisplayName = displayName
            _isVisible = isVisible
        End Sub

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private ReadOnly _Key As String

        Public ReadOnly Property Key As String
            Get
                Return _Key
            End Get
        End Property

        Private ReadOnly _DisplayName As String

        Public ReadOnly Property DisplayName As String
            Get
                Return _DisplayName
            End Get
        End Property

        Public Property IsVisible As Boolean
            Get
                Return _isVisible
            End Get
            Set(ByVal value As Boolean)
                If _isVisible = value Then
                    Return
                End If

                _isVisible = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(IsVisible)))
            End Set
        End Property
    End Class

    Private NotInheritable Class DashboardInsightBucketViewModel
        Public Property Label As String = String.Empty
        Public Property Count As Integer
        Public Property Percent As Double
        Public Property Category As String = String.Empty

        ''' <summary>
        ''' Percent is already a percentage, not a fraction. Count 12 with Percent 33.333 gives "12
        ''' (33.3%)", and Percent 50 gives "12 (50%)" because the optional "#" digit drops a
        ''' trailing zero.
        ''' </summary>
        Public ReadOnly Property SummaryText As String
            Get
                Return $"{Count} ({Percent:0.#}%)"
            End Get
        End Property

        Public ReadOnly Property ToolTip As String
            Get
                Return $"Open Devices for {Label}"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Non-generic comparer, so it can be handed to sorting code that works on plain objects. Rows
    ''' are ordered by one chosen column, and Name breaks ties.
    ''' </summary>
    Private NotInheritable Class MonitorTargetRowComparer
        Implements IComparer

        Private ReadOnly _sortKey As String
        Private ReadOnly _ascending As Boolean

        Public Sub New(ByVal sortKey As String, ByVal ascending As Boolean)
            ' A Nothing sort key falls back to ordering by status.
            _sortKey = If(sortKey, "Status")
            _ascending = ascending
        End Sub

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim left = TryCast(x, MonitorTargetRow)
            Dim right = TryCast(y, MonitorTargetRow)
            ' TryCast yields Nothing for nulls and for any object that is not a MonitorTargetRow.
            ' Such items sort after all real rows, whatever the direction.
            If left Is Nothing AndAlso right Is Nothing Then
                Return 0
            End If

            If left Is Nothing Then
                Return 1
            End If

            If right Is Nothing Then
                Return -1
            End If

            Dim compareResult As Integer
            ' The key must match one of these names exactly. Any other key sorts by Name ascending
            ' and ignores the requested direction.
            Select Case _sortKey
                Case "Status"
                    compareResult = CompareInteger(StatusPriority(left.Status), StatusPriority(right.Status), _ascending)
                Case "Name"
                    compareResult = CompareText(left.Name, right.Name, _ascending)
                Case "Target"
                    compareResult = CompareText(left.Target, right.Target, _ascending)
                Case "CheckType"
                    compareResult = CompareText(left.CheckType, right.CheckType, _ascending)
                Case "ResponseTimeMs"
                    compareResult = CompareNullableInteger(left.ResponseTimeMs, right.ResponseTimeMs, _ascending)
                Case "LastCheckedUtc"
                    compareResult = CompareNullableDate(left.LastCheckedUtc, right.LastCheckedUtc, _ascending)
                Case "AvailabilityPercent"
                    compareResult = CompareNullableDouble(left.AvailabilityPercent, right.AvailabilityPercent, _ascending)
                Case Else
                    compareResult = CompareText(left.Name, right.Name, True)
            End Select

            If compareResult <> 0 Then
                Return compareResult
            End If

            ' The tie-break is always Name ascending, even when the main column is descending, so
            ' rows with equal values keep a stable order.
            Return CompareText(left.Name, right.Name, True)
        End Function

        ''' <summary>
        ''' Lower numbers come first when ascending, putting DOWN rows at the top. Case and
        ''' surrounding spaces are ignored, so " up " ranks 4. Nothing, empty or unrecognized
        ''' statuses rank 2, the same as UNKNOWN.
        ''' </summary>
        Private Shared Function StatusPriority(ByVal status As String) As Integer
            Select Case (If(status, String.Empty)).Trim().ToUpperInvariant()
                Case "DOWN"
                    Return 0
                Case "WARNING"
                    Return 1
                Case "UNKNOWN"
                    Return 2
                Case "PAUSED"
                    Return 3
                Case "UP"
                    Return 4
                Case Else
                    Return 2
            End Select
        End Function

        Private Shared Function CompareText(ByVal left As String, ByVal right As String, ByVal ascending As Boolean) As Integer
            ' Nothing is treated as an empty string, so Nothing and "" compare equal.
            Dim result As Integer = StringComparer.OrdinalIgnoreCase.Compare(If(left, String.Empty), If(right, String.Empty))
            Return If(ascending, result, -result)
        End Function

        Private Shared Function CompareInteger(ByVal left As Integer, ByVal right As Integer, ByVal ascending As Boolean) As Integer
            Dim result As Integer = left.CompareTo(right)
            Return If(ascending, result, -result)
        End Function

        Private Shared Function CompareNullableInteger(ByVal left As Integer?, ByVal right As Integer?, ByVal ascending As Boolean) As Integer
            ' Missing values always sort last because these checks return before the direction is
            ' applied. For example, descending over 5, Nothing and 9 gives 9, 5, Nothing.
            If Not left.HasValue AndAlso Not right.HasValue Then
                Return 0
            End If

            If Not left.HasValue Then
                Return 1
            End If

            If Not right.HasValue Then
                Return -1
            End If

            Return CompareInteger(left.Value, right.Value, ascending)
        End Function

        Private Shared Function CompareNullableDouble(ByVal left As Double?, ByVal right As Double?, ByVal ascending As Boolean) As Integer
            If Not left.HasValue AndAlso Not right.HasValue Then
                Return 0
            End If

            If Not left.HasValue Then
                Return 1
            End If

            If Not right.HasValue Then
                Return -1
            End If

            ' Double.CompareTo treats NaN as smaller than every number, so NaN availability sorts
            ' first ascending but still ahead of missing values.
            Dim result As Integer = left.Value.CompareTo(right.Value)
            Return If(ascending, result, -result)
        End Function

        Private Shared Function CompareNullableDate(ByVal left As DateTimeOffset?, ByVal right As DateTimeOffset?, ByVal ascending As Boolean) As Integer
            If Not left.HasValue AndAlso Not right.HasValue Then
                Return 0
            End If

            If Not left.HasValue Then
                Return 1
            End If

            If Not right.HasValue Then
                Return -1
            End If

            Dim result As Integer = left.Value.CompareTo(right.Value)
            Return If(ascending, result, -result)
        End Function
    End Class

    ''' <summary>
    ''' Stateless comparer exposed as a single shared Instance. The private constructor prevents
    ''' other copies.
    ''' </summary>
    Private NotInheritable Class PackageVersionStringComparer
        Implements IComparer(Of String)

        Public Shared ReadOnly Instance As New PackageVersionStringComparer()

        Private Sub New()
        End Sub

        Public Function Compare(ByVal left As String, ByVal right As String) As Integer Implements IComparer(Of String).Compare
            Dim leftVersion As Version = Nothing
            Dim rightVersion As Version = Nothing
            ' Both inputs are normalized before parsing, so "v1.2-rc" and "1.2" parse to the same
            ' Version.
            Dim leftParsed As Boolean = Version.TryParse(NormalizeVersionForComparison(left), leftVersion)
            Dim rightParsed As Boolean = Version.TryParse(NormalizeVersionForComparison(right), rightVersion)
            If leftParsed AndAlso rightParsed Then
                ' Version compares component by component, so "1.10" sorts above "1.9", unlike
                ' plain text. A missing component counts lower than a present one, so "1.2" sorts
                ' below "1.2.0".
                Return leftVersion.CompareTo(rightVersion)
            End If

            ' A parseable version always ranks above one that does not parse. For example,
            ' comparing "1.2" with "beta" returns 1, and swapping the arguments returns -1.
            If leftParsed OrElse rightParsed Then
                Return If(leftParsed, 1, -1)
            End If

            ' When neither side parses, the comparer falls back to case-insensitive ordinal text
            ' order on the trimmed inputs, with Nothing treated as empty.
            Return StringComparer.OrdinalIgnoreCase.Compare((If(left, String.Empty)).Trim(), (If(right, String.Empty)).Trim())
        End Function

        ''' <summary>
        ''' Strips one leading "v" or "V" and cuts at the first "-" or "+". For example,
        ''' "v2.3.1-beta+7" becomes "2.3.1". A single number such as "5" still fails
        ''' Version.TryParse, which needs at least major.minor, so it is compared as text.
        ''' </summary>
        Private Shared Function NormalizeVersionForComparison(ByVal value As String) As String
            Dim normalized As String = (If(value, String.Empty)).Trim()
            If normalized.StartsWith("v", StringComparison.OrdinalIgnoreCase) Then
                normalized = normalized.Substring(1)
            End If

            Dim separatorIndex As Integer = normalized.IndexOfAny(New Char() {"-"c, "+"c})
            If separatorIndex >= 0 Then
                normalized = normalized.Substring(0, separatorIndex)
            End If

            Return normalized.Trim()
        End Function
    End Class

    ''' <summary>
    ''' Seeds the editor with a personal, enabled tool that is available on managed devices, plus
    ''' the caller's rights to manage global and own tools. Nothing is sent unless the dialog is
    ''' confirmed.
    ''' </summary>
    Private Async Sub ExternalToolsAddButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim dialog As New ExternalToolEditorDialog(New ExternalToolDto() With {.Visibility = "Personal", .Enabled = True, .AvailableOnManagedDevices = True}, _canManageGlobalExternalTools, _canManageOwnExternalTools, False)
        dialog.Owner = Me
        ' ShowDialog returns a nullable Boolean. A Nothing result is treated the same as Cancel.
        If Not dialog.ShowDialog().GetValueOrDefault(False) Then
            Return
        End If

        Try
            ' Uses the window's shared connection token, so cancelling the connection also cancels
            ' this create call.
            Dim response As ExternalToolMutationResponseDto = Await _adminConnection.CreateExternalToolAsync(dialog.Tool, _connectionCancellation.Token)
            ExternalToolsStatusText.Text = response.Message
            ' If the server returns an empty Guid, the reload falls back to the id the dialog put
            ' on the tool.
            LoadExternalToolsAsync(If(response.ToolId = Guid.Empty, dialog.Tool.ToolId, response.ToolId))
        Catch ex As Exception
            ' Failures go both to a modal error and to the status line, so the message is still
            ' visible after the dialog closes.
            AlverixDialogService.ShowError(Me, "External Tools", ex.Message)
            ExternalToolsStatusText.Text = ex.Message
        End Try
    End Sub

End Class
End Namespace
