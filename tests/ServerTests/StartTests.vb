''' <summary>The start: the server reads its configuration, opens the endpoint and answers clients.</summary>
Public Class StartTests

    <Fact>
    Public Sub ConnectionRegistersAndQueriesConfiguredDevices()
        Using ts As New TestServer("<device><deviceType>4</deviceType><deviceHandle>-1</deviceHandle><deviceReference>301</deviceReference><description>VND test</description><availability>1</availability><additionalParameters /></device>")
            Dim c = ts.Connect()
            Dim config = c.QueryHardware()
            Assert.Contains(config.Devices, Function(d) d.DeviceReference = 301 AndAlso d.Description = "VND test")
        End Using
    End Sub

    <Fact>
    Public Sub StartWithoutConfigurationWritesTheDefault()
        Dim root = Path.Combine(Path.GetTempPath(), "galdelio-tests", Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("GALDELIO_PROFILES", root)
        Using server As New HardwareServer()
            Assert.True(server.StartServer("fresh"))
            server.StopServer()
        End Using
        Dim file = Path.Combine(root, "fresh", "Hardware Service v6", "HardwareService6.xml")
        Assert.Contains("<tcpPort>12542</tcpPort>", IO.File.ReadAllText(file))
    End Sub

End Class
