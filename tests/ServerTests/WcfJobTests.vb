Imports System.ServiceModel

''' <summary>
''' The server's WCF jobs, each tried through Connection (or a duplex channel, as the configuration
''' tools make one) against the real server over net.tcp on 127.0.0.1.
''' </summary>
Public Class WcfJobTests

    ''' <summary>A Virtual Network device; each character of lineTypes is a line (1 = input, 2 = output).</summary>
    Friend Shared Function Vnd(reference As Integer, lineTypes As String, Optional availability As Integer = 1) As String
        Dim lines = String.Concat(lineTypes.Select(Function(t, i) $"<hardwareLine><lineIndex>{i + 1}</lineIndex><lineType>{t}</lineType><description>L{i + 1}</description></hardwareLine>"))
        ' availability is written as given, so 0 configures a device that is not enabled.
        Return $"<device><deviceType>4</deviceType><deviceHandle>-1</deviceHandle><deviceReference>{reference}</deviceReference><description>VND {reference}</description><availability>{availability}</availability><additionalParameters /><hardwareLines>{lines}</hardwareLines></device>"
    End Function

    ''' <summary>A duplex channel of its own, as the configuration tools open one; callback receives its callbacks.</summary>
    Friend Shared Function Channel(ts As TestServer, callback As Object) As IHardwareServer
        ' The address uses the test server's own net.tcp port.
        Dim address As New EndpointAddress($"net.tcp://127.0.0.1:{ts.Port}/GaldeLio.HardwareService5")
        ' The binding has no security and has reliable sessions on. The callback object receives
        ' the server's calls to this channel.
        Dim server = New DuplexChannelFactory(Of IHardwareServer)(callback, New NetTcpBinding(SecurityMode.None, True), address).CreateChannel()
        ' Adding the channel to ts.Channels makes TestServer.Dispose abort it.
        ts.Channels.Add(CType(server, ICommunicationObject))
        Return server
    End Function

    ''' <summary>Collects the events a connection receives.</summary>
    Friend Shared Function Events(c As Connection) As List(Of HardwareEvent)
        ' Events arrive on another thread. The list is locked on itself here and in Has, so any
        ' other reader must lock it too.
        Dim received As New List(Of HardwareEvent)
        AddHandler c.OnHardwareEvents, Sub(s, e)
                                           SyncLock received
                                               received.AddRange(e.Events)
                                           End SyncLock
                                       End Sub
        ' The handler stays attached for the connection's life, so the list keeps growing until
        ' the test ends.
        Return received
    End Function

    Friend Shared Function Has(received As List(Of HardwareEvent), device As Integer, line As Integer) As Boolean
        SyncLock received
            Return received.Any(Function(e) e.ServiceDeviceIndex = device AndAlso e.DeviceLineIndex = line)
        End SyncLock
    End Function

    <Fact>
    Public Sub RegisterPingAndUnregister()
        Using ts As New TestServer(Vnd(301, "2"))
            Dim c = ts.Connect("job1")
            ' Registration gives the connection a non-empty client key.
            Assert.NotEqual("", c.ClientKey)
            Assert.True(c.Ping())
            Dim client = c.AdminQueryStateObject(HardwareShared.AdminPassword).Clients.Single()
            Assert.Equal("job1", client.TheirConnectionReference)
            ' This is the first client of a fresh server, so its handle is 1.
            Assert.Equal(1UI, client.ClientHandle)

            Assert.Equal(HardwareReturnCodeEnum.OK, c.Disconnect())
            ' After Disconnect, the server lists no clients and logs the reference with
            ' "Unregistered".
            Assert.Empty(ts.Server.AdminQueryStateObject(HardwareShared.AdminPassword).Clients)
            Assert.Contains(ts.Server.LogEvents, Function(l) l.EventText = "job1: Unregistered")
        End Using
    End Sub

    <Fact>
    Public Sub QueriesReturnConfiguredAndDetectedHardware()
        ' 302 is configured with availability 0.
        Using ts As New TestServer(Vnd(301, "22") & Vnd(302, "1", availability:=0))
            Dim c = ts.Connect()
            ' All three query versions list both configured devices, including the unavailable
            ' 302, in reference order.
            For Each config In {c.QueryHardware(), c.QueryHardware2(), c.QueryHardware3()}
                Assert.Equal({301, 302}, config.Devices.Where(Function(d) d.Type = DeviceBase.HardwareDeviceTypeEnum.VirtualNetwork).Select(Function(d) d.DeviceReference))
            Next
            Assert.Equal("L2", c.QueryHardware().Devices.First(Function(d) d.DeviceReference = 301).Lines.First(Function(l) l.LineIndex = 2).Description)
            ' Only enabled devices are available.
            Assert.Equal({301}, c.QueryHardwareSlim().Where(Function(d) d.Type = DeviceBase.HardwareDeviceTypeEnum.VirtualNetwork).Select(Function(d) d.Reference))
            Assert.Equal({301}, c.GetAvailableHardware().Devices.Where(Function(d) d.Type = DeviceBase.HardwareDeviceTypeEnum.VirtualNetwork).Select(Function(d) d.DeviceReference))

            ' Detected hardware: the X-keys stand-in's unit, listed by QueryHardware3 only.
            Dim server = Channel(ts, New Connection("query"))
            ' Devices found on the machine appear through GetAllHardware and QueryHardware3, while
            ' the next check shows QueryHardware omits them.
            Assert.Contains(server.GetAllHardware().Devices, Function(d) d.Type = DeviceBase.HardwareDeviceTypeEnum.XKeys)
            Assert.Contains(c.QueryHardware3().Devices, Function(d) d.Type = DeviceBase.HardwareDeviceTypeEnum.XKeys)
            Assert.DoesNotContain(c.QueryHardware().Devices, Function(d) d.Type = DeviceBase.HardwareDeviceTypeEnum.XKeys)
            ' Only non-null results are required, since their contents depend on attached
            ' hardware.
            Assert.NotNull(server.GetAvailableDaqDevices())
            Assert.NotNull(server.GetAvailableJoystickDevices())
            Assert.NotNull(server.GetAvailableKMTronicDevices())
        End Using
    End Sub

    <Fact>
    Public Sub SubscribedClientGetsItsLinesAndMonitorGetsAll()
        Using ts As New TestServer(Vnd(301, "22") & Vnd(302, "2"))
            Dim subscriber = ts.Connect("subscriber"), monitor = ts.Connect("monitor")
            Dim subscriberEvents = Events(subscriber), monitorEvents = Events(monitor)
            Assert.Equal(HardwareReturnCodeEnum.OK, subscriber.Subscribe(301, 1))
            Dim isOn As Boolean = True
            ' isOn starts True, so the False that follows proves the call wrote the line's current
            ' state.
            Assert.Equal(HardwareReturnCodeEnum.OK, subscriber.SubscribeWithStateReturn(302, 1, isOn))
            Assert.False(isOn)
            ' The monitor subscribes to every line without naming any.
            Assert.Equal(HardwareReturnCodeEnum.OK, monitor.SubscribeToMonitoring())

            For Each target In {(301, 1), (301, 2), (302, 1)}
                Assert.Equal(HardwareReturnCodeEnum.OK, subscriber.SetHardwareLine(target.Item1, target.Item2, HardwareLineStateEnum.Set, TimeSpan.Zero))
            Next
            Assert.True(TestServer.WaitFor(Function() Has(monitorEvents, 301, 1) AndAlso Has(monitorEvents, 301, 2) AndAlso Has(monitorEvents, 302, 1)))
            Assert.True(TestServer.WaitFor(Function() Has(subscriberEvents, 301, 1) AndAlso Has(subscriberEvents, 302, 1)))
            ' Checked after the subscriber's other events have arrived, so a missing 301/2 event
            ' is meaningful.
            Assert.False(Has(subscriberEvents, 301, 2))
        End Using
    End Sub

    <Fact>
    Public Sub SetPulseFlashAndReadLines()
        Using ts As New TestServer(Vnd(301, "222"))
            Dim c = ts.Connect()
            Assert.Equal(HardwareReturnCodeEnum.OK, c.SetHardwareLine(301, 1, HardwareLineStateEnum.Set, TimeSpan.Zero))
            Assert.Equal(HardwareLineStateEnum.Set, c.GetLineState(301, 1))
            Assert.True(c.GetLineIsOn(301, 1))
            ' A 300 ms pulse, so the line clears again on its own.
            Assert.Equal(HardwareReturnCodeEnum.OK, c.SetHardwareLine(301, 2, HardwareLineStateEnum.Pulse, TimeSpan.FromMilliseconds(300)))
            Assert.Equal(HardwareReturnCodeEnum.OK, c.SetHardwareLine(301, 3, HardwareLineStateEnum.Flash, TimeSpan.Zero))
            ' With the admin password, the states of all three lines come back; a wrong password
            ' gives an empty result.
            Dim states = c.GetAllLineStates(HardwareShared.AdminPassword)
            Assert.Equal({1, 2, 3}, states.Select(Function(s) s.LineIndex).OrderBy(Function(i) i))
            Assert.Empty(c.GetAllLineStates("wrong"))

            ' The pulse ends by itself; the flash keeps going and its line goes on and off.
            Assert.True(TestServer.WaitFor(Function() c.GetLineState(301, 2) = HardwareLineStateEnum.Clear))
            Dim seen As New HashSet(Of Boolean)
            ' AndAlso skips the count when Add returns False for a repeat, so this holds only at
            ' the poll that adds the second distinct value. For example, on, on, off passes at the
            ' third poll, within 3000 ms.
            Assert.True(TestServer.WaitFor(Function() seen.Add(c.GetLineIsOn(301, 3)) AndAlso seen.Count = 2, 3000))
            ' The line still reports Flash after going on and off.
            Assert.Equal(HardwareLineStateEnum.Flash, c.GetLineState(301, 3))

            Assert.Equal(HardwareReturnCodeEnum.OK, c.SetHardwareLine(301, 1, HardwareLineStateEnum.Clear, TimeSpan.Zero))
            Assert.False(c.GetLineIsOn(301, 1))
            Assert.Equal(HardwareLineStateEnum.Clear, c.GetLineState(301, 1))
        End Using
    End Sub

    <Fact>
    Public Sub HeartbeatLineFlashesWhileTheClientLives()
        Using ts As New TestServer(Vnd(301, "2"))
            ' A second client reads the line, so the heartbeat's owner does not observe its own
            ' line.
            Dim c = ts.Connect(), watcher = ts.Connect("watcher")
            Assert.Equal(HardwareReturnCodeEnum.OK, c.RegisterHeartbeatLine(301, 1))
            Dim seen As New HashSet(Of Boolean)
            ' Uses the same two-distinct-values check as the flash test to show the heartbeat line
            ' goes both on and off.
            Assert.True(TestServer.WaitFor(Function() seen.Add(watcher.GetLineIsOn(301, 1)) AndAlso seen.Count = 2, 3000))
            ' Another client reads the admin state, which lists the heartbeat line, and keeps its channel.
            Assert.Equal(1, watcher.AdminQueryStateObject(HardwareShared.AdminPassword).Clients.Single(Function(i) i.HeartbeatLine IsNot Nothing).HeartbeatLine.DeviceLineIndex)
            Assert.True(watcher.Ping())

            Assert.Equal(HardwareReturnCodeEnum.OK, c.UnregisterHeartbeatLine(301, 1))
            ' Unregistering clears the line right away.
            Assert.Equal(HardwareLineStateEnum.Clear, watcher.GetLineState(301, 1))
            Threading.Thread.Sleep(600)
            ' Still off after 600 ms, so the flashing has stopped rather than the line being
            ' between flashes.
            Assert.False(watcher.GetLineIsOn(301, 1))

            ' Unregistering the client clears its heartbeat line too.
            Assert.Equal(HardwareReturnCodeEnum.OK, c.RegisterHeartbeatLine(301, 1))
            ' Disconnecting the owner clears its re-registered heartbeat line.
            c.Disconnect()
            Assert.Equal(HardwareLineStateEnum.Clear, watcher.GetLineState(301, 1))
        End Using
    End Sub

    <Fact>
    Public Sub SetHardwareConfigSavesReopensAndTellsClients()
        ' The extra settings go ahead of the devices; a startup wait of 1 produces the "(1s)" log
        ' entry checked next.
        Using ts As New TestServer(Vnd(301, "2"), "<udpBindAddress>127.0.0.1</udpBindAddress><useStartupWait>true</useStartupWait><startupWait>1</startupWait>")
            ' The start waited as configured before opening the devices.
            Assert.Contains(ts.Server.LogEvents, Function(l) l.EventText = "Waiting for startup (1s)")
            Dim c = ts.Connect()
            ' The event comes on another thread; the reset event lets the test wait for it with a
            ' timeout.
            Dim changed As New Threading.ManualResetEventSlim()
            AddHandler c.ConfigurationChanged, Sub(s, e) changed.Set()
            Dim server = Channel(ts, New Connection("config"))
            Dim config = server.QueryHardware3()
            ' The whole configuration read from the server is sent back with only this description
            ' changed.
            config.Devices.First(Function(d) d.DeviceReference = 301).Description = "Renamed"

            Assert.Equal(HardwareReturnCodeEnum.OK, server.SetHardwareConfig(config))
            ' The first client must receive ConfigurationChanged within five seconds.
            Assert.True(changed.Wait(5000))
            Assert.Equal("Renamed", c.QueryHardware().Devices.First(Function(d) d.DeviceReference = 301).Description)
            Dim saved = File.ReadAllText(ts.ConfigFile)
            Assert.Contains("Renamed", saved)
            ' The saved file keeps the settings from the original extra XML, not only the device
            ' change.
            Assert.Contains("<udpBindAddress>127.0.0.1</udpBindAddress>", saved)
            Assert.Contains("<useStartupWait>true</useStartupWait>", saved)
            ' The previous file is kept beside it under a name ending in "-backup".
            Assert.NotEmpty(Directory.GetFiles(Path.GetDirectoryName(ts.ConfigFile), "*-backup"))
            ' The reopened device works.
            Assert.Equal(HardwareReturnCodeEnum.OK, c.SetHardwareLine(301, 1, HardwareLineStateEnum.Set, TimeSpan.Zero))
            Assert.True(c.GetLineIsOn(301, 1))
        End Using
    End Sub

    <Fact>
    Public Sub AdminQueriesVersionAndStop()
        Using ts As New TestServer(Vnd(301, "2"))
            Dim c = ts.Connect("admin client")
            Assert.Equal(HardwareReturnCodeEnum.OK, c.SetHardwareLine(301, 1, HardwareLineStateEnum.Set, TimeSpan.Zero))

            ' The admin page is HTML that lists the client's reference; a wrong password gives an
            ' empty string.
            Dim html = c.AdminQueryState(HardwareShared.AdminPassword)
            Assert.StartsWith("<!DOCTYPE html>", html)
            Assert.Contains("admin client", html)
            Assert.Equal("", c.AdminQueryState("wrong"))
            Dim state = c.AdminQueryStateObject(HardwareShared.AdminPassword)
            Assert.Contains(state.ServerEvents, Function(l) l.EventText = "admin client: Registered")
            ' The client's own log holds the line change made above, naming the line by its
            ' description, L1.
            Assert.Contains(state.Clients.Single().LogEvents, Function(l) l.EventText.StartsWith("Changed Line 'L1'"))
            Assert.Empty(c.AdminQueryStateObject("wrong").Clients)
            ts.Connect("<b>bold</b>")
            ' A reference containing markup is shown HTML-escaped in the admin page.
            Assert.Contains("<td>&lt;b&gt;bold&lt;/b&gt;</td>", c.AdminQueryState(HardwareShared.AdminPassword))
            ' Server and client run in one process, so the reported version must equal the server
            ' assembly's version.
            Assert.Equal(GetType(HardwareServer).Assembly.GetName().Version, c.GetVersion())

            Dim terminating As New Threading.ManualResetEventSlim()
            ' The handler is attached before StopServer, and the client must be told of the stop
            ' within five seconds.
            AddHandler c.OnServiceTerminating, Sub(s, e) terminating.Set()
            Assert.True(ts.Server.StopServer())
            Assert.True(terminating.Wait(5000))
        End Using
    End Sub

End Class
