Imports System.Windows.Controls
Imports WPF = System.Windows.Controls

Namespace Shell


    Partial Public Class MainWindow
        Inherits System.Windows.Window

#Region "New UI"

#End Region

    End Class
End Namespace
