' Exposes the admin protocol's group package install/uninstall commands and the monitor list, get,
' create, update and delete commands as async calls on the connection. Each method calls
' EnsureAuthenticated, builds a request DTO, and sends it under a fixed command name through
' SendRequestWithTimeoutAsync. An unsuccessful response becomes an InvalidOperationException. A
' successful one has its PayloadJson deserialized into the command's own response DTO. Package
' actions pass UploadRequestTimeoutSeconds as the timeout, while every monitor command passes 5.
Option Strict On
Option Explicit On

Imports System.Net.Sockets
Imports System.Threading
Imports Alverix.Protocol
Imports Alverix.Protocol.Admin

Namespace Services
Partial Public Class StudioAdminConnection
    Implements IDisposable

    ''' <summary>
    ''' A Nothing request is replaced by a new default GroupPackageActionRequestDto, so the command
    ''' is always sent with a payload object.
    ''' </summary>
    Public Async Function InstallGroupPackageAsync(request As GroupPackageActionRequestDto, cancellationToken As CancellationToken) As Task(Of GroupPackageActionResponseDto)
        EnsureAuthenticated()
        Dim response = Await SendRequestWithTimeoutAsync("Group.Package.Install", If(request, New GroupPackageActionRequestDto()), cancellationToken, UploadRequestTimeoutSeconds)
        ' The exception text is the server Message unless it is Nothing, empty or whitespace. In
        ' that case ErrorCode is used, so a Message of "  " with an ErrorCode of "X" yields "X".
        If Not response.Success Then Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
        Return JsonProtocolSerializer.DeserializeObject(Of GroupPackageActionResponseDto)(response.PayloadJson)
    End Function

    ''' <summary>
    ''' Matches the install call in request handling, timeout, error mapping and response type, and
    ''' differs only in the command name.
    ''' </summary>
    Public Async Function UninstallGroupPackageAsync(request As GroupPackageActionRequestDto, cancellationToken As CancellationToken) As Task(Of GroupPackageActionResponseDto)
        EnsureAuthenticated()
        Dim response = Await SendRequestWithTimeoutAsync("Group.Package.Uninstall", If(request, New GroupPackageActionRequestDto()), cancellationToken, UploadRequestTimeoutSeconds)
        If Not response.Success Then Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
        Return JsonProtocolSerializer.DeserializeObject(Of GroupPackageActionResponseDto)(response.PayloadJson)
    End Function

    ''' <summary>
    ''' includeDisabled defaults to True, so callers receive disabled monitors unless they pass
    ''' False explicitly.
    ''' </summary>
    Public Async Function GetMonitorListAsync(cancellationToken As CancellationToken, Optional includeDisabled As Boolean = True) As Task(Of MonitorListResponseDto)
        EnsureAuthenticated()
        Dim response = Await SendRequestWithTimeoutAsync("Monitor.List", New MonitorListRequestDto() With {.IncludeDisabled = includeDisabled}, cancellationToken, 5)
        If Not response.Success Then Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
        Return JsonProtocolSerializer.DeserializeObject(Of MonitorListResponseDto)(response.PayloadJson)
    End Function

    ''' <summary>
    ''' The monitorId is copied into the request as given, and Guid.Empty is not rejected here.
    ''' </summary>
    Public Async Function GetMonitorAsync(monitorId As Guid, cancellationToken As CancellationToken) As Task(Of MonitorGetResponseDto)
        EnsureAuthenticated()
        Dim response = Await SendRequestWithTimeoutAsync("Monitor.Get", New MonitorGetRequestDto() With {.MonitorId = monitorId}, cancellationToken, 5)
        If Not response.Success Then Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
        Return JsonProtocolSerializer.DeserializeObject(Of MonitorGetResponseDto)(response.PayloadJson)
    End Function

    ''' <summary>
    ''' Unlike the package calls, a Nothing monitor is not replaced with a default and is placed
    ''' into the request unchanged.
    ''' </summary>
    Public Async Function CreateMonitorAsync(monitor As MonitorTargetMutationDto, cancellationToken As CancellationToken) As Task(Of MonitorCreateResponseDto)
        EnsureAuthenticated()
        Dim response = Await SendRequestWithTimeoutAsync("Monitor.Create", New MonitorCreateRequestDto() With {.Monitor = monitor}, cancellationToken, 5)
        If Not response.Success Then Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
        Return JsonProtocolSerializer.DeserializeObject(Of MonitorCreateResponseDto)(response.PayloadJson)
    End Function

    ''' <summary>
    ''' The monitor and monitorId go into the request as given. A Nothing reason is turned into
    ''' String.Empty, so Reason is never sent as null.
    ''' </summary>
    Public Async Function UpdateMonitorAsync(monitorId As Guid, monitor As MonitorTargetMutationDto, cancellationToken As CancellationToken, Optional reason As String = "") As Task(Of MonitorUpdateResponseDto)
        EnsureAuthenticated()
        Dim response = Await SendRequestWithTimeoutAsync("Monitor.Update", New MonitorUpdateRequestDto() With {.MonitorId = monitorId, .Monitor = monitor, .Reason = If(reason, String.Empty)}, cancellationToken, 5)
        If Not response.Success Then Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
        Return JsonProtocolSerializer.DeserializeObject(Of MonitorUpdateResponseDto)(response.PayloadJson)
    End Function

    ''' <summary>
    ''' Uses the same reason handling as the update call, converting Nothing to String.Empty. The
    ''' monitor is identified only by its Guid.
    ''' </summary>
    Public Async Function DeleteMonitorAsync(monitorId As Guid, cancellationToken As CancellationToken, Optional reason As String = "") As Task(Of MonitorDeleteResponseDto)
        EnsureAuthenticated()
        Dim response = Await SendRequestWithTimeoutAsync("Monitor.Delete", New MonitorDeleteRequestDto() With {.MonitorId = monitorId, .Reason = If(reason, String.Empty)}, cancellationToken, 5)
        If Not response.Success Then Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(response.Message), response.ErrorCode, response.Message))
        ' The deserialized delete response is returned as is, with no check that it refers to the
        ' requested monitorId.
        Return JsonProtocolSerializer.DeserializeObject(Of MonitorDeleteResponseDto)(response.PayloadJson)
    End Function

End Class

End Namespace
