' Drives the Settings workspace of the main window: it shows the Settings panel, picks which area
' page the user may see, and starts each page's data loads when the page appears.
' ShowSettingsWorkspace and the area list's selection handler both end in ShowSettingsArea.
' ShowSettingsArea refreshes list-item visibility, resolves the requested area through
' CanViewSettingsArea, shows the one matching page, syncs the list selection and then starts
' loads. Server-backed loads run only when both the connection state and the admin connection
' report authenticated. The last resolved area is kept in _selectedSettingsArea, so reopening
' Settings returns to it. The agent policy helpers map nullable booleans to and from combo items
' tagged "true", "false" or "inherit".
Imports System.IO
Imports System.IO.Compression
Imports System.Net.Http.Headers
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Alverix.Core
Imports Alverix.Core.Enums
Imports Alverix.Core.LicenseTools
Imports Alverix.Model
Imports Alverix.Common
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Icons
Imports Alverix.Studio.Shell.Properties
Imports Alverix.Studio.Controls
Imports Alverix.Studio.Charts
Imports Alverix.Studio.Dialogs
Imports NLog
Imports QRCoder
Imports Image = System.Windows.Controls.Image
Imports ListBox = System.Windows.Controls.ListBox
Imports Path = System.IO.Path
Imports SD = System.Drawing

