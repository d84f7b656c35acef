Imports System.Net
Imports System.Text

''' <summary>
''' The AEQ send GPI (type 9) and receive GPO (type 8) devices through the started server. Both use
''' the fixed UDP port 2001, so each test holds it only briefly.
''' </summary>
Public Class AeqTests

    Private Shared Function Gpi(line As Byte, isOn As Boolean) As Byte()
        Return Encoding.ASCII.GetBytes("AEQ_RUN:").Concat({line, CByte(If(isOn, 1, 0))}).ToArray
    End Function

    ''' <summary>Two writes in one pass of the server (latency 1 s) send one datagram each, not the first one again.</summary>
    <Fact>
    Public Sub LineWritesReachTheConsoleOncePerWrite()
        Using console = Peer(2001)
            Using ts As New TestServer(DeviceXml(9, 900, "<aeqIpAddress>127.0.0.1</aeqIpAddress>"), "<latency>1000</latency>")
                Dim c = ts.Connect()
                Assert.Equal(HardwareReturnCodeEnum.OK, c.SetHardwareLine(900, 1, HardwareLineStateEnum.Set, TimeSpan.Zero))
                Assert.Equal(HardwareReturnCodeEnum.OK, c.SetHardwareLine(900, 2, HardwareLineStateEnum.Set, TimeSpan.Zero))
                Dim received As New List(Of String)
                ' Whatever arrives until 2.5 s pass without a datagram (Mono does not always honour ReceiveTimeout).
                Do While console.Client.Poll(2500000, Net.Sockets.SelectMode.SelectRead)
                    received.Add(BitConverter.ToString(console.Receive(Nothing)))
                Loop
                Assert.Equal({BitConverter.ToString(Gpi(1, True)), BitConverter.ToString(Gpi(2, True))}, received)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ConsoleDatagramSetsTheInputLine()
        Using ts As New TestServer(DeviceXml(8, 800, ""), "<udpBindAddress>127.0.0.1</udpBindAddress>")
            Dim c = ts.Connect()
            Dim watch As New LineWatch(c, 800, 7)
            Using console = Peer()
                console.Send(Gpi(7, True), 10, "127.0.0.1", 2001)
            End Using
            Assert.True(watch.Saw(800, 7, True))
        End Using
    End Sub

    ''' <summary>With both devices in one server, the receive device still gets the datagrams sent to port 2001.</summary>
    <Fact>
    Public Sub SendAndReceiveDevicesWorkSideBySide()
        Using ts As New TestServer(DeviceXml(8, 800, "") & DeviceXml(9, 900, "<aeqIpAddress>127.0.0.1</aeqIpAddress>"), "<udpBindAddress>127.0.0.1</udpBindAddress>")
            Dim c = ts.Connect()
            Dim watch As New LineWatch(c, 800, 5)
            Assert.True(TestServer.WaitFor(Function() c.SetHardwareLine(900, 5, HardwareLineStateEnum.Set, TimeSpan.Zero) = HardwareReturnCodeEnum.OK))
            Assert.True(watch.Saw(800, 5, True))
        End Using
    End Sub

End Class
