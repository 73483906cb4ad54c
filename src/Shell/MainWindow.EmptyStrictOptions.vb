Option Strict On
Option Infer Off

Imports System.Net.NetworkInformation
Imports System.Windows
Imports System.Windows.Controls
Imports Alverix.Studio.Controls
Imports Forms = System.Windows.Forms

Namespace Shell

    Partial Public Class MainWindow
        Inherits System.Windows.Window

    End Class

End Namespace