Namespace Shell
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Returns the latest approved version of the first cached package summary whose product
    ''' matches ignoring case. A blank product, no match, or a null version all give an empty
    ''' string.
    ''' </summary>
    Private Function GetLatestApprovedVersionForProduct(product As String) as String
        
        If (String.IsNullOrWhiteSpace(product)) Then
            Return String.Empty
        End if
        ' FirstOrDefault yields Nothing when no summary matches, which the null-conditional access
        ' on the return covers.
        Dim summary As PackageSummaryDto = _packageSummaries.FirstOrDefault(Function(item) string.Equals(item.Product,product,StringComparison.OrdinalIgnoreCase))

        Return If(summary?.LatestApprovedVersion, String.Empty)
    End Function

    ''' <summary>
    ''' DateTimeOffset.MinValue is treated as "no date" and shown as "-". Any other value is
    ''' converted to local time and formatted with the short date and time pattern of the current
    ''' culture.
    ''' </summary>
    Private Shared Function FormatPackageDateTime(value As DateTimeOffset) as String
        If (value = DateTimeOffset.MinValue) Then
            Return "-"
        End If

        Return value.ToLocalTime().ToString("g", Globalization.CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' A primary that is null, empty or whitespace falls through to the fallback, which is returned
    ''' as-is even if it is itself whitespace; only a null fallback becomes an empty string.
    ''' </summary>
    Private Shared Function FirstNonEmpty(primary As String, fallback As String) as String
        If (Not String.IsNullOrWhiteSpace(primary)) Then
            Return primary
        End If

        Return If(fallback, String.Empty)
    End Function

    ''' <summary>
    ''' Wraps the value in double quotes when it is empty or holds whitespace or a quote, and
    ''' embedded quotes are removed rather than escaped. For example, my tool becomes "my tool", a"b
    ''' becomes "ab", an empty value becomes "", and abc is returned unchanged.
    ''' </summary>
    Private Shared Function QuoteConsoleArgument(value As String) as String
        Dim text as String = If(value, String.Empty)
        Dim predicate As Func(Of Char, Boolean) = Function(ch) Char.IsWhiteSpace(ch) OrElse ch = ChrW(34)

        If (text.Length = 0 OrElse text.Any(predicate)) Then
            Return ChrW(34) & text.Replace(ChrW(34), String.Empty) & ChrW(34)
        End If

        Return text
    End Function

    Private Shared Function FormatExitCodes(values As IEnumerable(Of Integer)) as String
        ' The sequence is materialised once, so it is enumerated a single time; a null sequence
        ' counts as empty.
        Dim list as List(Of Integer) = If(values,Enumerable.Empty(Of Integer)()).ToList()
        If (list.Count = 0) Then
            Return "-"
        End If

        ' For example, {0, 3010} gives "0, 3010", and an empty or null input gives "-" above.
        Return String.Join(", ", list)
    End Function

    ''' <summary>
    ''' Switches the main area to Settings by collapsing every other workspace panel. _securityPanel
    ''' is checked for Nothing because, unlike the other panels, it can be unset here.
    ''' </summary>
    Private Sub ShowSettingsWorkspace()
        WorkspaceHeading.Text = "Settings"
        WorkspaceSubheading.text = "Customise Alverix"
        WorkspaceSubheading.Visibility = Visibility.Visible
        DashboardPanel.Visibility = Visibility.Collapsed
        DeviceWorkspacePanel.Visibility = Visibility.Collapsed
        ActiveTasksPanel.Visibility = Visibility.Collapsed
        MonitorWorkspacePanel.Visibility = Visibility.Collapsed
        ScanWorkspacePanel.Visibility = Visibility.Collapsed
        PackagesPanel.Visibility = Visibility.Collapsed
        DeploymentsPanel.Visibility = Visibility.Collapsed
        SettingsPanel.Visibility = Visibility.Visible
        if (_securityPanel IsNot Nothing) Then
            _securityPanel.Visibility = Visibility.Collapsed
        End if
        DeviceSearchPanel.Visibility = Visibility.Collapsed
        StatusText.Text = "Settings selected."
        LoadStudioSettingsControls()
        LoadTrustedServers()
        UpdateSettingsAreaVisibility()
        UpdateServerFileCacheManagementVisibility()
        ' Reopens the last area the user had; ShowSettingsArea re-resolves it against current
        ' permissions, so an area that is no longer allowed is replaced.
        ShowSettingsArea(_selectedSettingsArea)
        UpdateNotificationSettingsAvailability()
        ApplySettingsReadOnlyStates()

        ' Both the connection state and the admin connection must report authenticated. Otherwise
        ' each server-backed page gets a message telling the user to connect instead of starting a
        ' load.
        If (_connectionState = StudioAdminConnectionState.Authenticated AndAlso _adminConnection.IsAuthenticated) Then
            ' Each load runs only when its area is viewable, so permissions that hide a page also
            ' stop its data from being requested.
            If (CanViewSettingsArea("Server")) Then
                LoadServerStartupConfigAsync()
                LoadSettingsDiagnosticsAsync()
            End If
            If (CanViewSettingsArea("ExternalTools")) Then
                LoadExternalToolsAsync(Guid.Empty)
            End If
            If (CanViewSettingsArea("HardwareSupportLinks")) Then
                LoadHardwareSupportLinksAsync(Guid.Empty)
            End If
        Else
            ApplySettingsDiagnosticsUnavailable("Connect to Alverix Server to view diagnostics.")
            ApplyServerStartupConfigUnavailable("Connect to Alverix Server to load Startup.lvb.")
            ApplyExternalToolsUnavailable("Connect to Alverix Server to load External Tools.")
            ApplyHardwareSupportLinksUnavailable("Connect to Alverix Server to load Hardware Support Links.")
        End If
    End Sub

    ''' <summary>
    ''' Maps an approval state to the permission needed to set it, matching ignoring case. Retired
    ''' and Blocked have their own permissions; any other state, including null, needs the approve
    ''' permission.
    ''' </summary>
    Private Shared Function GetPackageApprovalStatePermission(approvalState As String) as String
        If (String.Equals(approvalState, "Retired", StringComparison.OrdinalIgnoreCase)) Then
            Return "package.version.retire"
        ElseIf (String.Equals(approvalState, "Blocked", StringComparison.OrdinalIgnoreCase)) Then
            Return "package.version.block"
        End if
        Return "package.version.approve"
    End Function

    Private Sub SettingsAreaList_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Returns until every page element exists, because ShowSettingsArea sets each page's
        ' Visibility; WPF selection events can be raised while the XAML is still loading.
        If (SettingsServerPage is Nothing OrElse SettingsMyAccountPage is Nothing OrElse SettingsSecurityAccessPage is Nothing OrElse SettingsStudioPage is Nothing OrElse SettingsLicensingPage Is Nothing OrElse SettingsExternalToolsPage Is Nothing OrElse SettingsHardwareSupportLinksPage Is Nothing OrElse SettingsClientPage is Nothing OrElse SettingsAgentPage is Nothing OrElse SettingsNoAccessPage Is Nothing) Then
            Return
        End If
        Dim list as ListBox = TryCast(sender,ListBox)
        Dim item as ListBoxItem = TryCast(list?.SelectedItem,ListBoxItem)
        ' A null sender, no selection, or a non-string Tag all give Nothing, which
        ' ShowSettingsArea resolves to "Server" or to the first viewable area.
        Dim area as String = TryCast(item?.Tag,String)
        ShowSettingsArea(area)
    End Sub

    ''' <summary>
    ''' Shows exactly one settings page. It first refreshes which list items the current permissions
    ''' allow, then resolves the request to a viewable area, then triggers the loads that page
    ''' needs.
    ''' </summary>
    Private Sub ShowSettingsArea(area As String)
        UpdateSettingsAreaVisibility()
        UpdateServerFileCacheManagementVisibility()
        ' For example, a request for "Licensing" by a user without licensing permissions resolves
        ' to the first viewable area in the fixed fallback order. The resolved name, not the
        ' requested one, is stored for the next visit.
        Dim visibleArea as String = ResolveVisibleSettingsArea(area)
        _selectedSettingsArea = visibleArea
        ' At most one of these comparisons can match, so all other pages collapse; "None" shows
        ' only the no-access page.
        SettingsServerPage.Visibility = If(String.Equals(visibleArea, "Server", StringComparison.OrdinalIgnoreCase), Visibility.Visible, Visibility.Collapsed)
        SettingsMyAccountPage.Visibility = If(String.Equals(visibleArea, "MyAccount", StringComparison.OrdinalIgnoreCase), Visibility.Visible, Visibility.Collapsed)
        SettingsSecurityAccessPage.Visibility = If(String.Equals(visibleArea, "SecurityAccess", StringComparison.OrdinalIgnoreCase), Visibility.Visible, Visibility.Collapsed)
        SettingsStudioPage.Visibility = If(String.Equals(visibleArea, "Studio", StringComparison.OrdinalIgnoreCase), Visibility.Visible, Visibility.Collapsed)
        SettingsLicensingPage.Visibility = If(String.Equals(visibleArea, "Licensing", StringComparison.OrdinalIgnoreCase), Visibility.Visible, Visibility.Collapsed)
        SettingsExternalToolsPage.Visibility = If(String.Equals(visibleArea, "ExternalTools", StringComparison.OrdinalIgnoreCase), Visibility.Visible, Visibility.Collapsed)
        SettingsHardwareSupportLinksPage.Visibility = If(String.Equals(visibleArea, "HardwareSupportLinks", StringComparison.OrdinalIgnoreCase), Visibility.Visible, Visibility.Collapsed)
        SettingsClientPage.Visibility = If(String.Equals(visibleArea, "Client", StringComparison.OrdinalIgnoreCase), Visibility.Visible, Visibility.Collapsed)
        SettingsAgentPage.Visibility = If(String.Equals(visibleArea, "Agent", StringComparison.OrdinalIgnoreCase), Visibility.Visible, Visibility.Collapsed)
        SettingsNoAccessPage.Visibility = If(String.Equals(visibleArea, "None", StringComparison.OrdinalIgnoreCase), Visibility.Visible, Visibility.Collapsed)
        ' Keeps the list highlight in step with the page actually shown, which can differ from
        ' what was clicked when the request was redirected.
        SelectSettingsAreaListItem(visibleArea)
        ApplySettingsReadOnlyStates()
        ' Each area switch starts at the top of the visible page rather than keeping the previous
        ' scroll offset.
        Dim scrollViewer as ScrollViewer = GetVisibleSettingsScrollViewer()
        If (scrollViewer IsNot Nothing) Then
            scrollViewer.ScrollToHome()
        End If
        If (SettingsStudioPage.Visibility = Visibility.Visible) Then
            LoadStudioSettingsControls()
        End If
        If (SettingsMyAccountPage.Visibility = Visibility.Visible) Then
            UpdateMyAccountSettings()
        End If
        If (SettingsSecurityAccessPage.Visibility = Visibility.Visible) Then
            ShowSettingsSecurityAccess()
        End If
        ' Licensing details are not refreshed while _isApplyingLicenceComplianceSummary is set,
        ' and are refreshed only over an authenticated connection.
        If (SettingsLicensingPage.Visibility = Visibility.Visible AndAlso Not _isApplyingLicenceComplianceSummary AndAlso _connectionState = StudioAdminConnectionState.Authenticated AndAlso _adminConnection.IsAuthenticated) Then
            ShowSettingsLicensing()
        End If
        If (SettingsExternalToolsPage.Visibility = Visibility.Visible AndAlso _connectionState = StudioAdminConnectionState.Authenticated AndAlso _adminConnection.IsAuthenticated) Then
            LoadExternalToolsAsync(Guid.Empty)
        End If
        If (SettingsHardwareSupportLinksPage.Visibility = Visibility.Visible AndAlso _connectionState = StudioAdminConnectionState.Authenticated AndAlso _adminConnection.IsAuthenticated) Then
            LoadHardwareSupportLinksAsync(Guid.Empty)
        End If
        ' These Server page loads start whether or not the connection is authenticated, unlike the
        ' metadata load below.
        If (SettingsServerPage.Visibility = Visibility.Visible) Then
            LoadTrustedServers()
            EnsureServerFileCacheLoadedAsync()
            LoadNotificationSettingsAsync()
        End If
        ' The Server and Client pages both need the server settings metadata, so either page being
        ' visible starts that load.
        If ((SettingsServerPage.Visibility = Visibility.Visible OrElse SettingsClientPage.Visibility = Visibility.Visible) AndAlso _connectionState = StudioAdminConnectionState.Authenticated AndAlso _adminConnection.IsAuthenticated) Then
            LoadServerSettingsMetadataAsync()
        End If
        If (SettingsAgentPage.Visibility = Visibility.Visible AndAlso _connectionState = StudioAdminConnectionState.Authenticated AndAlso _adminConnection.IsAuthenticated) Then
            LoadGlobalAgentPolicyAsync()
        End If
        ' Notification availability is refreshed last, after the page visibility and loads for
        ' this area are settled.
        UpdateNotificationSettingsAvailability()
    End Sub

    ''' <summary>
    ''' Selects the list item whose Tag matches the area ignoring case, but only among visible
    ''' items, so a hidden area is never highlighted. With no match, such as "None", the selection
    ''' is cleared.
    ''' </summary>
    Private Sub SelectSettingsAreaListItem(area As String)
        If (SettingsAreaList Is Nothing) Then
            Return
        End If

        For Each item As Object In SettingsAreaList.Items
            Dim settingsItem as ListBoxItem = TryCast(item,ListBoxItem)
            If (settingsItem is Nothing) Then
                Continue For
            End If

            If (settingsItem.Visibility = Visibility.Visible AndAlso String.Equals(TryCast(settingsItem.Tag,String), area, StringComparison.OrdinalIgnoreCase)) Then
                ' Assigning only when the item differs avoids raising another selection change
                ' when the list already shows this area.
                If (Not object.ReferenceEquals(SettingsAreaList.SelectedItem, settingsItem)) Then
                    SettingsAreaList.SelectedItem = settingsItem
                End If
                Return
            End If
        Next

        SettingsAreaList.SelectedItem = Nothing
        Return
    End Sub

    Private Function ResolveVisibleSettingsArea(area As String) as String
        ' A blank request defaults to "Server"; otherwise only surrounding spaces are trimmed, and
        ' the case is kept as given.
        Dim requestedArea as String = If(String.IsNullOrWhiteSpace(area), "Server", area.Trim())
        ' CanViewSettingsArea matches names case-sensitively, so when authenticated a request such
        ' as " server " trims to "server", fails, and falls through to the candidate walk below.
        If CanViewSettingsArea(requestedArea) Then
            Return requestedArea
        End If

        ' Fallback order when the requested area is not viewable. MyAccount is viewable for any
        ' authenticated user and everything is viewable when not authenticated, so the walk stops
        ' at MyAccount at the latest.
        Dim areas As String() = {"Server", "MyAccount", "SecurityAccess","Studio", "Licensing", "ExternalTools", "HardwareSupportLinks", "Client", "Agent"}
        For Each candidate As String In areas
            If CanViewSettingsArea(candidate) Then
                Return candidate
            End If
        Next

        Return "None"
    End Function

    ''' <summary>
    ''' Hides each area list item the user may not open; there is no list item for the "None" area.
    ''' </summary>
    Private Sub UpdateSettingsAreaVisibility()
        If (SettingsAreaList Is Nothing) Then
            Return
        End If

        SetSettingsAreaItemVisibility(SettingsServerAreaItem, "Server")
        SetSettingsAreaItemVisibility(SettingsMyAccountAreaItem, "MyAccount")
        SetSettingsAreaItemVisibility(SettingsSecurityAccessAreaItem, "SecurityAccess")
        SetSettingsAreaItemVisibility(SettingsStudioAreaItem, "Studio")
        SetSettingsAreaItemVisibility(SettingsLicensingAreaItem, "Licensing")
        SetSettingsAreaItemVisibility(SettingsExternalToolsAreaItem, "ExternalTools")
        SetSettingsAreaItemVisibility(SettingsHardwareSupportLinksAreaItem, "HardwareSupportLinks")
        SetSettingsAreaItemVisibility(SettingsClientAreaItem, "Client")
        SetSettingsAreaItemVisibility(SettingsAgentAreaItem, "Agent")
    End Sub

    ''' <summary>
    ''' A missing item is skipped, so the list can lack any area item without failing.
    ''' </summary>
    Private Sub SetSettingsAreaItemVisibility(item As ListBoxItem, area As String)
        If (item Is Nothing) Then
            Return
        End If

        item.Visibility = If(CanViewSettingsArea(area), Visibility.Visible, Visibility.Collapsed)
    End Sub

    ''' <summary>
    ''' True when at least one of the nine areas is viewable. When not authenticated every area
    ''' counts as viewable, so the result is True.
    ''' </summary>
    Private Function CanViewAnySettingsArea() as Boolean
        If (Not _permissions.IsAuthenticated) Then
            Return True
        End If

        Return (CanViewSettingsArea("Server") OrElse CanViewSettingsArea("MyAccount") OrElse CanViewSettingsArea("SecurityAccess") OrElse CanViewSettingsArea("Studio") OrElse CanViewSettingsArea("Licensing") OrElse CanViewSettingsArea("ExternalTools") OrElse CanViewSettingsArea("HardwareSupportLinks") OrElse CanViewSettingsArea("Client") OrElse CanViewSettingsArea("Agent"))
    End Function

    ''' <summary>
    ''' When not authenticated every area is allowed, so all pages show before sign-in. Otherwise
    ''' the trimmed name is matched exactly and case-sensitively, and unknown names are refused.
    ''' </summary>
    Private Function CanViewSettingsArea(area As String) as Boolean
        If (Not _permissions.IsAuthenticated) Then
            Return True
        End If

        Select Case(If(area, String.Empty).Trim())
            Case "Server"
                ' The Server area opens for general or server settings permissions, and also for
                ' the automatic-enforcement or file-cache permissions alone, since the page hosts
                ' those controls.
                Return HasAnyPermission(SettingsViewPermission, SettingsManagePermission, SettingsServerViewPermission, SettingsServerManagePermission, "package.policy.automatic_enforcement.manage", "server.manage_file_cache")
            Case "MyAccount"
                ' This check is reached only when authenticated, so MyAccount is always viewable
                ' here.
                Return _permissions.IsAuthenticated
            Case "SecurityAccess"
                Return HasAnyPermission("security.view_users", "security.manage_users", "security.view_roles", "security.manage_roles", AuditViewPermission)
            Case "Studio"
                Return HasAnyPermission(SettingsViewPermission, SettingsManagePermission, SettingsStudioViewPermission, SettingsStudioManagePermission)
            Case "Licensing"
                Return HasAnyPermission("studio.login","system.full_control", "system.manage_licensing")
            Case "ExternalTools"
                ' _canViewExternalTools grants the area on its own, without any of the listed
                ' permissions.
                Return _canViewExternalTools OrElse HasAnyPermission("ExternalTools.View", "ExternalTools.ManageOwn", "ExternalTools.ManageGlobal")
            Case "HardwareSupportLinks"
                Return HasAnyPermission("Settings.HardwareSupportLinks.Edit")
            Case "Client"
                Return HasAnyPermission(SettingsViewPermission, SettingsManagePermission, SettingsClientViewPermission, SettingsClientManagePermission)
            Case "Agent"
                Return HasAnyPermission(SettingsViewPermission, SettingsManagePermission, SettingsAgentViewPermission, SettingsAgentManagePermission, "agent.policy.manage")
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Manage rights cover fewer areas than view rights: when authenticated, MyAccount,
    ''' SecurityAccess, Licensing and ExternalTools always return False here. HardwareSupportLinks
    ''' uses the same permission for viewing and editing.
    ''' </summary>
    Private Function CanManageSettingsArea(area As String) as Boolean
        If (Not _permissions.IsAuthenticated) Then
            Return True
        End If

        Select Case(If(area, String.Empty).Trim())
            Case "Server"
                Return HasAnyPermission(SettingsManagePermission, SettingsServerManagePermission)
            Case "Studio"
                Return HasAnyPermission(SettingsManagePermission, SettingsStudioManagePermission)
            Case "HardwareSupportLinks"
                Return HasAnyPermission("Settings.HardwareSupportLinks.Edit")
            Case "Client"
                Return HasAnyPermission(SettingsManagePermission, SettingsClientManagePermission)
            Case "Agent"
                Return HasAnyPermission(SettingsManagePermission, SettingsAgentManagePermission, "agent.policy.manage")
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' A null response only sets a failure status and leaves the combos as they were. Otherwise it
    ''' shows the effective policy, enables saving by permission, and shows the server's status
    ''' message or a default one.
    ''' </summary>
    Private Sub ApplyGlobalAgentPolicy(response As AgentPolicyGlobalResponseDto)
        If (response Is Nothing) Then
            If (GlobalAgentPolicyStatusText IsNot Nothing) Then
                GlobalAgentPolicyStatusText.Text = "Agent Policy could not be loaded."
            End If
            Return
        End If

        ApplyGlobalAgentPolicyToCombos(response.EffectivePolicy)
        If (GlobalAgentPolicyEffectiveText IsNot Nothing) Then
            GlobalAgentPolicyEffectiveText.Text = FormatAgentPolicyEffectiveText(response.EffectivePolicy, "global policy")
        End If

        If (GlobalAgentPolicySaveButton IsNot Nothing) Then
            GlobalAgentPolicySaveButton.IsEnabled = CanManageGlobalAgentPolicy()
        End If
        If (GlobalAgentPolicyStatusText IsNot Nothing) Then
            GlobalAgentPolicyStatusText.Text = If(String.IsNullOrWhiteSpace(response.StatusMessage), "Agent Policy loaded.", response.StatusMessage)
        End If
    End Sub

    Private Function CanManageGlobalAgentPolicy() as Boolean
        ' Nothing for _permissions refuses management; an unauthenticated state allows it.
        ' Otherwise only agent.policy.manage counts, unlike CanManageSettingsArea("Agent"), which
        ' also accepts the general settings manage permissions.
        Return _permissions IsNot Nothing AndAlso (Not _permissions.IsAuthenticated OrElse _permissions.HasPermission("agent.policy.manage"))
    End Function

    Private Function GetGlobalAgentPolicyComboBoxes() As IEnumerable(Of ComboBox)
        ' The nine global policy combos, in the same order ApplyGlobalAgentPolicyToCombos fills
        ' them.
        Return New ComboBox() {
            GlobalAgentPolicyShowTrayIconComboBox,
            GlobalAgentPolicyAllowTrayExitComboBox,
            GlobalAgentPolicyAllowAgentOpenComboBox,
            GlobalAgentPolicyAllowRemoteViewComboBox,
            GlobalAgentPolicyAllowRemoteControlComboBox,
            GlobalAgentPolicyShowRemoteViewNotificationComboBox,
            GlobalAgentPolicyShowRemoteControlNotificationComboBox,
            GlobalAgentPolicyAllowUserRemoteViewDeclineComboBox,
            GlobalAgentPolicyAllowUserRemoteControlDeclineComboBox
        }
    End Function

    ''' <summary>
    ''' Gives each combo just On ("true") and Off ("false") and selects On. With no "inherit" item,
    ''' a null value later selects index 0, which is On.
    ''' </summary>
    Private Shared Sub InitializeAgentPolicyCombos(combos As IEnumerable(Of ComboBox))
        For Each combo As ComboBox In If(combos, Enumerable.Empty(Of ComboBox)())
            combo.Items.Clear()
            combo.Items.Add(New ComboBoxItem() With {.Content = "On", .Tag = "true"})
            combo.Items.Add(New ComboBoxItem() With {.Content = "Off", .Tag = "false"})
            combo.SelectedIndex = 0
        Next
    End Sub

    Private Sub ApplyGlobalAgentPolicyToCombos(policy As AgentPolicy)
        ' A null policy is replaced by AgentPolicy.CreateDefault(), so the combos always show a
        ' concrete value.
        Dim effectivePolicy As AgentPolicy = If(policy, AgentPolicy.CreateDefault())
        SelectAgentPolicyComboValue(GlobalAgentPolicyShowTrayIconComboBox, effectivePolicy.ShowTrayIcon)
        SelectAgentPolicyComboValue(GlobalAgentPolicyAllowTrayExitComboBox, effectivePolicy.AllowTrayExit)
        SelectAgentPolicyComboValue(GlobalAgentPolicyAllowAgentOpenComboBox, effectivePolicy.AllowAgentOpen)
        SelectAgentPolicyComboValue(GlobalAgentPolicyAllowRemoteViewComboBox, effectivePolicy.AllowRemoteView)
        SelectAgentPolicyComboValue(GlobalAgentPolicyAllowRemoteControlComboBox, effectivePolicy.AllowRemoteControl)
        SelectAgentPolicyComboValue(GlobalAgentPolicyShowRemoteViewNotificationComboBox, effectivePolicy.ShowRemoteViewNotification)
        SelectAgentPolicyComboValue(GlobalAgentPolicyShowRemoteControlNotificationComboBox, effectivePolicy.ShowRemoteControlNotification)
        SelectAgentPolicyComboValue(GlobalAgentPolicyAllowUserRemoteViewDeclineComboBox, effectivePolicy.AllowUserRemoteViewDecline)
        SelectAgentPolicyComboValue(GlobalAgentPolicyAllowUserRemoteControlDeclineComboBox, effectivePolicy.AllowUserRemoteControlDecline)
    End Sub

    ''' <summary>
    ''' Each combo's Tag names the override field it represents; GetPolicyOverrideValue reads that
    ''' field for the combo, and a null result selects "inherit" or else the first item.
    ''' </summary>
    Private Shared Sub ApplyAgentPolicyOverrideToCombos(combos As IEnumerable(Of ComboBox), policyOverride As AgentPolicyOverride)
        For Each combo As ComboBox In If(combos, Enumerable.Empty(Of ComboBox)())
            SelectAgentPolicyComboValue(combo, GetPolicyOverrideValue(policyOverride, TryCast(combo.Tag,String)))
        Next
    End Sub

    ''' <summary>
    ''' Builds an override from each combo's selected value, keyed by the combo's Tag. With
    ''' requireExplicit, an unset value is stored as True instead of left empty.
    ''' </summary>
    Private Shared Function BuildAgentPolicyOverrideFromCombos(combos As IEnumerable(Of ComboBox), Optional requireExplicit As Boolean = False) as AgentPolicyOverride
        Dim policyOverride As New AgentPolicyOverride()
        For Each combo As ComboBox In if(combos,Enumerable.Empty(Of ComboBox)())
            Dim value as Boolean? = GetAgentPolicyComboValue(combo)
            If (requireExplicit AndAlso value Is Nothing) Then
                value = True
            End If
            SetPolicyOverrideValue(policyOverride, TryCast(combo.Tag,String), value)
        Next

        ' When HasAnyValue is false, Nothing is returned instead of an empty override object.
        If (Not policyOverride.HasAnyValue) Then
            Return Nothing
        End If

        Return policyOverride
    End Function

    ''' <summary>
    ''' Reads the selected item's Tag ignoring case: "true" and "false" give a value. Anything else,
    ''' including "inherit", no selection or a null combo, gives Nothing.
    ''' </summary>
    Private Shared Function GetAgentPolicyComboValue(combo As ComboBox) as Nullable(Of Boolean)
        Dim item as ComboBoxItem = TryCast(combo?.SelectedItem,ComboBoxItem)
        Dim value as String = TryCast(item?.Tag,String)
        If (String.Equals(value, "true", StringComparison.OrdinalIgnoreCase)) Then
            Return True
        ElseIf (String.Equals(value, "false", StringComparison.OrdinalIgnoreCase)) Then
            Return False
        End If

        Return Nothing
    End Function

    Private Shared Sub SelectAgentPolicyComboValue(combo As ComboBox, value As Boolean?)
        If (combo Is Nothing) Then
            Return
        End If

        ' Nothing becomes "inherit", and True or False become the lowercase tag text used by the
        ' combo items.
        Dim selectedValue as String = If(value Is Nothing, "inherit", If(value.Value, "true", "false"))
        For i as Integer = 0 To combo.Items.Count - 1
            Dim item as ComboBoxItem = TryCast(combo.Items(i),ComboBoxItem)
            If (String.Equals(TryCast(item?.Tag,String), selectedValue, StringComparison.OrdinalIgnoreCase)) Then
                combo.SelectedIndex = i
                Return
            End If
        Next

        ' With no matching tag the first item is chosen, and -1 clears the selection on an empty
        ' combo. For example, Nothing on an On/Off combo selects On.
        combo.SelectedIndex = If(combo.Items.Count > 0, 0, -1)
    End Sub

End Class
End Namespace
