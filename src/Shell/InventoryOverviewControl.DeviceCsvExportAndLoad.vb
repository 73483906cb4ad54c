' Exports the devices behind the selected hardware or software inventory row as a CSV file, and
' reloads whichever inventory section is active. The export click handler builds a request from
' the selected row and hands it to ExportAsync. ExportAsync fetches the CSV text through
' _connection, asks the user where to save it, writes the file and reports the outcome in
' _statusText. LoadAsync picks the refresh or configure routine that matches _activeSection.
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports Alverix.Protocol.Admin
Imports Microsoft.Win32

Namespace Shell
    Partial Friend Class InventoryOverviewControl
        Inherits UserControl

        Private Async Sub ExportDevicesButton_Click(sender As Object, e As RoutedEventArgs)
            ' The section match ignores case, and every other section goes to the software path
            ' below.
            If String.Equals(_activeSection, SectionHardware, StringComparison.OrdinalIgnoreCase) Then
                ' With no row selected the click does nothing and shows no message.
                If _selectedHardwareRow Is Nothing Then
                    Return
                End If

                Await ExportAsync(New InventoryCsvExportRequestDto With {
                    .ExportKind = "hardware-devices",
                    .HardwareDevicesRequest = New InventoryHardwareDevicesRequestDto With {
                        .ComponentType = _selectedHardwareRow.ComponentType,
                        .Component = _selectedHardwareRow.Component,
                        .Manufacturer = _selectedHardwareRow.Manufacturer,
                        .Model = _selectedHardwareRow.Model,
                        .Value1 = _selectedHardwareRow.Value1,
                        .Value2 = _selectedHardwareRow.Value2
                    }
                })
                Return
            End If

            If _selectedSoftwareRow Is Nothing Then
                Return
            End If

            Await ExportAsync(New InventoryCsvExportRequestDto With {
                .ExportKind = "software-devices",
                .SoftwareDevicesRequest = New InventorySoftwareDevicesRequestDto With {
                    .Software = _selectedSoftwareRow.Software,
                    .Publisher = _selectedSoftwareRow.Publisher,
                    .Version = If(IsSoftwareProductVersionsMode(), _selectedSoftwareRow.Version, String.Empty),
                    .StatusFilter = SelectedComboText(_softwareStatusBox)
                }
            })
        End Sub

        Private Async Function ExportAsync(request As InventoryCsvExportRequestDto) As Task
            Try
            ' CancellationToken.None means nothing can cancel the export request once it starts.
            Dim result = Await _connection.ExportInventoryCsvAsync(request, CancellationToken.None)
            Dim dialog As New SaveFileDialog With {
                .FileName = result.FileName,
                .Filter = "CSV files (*.csv)|*.csv|All files (*.*)|*.*"
            }

            ' ShowDialog returns a nullable Boolean, so only a confirmed dialog writes; cancelling
            ' leaves no file and keeps the old status text.
            If dialog.ShowDialog() = True Then
                File.WriteAllText(dialog.FileName, result.CsvText)
                _statusText.Text = $"Exported {result.TotalRows} row(s)."
            End If
            Catch ex As Exception
                _statusText.Text = $"Export failed: {ex.Message}"
            End Try
        End Function

        Public Async Function LoadAsync(cancellationToken As CancellationToken) As Task
            Select Case _activeSection
                Case SectionHardware
                    Await RefreshHardwareAsync(cancellationToken)
                Case SectionChanges
                    Await RefreshChangesAsync(cancellationToken)
                Case SectionExposureLookup
                    ConfigureExposureLookupView()
                ' Any section that does not match the cases above, including an unrecognised one,
                ' refreshes the software view.
                Case Else
                    Await RefreshSoftwareAsync(cancellationToken)
            End Select
        End Function

        ''' <summary>
        ''' The explicit values fix each data type's integer code from 0 to 3.
        ''' </summary>
        Private Enum InventoryColumnDataType As Integer
            Text = 0
            Number = 1
            DateTime = 2
            Status = 3
        End Enum

    End Class
End Namespace
