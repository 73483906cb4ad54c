Imports System.IO
Imports Alverix.Studio.Services

''' <summary>
''' The Task List kill policy and the service startup/runtime policy. Both load the ProgramData
''' file (absent here), then the bundled default beside the program, then built-in rules. The
''' tests that swap the bundled file sit in this one class, so they never run in parallel.
''' </summary>
Public Class PolicyTests

    ''' <summary>
    ''' Loads the policy while the bundled default holds the given text, then puts the shipped
    ''' file back.
    ''' </summary>
    Private Shared Function LoadWithBundledText(Of T)(bundledPath As String, text As String, load As Func(Of T)) As T
        Dim original = File.ReadAllText(bundledPath)
        Try
            File.WriteAllText(bundledPath, text)
            Return load()
        Finally
            File.WriteAllText(bundledPath, original)
        End Try
    End Function

    <Fact>
    Public Sub KillPolicyFromBundledDefaultBlocksCriticalProcessesAndWarnsOnAlverix()
        Assert.True(File.Exists(TaskProcessKillPolicyService.BundledDefaultPolicyPath), "Defaults/TaskProcessKillPolicy.default.json is not beside the program.")
        Dim policy = TaskProcessKillPolicyService.Load()

        Assert.True(policy.Evaluate(" LSASS.EXE ").IsBlocked)
        Assert.Equal(TaskProcessKillPolicyAction.Warn, policy.Evaluate("Alverix.Client.exe").Action)
        Assert.Equal(TaskProcessKillPolicyAction.Allow, policy.Evaluate("notepad.exe").Action)
        Assert.True(policy.Evaluate("   ").IsBlocked)
    End Sub

    <Fact>
    Public Sub KillPolicyFileRulesMergeDuplicatesToTheSaferActionAndReplaceBuiltIns()
        Dim policy = LoadWithBundledText(TaskProcessKillPolicyService.BundledDefaultPolicyPath, "{
            // comments and trailing commas are accepted
            ""processRules"": [
              { ""name"": ""X.EXE"", ""action"": ""Block"", ""message"": """" },
              { ""name"": "" x.exe "", ""action"": ""warn"", ""message"": ""later"" },
              { ""name"": ""y.exe"", ""action"": ""Blok"", ""message"": "" typo "" },
              { ""name"": ""z.exe"", ""action"": ""allow"", ""message"": ""kept"" },
              { ""name"": ""Z.exe"", ""action"": ""Allow"" },
              { ""name"": ""  "", ""action"": ""Block"" },
            ],
          }", AddressOf TaskProcessKillPolicyService.Load)

        Assert.True(policy.Evaluate("x.exe").IsBlocked)
        Assert.Equal(TaskProcessKillPolicyAction.Warn, policy.Evaluate("y.exe").Action)
        Assert.Equal("typo", policy.Evaluate("y.exe").Message)
        Assert.Equal("kept", policy.Evaluate("z.exe").Message)
        Assert.False(policy.Evaluate("lsass.exe").IsBlocked)
    End Sub

    <Fact>
    Public Sub KillPolicyFallsBackToBuiltInRulesWhenTheFileIsBroken()
        Dim policy = LoadWithBundledText(TaskProcessKillPolicyService.BundledDefaultPolicyPath, "{ ""processRules"": [ ", AddressOf TaskProcessKillPolicyService.Load)

        Assert.True(policy.Evaluate("winlogon.exe").IsBlocked)
        Assert.Equal(TaskProcessKillPolicyAction.Warn, policy.Evaluate("svchost.exe").Action)
    End Sub

    <Theory>
    <InlineData("RpcSs", "Manual", ServiceStartupPolicyAction.Block, "Remote Procedure Call is critical for Windows and cannot be changed from Alverix Services.")>
    <InlineData(" alverix.client ", "Automatic", ServiceStartupPolicyAction.Warn, "Changing the Alverix Client service startup type may disconnect this device from Alverix.")>
    <InlineData("Spooler", "disabled", ServiceStartupPolicyAction.Warn, "Disabling a service can make Windows or applications stop working until the service is re-enabled.")>
    <InlineData("Spooler", "Automatic", ServiceStartupPolicyAction.Allow, "")>
    <InlineData("", "Automatic", ServiceStartupPolicyAction.Block, "Unknown service names cannot be changed.")>
    Public Sub StartupPolicyFromBundledDefaultJudgesStartupTypeChanges(serviceName As String, startupType As String, expected As ServiceStartupPolicyAction, expectedMessage As String)
        Assert.True(File.Exists(ServiceStartupPolicyService.BundledDefaultPolicyPath), "Defaults/ServiceStartupPolicy.default.json is not beside the program.")

        Dim decision = ServiceStartupPolicyService.Load().Evaluate(serviceName, startupType)

        Assert.Equal(expected, decision.Action)
        Assert.Equal(expectedMessage, decision.Message)
    End Sub

    <Theory>
    <InlineData("EventLog", "Start", ServiceStartupPolicyAction.Block, "Windows Event Log is critical for diagnostics and cannot be changed from Alverix Services.")>
    <InlineData("Alverix.Agent", "restart", ServiceStartupPolicyAction.Warn, "Alverix.Agent is a Alverix service. restart may disconnect this device from Alverix or affect remote management.")>
    <InlineData("Alverix.Agent", "Start", ServiceStartupPolicyAction.Allow, "")>
    <InlineData(" ", "Stop", ServiceStartupPolicyAction.Block, "Unknown service names cannot be controlled.")>
    Public Sub StartupPolicyJudgesRuntimeActionsOnlyByBlockRules(serviceName As String, action As String, expected As ServiceStartupPolicyAction, expectedMessage As String)
        Dim decision = ServiceStartupPolicyService.Load().EvaluateRuntimeAction(serviceName, action)

        Assert.Equal(expected, decision.Action)
        Assert.Equal(expectedMessage, decision.Message)
    End Sub

    <Fact>
    Public Sub StartupPolicyFileRulesLetTheLastDuplicateWinAndNameBlockedServicesWithoutMessage()
        Dim policy = LoadWithBundledText(ServiceStartupPolicyService.BundledDefaultPolicyPath, "{ ""ServiceRules"": [
              { ""Name"": ""Foo"", ""Action"": ""Block"", ""Message"": ""no"" },
              { ""Name"": ""foo"", ""Action"": ""Allow"" },
              { ""Name"": ""Bar"", ""Action"": ""Block"" } ] }", AddressOf ServiceStartupPolicyService.Load)

        Assert.Equal(ServiceStartupPolicyAction.Allow, policy.Evaluate("FOO", "Disabled").Action)
        Assert.Equal("Bar is blocked by the service runtime policy.", policy.EvaluateRuntimeAction("Bar", "Stop").Message)
        Assert.Equal(ServiceStartupPolicyAction.Allow, policy.Evaluate("RpcSs", "Manual").Action)
    End Sub

End Class
