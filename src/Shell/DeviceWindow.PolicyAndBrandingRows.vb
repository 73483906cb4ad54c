' Nested row classes give DeviceWindow's grids and lists their bindable data, plus a few thin
' wrappers. DevicePackagePolicyRow wraps one package reconciliation DTO and turns its fields into
' display text, partly through PackageAssignmentsDialog's format helpers. The hardware,
' user-defined field and branding classes are plain property bags whose string properties start as
' String.Empty and brushes as fixed colours until a caller fills them. The identity-secret
' functions hand their arguments straight to _adminConnection. The sort refresh updates the
' software sort indicators and then the horizontal scroll bar.
Imports System.Net.Http
Imports System.Net.Mime.MediaTypeNames
Imports Alverix.Protocol.Admin.AdminLocalSettings
Imports Alverix.Studio.Services
Imports Alverix.Studio.Shell
Imports Alverix.Studio.Tool
Imports Alverix.Protocol.Admin
Imports QRCoder
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Ink
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports Alverix.Studio.Controls
Imports Microsoft.Win32

Namespace Shell

    Partial Public Class DeviceWindow
        Inherits Window

        ''' <summary>
        ''' Product list plus approved versions keyed by product. Keys compare case-insensitively,
        ''' so "Agent" and "agent" find the same version list. Both collections start empty rather
        ''' than Nothing.
        ''' </summary>
        Private NotInheritable Class PackagePolicyChoices
            Public Property Products As New List(Of String)
            Public Property ApprovedVersionsByProduct As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        End Class

        ''' <summary>
        ''' Read-only display view over one reconciliation row. Each property is recomputed from Raw
        ''' on every read, and nothing is cached.
        ''' </summary>
        Private NotInheritable Class DevicePackagePolicyRow
            Public ReadOnly Property Raw As PackageReconciliationRowDto

            Public Sub New(row As PackageReconciliationRowDto)
                ' A Nothing row is replaced with a default DTO, so Raw itself is never Nothing
                ' when the getters run.
                _Raw = If(row, New PackageReconciliationRowDto())
            End Sub

            Public ReadOnly Property Product As String
                Get
                    Return Raw.Product
                End Get
            End Property

            Public ReadOnly Property Policy As String
                Get
                    Return PackageAssignmentsDialog.FormatPolicyIntent(Raw.DesiredIntent)
                End Get
            End Property

            Public ReadOnly Property PolicyVersion As String
                Get
                    ' Missing, empty or whitespace-only versions display as "-". For example, "  "
                    ' becomes "-".
                    Return If(Not String.IsNullOrWhiteSpace(Raw.DesiredVersion), Raw.DesiredVersion, "-")
                End Get
            End Property

            Public ReadOnly Property InstalledState As String
                Get
                    Return PackageAssignmentsDialog.FormatPackageState(Raw.ActualState)
                End Get
            End Property

            Public ReadOnly Property InstalledVersion As String
                Get
                    Return If(Not String.IsNullOrWhiteSpace(Raw.ActualVersion), Raw.ActualVersion, "-")
                End Get
            End Property

            Public ReadOnly Property Status As String
                Get
                    Return PackageAssignmentsDialog.FormatPolicyStatus(Raw.Decision)
                End Get
            End Property

            Public ReadOnly Property RetryStatus As String
                Get
                    ' Raw.FailureRetry is passed through as is, even when it is Nothing.
                    Return FormatFailureRetryStatus(Raw.FailureRetry)
                End Get
            End Property

            Public ReadOnly Property Attempts As String
                Get
                    ' Shown only when a retry record exists with at least one attempt; otherwise
                    ' "-". Math.Max keeps the denominator at least 1. For example, AttemptCount 2
                    ' with MaxAttempts 0 gives "2/1", and AttemptCount 3 with MaxAttempts 5 gives
                    ' "3/5".
                    Return If(Raw.FailureRetry IsNot Nothing AndAlso Raw.FailureRetry.AttemptCount > 0,
                               $"{Raw.FailureRetry.AttemptCount}/{Math.Max(1, Raw.FailureRetry.MaxAttempts)}",
                               "-")
                End Get
            End Property

            Public ReadOnly Property Source As String
                Get
                    Return PackageAssignmentsDialog.FormatPolicySource(Raw.SourceDescription)
                End Get
            End Property

            Public ReadOnly Property Task As String
                Get
                    ' Format "D" writes the Guid as 32 hex digits in hyphenated groups without
                    ' braces. A row with no task id shows "-".
                    Return If(Not Raw.TaskId.HasValue, "-", Raw.TaskId.Value.ToString("D"))
                End Get
            End Property

            Public ReadOnly Property Reason As String
                Get
                    ' A non-blank failure summary takes priority over Raw.Reason. If both are
                    ' blank, the cell shows "-".
                    Return If(Raw.FailureRetry IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(Raw.FailureRetry.FailureSummary),
                               Raw.FailureRetry.FailureSummary,
                               If(String.IsNullOrWhiteSpace(Raw.Reason), "-", Raw.Reason))
                End Get
            End Property

            Public ReadOnly Property IsInherited As Boolean
                Get
                    ' The prefix test ignores case, so "inheritedgroup" at the start of
                    ' SourceDescription also counts as inherited.
                    Return Raw.SourceDescription.StartsWith("InheritedGroup", StringComparison.OrdinalIgnoreCase)
                End Get
            End Property

        End Class

        ''' <summary>
        ''' Strings start empty so bound cells show blank text instead of Nothing. Both brushes stay
        ''' Gray until a caller assigns a type or state colour.
        ''' </summary>
        Private NotInheritable Class HardwareNetworkAdapterRow
            Public Property Name As String = String.Empty
            Public Property Description As String = String.Empty
            Public Property MacAddress As String = String.Empty
            Public Property State As String = String.Empty
            Public Property AdapterType As String = String.Empty
            Public Property TypeDisplay As String = String.Empty
            Public Property TypeBrush As Brush = Brushes.Gray
            Public Property StateDisplay As String = String.Empty
            Public Property StateBrush As Brush = Brushes.Gray
            Public Property LinkSpeed As String = String.Empty
            Public Property WifiName As String = String.Empty
            Public Property DhcpEnabled As String = String.Empty
            Public Property Ipv4Addresses As String = String.Empty
            Public Property Ipv4SubnetMasks As String = String.Empty
            Public Property Ipv6Addresses As String = String.Empty
            Public Property Gateways As String = String.Empty
            Public Property DnsServers As String = String.Empty
            Public Property DhcpServers As String = String.Empty
        End Class

        ''' <summary>
        ''' UsagePercent is a Double with no range check here. UsageText and DetailText are separate
        ''' strings that are not derived from it. UsageBrush starts as ForestGreen until it is set.
        ''' </summary>
        Private NotInheritable Class HardwareDiskRow
            Public Property Name As String = String.Empty
            Public Property FileSystem As String = String.Empty
            Public Property Total As String = String.Empty
            Public Property Free As String = String.Empty
            Public Property Used As String = String.Empty
            Public Property UsagePercent As Double
            Public Property UsageText As String = String.Empty
            Public Property DetailText As String = String.Empty
            Public Property UsageBrush As Brush = Brushes.ForestGreen
        End Class

        ''' <summary>
        ''' DisplayValue and FullValue are independent properties, and nothing in this class keeps
        ''' them consistent.
        ''' </summary>
        Private NotInheritable Class SummaryUserDefinedFieldRow
            Public Property Name As String = String.Empty
            Public Property DisplayValue As String = String.Empty
            Public Property FullValue As String = String.Empty
        End Class

        ''' <summary>
        ''' Holds separate lists of manufacturer and operating-system entries. Both start empty, so
        ''' they can be enumerated without a null check.
        ''' </summary>
        Private NotInheritable Class BrandingCatalog
            Public Property Manufacturers As New List(Of BrandingEntry)
            Public Property OperatingSystems As New List(Of BrandingEntry)
        End Class

        ''' <summary>
        ''' Besides FileName, each entry can carry light and dark variant file names and a list of
        ''' alternative names. Aliases starts as an empty list.
        ''' </summary>
        Private NotInheritable Class BrandingEntry
            Public Property DisplayName As String = String.Empty
            Public Property FileName As String = String.Empty
            Public Property LightFileName As String = String.Empty
            Public Property DarkFileName As String = String.Empty
            Public Property Aliases As New List(Of String)

        End Class

        ''' <summary>
        ''' Every slot, capacity, speed and vendor value is preformatted text, so formatting happens
        ''' before the row is built.
        ''' </summary>
        Private NotInheritable Class HardwareMemoryModuleRow
            Public Property Slot As String = String.Empty
            Public Property Capacity As String = String.Empty
            Public Property Speed As String = String.Empty
            Public Property Manufacturer As String = String.Empty
            Public Property Part As String = String.Empty
        End Class

        ''' <summary>
        ''' Size and Status are strings rather than numbers or enums, so sorting on them follows
        ''' text order.
        ''' </summary>
        Private NotInheritable Class HardwarePhysicalDiskRow
            Public Property Model As String = String.Empty
            Public Property Size As String = String.Empty
            Public Property Media As String = String.Empty
            Public Property Bus As String = String.Empty
            Public Property Status As String = String.Empty
            Public Property Serial As String = String.Empty
        End Class

        ''' <summary>
        ''' Text-only row, where Ram and Resolution hold whatever text the caller supplies.
        ''' </summary>
        Private NotInheritable Class HardwareVideoCardRow
            Public Property Name As String = String.Empty
            Public Property Ram As String = String.Empty
            Public Property Driver As String = String.Empty
            Public Property Resolution As String = String.Empty
        End Class

        ''' <summary>
        ''' Like the video card row, Resolution here is plain text and Refresh is a separate string.
        ''' </summary>
        Private NotInheritable Class HardwareMonitorRow
            Public Property Name As String = String.Empty
            Public Property Manufacturer As String = String.Empty
            Public Property Model As String = String.Empty
            Public Property Resolution As String = String.Empty
            Public Property Refresh As String = String.Empty
        End Class

        ''' <summary>
        ''' DefaultPrinter and Network are strings rather than Booleans, so the caller decides their
        ''' wording.
        ''' </summary>
        Private NotInheritable Class HardwarePrinterRow
            Public Property Name As String = String.Empty
            Public Property DefaultPrinter As String = String.Empty
            Public Property Network As String = String.Empty
            Public Property Driver As String = String.Empty
            Public Property Port As String = String.Empty
        End Class


#Region "Exit Fullscreen"

        ''' <summary>
        ''' Parameterless Sub that only forwards to ExitRemoteDesktopFullscreen, so it can be passed
        ''' wherever a no-argument callback is expected.
        ''' </summary>
        Private Sub ExitRemoteDesktopFullscreenCallback()
            ExitRemoteDesktopFullscreen()
        End Sub

#End Region

#Region "RequireDeviceIdentitySecret Rebind"
        ''' <summary>
        ''' Returns the connection's task directly without Await, so its result, faults and
        ''' cancellation reach the caller unchanged. The ids, token and reason are passed through
        ''' without checks. The next three functions follow the same pattern.
        ''' </summary>
        Private Function RequireDeviceIdentitySecretAsync(ids As IEnumerable(Of Guid), token As CancellationToken, reason As String) As Task(Of DeviceActionResponseDto)
            Return _adminConnection.RequireDeviceIdentitySecretAsync(ids, token, reason)
        End Function

        ''' <summary>
        ''' Turns off the requirement that RequireDeviceIdentitySecretAsync sets, for the same id
        ''' list.
        ''' </summary>
        Private Function DisableDeviceIdentitySecretRequirementAsync(ids As IEnumerable(Of Guid), token As CancellationToken, reason As String) As Task(Of DeviceActionResponseDto)
            Return _adminConnection.DisableDeviceIdentitySecretRequirementAsync(ids, token, reason)
        End Function

        ''' <summary>
        ''' Same pass-through shape. The reason text is forwarded untouched, so any validation of it
        ''' happens in _adminConnection.
        ''' </summary>
        Private Function ResetDeviceIdentitySecretAsync(ids As IEnumerable(Of Guid), token As CancellationToken, reason As String) As Task(Of DeviceActionResponseDto)
            Return _adminConnection.ResetDeviceIdentitySecretAsync(ids, token, reason)
        End Function

        ''' <summary>
        ''' Permits a rebind for the given ids. A cancelled token reaches the connection call
        ''' unchanged.
        ''' </summary>
        Private Function AllowDeviceIdentityRebindAsync(ids As IEnumerable(Of Guid), token As CancellationToken, reason As String) As Task(Of DeviceActionResponseDto)
            Return _adminConnection.AllowDeviceIdentityRebindAsync(ids, token, reason)
        End Function

#End Region

#Region "Software Grid Column Header Sort"

        ''' <summary>
        ''' Sort indicators are refreshed before the horizontal scroll bar, so call this after any
        ''' change to the software sort state.
        ''' </summary>
        Private Sub RefreshSoftwareSortView()
            UpdateSoftwareSortIndicators()
            UpdateSoftwareHorizontalScrollBar()
        End Sub

#End Region

    End Class
End Namespace
