''' <summary>The patch bay: links set and saved through the server, and input changes driving outputs.</summary>
Public Class PatchBayTests

    ''' <summary>
    ''' Both ends of the link are on the DaqBoard device, so each link wires one board line to
    ''' another.
    ''' </summary>
    Private Shared Function Link(line1 As Integer, line2 As Integer, direction As PatchBayLink.DirectionEnum) As PatchBayLink
        Return New PatchBayLink With {.Device1Reference = DaqBoard.Ref, .Line1Reference = line1, .Device2Reference = DaqBoard.Ref, .Line2Reference = line2, .Direction = direction}
    End Function

    ''' <summary>
    ''' Serializes the links as a patch bay element; TestServer writes it as extra XML ahead of the
    ''' devices in the configuration file.
    ''' </summary>
    Private Shared Function LinksXml(ParamArray links As PatchBayLink()) As String
        Return New PatchBay With {.Links = links.ToList()}.ToXElement().ToString()
    End Function

    <Fact>
    Public Sub LinkSetThroughServerDrivesOutputAndIsSavedAndReadBack()
        Dim profile As String
        Using ts As New TestServer(DaqBoard.DeviceXml())
            profile = ts.ConfigFile
            Dim c = ts.Connect()
            ' The configuration is set through a duplex channel of its own, while c stays the
            ' connection used to read lines.
            Dim config = WcfJobTests.Channel(ts, New Connection("config"))
            Assert.Equal(HardwareReturnCodeEnum.OK, config.SetPatchBayConfiguration(New PatchBay With {.Links = {Link(1, 9, PatchBayLink.DirectionEnum.OneWay)}.ToList()}))
            Dim got As PatchBay = Nothing
            ' GetPatchBayConfiguration fills got through its ByRef argument.
            config.GetPatchBayConfiguration(got)
            Assert.Equal(9, got.Links.Single().Line2Reference)

            ' Turning input 1 on drives the link's source line, 1.
            DaqBoard.SetInputs(1)
            ' WaitForLine follows the server's line state; the next check reads the board's output
            ' itself.
            Assert.True(DaqBoard.WaitForLine(c, 9, HardwareLineStateEnum.Set))
            Assert.True(TestServer.WaitFor(Function() DaqBoard.OutputIsOn(9)))
        End Using

        ' A server started on the saved file has the link again.
        Using server As New HardwareServer()
            ' The profiles environment variable set by TestServer still names the same root, so
            ' profile "test" loads the file the first server saved.
            Assert.True(server.StartServer("test"))
            Dim got As PatchBay = Nothing
            server.GetPatchBayConfiguration(got)
            Dim saved = got.Links.Single()
            ' Comparing two arrays checks device, source line and target line in one assertion.
            Assert.Equal({DaqBoard.Ref, 1, 9}, {saved.Device2Reference, saved.Line1Reference, saved.Line2Reference})
            server.StopServer()
        End Using
    End Sub

    <Fact>
    Public Sub EachDirectionDrivesItsOutput()
        Dim links = LinksXml(Link(1, 9, PatchBayLink.DirectionEnum.OneWay), Link(1, 10, PatchBayLink.DirectionEnum.OneWayInverted),
                             Link(1, 11, PatchBayLink.DirectionEnum.OneWayPulse), Link(1, 12, PatchBayLink.DirectionEnum.OneWayToggle),
                             Link(13, 14, PatchBayLink.DirectionEnum.TwoWay))
        Using ts As New TestServer(DaqBoard.DeviceXml(), links)
            Dim c = ts.Connect()
            DaqBoard.SetInputs(1)
            Assert.True(DaqBoard.WaitForLine(c, 9, HardwareLineStateEnum.Set))
            Assert.Equal({HardwareLineStateEnum.Clear, HardwareLineStateEnum.Pulse, HardwareLineStateEnum.Set},
                         {c.GetLineState(DaqBoard.Ref, 10), c.GetLineState(DaqBoard.Ref, 11), c.GetLineState(DaqBoard.Ref, 12)})

            DaqBoard.SetInputs(0)
            Assert.True(DaqBoard.WaitForLine(c, 9, HardwareLineStateEnum.Clear))
            Assert.Equal({HardwareLineStateEnum.Set, HardwareLineStateEnum.Set}, {c.GetLineState(DaqBoard.Ref, 10), c.GetLineState(DaqBoard.Ref, 12)})
            ' The patched pulse lasts one second.
            Assert.True(DaqBoard.WaitForLine(c, 11, HardwareLineStateEnum.Clear))

            DaqBoard.SetInputs(1)
            Assert.True(DaqBoard.WaitForLine(c, 9, HardwareLineStateEnum.Set))
            Assert.Equal(HardwareLineStateEnum.Clear, c.GetLineState(DaqBoard.Ref, 12))

            ' A two-way link works from either side.
            c.SetHardwareLine(DaqBoard.Ref, 13, HardwareLineStateEnum.Set, TimeSpan.Zero)
            Assert.True(DaqBoard.WaitForLine(c, 14, HardwareLineStateEnum.Set))
            c.SetHardwareLine(DaqBoard.Ref, 14, HardwareLineStateEnum.Clear, TimeSpan.Zero)
            Assert.True(DaqBoard.WaitForLine(c, 13, HardwareLineStateEnum.Clear))
        End Using
    End Sub

    <Fact>
    Public Sub ConstrainedLinkActsOnlyWhileItsActivationLineIsSet()
        Dim constrained = Link(1, 9, PatchBayLink.DirectionEnum.OneWay)
        constrained.ActivationType = PatchBayLink.ActivationTypeEnum.Constrained
        constrained.ActivationDeviceIndex = DaqBoard.Ref
        constrained.ActivationLineNumber = 2
        Using ts As New TestServer(DaqBoard.DeviceXml(), LinksXml(constrained, Link(1, 10, PatchBayLink.DirectionEnum.OneWay)))
            Dim c = ts.Connect()
            DaqBoard.SetInputs(1)
            Assert.True(DaqBoard.WaitForLine(c, 10, HardwareLineStateEnum.Set))
            Assert.Equal(HardwareLineStateEnum.Clear, c.GetLineState(DaqBoard.Ref, 9))

            DaqBoard.SetInputs(2)
            Assert.True(DaqBoard.WaitForLine(c, 10, HardwareLineStateEnum.Clear))
            DaqBoard.SetInputs(3)
            Assert.True(DaqBoard.WaitForLine(c, 9, HardwareLineStateEnum.Set))
        End Using
    End Sub

End Class
