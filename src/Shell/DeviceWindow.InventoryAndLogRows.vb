' Defines the private row and node types behind the device window's hardware, software, security,
' event log, audit log and process views, plus the constructor of the process kill selection. Most
' rows pair a display string with a separately typed sort key, such as InstallDate with
' InstallDateSortKey, so a column can show formatted text while ordering by date or number. String
' properties start as empty strings rather than Nothing, so bound cells and comparisons see empty
' text for unset values. EventLogTreeNode forms a tree through its Children collection.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports Alverix.Studio.Services

Namespace Shell
Partial Public Class DeviceWindow
    Inherits Window


    Private NotInheritable Class HardwareBatteryRow

        Public Property Status As String = String.Empty
        Public Property Charge As String = String.Empty
        Public Property Health As String = String.Empty
        Public Property Design As String = String.Empty
        Public Property Full As String = String.Empty

    End Class

    Private NotInheritable Class HardwareDriverWarningRow

        Public Property Name As String = String.Empty
        Public Property Details As String = String.Empty

    End Class

    Private NotInheritable Class SoftwareInventoryRow

        Public Property Name As String = String.Empty
        Public Property Publisher As String = String.Empty
        Public Property Version As String = String.Empty
        Public Property InstallDate As String = String.Empty
        ''' <summary>
        ''' Nullable, so a row with no known install date carries no sort value while InstallDate
        ''' still holds the shown text.
        ''' </summary>
        Public Property InstallDateSortKey As Date?
        Public Property InstallLocation As String = String.Empty
        Public Property UninstallString As String = String.Empty
        Public Property RegistryKey As String = String.Empty
        Public Property Architecture As String = String.Empty
        Public Property Source As String = String.Empty
        Public Property SourceLocation As String = String.Empty

    End Class

    ''' <summary>
    ''' As a Structure it is copied by value on assignment, so changing a copy leaves a stored
    ''' position unchanged.
    ''' </summary>
    Private Structure ScrollPosition
        Public Property VerticalOffset As Double
        Public Property HorizontalOffset As Double
    End Structure

    Private NotInheritable Class SecurityPostureFindingRow

        Public Property Severity As String = String.Empty
        ''' <summary>
        ''' Integer rank for Severity, letting rows order by rank instead of alphabetically by the
        ''' severity text.
        ''' </summary>
        Public Property SeveritySort As Integer
        Public Property Category As String = String.Empty
        Public Property Title As String = String.Empty
        Public Property Evidence As String = String.Empty
        Public Property Recommendation As String = String.Empty
        Public Property Source As String = String.Empty
        Public Property LastSeen As String = String.Empty
        ''' <summary>
        ''' Not nullable, so a row never given a time sorts at the default DateTimeOffset.MinValue.
        ''' </summary>
        Public Property LastSeenSort As DateTimeOffset

    End Class

    Private NotInheritable Class DeviceEventViewerRow

        ''' <summary>
        ''' Nullable, so a row may lack a record identifier, whereas EventId is a plain Integer that
        ''' defaults to 0.
        ''' </summary>
        Public Property RecordId As Long?
        Public Property Timestamp As String = String.Empty
        Public Property TimestampSortKey As DateTimeOffset?
        Public Property Level As String = String.Empty
        ''' <summary>
        ''' Unless set, a row reports Neutral severity with the "i" glyph, so the two defaults match
        ''' each other.
        ''' </summary>
        Public Property Severity As String = "Neutral"
        Public Property SeverityGlyph As String = "i"
        Public Property ProviderName As String = String.Empty
        Public Property EventId As Integer
        Public Property TaskCategory As String = String.Empty
        Public Property MessagePreview As String = String.Empty
        Public Property Message As String = String.Empty
        Public Property LogName As String = String.Empty
        Public Property MachineName As String = String.Empty

    End Class

    Private NotInheritable Class DeviceAuditLogRow

        ''' <summary>
        ''' A Guid rather than the event viewer's nullable Long, so an unset id reads as Guid.Empty.
        ''' </summary>
        Public Property EventId As Guid
        Public Property Timestamp As String = String.Empty
        Public Property TimestampSortKey As DateTimeOffset
        Public Property EventType As String = String.Empty
        Public Property Category As String = String.Empty
        ''' <summary>
        ''' Defaults to Information, not the event viewer row's Neutral, again paired with the "i"
        ''' glyph.
        ''' </summary>
        Public Property Severity As String = "Information"
        Public Property SeverityGlyph As String = "i"
        Public Property Actor As String = String.Empty
        Public Property Source As String = String.Empty
        Public Property Target As String = String.Empty
        Public Property CommandName As String = String.Empty
        Public Property Result As String = String.Empty
        Public Property Reason As String = String.Empty
        Public Property ReasonPreview As String = String.Empty
        Public Property Message As String = String.Empty
        Public Property MessagePreview As String = String.Empty
        Public Property DetailsJson As String = String.Empty
        Public Property TaskId As String = String.Empty
        Public Property CommandId As String = String.Empty
        ''' <summary>
        ''' Kept as text like the other display fields rather than as a Boolean.
        ''' </summary>
        Public Property SensitiveDataRedacted As String = String.Empty

    End Class

    Private NotInheritable Class EventLogTreeNode

        Public Property DisplayName As String = String.Empty
        Public Property LogName As String = String.Empty
        ''' <summary>
        ''' Each node creates its own collection, so children added to one node never appear under
        ''' another; being observable, additions raise change notifications for bound views.
        ''' </summary>
        Public Property Children As ObservableCollection(Of EventLogTreeNode) = New ObservableCollection(Of EventLogTreeNode)()
        Public Property IsExpanded As Boolean

        ''' <summary>
        ''' True only when LogName has non-whitespace text; a node with a blank LogName is not
        ''' treated as a log.
        ''' </summary>
        Public ReadOnly Property IsLog As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(LogName)
            End Get
        End Property

        Public ReadOnly Property Glyph As String
            Get
                ' Chooses between two fixed glyph characters by IsLog, so the icon always follows
                ' LogName without separate state.
                Return If(IsLog, ChrW(&HEA37), ChrW(&HE8B7))
            End Get
        End Property

    End Class

    Private NotInheritable Class DeviceProcessRow

        Public Property ProcessName As String = String.Empty
        Public Property ProcessId As Integer
        Public Property UserName As String = String.Empty
        Public Property SessionDisplay As String = String.Empty
        ''' <summary>
        ''' SessionDisplay is what is shown, while this Integer gives numeric ordering.
        ''' </summary>
        Public Property SessionSortKey As Integer
        Public Property WorkingSetDisplay As String = String.Empty
        Public Property WorkingSetSortKey As Long
        Public Property PrivateMemoryDisplay As String = String.Empty
        Public Property CpuTimeDisplay As String = String.Empty
        Public Property CpuTimeSortKey As Double
        Public Property StartedDisplay As String = String.Empty
        Public Property StartedSortKey As DateTimeOffset?
        Public Property Path As String = String.Empty
        Public Property CommandLine As String = String.Empty
        Public Property MainWindowTitle As String = String.Empty

    End Class

    Partial Private NotInheritable Class TaskListKillSelection

        ''' <summary>
        ''' Sets every member it touches to a non-null value, an empty row list, empty strings and a
        ''' new TaskProcessKillPolicyDecision, so readers need no null checks on them.
        ''' </summary>
        Public Sub New()
            Rows = New List(Of DeviceProcessRow)()
            ProcessName = String.Empty
            PolicyDecision = New TaskProcessKillPolicyDecision()
            DisabledReason = String.Empty
        End Sub

    End Class

End Class
End Namespace
