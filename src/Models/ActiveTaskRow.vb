' Holds one task as a bindable display row for WPF views. The row is built from an admin protocol
' task DTO, or updated in place from local progress values. UpdateFromDto copies each DTO field
' into the auto-property backing fields through SetProperty. Along the way it turns status,
' progress, byte counts and timestamps into display text, and raises PropertyChanged for each
' changed field and for the computed properties that read it. UpdateLocalTask raises its
' notifications without comparing values. The read-only properties derive state text, icons,
' progress-bar values, retry availability and file-size visibility from the stored flags and
' strings.
Imports System.ComponentModel
Imports System.Windows

Imports ProtocolTaskDto = Alverix.Protocol.Admin.ActiveTaskDto

Namespace Models
    Public Class ActiveTaskRow
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Assigning these properties directly raises no PropertyChanged, because only
        ''' UpdateFromDto and UpdateLocalTask notify. A value set any other way reaches bound views
        ''' only when a later notification for the same name fires.
        ''' </summary>
        Public Property TaskId As String = String.Empty
        Public Property TaskType As String = String.Empty
        Public Property Direction As String = String.Empty
        Public Property TargetDeviceId As Guid
        Public Property Target As String = String.Empty
        Public Property ItemName As String = String.Empty
        Public Property Status As String = String.Empty
        Public Property ProgressPercent As Decimal?
        Public Property ProgressText As String = String.Empty
        Public Property BytesText As String = String.Empty
        Public Property TotalBytesText As String = String.Empty
        Public Property StartedText As String = String.Empty
        Public Property StartedAtUtc As DateTimeOffset?
        Public Property UpdatedText As String = String.Empty
        Public Property UpdatedAtUtc As DateTimeOffset?
        Public Property CompletedAtUtc As DateTimeOffset?
        Public Property ResultSummary As String = String.Empty
        Public Property IsActive As Boolean
        Public Property IsWaiting As Boolean
        Public Property IsFailed As Boolean
        Public Property IsCompleted As Boolean
        Public Property CanClear As Boolean
        Public Property CanRetry As Boolean
        Public Property RetryUnavailableReason As String = String.Empty
        Public Property Source As String = String.Empty

        ''' <summary>
        ''' Flags are checked in a fixed order of Active, Waiting, Failed, Completed, so the first
        ''' true one wins. For example, a row with both IsFailed and IsCompleted set shows "Failed".
        ''' </summary>
        Public ReadOnly Property DetailStateText As String
            Get
                If IsActive Then
                    Return "Active"
                End If

                If IsWaiting Then
                    Return "Waiting"
                End If

                If IsFailed Then
                    Return "Failed"
                End If

                If IsCompleted Then
                    Return "Completed"
                End If

                Return "Unknown"
            End Get
        End Property

        ''' <summary>
        ''' Shown only when a positive total size was formatted and the row is a file transfer by
        ''' Source or by TaskType. FormatTotalBytes leaves the text empty for a null or zero total,
        ''' which collapses the field.
        ''' </summary>
        Public ReadOnly Property FileSizeVisibility As Visibility
            Get
                Return If(Not String.IsNullOrWhiteSpace(TotalBytesText) AndAlso
                       (String.Equals(Source, "FileTransfer", StringComparison.OrdinalIgnoreCase) OrElse
                        String.Equals(TaskType, "Send File", StringComparison.OrdinalIgnoreCase)),
                    Visibility.Visible,
                    Visibility.Collapsed)
            End Get
        End Property

        ''' <summary>
        ''' Retry is offered when the DTO allows it, or when any failed file transfer is identified
        ''' by Source or TaskType, even if CanRetry is False.
        ''' </summary>
        Public ReadOnly Property EffectiveCanRetry As Boolean
            Get
                Return CanRetry OrElse
                    (IsFailed AndAlso
                     (String.Equals(Source, "FileTransfer", StringComparison.OrdinalIgnoreCase) OrElse
                      String.Equals(TaskType, "Send File", StringComparison.OrdinalIgnoreCase)))
            End Get
        End Property

        ''' <summary>
        ''' Uses the same precedence as StatusIconToolTip, which must stay in step with it so each
        ''' glyph keeps its matching tooltip text.
        ''' </summary>
        Public ReadOnly Property StatusIcon As String
            Get
                If IsActive OrElse IsWaiting Then
                    Return ChrW(&HE895)
                End If

                If IsFailed Then
                    Return ChrW(&HE783)
                End If

                If IsCompleted Then
                    Return ChrW(&HE73E)
                End If

                ' Cancellation has no flag of its own. It is recognised only when no state flag is
                ' set and Status contains "cancel" in any case, such as "Cancelled by user".
                If Status.IndexOf("cancel", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Return ChrW(&HE711)
                End If

                Return ChrW(&HE946)
            End Get
        End Property

        Public ReadOnly Property StatusIconToolTip As String
            Get
                If IsActive OrElse IsWaiting Then
                    Return "Running or waiting"
                End If

                If IsFailed Then
                    Return "Failed"
                End If

                If IsCompleted Then
                    Return "Completed"
                End If

                If Status.IndexOf("cancel", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Return "Cancelled"
                End If

                Return "Unknown"
            End Get
        End Property

        ''' <summary>
        ''' Clamps to the 0 to 100 bar range: 120 gives 100, -5 gives 0, and a null percentage gives
        ''' 0. HasProgress lets the view tell "no progress known" apart from zero.
        ''' </summary>
        Public ReadOnly Property ProgressBarValue As Double
            Get
                Return If(ProgressPercent.HasValue,
                    CDbl(Math.Max(0D, Math.Min(100D, ProgressPercent.Value))),
                    0R)
            End Get
        End Property

        Public ReadOnly Property HasProgress As Boolean
            Get
                Return ProgressPercent.HasValue
            End Get
        End Property

        ''' <summary>
        ''' A null DTO leaves every property at its default, because UpdateFromDto returns early.
        ''' </summary>
        Public Shared Function FromDto(dto As ProtocolTaskDto) As ActiveTaskRow
            Dim row As New ActiveTaskRow()
            row.UpdateFromDto(dto)
            Return row
        End Function

        Public Sub UpdateLocalTask(
            statusValue As String,
            progressPercentValue As Decimal?,
            progressTextValue As String,
            resultSummaryValue As String,
            isActiveValue As Boolean,
            isWaitingValue As Boolean,
            isFailedValue As Boolean,
            isCompletedValue As Boolean,
            updatedAtUtcValue As DateTimeOffset?,
            completedAtUtcValue As DateTimeOffset?)

            ' The old values of EffectiveCanRetry's inputs are captured so that change
            ' notification is raised only if one of them differs after the update.
            Dim previousTaskType = TaskType
            Dim previousIsFailed = IsFailed
            Dim previousCanRetry = CanRetry

            Status = If(statusValue, String.Empty)

            ProgressPercent = progressPercentValue
            ProgressText = If(progressTextValue, String.Empty)
            ResultSummary = If(resultSummaryValue, String.Empty)

            IsActive = isActiveValue
            IsWaiting = isWaitingValue
            IsFailed = isFailedValue
            IsCompleted = isCompletedValue

            UpdatedAtUtc = updatedAtUtcValue
            CompletedAtUtc = completedAtUtcValue
            ' The completion time wins over the update time, so a finished task shows when it
            ' finished. UpdateFromDto uses the same rule.
            UpdatedText = FormatDateTime(If(completedAtUtcValue, updatedAtUtcValue))

            OnPropertyChanged(NameOf(Status))
            OnPropertyChanged(NameOf(ProgressPercent))
            OnPropertyChanged(NameOf(ProgressBarValue))
            OnPropertyChanged(NameOf(HasProgress))
            OnPropertyChanged(NameOf(ProgressText))
            OnPropertyChanged(NameOf(ResultSummary))
            OnPropertyChanged(NameOf(IsActive))
            OnPropertyChanged(NameOf(IsWaiting))
            OnPropertyChanged(NameOf(IsFailed))
            OnPropertyChanged(NameOf(IsCompleted))
            OnPropertyChanged(NameOf(DetailStateText))
            OnPropertyChanged(NameOf(UpdatedAtUtc))
            OnPropertyChanged(NameOf(CompletedAtUtc))
            OnPropertyChanged(NameOf(UpdatedText))

            ' Only IsFailed is assigned in this method, so in practice this fires when the failed
            ' flag flips.
            If Not String.Equals(previousTaskType, TaskType, StringComparison.Ordinal) OrElse
                previousIsFailed <> IsFailed OrElse
                previousCanRetry <> CanRetry Then
                OnPropertyChanged(NameOf(EffectiveCanRetry))
            End If

            OnPropertyChanged(NameOf(StatusIcon))
            OnPropertyChanged(NameOf(StatusIconToolTip))
        End Sub

        ''' <summary>
        ''' Returns True when at least one stored value differed from the DTO. A null DTO returns
        ''' False and raises nothing.
        ''' </summary>
        Public Function UpdateFromDto(dto As ProtocolTaskDto) As Boolean
            If dto Is Nothing Then
                Return False
            End If

            Dim changed = False

            ' Or rather than OrElse is required here, because short-circuiting would skip every
            ' later SetProperty once changed became True and leave the remaining fields stale.
            changed = changed Or SetProperty(_TaskId, dto.TaskId, NameOf(TaskId))
            ' TaskType feeds both EffectiveCanRetry and FileSizeVisibility, so bindings on those
            ' are told to re-read.
            If SetProperty(_TaskType, dto.TaskType, NameOf(TaskType)) Then
                changed = True
                OnPropertyChanged(NameOf(EffectiveCanRetry))
                OnPropertyChanged(NameOf(FileSizeVisibility))
            End If

            changed = changed Or SetProperty(_Direction, dto.Direction, NameOf(Direction))
            changed = changed Or SetProperty(_TargetDeviceId, dto.TargetDeviceId, NameOf(TargetDeviceId))
            changed = changed Or SetProperty(_Target, dto.Target, NameOf(Target))
            changed = changed Or SetProperty(_ItemName, dto.ItemName, NameOf(ItemName))
            ' A blank status on a failed task becomes "Failed", so the row never shows an empty
            ' status for a failure.
            changed = changed Or SetProperty(_Status, FormatStatus(dto.Status, dto.IsFailed), NameOf(Status))
            If SetProperty(_ProgressPercent, dto.ProgressPercent, NameOf(ProgressPercent)) Then
                changed = True
                OnPropertyChanged(NameOf(ProgressBarValue))
                OnPropertyChanged(NameOf(HasProgress))
            End If
            ' Formatted with up to two decimals, so 42.5 becomes "42.5%" and 100 becomes "100%". A
            ' null percentage gives an empty string.
            changed = changed Or SetProperty(_ProgressText, If(dto.ProgressPercent.HasValue, $"{dto.ProgressPercent.Value:0.##}%", String.Empty), NameOf(ProgressText))
            changed = changed Or SetProperty(_BytesText, FormatBytes(dto.BytesDone, dto.BytesTotal), NameOf(BytesText))
            If SetProperty(_TotalBytesText, FormatTotalBytes(dto.BytesTotal), NameOf(TotalBytesText)) Then
                changed = True
                OnPropertyChanged(NameOf(FileSizeVisibility))
            End If
            changed = changed Or SetProperty(_StartedText, FormatDateTime(dto.StartedAtUtc), NameOf(StartedText))
            changed = changed Or SetProperty(_StartedAtUtc, dto.StartedAtUtc, NameOf(StartedAtUtc))
            changed = changed Or SetProperty(_UpdatedText, FormatDateTime(If(dto.CompletedAtUtc, dto.UpdatedAtUtc)), NameOf(UpdatedText))
            changed = changed Or SetProperty(_UpdatedAtUtc, dto.UpdatedAtUtc, NameOf(UpdatedAtUtc))
            changed = changed Or SetProperty(_CompletedAtUtc, dto.CompletedAtUtc, NameOf(CompletedAtUtc))
            changed = changed Or SetProperty(_ResultSummary, dto.ResultSummary, NameOf(ResultSummary))
            ' Each state flag that changes re-raises DetailStateText, so one update can raise it
            ' more than once.
            If SetProperty(_IsActive, dto.IsActive, NameOf(IsActive)) Then
                changed = True
                OnPropertyChanged(NameOf(DetailStateText))
            End If
            If SetProperty(_IsWaiting, dto.IsWaiting, NameOf(IsWaiting)) Then
                changed = True
                OnPropertyChanged(NameOf(DetailStateText))
            End If
            If SetProperty(_IsFailed, dto.IsFailed, NameOf(IsFailed)) Then
                changed = True
                OnPropertyChanged(NameOf(EffectiveCanRetry))
                OnPropertyChanged(NameOf(DetailStateText))
            End If
            If SetProperty(_IsCompleted, dto.IsCompleted, NameOf(IsCompleted)) Then
                changed = True
                OnPropertyChanged(NameOf(DetailStateText))
            End If
            changed = changed Or SetProperty(_CanClear, dto.CanClear, NameOf(CanClear))
            If SetProperty(_CanRetry, dto.CanRetry, NameOf(CanRetry)) Then
                changed = True
                OnPropertyChanged(NameOf(EffectiveCanRetry))
            End If
            changed = changed Or SetProperty(_RetryUnavailableReason, dto.RetryUnavailableReason, NameOf(RetryUnavailableReason))
            If SetProperty(_Source, dto.Source, NameOf(Source)) Then
                changed = True
                OnPropertyChanged(NameOf(EffectiveCanRetry))
                OnPropertyChanged(NameOf(FileSizeVisibility))
            End If
            ' The icon and tooltip are raised on every call, even when nothing changed, because
            ' they depend on several fields at once.
            OnPropertyChanged(NameOf(StatusIcon))
            OnPropertyChanged(NameOf(StatusIconToolTip))

            Return changed
        End Function

        ''' <summary>
        ''' Writes the backing field by reference and compares with the default equality comparer,
        ''' so nullable values compare by value. Returns True only when the stored value changed,
        ''' after notifying that property.
        ''' </summary>
        Private Function SetProperty(Of T)(ByRef field As T, value As T, propertyName As String) As Boolean
            If EqualityComparer(Of T).Default.Equals(field, value) Then
                Return False
            End If

            field = value
            OnPropertyChanged(propertyName)
            Return True
        End Function

        Private Sub OnPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        ''' <summary>
        ''' Trims surrounding whitespace. Null or blank text falls back to "Failed" for failed
        ''' tasks, and to empty otherwise.
        ''' </summary>
        Private Shared Function FormatStatus(statusValue As String, isFailedValue As Boolean) As String
            Dim value = If(statusValue, String.Empty).Trim()
            If Not String.IsNullOrWhiteSpace(value) Then
                Return value
            End If

            If isFailedValue Then
                Return "Failed"
            End If

            Return String.Empty
        End Function

        ''' <summary>
        ''' Converts to the machine's local time and uses a fixed day-first pattern regardless of
        ''' culture. A null value gives empty text.
        ''' </summary>
        Private Shared Function FormatDateTime(value As DateTimeOffset?) As String
            Return If(value.HasValue, value.Value.ToLocalTime().ToString("dd/MM/yyyy HH:mm:ss"), String.Empty)
        End Function

        ''' <summary>
        ''' With a positive total this shows "done / total", so 1536 of 1048576 becomes "1.5 KB / 1
        ''' MB". Without a total it shows only the done count, where a null done reads as "0 B".
        ''' </summary>
        Private Shared Function FormatBytes(done As Long?, total As Long?) As String
            If Not done.HasValue AndAlso Not total.HasValue Then
                Return String.Empty
            End If

            If total.HasValue AndAlso total.Value > 0 Then
                Return $"{FormatByteSize(done.GetValueOrDefault())} / {FormatByteSize(total.Value)}"
            End If

            Return FormatByteSize(done.GetValueOrDefault())
        End Function

        Private Shared Function FormatTotalBytes(total As Long?) As String
            Return If(total.HasValue AndAlso total.Value > 0,
                FormatByteSize(total.Value),
                String.Empty)
        End Function

        ''' <summary>
        ''' Divides by 1024 until the value is under 1024 or the TB unit is reached, so 3221225472
        ''' becomes "3 GB". Values under 1024 print as a whole number of bytes.
        ''' </summary>
        Private Shared Function FormatByteSize(value As Long) As String
            Dim units As String() = {"B", "KB", "MB", "GB", "TB"}
            Dim size As Double = Math.Max(0L, value)
            Dim unit = 0
            While size >= 1024 AndAlso unit < units.Length - 1
                size /= 1024.0R
                unit += 1
            End While

            Return If(unit = 0,
                $"{value} B",
                $"{size:0.##} {units(unit)}")
        End Function
    End Class
End Namespace
