Namespace Shell
Partial Public Class DeviceWindow
    Inherits System.Windows.Window

End Class
End Namespace
