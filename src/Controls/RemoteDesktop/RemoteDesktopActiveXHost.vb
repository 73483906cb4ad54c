Imports System.ComponentModel
Imports System.Drawing
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace Controls.RemoteDesktop
''' <summary>
''' Represents a native Remote Desktop ActiveX control hosted in a standard Windows Forms control.
''' </summary>
Public NotInheritable Class RemoteDesktopActiveXHost
    Inherits UserControl

    Private Shared ReadOnly Logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()
    ''' <summary>
    ''' Ordered newest first, because ResolveRdpControlClsid takes the first ProgID that resolves to
    ''' a registered type.
    ''' </summary>
    Private Shared ReadOnly RdpProgIds As String() = {
        "MsTscAx.MsRdpClient12NotSafeForScripting",
        "MsTscAx.MsRdpClient11NotSafeForScripting",
        "MsTscAx.MsRdpClient10NotSafeForScripting",
        "MsTscAx.MsRdpClient9NotSafeForScripting",
        "MsTscAx.MsRdpClient8NotSafeForScripting",
        "MsTscAx.MsRdpClient7NotSafeForScripting",
        "MsTscAx.MsRdpClient6NotSafeForScripting",
        "MsTscAx.MsRdpClient5NotSafeForScripting",
        "MsTscAx.MsRdpClient4NotSafeForScripting",
        "MsTscAx.MsRdpClient3NotSafeForScripting",
        "MsTscAx.MsRdpClient2NotSafeForScripting",
        "MsTscAx.MsRdpClientNotSafeForScripting",
        "MsTscAx.MsTscAx.1",
        "MsTscAx.MsTscAx"
    }

    Private ReadOnly _rdpControl As GenericRdpAxHost
    Private ReadOnly _statusTimer As Timer
    Private _target As String = String.Empty
    Private _port As Integer = 3389
    ''' <summary>
    ''' -1 never matches a real state, so the first poll after Connect or Disconnect always reports
    ''' the state it reads, unless the session is still connecting.
    ''' </summary>
    Private _lastConnectedState As Integer = -1
    ''' <summary>
    ''' Set by Connect and cleared once the session connects or ends, so a poll that finds the
    ''' session disconnected before it ever connected is reported as a failed attempt.
    ''' </summary>
    Private _connectPending As Boolean
    Private _isControlCreated As Boolean
    Private _isDisposed As Boolean
    Private _desktopWidth As Integer = 1024
    Private _desktopHeight As Integer = 768

    ''' <summary>
    ''' Raised when the local Remote Desktop session status changes.
    ''' </summary>
    Public Event StatusChanged As EventHandler(Of RemoteDesktopStatusChangedEventArgs)

    ''' <summary>
    ''' Initializes a new instance of the Remote Desktop ActiveX host control.
    ''' </summary>
    Public Sub New()
        Me.Dock = DockStyle.Fill
        Me.BackColor = Color.Black
        Me.Margin = Padding.Empty
        Me.Padding = Padding.Empty
        Me.MinimumSize = Size.Empty

        Dim clsid = ResolveRdpControlClsid()
        If String.IsNullOrWhiteSpace(clsid) Then
            Throw New InvalidOperationException("The Microsoft Remote Desktop ActiveX control is not registered on this computer.")
        End If

        _rdpControl = New GenericRdpAxHost(clsid) With {
            .Dock = DockStyle.Fill,
            .Margin = Padding.Empty,
            .MinimumSize = Size.Empty
        }
        Me.Controls.Add(_rdpControl)

        _statusTimer = New Timer With {
            .Interval = 1000
        }
        AddHandler _statusTimer.Tick, AddressOf StatusTimer_Tick
    End Sub

    ''' <summary>
    ''' Gets a value indicating whether the embedded Remote Desktop session is connected.
    ''' </summary>
    Public ReadOnly Property IsConnected As Boolean
        Get
            ' A Connected value of 1 means connected. This class treats 2 as connecting and any
            ' other value as disconnected.
            Return (GetConnectedState() = 1)
        End Get
    End Property

    ''' <summary>
    ''' Connects the embedded Remote Desktop control to the supplied host and port.
    ''' </summary>
    ''' <param name="target">Remote host name, IP address, or DNS name. Port information must not be included here.</param>
    ''' <param name="port">TCP port used by the remote desktop service.</param>
    Public Sub Connect(target As String, port As Integer)
        Dim normalizedTarget = If(target, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(normalizedTarget) Then
            Throw New InvalidOperationException("A remote desktop target is required.")
        End If

        Dim normalizedPort = NormalizeRdpPort(port)
        EnsureControlCreated()

        ' An existing or in-progress session is torn down before the Server property is changed.
        If IsConnected OrElse GetConnectedState() = 2 Then
            Disconnect()
            ' The native Disconnect completes asynchronously, so messages are pumped until the
            ' session has left the connected and connecting states.
            Do While GetConnectedState() = 1 OrElse GetConnectedState() = 2
                System.Windows.Forms.Application.DoEvents()
            Loop
        End If

        ' _port must be assigned before ConfigureRdpDefaults, which reads it to set RDPPort.
        _target = normalizedTarget
        _port = normalizedPort
        ' Server uses the throwing setter, so a failed write aborts Connect before any connection
        ' attempt.
        SetProperty(_rdpControl.OcxObject, "Server", normalizedTarget)
        ConfigureRdpDefaults()
        ' The window shows its own connecting state, so no status is raised until the session
        ' connects, fails or ends.
        _connectPending = True
        InvokeMethod(_rdpControl.OcxObject, "Connect")
        ' The connection completes asynchronously, so the state is polled every second.
        _statusTimer.Start()
        ' Reports the current state at once instead of waiting up to one timer tick.
        UpdateStatusFromConnectedState()
    End Sub

    ''' <summary>
    ''' Disconnects the embedded Remote Desktop control when it is active.
    ''' </summary>
    Public Sub Disconnect()
        ' Dispose calls this before setting _isDisposed, so this guard only affects calls made
        ' after disposal.
        If _isDisposed Then
            Return
        End If

        If _rdpControl Is Nothing OrElse Not _isControlCreated Then
            Return
        End If

        ' Finally runs even when the native Disconnect throws, so polling always stops and
        ' "Disconnected." is always raised. The -1 reset makes the next poll report afresh.
        Try
            Dim connectedState = GetConnectedState()
            If connectedState = 1 OrElse connectedState = 2 Then
                InvokeMethod(_rdpControl.OcxObject, "Disconnect")
            End If
        Finally
            _statusTimer.Stop()
            _lastConnectedState = -1
            _connectPending = False
            RaiseStatus("Disconnected.", RemoteDesktopConnectionStatus.Disconnected)
        End Try
    End Sub

    ''' <summary>
    ''' Synchronizes the ActiveX host and Remote Desktop control to the supplied local desktop size.
    ''' </summary>
    ''' <param name="width">Client width in pixels.</param>
    ''' <param name="height">Client height in pixels.</param>
    Public Sub ResizeDesktop(width As Integer, height As Integer)
        ' Zero or negative sizes are ignored, so they never reach the control.
        If _isDisposed OrElse width <= 0 OrElse height <= 0 Then
            Return
        End If

        Dim desiredSize As New Size(width, height)
        ' Setting Size raises OnResize, which calls back into this method. The equality check
        ' stops that re-entry.
        If Me.Size <> desiredSize Then
            Me.Size = desiredSize
        End If

        If _rdpControl IsNot Nothing Then
            _rdpControl.Location = Point.Empty
            _rdpControl.Bounds = New Rectangle(0, 0, width, height)
            _rdpControl.Size = desiredSize
        End If

        _desktopWidth = Math.Max(1, width)
        _desktopHeight = Math.Max(1, height)

        ' Before the first Connect only the fields are updated. ConfigureRdpDefaults applies the
        ' size later.
        If _isControlCreated AndAlso _rdpControl.OcxObject IsNot Nothing Then
            Dim ocx = _rdpControl.OcxObject
            SetPropertyIfAvailable(ocx, "DesktopWidth", _desktopWidth)
            SetPropertyIfAvailable(ocx, "DesktopHeight", _desktopHeight)
            ApplySmartSizing(ocx)
            ' This step raises sizes below 320x240 to that minimum. Failures are only logged.
            TryUpdateSessionDisplaySettings(ocx, _desktopWidth, _desktopHeight)
            Me.PerformLayout()
            _rdpControl.Update()
            _rdpControl.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Detaches this control from its current parent container.
    ''' </summary>
    Public Sub DetachFromParent()
        If Me.Parent IsNot Nothing Then
            Dim currentParent = Me.Parent
            If currentParent IsNot Nothing Then
                currentParent.Controls.Remove(Me)
            End If
        End If
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            Try
                Disconnect()
            Catch ex As Exception
                Logger.Debug(ex, "Remote Desktop ActiveX disconnect failed during dispose. Target={0}", _target)
            End Try

            ' Set after Disconnect, because Disconnect returns immediately once this flag is true.
            _isDisposed = True
            If _statusTimer IsNot Nothing Then
                RemoveHandler _statusTimer.Tick, AddressOf StatusTimer_Tick
                _statusTimer.Dispose()
            End If
        End If

        MyBase.Dispose(disposing)
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)

        If _isDisposed Then
            Return
        End If

        ResizeDesktop(Me.ClientSize.Width, Me.ClientSize.Height)
    End Sub

    Private Sub EnsureControlCreated()
        If _isControlCreated Then
            Return
        End If

        ' Forces the ActiveX object to be instantiated. The flag is set only on success, so a
        ' failed creation is retried on the next Connect.
        _rdpControl.CreateControl()
        If _rdpControl.OcxObject Is Nothing Then
            Throw New InvalidOperationException("The Microsoft Remote Desktop ActiveX control could not be created.")
        End If

        _isControlCreated = True
    End Sub

    Private Sub ConfigureRdpDefaults()
        Dim ocx = _rdpControl.OcxObject
        ' Enforces a minimum of 320x240. For example, a 200x150 client area gives 320x240, while
        ' 1280x720 is kept as is.
        _desktopWidth = Math.Max(320, Me.ClientSize.Width)
        _desktopHeight = Math.Max(240, Me.ClientSize.Height)

        SetPropertyIfAvailable(ocx, "DesktopWidth", _desktopWidth)
        SetPropertyIfAvailable(ocx, "DesktopHeight", _desktopHeight)
        SetPropertyIfAvailable(ocx, "ColorDepth", 32)
        SetPropertyIfAvailable(ocx, "FullScreen", False)
        ApplySmartSizing(ocx)
        ' The port is written through AdvancedSettings2 only. If that object is unavailable the
        ' port is silently left unset.
        ConfigureRdpPort(ocx, _port)

        ' FullScreen is also cleared through SecuredSettings when that object exists.
        Dim securedSettings = GetPropertyValue(ocx, "SecuredSettings")
        If securedSettings IsNot Nothing Then
            SetPropertyIfAvailable(securedSettings, "FullScreen", False)
        End If
    End Sub

    ''' <summary>
    ''' Out-of-range values fall back to 3389. For example, 0 or 70000 becomes 3389, while 3390 is
    ''' kept.
    ''' </summary>
    Private Shared Function NormalizeRdpPort(port As Integer) As Integer
        If port >= 1 AndAlso port <= 65535 Then
            Return port
        End If

        Return 3389
    End Function

    Private Sub ConfigureRdpPort(ocx As Object, port As Integer)
        Dim advancedSettings = GetPropertyValue(ocx, "AdvancedSettings2")
        If advancedSettings IsNot Nothing Then
            SetPropertyIfAvailable(advancedSettings, "RDPPort", NormalizeRdpPort(port))
        End If
    End Sub

    Private Sub StatusTimer_Tick(sender As Object, e As EventArgs)
        UpdateStatusFromConnectedState()
    End Sub

    Private Sub UpdateStatusFromConnectedState()
        Dim connectedState = GetConnectedState()
        ' Only state changes raise an event, so the timer does not repeat the same status every
        ' second.
        If connectedState = _lastConnectedState Then
            Return
        End If

        _lastConnectedState = connectedState
        Select Case connectedState
            Case 1
                _connectPending = False
                RaiseStatus($"Connected to {_target}:{_port}.", RemoteDesktopConnectionStatus.Connected)
            Case 2
                ' Still connecting: nothing to report yet.
            Case Else
                ' Falling to disconnected before the session ever connected is a failed attempt.
                If _connectPending Then
                    _connectPending = False
                    RaiseStatus($"Remote Desktop could not connect to {_target}:{_port}.", RemoteDesktopConnectionStatus.Failed)
                Else
                    RaiseStatus("Disconnected.", RemoteDesktopConnectionStatus.Disconnected)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Every failure path returns 0, so errors are reported as disconnected rather than thrown.
    ''' </summary>
    Private Function GetConnectedState() As Integer
        If _rdpControl Is Nothing OrElse Not _isControlCreated OrElse _rdpControl.OcxObject Is Nothing Then
            Return 0
        End If

        Try
            Dim rawState = GetPropertyValue(_rdpControl.OcxObject, "Connected")
            If rawState Is Nothing Then
                Return 0
            End If

            Return Convert.ToInt32(rawState, CultureInfo.InvariantCulture)
        Catch ex As Exception
            Logger.Debug(ex, "Remote Desktop ActiveX connected-state query failed. Target={0}", _target)
            Return 0
        End Try
    End Function

    Private Sub RaiseStatus(statusText As String, status As RemoteDesktopConnectionStatus)
        RaiseEvent StatusChanged(Me, New RemoteDesktopStatusChangedEventArgs(statusText, status = RemoteDesktopConnectionStatus.Connected, status))
    End Sub

    ''' <summary>
    ''' Returns the GUID in braced "B" format for AxHost. Returns an empty string when no listed
    ''' ProgID is registered, and the constructor then throws.
    ''' </summary>
    Private Shared Function ResolveRdpControlClsid() As String
        For Each progId In RdpProgIds
            Dim controlType = Type.GetTypeFromProgID(progId, False)
            If controlType IsNot Nothing AndAlso controlType.GUID <> Guid.Empty Then
                Return controlType.GUID.ToString("B")
            End If
        Next

        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns Nothing for a null target or any failed read. Callers treat Nothing as "not
    ''' available".
    ''' </summary>
    Private Shared Function GetPropertyValue(target As Object, propertyName As String) As Object
        If target Is Nothing Then
            Return Nothing
        End If

        Try
            Return target.GetType().InvokeMember(propertyName, Reflection.BindingFlags.GetProperty Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public, Nothing, target, Nothing)
        Catch ex As Exception
            Logger.Debug(ex, "Remote Desktop ActiveX property read failed. Property={0}", propertyName)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike SetPropertyIfAvailable, this lets exceptions propagate to the caller.
    ''' </summary>
    Private Shared Sub SetProperty(target As Object, propertyName As String, value As Object)
        target.GetType().InvokeMember(propertyName, Reflection.BindingFlags.SetProperty Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public, Nothing, target, New Object() {value})
    End Sub

    Private Shared Sub SetPropertyIfAvailable(target As Object, propertyName As String, value As Object)
        If target Is Nothing Then
            Return
        End If

        Try
            SetProperty(target, propertyName, value)
        Catch ex As Exception
            Logger.Debug(ex, "Remote Desktop ActiveX property write failed. Property={0}", propertyName)
        End Try
    End Sub

    Private Shared Sub InvokeMethod(target As Object, methodName As String)
        target.GetType().InvokeMember(methodName, Reflection.BindingFlags.InvokeMethod Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public, Nothing, target, Nothing)
    End Sub

    Private Shared Sub InvokeMethod(target As Object, methodName As String, args As Object())
        target.GetType().InvokeMember(methodName, Reflection.BindingFlags.InvokeMethod Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public, Nothing, target, args)
    End Sub

    Private Shared Function TryInvokeMethod(target As Object, methodName As String, args As Object()) As Boolean
        If target Is Nothing Then
            Return False
        End If

        Try
            InvokeMethod(target, methodName, args)
            Return True
        Catch ex As Exception
            Logger.Debug(ex, "Remote Desktop ActiveX method invocation failed. Method={0}", methodName)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Applies the same settings on every AdvancedSettings object the control exposes. Objects that
    ''' cannot be read are skipped, and individual write failures are only logged.
    ''' </summary>
    Private Shared Sub ApplySmartSizing(ocx As Object)
        SetPropertyIfAvailable(ocx, "SmartSizing", True)

        Dim advancedSettingsNames As String() = {
            "AdvancedSettings", "AdvancedSettings2", "AdvancedSettings3", "AdvancedSettings4", "AdvancedSettings5",
            "AdvancedSettings6", "AdvancedSettings7", "AdvancedSettings8", "AdvancedSettings9", "AdvancedSettings10"
        }

        For Each advancedSettingsName In advancedSettingsNames
            Dim advancedSettings = GetPropertyValue(ocx, advancedSettingsName)
            If advancedSettings Is Nothing Then
                Continue For
            End If

            ' Enables CredSSP, credential prompting and clipboard redirection.
            SetPropertyIfAvailable(advancedSettings, "EnableCredSspSupport", True)
            SetPropertyIfAvailable(advancedSettings, "PromptForCredentials", True)
            SetPropertyIfAvailable(advancedSettings, "RedirectClipboard", True)
            SetPropertyIfAvailable(advancedSettings, "SmartSizing", True)
        Next
    End Sub

    ''' <summary>
    ''' Passes width and height twice, each raised to at least 320x240, followed by 0, 100 and 100.
    ''' For example, 800x100 is sent as 800, 240, 800, 240, 0, 100, 100.
    ''' </summary>
    Private Shared Sub TryUpdateSessionDisplaySettings(target As Object, width As Integer, height As Integer)
        Try
            target.GetType().InvokeMember(
                "UpdateSessionDisplaySettings",
                Reflection.BindingFlags.InvokeMethod Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public,
                Nothing,
                target,
                New Object() {
                    CUInt(Math.Max(320, width)),
                    CUInt(Math.Max(240, height)),
                    CUInt(Math.Max(320, width)),
                    CUInt(Math.Max(240, height)),
                    CUInt(0),
                    CUInt(100),
                    CUInt(100)
                })
        Catch ex As Exception
            Logger.Debug(ex, "Remote Desktop ActiveX display settings update failed. Width={0}; Height={1}", width, height)
        End Try
    End Sub

    ''' <summary>
    ''' Hosts whichever CLSID was resolved at runtime. OcxObject is Nothing until the control has
    ''' been created.
    ''' </summary>
    Private NotInheritable Class GenericRdpAxHost
        Inherits AxHost

        Public Sub New(clsid As String)
            MyBase.New(clsid)
        End Sub

        Public ReadOnly Property OcxObject As Object
            Get
                Return GetOcx()
            End Get
        End Property
    End Class
