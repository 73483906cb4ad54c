Imports System.Net.Mail
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports Alverix.Core.Models
Imports Alverix.Studio.Core
Imports QRCoder

Namespace Shell
Partial Public Class DeviceWindow
    Inherits Window

    ' =========================================================================
    ' Summary tab display
    ' =========================================================================

End Class
End Namespace
