''' <summary>The start: the server reads its configuration, opens the endpoint and answers clients.</summary>
Public Class StartTests

    <Fact>
    Public Sub ConnectionRegistersAndQueriesConfiguredDevices()
        ' A raw device element of type 4 with reference 301; the test looks for both the reference
        ' and the description in the query.
        Using ts As New TestServer("<device><deviceType>4</deviceType><deviceHandle>-1</deviceHandle><deviceReference>301</deviceReference><description>VND test</description><availability>1</availability><additionalParameters /></device>")
            Dim c = ts.Connect()
            Dim config = c.QueryHardware()
            Assert.Contains(config.Devices, Function(d) d.DeviceReference = 301 AndAlso d.Description = "VND test")
        End Using
    End Sub

    <Fact>
    Public Sub StartWithoutConfigurationWritesTheDefault()
        ' A new folder under a fresh GUID ensures no configuration file exists yet for profile
        ' "fresh".
        Dim root = Path.Combine(Path.GetTempPath(), "galdelio-tests", Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("GALDELIO_PROFILES", root)
        Using server As New HardwareServer()
            ' With no file present, StartServer must still succeed, and it writes a default file
            ' whose TCP port is then checked.
            Assert.True(server.StartServer("fresh"))
            server.StopServer()
        End Using
        Dim file = Path.Combine(root, "fresh", "Hardware Service v6", "HardwareService6.xml")
        Assert.Contains("<tcpPort>12542</tcpPort>", IO.File.ReadAllText(file))
    End Sub

    ''' <summary>The service starts for the profile its start arguments name, as HWConfig6 passes it, and stops.</summary>
    <Fact>
    Public Sub ServiceStartsAndStopsAsTheServiceManagerDrivesIt()
        Dim root = Path.Combine(Path.GetTempPath(), "galdelio-tests", Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("GALDELIO_PROFILES", root)
        ' The service's HTTP port is also set to a free one, so it does not collide with servers
        ' started earlier in this process.
        Environment.SetEnvironmentVariable("GALDELIO_HTTP_PORT", TestServer.FreePort().ToString())
        Dim port = TestServer.FreePort()
        Dim file = Path.Combine(root, "svc", "Hardware Service v6", "HardwareService6.xml")
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, $"<galdeLio.HardwareService6><tcpPort>{port}</tcpPort><devices /></galdeLio.HardwareService6>")
        Using service As New HardwareService()
            ' OnStart and OnStop are non-public instance members, so they are reached through
            ' reflection with the arguments a service manager would pass.
            Dim run = Sub(name As String, args As Object()) GetType(HardwareService).GetMethod(name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(service, args)
            ' "/PROFILE=svc" selects the profile folder whose file was written above with a free
            ' TCP port, which the client then connects to.
            run("OnStart", {New String() {"/PROFILE=svc"}})
            Dim c As New Connection("service client")
            c.Server.Address = "127.0.0.1"
            c.Server.Port = port
            Assert.Equal(HardwareReturnCodeEnum.OK, c.Connect())
            c.Disconnect()
            run("OnStop", {})
        End Using
    End Sub

End Class