End Class

''' <summary>
''' The session states the host reports. Ready is the state before any connection attempt.
''' </summary>
Public Enum RemoteDesktopConnectionStatus
    Ready
    Connected
    Disconnected
    Failed
End Enum

''' <summary>
''' Provides data for Remote Desktop ActiveX status changes.
''' </summary>
Public NotInheritable Class RemoteDesktopStatusChangedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Initializes a new instance of the event arguments.
    ''' </summary>
    ''' <param name="statusText">Current status message.</param>
    ''' <param name="isConnected">Indicates whether the remote desktop session is connected.</param>
    ''' <param name="status">The session state the status text describes.</param>
    Public Sub New(statusText As String, isConnected As Boolean, Optional status As RemoteDesktopConnectionStatus = RemoteDesktopConnectionStatus.Ready)
        ' A null status text is stored as an empty string, so StatusText is never Nothing.
        _StatusText = If(statusText, String.Empty)
        _IsConnected = isConnected
        _Status = status
    End Sub

    ''' <summary>
    ''' Gets the current Remote Desktop ActiveX status message.
    ''' </summary>
    Public ReadOnly Property StatusText As String

    ''' <summary>
    ''' Gets a value indicating whether the remote desktop session is connected.
    ''' </summary>
    Public ReadOnly Property IsConnected As Boolean

    ''' <summary>
    ''' Gets the session state the status text describes.
    ''' </summary>
    Public ReadOnly Property Status As RemoteDesktopConnectionStatus

    ''' <summary>
    ''' Gets the status text, under the name the Device Window reads for a failure message.
    ''' </summary>
    Public ReadOnly Property Message As String
        Get
            Return StatusText
        End Get
    End Property
End Class
End Namespace
