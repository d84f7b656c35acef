Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>The virtual network device (type 4), configured, opened and driven through the started server.</summary>
Public Class VirtualNetworkDeviceTests

    ''' <summary>
    ''' One Read may return fewer bytes than asked, so this loops until length bytes have arrived or
    ''' the peer closes (Read returns 0). Only the bytes received are decoded, so an early close
    ''' gives shorter text, and the stream's ReadTimeout makes a silent peer throw.
    ''' </summary>
    Private Shared Function ReadText(stream As NetworkStream, length As Integer) As String
        ' VB array bounds are upper indexes, so length - 1 gives exactly length bytes.
        Dim buffer(length - 1) As Byte
        Dim count = 0
        Do While count < length
            Dim n = stream.Read(buffer, count, length - count)
            If n = 0 Then Exit Do
            count += n
        Loop
        Return Encoding.UTF8.GetString(buffer, 0, count)
    End Function

    <Fact>
    Public Sub TextOverTcpAndUdpSetsInputsAndOutputWritesAreSent()
        Dim tcpPort = TestServer.FreePort()
        Dim udpPort = FreeUdpPort()
        ' target receives what the device sends over UDP, and its port is written as the device's
        ' udpSendPort.
        Using target = Peer()
            ' The on-connect command is URL-encoded; %0D is the carriage return that the later
            ' read expects after HELLO.
            Dim params = $"<tcpListenEnabled>true</tcpListenEnabled><tcpListenPort>{tcpPort}</tcpListenPort>" &
                $"<udpListenEnabled>true</udpListenEnabled><udpListenPort>{udpPort}</udpListenPort>" &
                $"<udpSendEnabled>true</udpSendEnabled><udpSendAddress>127.0.0.1</udpSendAddress><udpSendPort>{Port(target)}</udpSendPort>" &
                "<sendCommandOnConnect>true</sendCommandOnConnect><onConnectCommand>HELLO%0D</onConnectCommand>"
            Using ts As New TestServer(DeviceXml(4, 300, params))
                Dim c = ts.Connect()
                Dim watch As New LineWatch(c, 300, 1)
                Using tcp As New TcpClient("127.0.0.1", tcpPort)
                    Dim stream = tcp.GetStream()
                    stream.ReadTimeout = 5000
                    ' Six bytes: HELLO plus the carriage return, sent as soon as the TCP client
                    ' connects.
                    Assert.Equal("HELLO" & vbCr, ReadText(stream, 6))

                    ' A command split over two writes counts once its terminator arrives.
                    stream.Write(Encoding.UTF8.GetBytes("ON"), 0, 2)
                    stream.Write(Encoding.UTF8.GetBytes(" 1" & vbCr), 0, 3)
                    Assert.True(watch.Saw(300, 1, True))
                    ' A datagram ends its command without a terminator.
                    Dim off = Encoding.UTF8.GetBytes("OFF 1")
                    ' The datagram goes to the device's UDP listen port.
                    target.Send(off, off.Length, "127.0.0.1", udpPort)
                    Assert.True(watch.Saw(300, 1, False))

                    Assert.Equal(HardwareReturnCodeEnum.OK, c.SetHardwareLine(300, 17, HardwareLineStateEnum.Set, TimeSpan.Zero))
                    Assert.Equal("ON 17" & vbCr, ReadText(stream, 6))
                    Assert.Equal("ON 17" & vbCr, Encoding.UTF8.GetString(target.Receive(Nothing)))
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Advanced matching, with the device's parameters written by the device itself as the
    ''' configuration tools save them: each line's own URL-encoded commands, in force only within the
    ''' line's times.
    ''' </summary>
    <Fact>
    Public Sub AdvancedCommandsCountOnlyWithinTheirLinesTimes()
        Dim udpPort = FreeUdpPort()
        ' Terminator %0A is a line feed, the separator used between the three commands in the
        ' datagram.
        Dim dev As New VirtualNetworkDevice With {.UdpListenEnabled = True, .UdpListenPort = udpPort, .Terminator = "%0A",
            .StringMatchMode = VirtualNetworkDevice.StringMatchEnum.Advanced}
        Dim today = Date.Now.DayOfWeek
        Dim allDay = Function(day As DayOfWeek) New VNDLineTime With {.DayOfWeek = day, .StartTime = TimeSpan.Zero, .EndTime = New TimeSpan(0, 23, 59, 59, 999)}
        For Each li In dev.Lines.Take(3)
            li.LineCommand.OnCommand = $"GO%20{li.LineIndex}"
        Next
        dev.LineCommands(0).TimeType = VNDLineCommand.LineTimeEnum.Specific
        dev.LineCommands(0).Times.Add(allDay(CType((CInt(today) + 1) Mod 7, DayOfWeek)))
        dev.LineCommands(1).TimeType = VNDLineCommand.LineTimeEnum.Specific
        dev.LineCommands(1).Times.Add(allDay(today))
        dev.LineCommands(2).TimeType = VNDLineCommand.LineTimeEnum.Never

        ' The device writes its own parameters element; joining its child nodes gives the inner
        ' XML for additionalParameters.
        Using ts As New TestServer(DeviceXml(4, 300, String.Concat(dev.GetAdditionalParametersXml().Nodes())))
            Dim c = ts.Connect()
            Dim watch As New LineWatch(c, 300, 1, 2, 3)
            Using udp = Peer()
                Dim data = Encoding.UTF8.GetBytes("GO 1" & vbLf & "GO 2" & vbLf & "GO 3")
                udp.Send(data, data.Length, "127.0.0.1", udpPort)
            End Using
            Assert.True(watch.Saw(300, 2, True))
            Assert.False(watch.SawAny(300, 1))
            Assert.False(watch.SawAny(300, 3))
        End Using
    End Sub

    ''' <summary>The terminator and on-connect command tell bound views of a change, as the other settings do.</summary>
    <Fact>
    Public Sub TerminatorAndOnConnectCommandNotifyChanges()
        Dim dev As New VirtualNetworkDevice
        Dim changed As New List(Of String)
        ' Names are recorded in the order they are raised.
        AddHandler dev.PropertyChanged, Sub(sender, e) changed.Add(e.PropertyName)
        dev.Terminator = "%0A"
        dev.OnConnectCommand = "HELLO%0D"
        ' Requires exactly these two notifications, in this order, and no others.
        Assert.Equal({"Terminator", "OnConnectCommand"}, changed)
    End Sub

End Class
