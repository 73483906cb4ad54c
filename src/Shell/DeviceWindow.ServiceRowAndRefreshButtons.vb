' Holds two private data shapes for the device window and connects its Loaded event and three
' refresh buttons to the window's async loaders. On load, the window fetches its summary. The
' general refresh button reloads whichever section is current. The hardware and software buttons
' each request an inventory refresh of their own type and then reload.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.IO.Compression
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Text.Json
Imports System.Security.Cryptography.X509Certificates
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Effects
Imports System.Windows.Threading
Imports Alverix.Common
Imports Alverix.Common.AgentInventoryTypes
Imports Alverix.Studio.Agents
Imports Alverix.Studio.Services

Namespace Shell
Partial Public Class DeviceWindow
    Inherits Window

    ''' <summary>
    ''' Every property is a string that starts empty, so an unset value reads as empty text rather
    ''' than Nothing; even CanStop and CanPause are text, not Boolean.
    ''' </summary>
    Private NotInheritable Class DeviceServiceRow
        Public Property DisplayName As String = String.Empty
        Public Property ServiceName As String = String.Empty
        Public Property Status As String = String.Empty
        Public Property StatusKey As String = String.Empty
        Public Property StartupType As String = String.Empty
        Public Property ServiceAccount As String = String.Empty
        Public Property Description As String = String.Empty
        Public Property DescriptionPreview As String = String.Empty
        Public Property ExecutablePath As String = String.Empty
        Public Property ServiceType As String = String.Empty
        Public Property CanStop As String = String.Empty
        Public Property CanPause As String = String.Empty
        Public Property Dependencies As String = String.Empty
        Public Property Dependents As String = String.Empty
    End Class

    Partial Private NotInheritable Class TaskListKillSelection
        ''' <summary>
        ''' These properties have no initial values, so Rows, ProcessName and DisabledReason stay
        ''' Nothing until assigned.
        ''' </summary>
        Public Property Rows As List(Of DeviceProcessRow)
        Public Property ProcessName As String
        Public Property PolicyDecision As TaskProcessKillPolicyDecision
        Public Property IsAllowed As Boolean
        Public Property DisabledReason As String
    End Class

    ''' <summary>
    ''' Async Sub fits the event-handler signature; awaiting returns control to the dispatcher while
    ''' the summary loads.
    ''' </summary>
    Private Async Sub DeviceWindow_Loaded(sender As Object, e As RoutedEventArgs)
        Await Me.LoadSummaryAsync()
    End Sub

    Private Async Sub RefreshButton_Click(sender As Object, e As RoutedEventArgs)
        Await Me.RefreshCurrentSectionAsync()
    End Sub

    ''' <summary>
    ''' Both inventory buttons share one routine and differ only in the InventoryType passed.
    ''' </summary>
    Private Async Sub HardwareInventoryRefreshButton_Click(sender As Object, e As RoutedEventArgs)
        Await Me.RequestInventoryRefreshAndReloadAsync(InventoryType.Hardware)
    End Sub

    Private Async Sub SoftwareInventoryRefreshButton_Click(sender As Object, e As RoutedEventArgs)
        Await Me.RequestInventoryRefreshAndReloadAsync(InventoryType.Software)
    End Sub

End Class
End Namespace
