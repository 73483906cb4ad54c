' Decides whether changing a Windows service's startup type, or stopping or restarting it, is
' allowed, warned about or blocked. Load builds the rule set from the first source that yields
' one: a machine-wide JSON policy file, then a default file beside the application, then a
' hard-coded list. Rules are keyed by service name without regard to case, and each holds a ready
' decision. Evaluate and EvaluateRuntimeAction consult these rules and fall back to built-in
' startup-type and action checks, and callers read IsBlocked on the returned decision to refuse a
' change.
Option Strict On
Option Explicit On

Imports System.Text.Json
Imports System.IO
Imports NLog

Namespace Services
Public Enum ServiceStartupPolicyAction
    Allow
    Warn
    Block
End Enum

''' <summary>
''' A new decision is Allow with an empty message, meaning the change may go ahead silently.
''' </summary>
Public NotInheritable Class ServiceStartupPolicyDecision
    Public Property Action As ServiceStartupPolicyAction = ServiceStartupPolicyAction.Allow
    Public Property Message As String = String.Empty

    Public ReadOnly Property IsBlocked As Boolean
        Get
            Return Action = ServiceStartupPolicyAction.Block
        End Get
    End Property
End Class

Public NotInheritable Class ServiceStartupPolicyService
    Private Shared ReadOnly Logger As NLog.Logger = LogManager.GetCurrentClassLogger()
    ''' <summary>
    ''' Lets the policy JSON use any property name casing, hold comments and end lists with trailing
    ''' commas.
    ''' </summary>
    Private Shared ReadOnly JsonOptions As New JsonSerializerOptions() With {
        .PropertyNameCaseInsensitive = True,
        .ReadCommentHandling = JsonCommentHandling.Skip,
        .AllowTrailingCommas = True
    }

    Private ReadOnly _rules As Dictionary(Of String, ServiceStartupPolicyDecision)

    Private Sub New(rules As Dictionary(Of String, ServiceStartupPolicyDecision))
        ' A null dictionary is replaced with an empty case-insensitive one, so lookups never meet
        ' a null rule set.
        _rules = If(rules, New Dictionary(Of String, ServiceStartupPolicyDecision)(StringComparer.OrdinalIgnoreCase))
    End Sub

    Public Shared ReadOnly Property ProgramDataPolicyPath As String
        Get
            ' Machine-wide policy under the common application data folder, tried before the
            ' bundled default.
            Return System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Dorretix", "Alverix", "Studio", "Config", "ServiceStartupPolicy.json")
        End Get
    End Property

    Public Shared ReadOnly Property BundledDefaultPolicyPath As String
        Get
            Return System.IO.Path.Combine(AppContext.BaseDirectory, "Defaults", "ServiceStartupPolicy.default.json")
        End Get
    End Property

    ''' <summary>
    ''' A missing file gives no error text and the next source is tried quietly, while an unreadable
    ''' or malformed file logs a warning first. A file that parses but lists no rules still yields a
    ''' service with an empty rule set, so later sources are not consulted.
    ''' </summary>
    Public Shared Function Load() As ServiceStartupPolicyService
        Dim loadError As String = String.Empty
        Dim service As ServiceStartupPolicyService = LoadFromFile(ProgramDataPolicyPath, loadError)
        If service IsNot Nothing Then Return service

        If Not String.IsNullOrWhiteSpace(loadError) Then
            Logger.Warn(loadError)
        End If

        service = LoadFromFile(BundledDefaultPolicyPath, loadError)
        If service IsNot Nothing Then Return service

        If Not String.IsNullOrWhiteSpace(loadError) Then
            Logger.Warn(loadError)
        End If

        Return New ServiceStartupPolicyService(BuildBuiltInDefaultRules())
    End Function

    Public Function Evaluate(serviceName As String, startupType As String) As ServiceStartupPolicyDecision
        ' Names are trimmed before the case-insensitive lookup, so " RpcSs " and "rpcss" both
        ' match the RpcSs rule.
        Dim normalizedName As String = If(serviceName, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(normalizedName) Then
            Return New ServiceStartupPolicyDecision() With {
                .Action = ServiceStartupPolicyAction.Block,
                .Message = "Unknown service names cannot be changed."
            }
        End If

        Dim rule As ServiceStartupPolicyDecision = Nothing
        ' A matching rule wins over the Disabled check below, so an Allow rule for a service
        ' removes the disable warning for it; the stored decision object is returned as is.
        If _rules.TryGetValue(normalizedName, rule) Then
            Return rule
        End If

        ' Without a rule, only a Disabled startup type, in any casing, draws a warning; every
        ' other type, null included, is allowed.
        If String.Equals(startupType, "Disabled", StringComparison.OrdinalIgnoreCase) Then
            Return New ServiceStartupPolicyDecision() With {
                .Action = ServiceStartupPolicyAction.Warn,
                .Message = "Disabling a service can make Windows or applications stop working until the service is re-enabled."
            }
        End If

        Return New ServiceStartupPolicyDecision()
    End Function

    ''' <summary>
    ''' Only Block rules from the policy apply here, and Warn or Allow rules are ignored. Stop or
    ''' Restart on the two Alverix services always warns unless a rule blocks them. Any other action
    ''' is allowed.
    ''' </summary>
    Public Function EvaluateRuntimeAction(serviceName As String, action As String) As ServiceStartupPolicyDecision
        Dim normalizedName As String = If(serviceName, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(normalizedName) Then
            Return New ServiceStartupPolicyDecision() With {
                .Action = ServiceStartupPolicyAction.Block,
                .Message = "Unknown service names cannot be controlled."
            }
        End If

        Dim rule As ServiceStartupPolicyDecision = Nothing
        ' Only Block rules count here, and a Block rule with a blank message gets a generated one
        ' naming the service.
        If _rules.TryGetValue(normalizedName, rule) AndAlso rule.IsBlocked Then
            Return New ServiceStartupPolicyDecision() With {
                .Action = ServiceStartupPolicyAction.Block,
                .Message = If(String.IsNullOrWhiteSpace(rule.Message), $"{normalizedName} is blocked by the service runtime policy.", rule.Message)
            }
        End If

        ' Action names are compared without regard to case, so "stop" and "RESTART" both reach the
        ' service name check.
        If String.Equals(action, "Stop", StringComparison.OrdinalIgnoreCase) _
            OrElse String.Equals(action, "Restart", StringComparison.OrdinalIgnoreCase) Then
            If String.Equals(normalizedName, "Alverix.Client", StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(normalizedName, "Alverix.Agent", StringComparison.OrdinalIgnoreCase) Then
                Return New ServiceStartupPolicyDecision() With {
                    .Action = ServiceStartupPolicyAction.Warn,
                    .Message = $"{normalizedName} is a Alverix service. {action} may disconnect this device from Alverix or affect remote management."
                }
            End If
        End If

        Return New ServiceStartupPolicyDecision()
    End Function

    Private Shared Function LoadFromFile(path As String, ByRef loadError As String) As ServiceStartupPolicyService
        loadError = String.Empty
        Try
            If String.IsNullOrWhiteSpace(path) OrElse Not File.Exists(path) Then Return Nothing
            Dim policy As PolicyFile = JsonSerializer.Deserialize(Of PolicyFile)(File.ReadAllText(path), JsonOptions)
            ' A document that is literally null deserializes to Nothing, and the null-conditional
            ' then passes Nothing on, which BuildRules treats as no rules.
            Return New ServiceStartupPolicyService(BuildRules(policy?.ServiceRules))
        Catch ex As Exception
            loadError = $"Service startup policy could not be loaded from '{path}': {ex.Message}"
            Return Nothing
        End Try
    End Function

    Private Shared Function BuildRules(rules As IEnumerable(Of PolicyRule)) As Dictionary(Of String, ServiceStartupPolicyDecision)
        Dim result As New Dictionary(Of String, ServiceStartupPolicyDecision)(StringComparer.OrdinalIgnoreCase)
        For Each item As PolicyRule In If(rules, Enumerable.Empty(Of PolicyRule)())
            Dim name As String = If(item?.Name, String.Empty).Trim()
            If String.IsNullOrWhiteSpace(name) Then Continue For
            ' Assigning through the indexer lets a later rule with the same name, in any casing,
            ' replace an earlier one instead of throwing as Add would.
            result(name) = New ServiceStartupPolicyDecision() With {
                .Action = ParseAction(item.Action),
                .Message = If(item.Message, String.Empty).Trim()
            }
        Next

        Return result
    End Function

    ''' <summary>
    ''' Anything other than Allow or Block, including an empty or misspelled action, becomes Warn,
    ''' so a typo in the policy still prompts the user rather than passing silently.
    ''' </summary>
    Private Shared Function ParseAction(action As String) As ServiceStartupPolicyAction
        If String.Equals(action, "Allow", StringComparison.OrdinalIgnoreCase) Then Return ServiceStartupPolicyAction.Allow
        If String.Equals(action, "Block", StringComparison.OrdinalIgnoreCase) Then Return ServiceStartupPolicyAction.Block
        Return ServiceStartupPolicyAction.Warn
    End Function

    ''' <summary>
    ''' Last-resort rules, used only when neither policy file produced a service: eight core Windows
    ''' services are blocked and the two product services only warn.
    ''' </summary>
    Private Shared Function BuildBuiltInDefaultRules() As Dictionary(Of String, ServiceStartupPolicyDecision)
        Return BuildRules(New List(Of PolicyRule) From {
            New PolicyRule() With {.Name = "RpcSs", .Action = "Block", .Message = "Remote Procedure Call is critical for Windows and cannot be changed from Alverix Services."},
            New PolicyRule() With {.Name = "EventLog", .Action = "Block", .Message = "Windows Event Log is critical for diagnostics and cannot be changed from Alverix Services."},
            New PolicyRule() With {.Name = "Winmgmt", .Action = "Block", .Message = "Windows Management Instrumentation is critical for management operations."},
            New PolicyRule() With {.Name = "PlugPlay", .Action = "Block", .Message = "Plug and Play is critical for Windows hardware management."},
            New PolicyRule() With {.Name = "DcomLaunch", .Action = "Block", .Message = "DCOM Server Process Launcher is critical for Windows."},
            New PolicyRule() With {.Name = "SamSs", .Action = "Block", .Message = "Security Accounts Manager is critical for Windows sign-in and security."},
            New PolicyRule() With {.Name = "LanmanWorkstation", .Action = "Block", .Message = "Workstation is critical for Windows networking."},
            New PolicyRule() With {.Name = "LanmanServer", .Action = "Block", .Message = "Server is critical for Windows file and printer sharing."},
            New PolicyRule() With {.Name = "Alverix.Client", .Action = "Warn", .Message = "Changing the Alverix Client service startup type may disconnect this device from Alverix."},
            New PolicyRule() With {.Name = "Alverix.Agent", .Action = "Warn", .Message = "Changing the Alverix Agent service startup type may affect user-session actions."}
        })
    End Function

    ''' <summary>
    ''' Shape of the policy JSON: a version number and a list of service rules; if the list is
    ''' absent, the empty default is kept.
    ''' </summary>
    Private NotInheritable Class PolicyFile
        Public Property Version As Integer
        Public Property ServiceRules As List(Of PolicyRule) = New List(Of PolicyRule)()
    End Class

    ''' <summary>
    ''' Action stays as text here and is mapped by ParseAction when the rules are built.
    ''' </summary>
    Private NotInheritable Class PolicyRule
        Public Property Name As String = String.Empty
        Public Property Action As String = String.Empty
        Public Property Message As String = String.Empty
    End Class
End Class
End Namespace
