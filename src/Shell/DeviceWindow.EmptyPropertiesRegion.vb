Imports System.Windows
Imports System.Windows.Controls

Namespace Shell
    Partial Class DeviceWindow
        Inherits Window


#Region "Properties"


#End Region

    End Class
End Namespace
