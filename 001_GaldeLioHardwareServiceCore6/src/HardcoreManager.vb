Imports Microsoft.AspNet.SignalR

''' <summary>
''' The SignalR hub of HTTP clients. A client is known by its connection id; subscribing to a
''' device joins the group named by its reference, to which the server pushes that device's events.
''' </summary>
Public Class HardcoreManager
    Inherits Hub

    ''' <summary>
    ''' The remote address comes from the OWIN request environment. When that entry is missing, the
    ''' loopback text is used instead.
    ''' </summary>
    Private ReadOnly Property ClientAddress As String
        Get
            Dim address As Object = Nothing
            Context.Request.Environment.TryGetValue("server.RemoteIpAddress", address)
            Return If(CStr(address), "127.0.0.1")
        End Get
    End Property

    Public Function RegisterHttp(registrationKey As String) As ClientRegistrationResult
        ' The SignalR connection id fills both identifier arguments, and it is the id the other
        ' hub methods pass.
        Return HardwareServer.Instance.RegisterHttp(registrationKey, Context.ConnectionId, Context.ConnectionId, ClientAddress)
    End Function

    Public Function UnregisterHttp() As HardwareReturnCodeEnum
        Return HardwareServer.Instance.UnregisterHttp(Context.ConnectionId)
    End Function

    Public Function SubscribeHttp(deviceReference As Integer) As HardwareReturnCodeEnum
        Dim result = HardwareServer.Instance.SubscribeHttp(Context.ConnectionId, deviceReference)
        ' The group is joined only on OK and is named by the reference's invariant text: 403 gives
        ' "403". Wait blocks until the join completes, so pushes can reach the client once this
        ' call returns.
        If result = HardwareReturnCodeEnum.OK Then Groups.Add(Context.ConnectionId, deviceReference.ToInvariantString()).Wait()
        Return result
    End Function

    Public Function UnsubscribeHttp(deviceReference As Integer) As HardwareReturnCodeEnum
        Dim result = HardwareServer.Instance.UnsubscribeHttp(Context.ConnectionId, deviceReference)
        ' The client leaves the group whatever the result, so pushes stop even when the server
        ' reports an error.
        Groups.Remove(Context.ConnectionId, deviceReference.ToInvariantString()).Wait()
        Return result
    End Function

    Public Function SetHardwareLineHttp(deviceReference As Integer, lineIndex As Integer, newState As HardwareLineStateEnum, pulseDurationSeconds As Double) As HardwareReturnCodeEnum
        ' Seconds become a TimeSpan, so 0.5 gives 500 ms.
        Return HardwareServer.Instance.SetHardwareLineHttp(Context.ConnectionId, deviceReference, lineIndex, newState, TimeSpan.FromSeconds(pulseDurationSeconds))
    End Function

    Public Function GetLineStateHttp(deviceReference As Integer, lineIndex As Integer) As HardwareLineStateEnum
        Return HardwareServer.Instance.GetLineStateHttp(Context.ConnectionId, deviceReference, lineIndex)
    End Function

    Public Function Ping(clientHandle As UInteger) As HardwareReturnCodeEnum
        ' Ping is keyed by the client handle, not by the connection id.
        Return HardwareServer.Instance.Ping(clientHandle)
    End Function

    Public Overrides Function OnDisconnected(stopCalled As Boolean) As Task
        ' This runs on every disconnect, and its result is ignored, so a client that never called
        ' UnregisterHttp is still unregistered.
        HardwareServer.Instance.UnregisterHttp(Context.ConnectionId)
        Return MyBase.OnDisconnected(stopCalled)
    End Function
End Class
