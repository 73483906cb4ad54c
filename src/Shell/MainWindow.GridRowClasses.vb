' Defines small row types, nested in the main window, that turn admin protocol DTOs into flat
' values ready for display. Some rows copy DTO fields once in their constructor, while others wrap
' the DTO and read it again on every property access. Missing strings become an empty string or a
' "-" placeholder, and string lists are joined with ", ". Timestamps are converted to local time
' and formatted with the current culture. The plain property-bag classes carry no logic and are
' filled by whoever creates them.
Imports System.Globalization
Imports System.Windows
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Services

Namespace Shell
    Partial Public Class MainWindow
        Inherits Window

        ''' <summary>
        ''' Label, value and detail default to empty strings, so a row that is only partly filled
        ''' never carries Nothing.
        ''' </summary>
        Private Class SettingsDiagnosticRow
            Public Property Label As String = String.Empty
            Public Property Value As String = String.Empty
            Public Property Detail As String = String.Empty
        End Class

        ''' <summary>
        ''' The trust dates are already strings here, so any formatting must happen before the row
        ''' is filled. Port stays 0 when it is not set.
        ''' </summary>
        Private Class TrustedServerRow
            Public Property Host As String = String.Empty
            Public Property Port As Integer
            Public Property Fingerprint As String = String.Empty
            Public Property FirstTrusted As String = String.Empty
            Public Property LastSeen As String = String.Empty
            Public Property Subject As String = String.Empty
            Public Property Issuer As String = String.Empty
        End Class

        ''' <summary>
        ''' Snapshot of a FileCacheItemDto: all values are copied once in the constructor. Later
        ''' changes to the DTO do not show up, unlike the wrapper rows further down. Passing Nothing
        ''' throws on the first field read.
        ''' </summary>
        Private NotInheritable Class ServerFileCacheRow
            Public Sub New(item As FileCacheItemDto)
                PayloadId = item.PayloadId
                ' Null strings from the DTO become empty here, so the display getters never have
                ' to test for Nothing.
                OriginalFileName = If(item.OriginalFileName, String.Empty)
                SizeBytes = item.SizeBytes
                Status = If(item.Status, String.Empty)
                ' A blank or whitespace-only uploader is shown as "-". For example, "  " becomes
                ' "-", while "admin" is kept as it is.
                UploadedBy = If(String.IsNullOrWhiteSpace(item.UploadedBy), "-", item.UploadedBy)
                ' The completion time is used when it is present; otherwise the creation time is
                ' used. UploadedAtDisplay shows "-" whenever the result has no value.
                UploadedAt = If(item.CompletedAtUtc, item.CreatedAtUtc)
                LastUsedAt = item.LastUsedAtUtc
                Sha256 = If(item.Sha256, String.Empty)
                ActiveReferenceCount = item.ActiveReferenceCount
                ReferenceDetail = If(item.ReferenceDetail, String.Empty)
            End Sub

            Public Property PayloadId As Guid
            Public Property OriginalFileName As String = String.Empty
            Public Property SizeBytes As Long
            Public Property Status As String = String.Empty
            Public Property UploadedBy As String = String.Empty
            Public Property UploadedAt As DateTimeOffset?
            Public Property LastUsedAt As DateTimeOffset?
            Public Property Sha256 As String = String.Empty
            Public Property ActiveReferenceCount As Integer
            Public Property ReferenceDetail As String = String.Empty
            Public ReadOnly Property SizeDisplay As String
                Get
                    Return FormatByteSize(SizeBytes)
                End Get
            End Property

            ''' <summary>
            ''' Shortens the hash for display. Blank gives "-", and 18 characters or fewer are
            ''' returned whole. A 64-character hex SHA-256 becomes its first 18 characters plus
            ''' "...", which is 21 characters in total.
            ''' </summary>
            Public ReadOnly Property HashDisplay As String
                Get
                    If String.IsNullOrWhiteSpace(Sha256) Then
                        Return "-"
                    End If

                    If Sha256.Length <= 18 Then
                        Return Sha256
                    End If

                    Return Sha256.Substring(0, 18) & "..."
                End Get
            End Property

            Public ReadOnly Property UploadedAtDisplay As String
                Get
                    Return FormatFileCacheDateTime(UploadedAt)
                End Get
            End Property

            Public ReadOnly Property LastUsedAtDisplay As String
                Get
                    Return FormatFileCacheDateTime(LastUsedAt)
                End Get
            End Property

            ''' <summary>
            ''' Converts to the local machine time zone and applies a fixed year-month-day pattern.
            ''' The current culture can still supply the calendar and the ":" time separator. A
            ''' value without HasValue gives "-".
            ''' </summary>
            Private Shared Function FormatFileCacheDateTime(value As DateTimeOffset?) As String
                If Not value.HasValue Then
                    Return "-"
                End If

                Return value.Value.ToLocalTime().ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.CurrentCulture)
            End Function
        End Class

        ''' <summary>
        ''' Thin wrapper that keeps the SecurityUserDto and forwards each getter to it on every
        ''' read, so the row always reflects the DTO's current fields. Construction does not check
        ''' for Nothing, so a missing user only fails when a property is first read.
        ''' </summary>
        Private NotInheritable Class SecurityUserRow
            Public Sub New(user As SecurityUserDto)
                Me.User = user
            End Sub

            Public ReadOnly Property User As SecurityUserDto
            Public ReadOnly Property UserId As Guid
                Get
                    Return User.UserId
                End Get
            End Property

            Public ReadOnly Property Username As String
                Get
                    Return User.Username
                End Get
            End Property

            Public ReadOnly Property Name As String
                Get
                    Return User.DisplayName
                End Get
            End Property

            Public ReadOnly Property Enabled As Boolean
                Get
                    Return User.IsEnabled
                End Get
            End Property

            Public ReadOnly Property IsProtected As Boolean
                Get
                    Return User.IsProtected
                End Get
            End Property

            ''' <summary>
            ''' Creation, last-login and two-factor enrolment times are exposed as strings that have
            ''' already been formatted by FormatSecurityDate, not as date values.
            ''' </summary>
            Public ReadOnly Property CreatedUtc As String
                Get
                    Return FormatSecurityDate(User.CreatedUtc)
                End Get
            End Property

            Public ReadOnly Property LastLogin As String
                Get
                    Return FormatSecurityDate(User.LastLoginUtc)
                End Get
            End Property

            Public ReadOnly Property MustChangePassword As Boolean
                Get
                    Return User.MustChangePassword
                End Get
            End Property

            ''' <summary>
            ''' A Nothing role list is treated as empty and gives "". For example, Admin and Auditor
            ''' give "Admin, Auditor". EffectivePermissions follows the same rule.
            ''' </summary>
            Public ReadOnly Property Roles As String
                Get
                    Return String.Join(", ", If(User.Roles, New List(Of String)()))
                End Get
            End Property

            Public ReadOnly Property EffectivePermissions As String
                Get
                    Return String.Join(", ", If(User.EffectivePermissions, New List(Of String)()))
                End Get
            End Property

            ''' <summary>
            ''' Admin reflects the DTO's full-admin flag only. It is not derived from Roles or
            ''' EffectivePermissions.
            ''' </summary>
            Public ReadOnly Property Admin As Boolean
                Get
                    Return User.IsFullAdmin
                End Get
            End Property

            Public ReadOnly Property TwoFactorEnabled As Boolean
                Get
                    Return User.TwoFactorEnabled
                End Get
            End Property

            Public ReadOnly Property TwoFactorSetupPending As Boolean
                Get
                    Return User.TwoFactorSetupPending
                End Get
            End Property

            Public ReadOnly Property TwoFactorRecoveryCodesRemaining As Integer
                Get
                    Return User.TwoFactorRecoveryCodesRemaining
                End Get
            End Property

            Public ReadOnly Property TwoFactorEnrolled As String
                Get
                    Return FormatSecurityDate(User.TwoFactorEnrolledUtc)
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Wrapper over SecurityRoleDto that works like the user row: every getter reads the stored
        ''' DTO when it is called, and construction does not check for Nothing.
        ''' </summary>
        Private NotInheritable Class SecurityRoleRow
            Public Sub New(role As SecurityRoleDto)
                Me.Role = role
            End Sub

            Public ReadOnly Property Role As SecurityRoleDto
            Public ReadOnly Property RoleType As String
                Get
                    ' A blank or whitespace RoleType falls back to "Custom", so callers never
                    ' receive an empty type.
                    If Not String.IsNullOrWhiteSpace(Role.RoleType) Then
                        Return Role.RoleType
                    End If

                    Return "Custom"
                End Get
            End Property

            Public ReadOnly Property IsProtectedSystemRole As Boolean
                Get
                    ' A role counts as protected when the DTO flag is set or the effective type
                    ' equals "System", ignoring case. RoleType "system" with the flag False still
                    ' gives True. A blank type has already become "Custom", so it never matches.
                    Return Role.IsProtectedSystemRole OrElse String.Equals(RoleType, "System", StringComparison.OrdinalIgnoreCase)
                End Get
            End Property

            Public ReadOnly Property Enabled As Boolean
                Get
                    Return Role.IsEnabled
                End Get
            End Property

            Public ReadOnly Property CreatedUtc As String
                Get
                    Return FormatSecurityDate(Role.CreatedUtc)
                End Get
            End Property

            Public ReadOnly Property AssignedUserCount As Integer
                Get
                    Return Role.AssignedUserCount
                End Get
            End Property

            Public ReadOnly Property PermissionKeys As String
                Get
                    ' Nothing becomes an empty list before joining. Keys are listed in DTO order,
                    ' separated by ", ".
                    Return String.Join(", ", If(Role.PermissionKeys, New List(Of String)()))
                End Get
            End Property

            Public ReadOnly Property RoleId As Guid
                Get
                    Return Role.RoleId
                End Get
            End Property

            Public ReadOnly Property RoleName As String
                Get
                    Return Role.Name
                End Get
            End Property

            Public ReadOnly Property Description As String
                Get
                    Return Role.Description
                End Get
            End Property

            Public ReadOnly Property IsBuiltIn As Boolean
                Get
                    Return Role.IsBuiltIn
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Mutable row for one permission in an assignment list. IsAssigned is settable, so a
        ''' caller can toggle it and read the choice back from the row.
        ''' </summary>
        Private NotInheritable Class SecurityAssignmentRow
            Public Property Key As String = String.Empty
            Public Property Name As String = String.Empty
            Public Property Description As String = String.Empty
            Public Property Category As String = String.Empty
            Public Property IsDangerous As Boolean
            Public Property IsBuiltIn As Boolean
            Public Property IsAssigned As Boolean
        End Class

        ''' <summary>
        ''' Wrapper that reads each value from the ExternalToolDto on demand. The display strings
        ''' come directly from the DTO's own display properties rather than being built here.
        ''' </summary>
        Private NotInheritable Class ExternalToolRow
            Public Sub New(tool As ExternalToolDto)
                Me.Tool = tool
            End Sub

            Public ReadOnly Property Tool As ExternalToolDto
            Public ReadOnly Property Name As String
                Get
                    Return Tool.Name
                End Get
            End Property

            Public ReadOnly Property Command As String
                Get
                    Return Tool.CommandTemplate
                End Get
            End Property

            Public ReadOnly Property Visibility As String
                Get
                    Return Tool.Visibility
                End Get
            End Property

            Public ReadOnly Property AvailableOn As String
                Get
                    Return Tool.AvailableOnDisplay
                End Get
            End Property

            Public ReadOnly Property IsReadOnly As Boolean
                Get
                    Return Tool.IsReadOnly
                End Get
            End Property

            Public ReadOnly Property Hidden As Boolean
                Get
                    Return Tool.Hidden
                End Get
            End Property

            Public ReadOnly Property HiddenDisplay As String
                Get
                    Return Tool.HiddenDisplay
                End Get
            End Property

            Public ReadOnly Property Favourite As Boolean
                Get
                    Return Tool.Favourite
                End Get
            End Property

            Public ReadOnly Property FavouriteDisplay As String
                Get
                    Return Tool.FavouriteDisplay
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Holds the result of preparing a tool launch. MissingTokens starts as an empty list, so
        ''' callers can add to it or count it without a null check. ExpandedCommand starts empty and
        ''' Tool starts as Nothing until they are set.
        ''' </summary>
        Private NotInheritable Class ExternalToolLaunchPlan
            Public Property Tool As ExternalToolDto
            Public Property ExpandedCommand As String = String.Empty
            Public Property MissingTokens As List(Of String) = New List(Of String)()
        End Class

        ''' <summary>
        ''' Wrapper over a HardwareSupportLinkRuleDto that reads the rule on every access. It adds
        ''' only the derived summary and display strings.
        ''' </summary>
        Private NotInheritable Class HardwareSupportLinkRow
            Public Sub New(rule As HardwareSupportLinkRuleDto)
                Me.Rule = rule
            End Sub

            Public ReadOnly Property Rule As HardwareSupportLinkRuleDto
            Public ReadOnly Property Name As String
                Get
                    Return Rule.Name
                End Get
            End Property

            Public ReadOnly Property Enabled As Boolean
                Get
                    Return Rule.Enabled
                End Get
            End Property

            Public ReadOnly Property EnabledDisplay As String
                Get
                    ' The Boolean is rendered as "Yes" or "No" for display, while Enabled keeps
                    ' the raw value.
                    Return If(Rule.Enabled, "Yes", "No")
                End Get
            End Property

            Public ReadOnly Property ManufacturerMatch As String
                Get
                    Return Rule.ManufacturerMatch
                End Get
            End Property

            Public ReadOnly Property MatchMode As String
                Get
                    Return Rule.MatchMode
                End Get
            End Property

            ''' <summary>
            ''' Lists which of the three URL templates are non-blank, always in the order
            ''' manufacturer, model, serial. With only the manufacturer and serial templates set,
            ''' the result is "Manufacturer, Serial". With none set, it is "-".
            ''' </summary>
            Public ReadOnly Property TemplateSummary As String
                Get
                    Dim items As New List(Of String)()
                    If Not String.IsNullOrWhiteSpace(Rule.ManufacturerUrlTemplate) Then
                        items.Add("Manufacturer")
                    End If

                    If Not String.IsNullOrWhiteSpace(Rule.ModelUrlTemplate) Then
                        items.Add("Model")
                    End If

                    If Not String.IsNullOrWhiteSpace(Rule.SerialUrlTemplate) Then
                        items.Add("Serial")
                    End If

                    If items.Count = 0 Then
                        Return "-"
                    End If

                    Return String.Join(", ", items)
                End Get
            End Property

            Public ReadOnly Property UpdatedDisplay As String
                Get
                    ' UpdatedUtc is read without any presence check. It is shown in local time
                    ' with the culture's general short date/time pattern, unlike the fixed pattern
                    ' used for file-cache rows.
                    Return Rule.UpdatedUtc.ToLocalTime().ToString("g", CultureInfo.CurrentCulture)
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Product and version pair, both defaulting to empty strings so that comparisons and
        ''' display never meet Nothing.
        ''' </summary>
        Private Class PackageZipIdentity
            Public Property Product As String = String.Empty
            Public Property Version As String = String.Empty
        End Class

        Partial Private NotInheritable Class DeviceGridColumnDefinition
            ''' <summary>
            ''' Per-column defaults for the device grid. When they are not set, DefaultVisible
            ''' starts False and DefaultWidth starts at 0.
            ''' </summary>
            Public Property Key As String = String.Empty
            Public Property Header As String = String.Empty
            Public Property BindingPath As String = String.Empty
            Public Property DefaultVisible As Boolean
            Public Property DefaultWidth As Double
        End Class

    End Class

End Namespace
