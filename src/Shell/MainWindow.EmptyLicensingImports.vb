Imports System.Runtime.CompilerServices
Imports System.Text.Json
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports Alverix.Studio.Controls
Imports Alverix.Studio.Diagnostics
Imports Alverix.Studio.Licensing
Imports QRCoder
Imports IO = System.IO

Namespace Shell
Partial Public Class MainWindow
    Inherits System.Windows.Window

End Class
End Namespace
