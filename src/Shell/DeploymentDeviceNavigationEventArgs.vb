' Immutable event data naming a deployment device by Guid and display name, plus an OpenPackages
' flag passed through to the handler; all three values are fixed in the constructor and exposed
' read-only.
Namespace Shell
    Public NotInheritable Class DeploymentDeviceNavigationEventArgs
        Inherits EventArgs

        Private ReadOnly _DeviceId As Guid
        Private ReadOnly _DeviceName As String
        Private ReadOnly _OpenPackages As Boolean

        Public Sub New(deviceId As Guid, deviceName As String, openPackages As Boolean)
            _DeviceId = deviceId
            ' A null name is stored as an empty string, so DeviceName never returns Nothing; the
            ' Guid is kept as given, including Guid.Empty.
            _DeviceName = If(deviceName, String.Empty)
            _OpenPackages = openPackages
        End Sub

        Public ReadOnly Property DeviceId As Guid
            Get
                Return _DeviceId
            End Get
        End Property

        Public ReadOnly Property DeviceName As String
            Get
                Return _DeviceName
            End Get
        End Property

        Public ReadOnly Property OpenPackages As Boolean
            Get
                Return _OpenPackages
            End Get
        End Property
    End Class
End Namespace
