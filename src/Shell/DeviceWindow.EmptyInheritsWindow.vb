Imports System.Windows

Namespace Shell
Partial Public Class DeviceWindow
    Inherits Window

End Class
End Namespace
