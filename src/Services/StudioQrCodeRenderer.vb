' Renders a text payload as a QR code image for WPF, and returns False instead of throwing when
' the payload is blank or generation fails. QRCoder builds the code at error-correction level Q
' and renders it as PNG bytes at 8 pixels per module. Those bytes are decoded into a BitmapImage.
Imports System.IO
Imports QRCoder
Imports System.Windows.Media.Imaging

Namespace Services
    Friend NotInheritable Class StudioQrCodeRenderer
        Private Sub New()
        End Sub

        Public Shared Function TryCreateImage(payload As String, ByRef image As BitmapSource) As Boolean
            image = Nothing
            If String.IsNullOrWhiteSpace(payload) Then Return False

            Try
                Using generator As New QRCodeGenerator()
                    Using data = generator.CreateQrCode(payload, QRCodeGenerator.ECCLevel.Q, False, False, QRCodeGenerator.EciMode.Default, -1)
                        Dim graphic = New PngByteQRCode(data)
                        Dim bytes = graphic.GetGraphic(8, True)
                        Using stream As New MemoryStream(bytes)
                            Dim bitmap As New BitmapImage()
                            bitmap.BeginInit()
                            ' OnLoad makes EndInit read the whole stream, so the bitmap stays
                            ' usable after the MemoryStream is disposed. Freeze then lets it be
                            ' used from other threads.
                            bitmap.CacheOption = BitmapCacheOption.OnLoad
                            bitmap.StreamSource = stream
                            bitmap.EndInit()
                            bitmap.Freeze()
                            image = bitmap
                            Return True
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                image = Nothing
                Return False
            End Try
        End Function
    End Class
End Namespace
