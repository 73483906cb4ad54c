' Turns upload progress reports into busy-indicator text and fills the install-before and
' install-after product pickers from the server's package list. LoadDependencyChoicesAsync
' rebuilds the shared _packageVersionsByProduct map, keyed by product name, and its sorted keys
' become both pickers' items. Disconnection, cancellation and errors are reported in the status
' text rather than thrown.
Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Windows
Imports System.Windows.Controls
Imports Alverix.Protocol.Admin
Imports Alverix.Studio.Infrastructure
Imports Alverix.Studio.Services
Imports Microsoft.Win32
Namespace Shell
Partial Public Class PackageEditorWindow
    Inherits Window

#Region "Controls"

#End Region

#Region "Busy State"

    Private Sub OnUploadProgress(progress As StudioUploadProgress)
        ' A null report shows 0% with the default stage; for example, Percent 40 with a blank
        ' stage gives "Uploading package zip to Alverix Server... 40%".
        Dim percent = If(progress Is Nothing, 0, progress.Percent)
        Dim stage = If(String.IsNullOrWhiteSpace(progress?.Stage), "Uploading package zip to Alverix Server", progress.Stage)
        SetBusyProgress(percent, String.Format("{0}... {1}%", stage, percent))
    End Sub

#End Region

#Region "Dependency Choices"

    ''' <summary>
    ''' As an Async Sub it cannot be awaited, so every failure is caught here and shown in
    ''' StatusText.
    ''' </summary>
    Private Async Sub LoadDependencyChoicesAsync()
        Try
            If _adminConnection Is Nothing OrElse Not _adminConnection.IsAuthenticated Then
                StatusText.Text = "Local package workspace ready. Dependency choices are unavailable while disconnected."
                Return
            End If

            Dim response = Await _adminConnection.GetPackagesAsync(_cancellationToken)
            ' Clearing happens only after the fetch returns, so a failed or cancelled call keeps
            ' the earlier entries.
            _packageVersionsByProduct.Clear()

            For Each packageSummary In If(response?.Packages, New List(Of PackageSummaryDto)())
                Dim productName = FirstNonEmpty(packageSummary.Product, packageSummary.PackageId)
                If Not String.IsNullOrWhiteSpace(productName) Then
                    ' A later summary with the same product name replaces the earlier one's list.
                    ' Versions are compared as text, so "10.0" sorts before "9.0".
                    _packageVersionsByProduct(productName) = If(packageSummary.Versions, New List(Of PackageVersionSummaryDto)()).
                        Select(Function(version) version.Version).
                        Where(Function(version) Not String.IsNullOrWhiteSpace(version)).
                        Distinct(StringComparer.OrdinalIgnoreCase).
                        OrderBy(Function(version) version, StringComparer.OrdinalIgnoreCase).
                        ToList()
                End If
            Next

            Dim products = _packageVersionsByProduct.Keys.OrderBy(Function(product) product, StringComparer.OrdinalIgnoreCase).ToList()
            ' Both pickers receive the same list instance.
            InstallBeforeProductBox.ItemsSource = products
            InstallAfterProductBox.ItemsSource = products
            StatusText.Text = "Local package workspace ready."
        Catch ex As OperationCanceledException
            StatusText.Text = "Dependency choices were cancelled."
        Catch ex As Exception
            StatusText.Text = String.Format("Dependency choices unavailable. {0}", ex.Message)
        End Try
    End Sub

#End Region
End Class

End Namespace
