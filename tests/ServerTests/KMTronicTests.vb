Imports System.Net
Imports System.Text
Imports System.Threading

''' <summary>The KMTronic relay board (type 6) through the started server.</summary>
Public Class KMTronicTests

    ''' <summary>
    ''' Over LAN the device reads the relays back once ("FF0000", answered with a digit per relay)
    ''' and writes them all at once ("FFE0" and the relay bits in hex).
    ''' </summary>
    <Fact>
    Public Sub LanBoardIsReadBackAndWritten()
        ' A free port for the device to send from; the answering thread replies to whatever
        ' endpoint a datagram came from.
        Dim sourcePort = FreeUdpPort()
        Using board = Peer()
            Dim writes As New Concurrent.ConcurrentQueue(Of String)
            ' Acts as the board: the read-back request gets eight digits with only the first set
            ' to 1, and every other datagram is queued as a write; the loop ends when Receive
            ' throws, and IsBackground keeps the thread from holding the process open.
            Dim answering As New Thread(Sub()
                                            Try
                                                Do
                                                    Dim from As New IPEndPoint(IPAddress.Any, 0)
                                                    Dim text = Encoding.ASCII.GetString(board.Receive(from))
                                                    If text = "FF0000" Then
                                                        board.Send(Encoding.ASCII.GetBytes("10000000"), 8, from)
                                                    Else
                                                        writes.Enqueue(text)
                                                    End If
                                                Loop
                                            Catch
                                            End Try
                                        End Sub) With {.IsBackground = True}
            answering.Start()
            Dim params = $"<deviceType>1</deviceType><portName></portName><lanIpAddress>127.0.0.1</lanIpAddress><lanUdpSourcePort>{sourcePort}</lanUdpSourcePort><lanUdpDestinationPort>{Port(board)}</lanUdpDestinationPort>"
            Using ts As New TestServer(DeviceXml(6, 500, params))
                Dim c = ts.Connect()
                Assert.True(TestServer.WaitFor(Function() c.GetLineIsOn(500, 1)))
                Assert.Equal(HardwareReturnCodeEnum.OK, c.SetHardwareLine(500, 3, HardwareLineStateEnum.Set, TimeSpan.Zero))
                Assert.True(TestServer.WaitFor(Function() writes.Contains("FFE005")))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SerialBoardThatFailsToOpenIsNotLoggedAsOpened()
        ' A serial configuration whose port name cannot be opened.
        Using ts As New TestServer(DeviceXml(6, 500, "<deviceType>0</deviceType><portName>/nonexistent/tty</portName><lanIpAddress>127.0.0.1</lanIpAddress><lanUdpSourcePort>0</lanUdpSourcePort><lanUdpDestinationPort>0</lanUdpDestinationPort>"))
            Dim c = ts.Connect()
            Dim log = c.AdminQueryStateObject(HardwareShared.AdminPassword).ServerEvents.Select(Function(e) e.EventText).ToList
            ' The failure is logged, and no "Device opened" entry is logged for the device.
            Assert.Contains(log, Function(t) t.StartsWith("Failed to open KMTronic USB device"))
            Assert.DoesNotContain(log, Function(t) t.EndsWith("Device opened"))
        End Using
    End Sub

End Class
