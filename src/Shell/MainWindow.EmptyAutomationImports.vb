Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Automation.Peers
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Interop
Imports System.Windows.Threading
Imports Alverix.Protocol
Imports Alverix.Studio.Controls
Imports Alverix.Studio.ViewModels

Namespace Shell

    Partial Public Class MainWindow
        Inherits System.Windows.Window

    End Class

End Namespace
