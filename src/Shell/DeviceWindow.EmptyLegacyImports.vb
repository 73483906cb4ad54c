Imports System.Net.Http
Imports System.Windows
Imports System.Windows.Controls
Imports System.Text.Json
Imports WinForms = System.Windows.Forms
Imports IO = System.IO
Imports Alverix.Core.ClientContainer
Imports Alverix.Common.Extensions.EnumExtension
Imports Alverix.Common.NTuple
Imports Alverix.Core.Types
Imports Alverix.Core.Logging
Imports Alverix.Core.Support
Imports Alverix.Protocol.SocketClient
Imports Alverix.Protocol.SocketServer
Imports Alverix.Protocol.SocketServerTypes
Imports Alverix.Protocol.SocketTypes
Imports Alverix.Studio.Behaviors
Imports Alverix.Studio.Controls
Imports Alverix.Studio.ViewModels
Imports Alverix.Studio.Remoting

Namespace Shell

    Partial Public Class DeviceWindow
        Inherits Window

    End Class

End Namespace
