Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets

''' <summary>What the network device tests share: device XML, a line-event watch and free UDP ports.</summary>
Friend Module NetDeviceTestParts

    ''' <summary>
    ''' Builds one device element for the configuration file. The handle is always -1 and
    ''' availability always 1. parameters is inserted as raw XML, so it must already be well-formed
    ''' element content; an empty string gives an empty additionalParameters element.
    ''' </summary>
    Friend Function DeviceXml(type As Integer, reference As Integer, parameters As String) As String
        Return $"<device><deviceType>{type}</deviceType><deviceHandle>-1</deviceHandle><deviceReference>{reference}</deviceReference><description>device {reference}</description><availability>1</availability><additionalParameters>{parameters}</additionalParameters></device>"
    End Function

    ''' <summary>
    ''' Binding to port 0 lets the system pick an unused UDP port, which is read back before the
    ''' Using releases the socket. The port is only likely to stay free until the caller binds it.
    ''' </summary>
    Friend Function FreeUdpPort() As Integer
        Using udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Return CType(udp.Client.LocalEndPoint, IPEndPoint).Port
        End Using
    End Function

    ''' <summary>A socket standing in for the far end, bound on 127.0.0.1.</summary>
    Friend Function Peer(Optional port As Integer = 0) As UdpClient
        Dim udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, port))
        ' With a five-second receive timeout, Receive throws instead of blocking the test forever
        ' when an expected datagram never arrives.
        udp.Client.ReceiveTimeout = 5000
        Return udp
    End Function

    Friend Function Port(udp As UdpClient) As Integer
        Return CType(udp.Client.LocalEndPoint, IPEndPoint).Port
    End Function

End Module

''' <summary>Subscribes a connection to lines and keeps the events that reach it.</summary>
Friend Class LineWatch
    Private ReadOnly _Events As New ConcurrentQueue(Of HardwareEvent)

    ''' <summary>
    ''' The handler is attached before any subscription is made, so events raised as soon as a line
    ''' is subscribed are still kept. Any line whose subscription does not return OK fails the test
    ''' here.
    ''' </summary>
    Public Sub New(c As Connection, device As Integer, ParamArray lines As Integer())
        AddHandler c.OnHardwareEvents, Sub(s, e)
                                           For Each ev In e.Events
                                               _Events.Enqueue(ev)
                                           Next
                                       End Sub
        For Each l In lines
            Assert.Equal(HardwareReturnCodeEnum.OK, c.Subscribe(device, l))
        Next
    End Sub

    ''' <summary>
    ''' Polls through TestServer.WaitFor, up to its default five seconds, until a kept event matches
    ''' device, line and on-state. Events are never removed, so a match from earlier in the test
    ''' also counts.
    ''' </summary>
    Public Function Saw(device As Integer, line As Integer, isOn As Boolean) As Boolean
        Return TestServer.WaitFor(Function() _Events.Any(Function(e) e.ServiceDeviceIndex = device AndAlso e.DeviceLineIndex = line AndAlso e.IsOn = isOn))
    End Function

    ''' <summary>
    ''' Checks once without waiting, so False only means no such event has arrived yet; the tests
    ''' call it after a waiting check has passed.
    ''' </summary>
    Public Function SawAny(device As Integer, line As Integer) As Boolean
        Return _Events.Any(Function(e) e.ServiceDeviceIndex = device AndAlso e.DeviceLineIndex = line)
    End Function
End Class
