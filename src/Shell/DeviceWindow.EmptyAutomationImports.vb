Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Controls
Imports System.Windows.Media.Effects
Imports System.Windows.Threading
Imports Alverix.Protocol
Imports Alverix.Studio.Core
Imports Alverix.Studio.CoreClasses
Imports Alverix.Studio.Shell
Namespace Shell

Partial Public Class DeviceWindow
    Inherits Window

End Class

End Namespace
