' Holds one device's listing, inventory, identity, watch and reassociation data as an object that
' data-bound views can observe. Five properties (Status, State, LastSeenUtc, LastSeenDisplay,
' WindowsUpdatesDisplay) keep private backing fields and raise PropertyChanged, through
' SetStringValue or OnPropertyChanged, only when the value actually changes. Every other settable
' property is a plain auto-property that raises nothing when set. MatchesText runs a
' case-insensitive substring search over most string fields and the user-defined slots. The
' read-only summary and watch-indicator properties are recomputed from other properties on each
' read.
Imports System.ComponentModel
Imports Alverix.Protocol

Namespace Models


    Public NotInheritable Class StudioDevice
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Backing fields for the properties that notify; starting the strings empty rather than
        ''' Nothing lets MatchesText call IndexOf on them before anything is assigned.
        ''' </summary>
        Private _status As String = String.Empty
        Private _state As String = String.Empty
        Private _lastSeenUtc As DateTimeOffset?
        Private _lastSeenDisplay As String = String.Empty
        ''' <summary>
        ''' Unlike the other string fields this one starts as "Unknown", so a device whose update
        ''' data is never set still shows text and matches a search for "unk".
        ''' </summary>
        Private _windowsUpdatesDisplay As String = "Unknown"

        Public Property DeviceId As Guid

        ''' <summary>
        ''' When the device was deleted on the Server; Nothing for every device the Server lists.
        ''' </summary>
        Public Property DeletedAt As DateTimeOffset?

        Public Property DeviceType As String = String.Empty

        Public Property DeviceName As String = String.Empty

        Public Property OperatingSystem As String = String.Empty

        Public Property OperatingSystemDisplayName As String = String.Empty

        Public Property ApprovalStatus As String = String.Empty

        Public Property Status As String
            Get
                Return _status
            End Get
            Set(value As String)
                ' SetStringValue takes the field ByRef so it can store the normalized value and
                ' notify under the given property name in one step.
                SetStringValue(_status, value, NameOf(Status))
            End Set
        End Property

        Public Property State As String
            Get
                Return _state
            End Get
            Set(value As String)
                SetStringValue(_state, value, NameOf(State))
            End Set
        End Property

        Public Property LoggedInUser As String = String.Empty

        Public Property IpAddress As String = String.Empty

        Public Property MacAddresses As New List(Of String)

        Public Property Ram As String = String.Empty

        Public Property Groups As String = String.Empty

        Public Property GroupNames As New List(Of String)

        Public Property GroupIds As New List(Of Guid)

        Public Property EffectiveGroupIds As New List(Of Guid)

        Public Property DirectGroupNames As New List(Of String)

        Public Property DirectGroupIds As New List(Of Guid)

        Public Property IsWatched As Boolean

        Public Property IsWatchedUserMatch As Boolean

        Public Property WatchedUserKey As String = String.Empty

        Public Property IsWatchedUserObject As Boolean

        Public Property WatchedIndicatorToolTip As String = String.Empty

        Public Property IsApproved As Boolean

        Public Property LastSeenUtc As DateTimeOffset?
            Get
                Return _lastSeenUtc
            End Get
            Set(value As DateTimeOffset?)
                ' Nullable.Equals treats two Nothing values as equal and compares DateTimeOffset
                ' values by instant, so replacing 10:00+00:00 with 12:00+02:00 raises no
                ' notification and keeps the old offset.
                If Nullable.Equals(_lastSeenUtc, value) Then
                    Return
                End If
                _lastSeenUtc = value
                OnPropertyChanged(NameOf(LastSeenUtc))
            End Set
        End Property

        Public Property LastSeenDisplay As String
            Get
                Return _lastSeenDisplay
            End Get
            Set(value As String)
                SetStringValue(_lastSeenDisplay, value, NameOf(LastSeenDisplay))
            End Set
        End Property

        Public Property AlverixClientVersion As String = String.Empty

        Public Property IdentityState As String = String.Empty

        Public Property IdentityProtocolVersion As String = String.Empty

        Public Property LastIdentityState As String = String.Empty

        Public Property LastIdentityStateUtc As DateTimeOffset?

        Public Property DeviceSecretBound As Boolean

        Public Property DeviceSecretRequired As Boolean

        Public Property DeviceSecretBoundDisplay As String = String.Empty

        Public Property DeviceSecretLastVerifiedDisplay As String = String.Empty

        Public Property Manufacturer As String = String.Empty

        Public Property Model As String = String.Empty

        Public Property SerialNumber As String = String.Empty

        Public Property BiosVersion As String = String.Empty

        Public Property OsVersion As String = String.Empty

        Public Property OsBuild As String = String.Empty

        Public Property Architecture As String = String.Empty

        Public Property CpuSummary As String = String.Empty

        Public Property RamBytes As Long?

        Public Property LastBootUtc As DateTimeOffset?

        Public Property LastBootDisplay As String = String.Empty

        Public Property HardwareInventoryCollectedAtUtc As DateTimeOffset?

        Public Property HardwareInventoryReceivedAtUtc As DateTimeOffset?

        Public Property LastInventoryDisplay As String = String.Empty

        Public Property UserDefinedFields As New UserDefinedInventoryFields()

        Public Property WindowsUpdatesDisplay As String
            Get
                Return _windowsUpdatesDisplay
            End Get
            Set(value As String)
                SetStringValue(_windowsUpdatesDisplay, value, NameOf(WindowsUpdatesDisplay))
            End Set
        End Property

        Public Property ReassociationMatchType As String = String.Empty

        Public Property ReassociationCandidateDeviceId As Guid?

        Public Property ReassociationCandidateName As String = String.Empty

        Public Property ReassociationEvidence As String = String.Empty

        Public Property ReassociationValidMatchCount As Integer

        Public Property ReassociationExplanation As String = String.Empty

        Public ReadOnly Property ReassociationSummary As String
            Get
                ' With no match type the summary is empty, so the row shows nothing here and this
                ' property gives no search hit.
                If String.IsNullOrWhiteSpace(ReassociationMatchType) Then
                    Return String.Empty
                End If

                Dim candidateName = If(String.IsNullOrWhiteSpace(ReassociationCandidateName), "existing device", ReassociationCandidateName)
                ' The count is written against a fixed 3; for example, match type "Serial", no
                ' candidate name and a count of 2 give "Serial: existing device (2/3)". This value
                ' is computed on each read and raises no change notification when its inputs
                ' change.
                Return $"{ReassociationMatchType}: {candidateName} ({ReassociationValidMatchCount}/3)"
            End Get
        End Property

        ''' <summary>
        ''' Returns True on the first field that contains searchText, ignoring case; OrElse stops
        ''' evaluating at that hit. Properties left out here, such as DeviceType, MacAddresses and
        ''' the group-name and group-ID lists, are never searched, while the Groups string is.
        ''' </summary>
        Public Function MatchesText(searchText As String) As Boolean
            Return ContainsText(DeviceName, searchText) OrElse
              ContainsText(OperatingSystem, searchText) OrElse
              ContainsText(OperatingSystemDisplayName, searchText) OrElse
              ContainsText(Manufacturer, searchText) OrElse
              ContainsText(Model, searchText) OrElse
              ContainsText(SerialNumber, searchText) OrElse
              ContainsText(BiosVersion, searchText) OrElse
              ContainsText(OsVersion, searchText) OrElse
              ContainsText(OsBuild, searchText) OrElse
              ContainsText(Architecture, searchText) OrElse
              ContainsText(CpuSummary, searchText) OrElse
              ContainsText(Status, searchText) OrElse
              ContainsText(ApprovalStatus, searchText) OrElse
              ContainsText(State, searchText) OrElse
              ContainsText(LoggedInUser, searchText) OrElse
              ContainsText(IpAddress, searchText) OrElse
              ContainsText(Ram, searchText) OrElse
              ContainsText(LastSeenDisplay, searchText) OrElse
              ContainsText(LastBootDisplay, searchText) OrElse
              ContainsText(LastInventoryDisplay, searchText) OrElse
              ContainsText(IdentityState, searchText) OrElse
              ContainsText(IdentityProtocolVersion, searchText) OrElse
              ContainsText(LastIdentityState, searchText) OrElse
              ContainsText(DeviceSecretBoundDisplay, searchText) OrElse
              ContainsText(DeviceSecretLastVerifiedDisplay, searchText) OrElse
              ContainsUserDefinedFields(UserDefinedFields, searchText) OrElse
              ContainsText(WindowsUpdatesDisplay, searchText) OrElse
              ContainsText(ReassociationSummary, searchText) OrElse
              ContainsText(ReassociationEvidence, searchText) OrElse
              ContainsText(ReassociationExplanation, searchText) OrElse
              ContainsText(Groups, searchText) OrElse
              ContainsText(AlverixClientVersion, searchText)
        End Function

        ''' <summary>
        ''' Either a watched device or a watched-user match turns the indicator on;
        ''' IsWatchedUserObject plays no part here.
        ''' </summary>
        Public ReadOnly Property HasWatchedIndicator As Boolean
            Get
                Return IsWatched OrElse IsWatchedUserMatch
            End Get
        End Property

        Public ReadOnly Property WatchedIndicatorGlyph As String
            Get
                If HasWatchedIndicator Then
                    ' The indicator is a single character built with ChrW and returned as a
                    ' one-character string; with no indicator the glyph is the empty string rather
                    ' than Nothing.
                    Return ChrW(&HE890I).ToString()
                End If

                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' Ordinal ignore-case search; an empty searchText matches at index 0, so an empty search
        ''' makes MatchesText true for every device.
        ''' </summary>
        Private Shared Function ContainsText(value As String, searchText As String) As Boolean
            Return value.IndexOf(searchText, StringComparison.OrdinalIgnoreCase) >= 0
        End Function

        Private Shared Function ContainsUserDefinedFields(fields As UserDefinedInventoryFields, searchText As String) As Boolean
            If fields Is Nothing Then
                Return False
            End If

            ' Slots are numbered 1 through 15 inclusive and checked in order, stopping at the
            ' first slot that contains the text; a missing fields object counts as no match.
            For slotIndex = 1 To 15
                If ContainsText(fields.GetValue(slotIndex), searchText) Then
                    Return True
                End If
            Next

            Return False
        End Function

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private Sub SetStringValue(ByRef target As String, value As String, propertyName As String)
            ' Nothing is stored as the empty string, so assigning Nothing to an empty property
            ' raises no event, while the ordinal comparison means a change in letter case alone
            ' does raise one.
            Dim normalizedValue = If(value, String.Empty)
            If String.Equals(target, normalizedValue, StringComparison.Ordinal) Then
                Return
            End If

            target = normalizedValue
            OnPropertyChanged(propertyName)
        End Sub

        Private Sub OnPropertyChanged(propertyName As String)
            ' Raised synchronously on the caller's thread with Me as sender; with no subscribers
            ' RaiseEvent does nothing.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

End Namespace
