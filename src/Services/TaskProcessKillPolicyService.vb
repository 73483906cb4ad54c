' Decides whether a process may be killed from a task list by looking up its trimmed name,
' case-insensitively, in a table of per-name decisions. Load builds that table from the first
' source that yields a service: a JSON policy under the common application data folder, then a
' JSON file beside the application, then a rule list in code. Read or parse failures on a file are
' logged as warnings and fall through to the next source. Every source passes through BuildRules,
' which normalises names, parses action strings and merges duplicate names. Evaluate is then a
' single dictionary lookup against a table that is not modified after construction.
Imports System.IO
Imports System.Text.Json
Imports NLog

Namespace Services
    ''' <summary>
    ''' Result of a policy lookup; a new instance defaults to Allow with an empty message, which is
    ''' what Evaluate returns for names with no rule.
    ''' </summary>
    Public NotInheritable Class TaskProcessKillPolicyDecision
        Public Property Action As TaskProcessKillPolicyAction = TaskProcessKillPolicyAction.Allow
        Public Property Message As String = String.Empty
        ''' <summary>
        ''' True only for Block, so a Warn decision can be told apart from Allow only through
        ''' Action.
        ''' </summary>
        Public ReadOnly Property IsBlocked As Boolean
            Get
                Return Action = TaskProcessKillPolicyAction.Block
            End Get
        End Property
    End Class

    Public NotInheritable Class TaskProcessKillPolicyService
        Private Shared ReadOnly Logger As Logger = LogManager.GetCurrentClassLogger()
        ''' <summary>
        ''' Lenient parsing for hand-edited policy files: property names match regardless of case,
        ''' JSON comments are skipped and trailing commas are accepted.
        ''' </summary>
        Private Shared ReadOnly JsonOptions As New JsonSerializerOptions With {
            .PropertyNameCaseInsensitive = True,
            .ReadCommentHandling = JsonCommentHandling.Skip,
            .AllowTrailingCommas = True
        }

        ''' <summary>
        ''' Keyed by trimmed process name with OrdinalIgnoreCase comparison, so "LSASS.EXE" and
        ''' "lsass.exe" reach the same entry.
        ''' </summary>
        Private ReadOnly _rules As Dictionary(Of String, TaskProcessKillPolicyDecision)

        Private Sub New(rules As Dictionary(Of String, TaskProcessKillPolicyDecision))
            ' A Nothing table becomes an empty case-insensitive one, so Evaluate needs no null
            ' check; with an empty table every non-blank name is allowed.
            _rules = If(rules, New Dictionary(Of String, TaskProcessKillPolicyDecision)(StringComparer.OrdinalIgnoreCase))
        End Sub

        Public Shared ReadOnly Property ProgramDataPolicyPath As String
            Get
                Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Dorretix", "Alverix", "Studio", "Config", "TaskProcessKillPolicy.json")
            End Get
        End Property

        Public Shared ReadOnly Property BundledDefaultPolicyPath As String
            Get
                Return Path.Combine(AppContext.BaseDirectory, "Defaults", "TaskProcessKillPolicy.default.json")
            End Get
        End Property

        ''' <summary>
        ''' The first source that yields a service wins, even if its table is empty. A missing file
        ''' produces no warning, while an unreadable or malformed one logs a warning and falls
        ''' through.
        ''' </summary>
        Public Shared Function Load() As TaskProcessKillPolicyService
            Dim loadError = String.Empty
            Dim service = LoadFromFile(ProgramDataPolicyPath, loadError)
            If service IsNot Nothing Then
                Return service
            End If
            If Not String.IsNullOrWhiteSpace(loadError) Then
                Logger.Warn(loadError)
            End If

            service = LoadFromFile(BundledDefaultPolicyPath, loadError)
            If service IsNot Nothing Then
                Return service
            End If
            If Not String.IsNullOrWhiteSpace(loadError) Then
                Logger.Warn(loadError)
            End If

            Return New TaskProcessKillPolicyService(BuildBuiltInDefaultRules())
        End Function

        Public Function Evaluate(processName As String) As TaskProcessKillPolicyDecision
            ' Nothing and whitespace-only names are blocked outright instead of looked up; other
            ' names are trimmed, so " svchost.exe " matches a rule named "svchost.exe".
            Dim normalized = If(processName, String.Empty).Trim()
            If String.IsNullOrWhiteSpace(normalized) Then
                Return New TaskProcessKillPolicyDecision With {
                    .Action = TaskProcessKillPolicyAction.Block,
                    .Message = "Unknown process names cannot be killed from Task List."
                }
            End If

            Dim decision As TaskProcessKillPolicyDecision = Nothing
            ' A hit returns the stored decision object itself, so all callers asking about that
            ' name share one instance.
            If _rules.TryGetValue(normalized, decision) Then
                Return decision
            End If

            Return New TaskProcessKillPolicyDecision()
        End Function

        Private Shared Function LoadFromFile(path As String, ByRef loadError As String) As TaskProcessKillPolicyService
            ' Cleared first so that an error from an earlier call is not logged again when this
            ' call only finds the file missing.
            loadError = String.Empty
            Try
                ' A blank path or an absent file returns Nothing with empty error text, which Load
                ' treats as a silent fall-through.
                If String.IsNullOrWhiteSpace(path) OrElse Not File.Exists(path) Then
                    Return Nothing
                End If

                ' Deserialising the JSON literal null gives Nothing, and BuildRules turns that
                ' into an empty table, so such a file allows every non-blank name and stops later
                ' sources being tried.
                Dim loadedPolicy = JsonSerializer.Deserialize(Of PolicyFile)(File.ReadAllText(path), JsonOptions)
                Dim rules = BuildRules(loadedPolicy?.ProcessRules)
                Return New TaskProcessKillPolicyService(rules)
            Catch ex As Exception
                loadError = $"Task process kill policy could not be loaded from '{path}': {ex.Message}"
                Return Nothing
            End Try
        End Function

        Private Shared Function BuildRules(rules As IEnumerable(Of PolicyRule)) As Dictionary(Of String, TaskProcessKillPolicyDecision)
            Dim map As New Dictionary(Of String, TaskProcessKillPolicyDecision)(StringComparer.OrdinalIgnoreCase)
            For Each rule In If(rules, Enumerable.Empty(Of PolicyRule)())
                ' A Nothing entry yields a blank name and is skipped here, so rule is non-null on
                ' the lines below.
                Dim processName = If(rule?.Name, String.Empty).Trim()
                If String.IsNullOrWhiteSpace(processName) Then
                    Continue For
                End If

                ' Action text is not trimmed; unrecognised text, including empty or missing,
                ' becomes Warn.
                Dim action = ParseAction(rule.Action)
                Dim message = If(rule.Message, String.Empty).Trim()
                Dim candidate As New TaskProcessKillPolicyDecision With {
                    .Action = action,
                    .Message = message
                }

                Dim existing As TaskProcessKillPolicyDecision = Nothing
                ' Duplicate names, including ones differing only in case or surrounding spaces,
                ' are merged instead of the later one overwriting the earlier.
                If map.TryGetValue(processName, existing) Then
                    map(processName) = PickSaferDecision(existing, candidate)
                Else
                    map(processName) = candidate
                End If
            Next

            Return map
        End Function

        Private Shared Function PickSaferDecision(left As TaskProcessKillPolicyDecision, right As TaskProcessKillPolicyDecision) As TaskProcessKillPolicyDecision
            ' Compares the underlying enum values, so the action with the larger value wins
            ' whatever the list order is.
            If right.Action > left.Action Then
                Return right
            End If
            If left.Action > right.Action Then
                Return left
            End If
            ' On a tie the first-seen decision is kept unless its message is blank and the later
            ' one has text. For example, two Warn rules with messages "" and "Host process" keep
            ' the second.
            If String.IsNullOrWhiteSpace(left.Message) AndAlso Not String.IsNullOrWhiteSpace(right.Message) Then
                Return right
            End If
            Return left
        End Function

        ''' <summary>
        ''' Exact, case-insensitive match, so "block" parses as Block, but " Block " with spaces
        ''' falls through to Warn.
        ''' </summary>
        Private Shared Function ParseAction(action As String) As TaskProcessKillPolicyAction
            If String.Equals(action, "Allow", StringComparison.OrdinalIgnoreCase) Then
                Return TaskProcessKillPolicyAction.Allow
            End If
            If String.Equals(action, "Block", StringComparison.OrdinalIgnoreCase) Then
                Return TaskProcessKillPolicyAction.Block
            End If
            Return TaskProcessKillPolicyAction.Warn
        End Function

        ''' <summary>
        ''' Last-resort table, used when neither policy file yields a service; it goes through
        ''' BuildRules, so the same normalisation and merging apply.
        ''' </summary>
        Private Shared Function BuildBuiltInDefaultRules() As Dictionary(Of String, TaskProcessKillPolicyDecision)
            Return BuildRules(New List(Of PolicyRule) From {
                New PolicyRule With {
                    .Name = "Alverix.Client.exe",
                    .Action = "Warn",
                    .Message = "Killing the Alverix Client may disconnect this device from Alverix."
                },
                New PolicyRule With {
                    .Name = "Alverix.Agent.exe",
                    .Action = "Warn",
                    .Message = "Killing the Alverix Agent may prevent user-session actions from working."
                },
                New PolicyRule With {
                    .Name = "lsass.exe",
                    .Action = "Block",
                    .Message = "This is a critical Windows security process. Killing it may crash or restart Windows."
                },
                New PolicyRule With {
                    .Name = "csrss.exe",
                    .Action = "Block",
                    .Message = "This is a critical Windows process and should not be terminated."
                },
                New PolicyRule With {
                    .Name = "winlogon.exe",
                    .Action = "Block",
                    .Message = "This is a critical Windows logon process and should not be terminated."
                },
                New PolicyRule With {
                    .Name = "services.exe",
                    .Action = "Block",
                    .Message = "This is the Windows Service Control Manager and should not be terminated."
                },
                New PolicyRule With {
                    .Name = "svchost.exe",
                    .Action = "Warn",
                    .Message = "This may host one or more Windows services. Killing it can destabilise the device."
                }
            })
        End Function

        ''' <summary>
        ''' Shape of the policy JSON, a ProcessRules array of objects with Name, Action and Message;
        ''' properties absent from the file keep the initial values set here.
        ''' </summary>
        Private NotInheritable Class PolicyFile
            Public Property Version As Integer
            Public Property ProcessRules As New List(Of PolicyRule)
        End Class

        Private NotInheritable Class PolicyRule
            Public Property Name As String = String.Empty
            Public Property Action As String = String.Empty
            Public Property Message As String = String.Empty
        End Class
    End Class
End Namespace
