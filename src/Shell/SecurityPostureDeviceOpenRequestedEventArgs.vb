' Carries the identifier and display name of a device that is requested to open; a null name is
' stored as empty.
Namespace Shell

    Public NotInheritable Class SecurityPostureDeviceOpenRequestedEventArgs
        Inherits EventArgs

        Public Sub New(deviceId As Guid, deviceName As String)
            Me.DeviceId = deviceId
            Me.DeviceName = If(deviceName, String.Empty)
        End Sub

        Public ReadOnly Property DeviceId As Guid
        Public ReadOnly Property DeviceName As String

    End Class

End Namespace
