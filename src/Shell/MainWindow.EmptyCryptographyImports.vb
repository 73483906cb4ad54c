Imports System.Buffers.Text
Imports System.Net.NetworkInformation
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Alverix.Protocol
Imports Alverix.Studio.Core
Imports Alverix.Studio.Services
Imports Microsoft.Win32

Namespace Shell
Partial Public Class MainWindow
    Inherits Window

End Class
End Namespace
