Imports Automation.BDaq
Imports PIEHidDotNet
Imports HardwareDeviceTypeEnum = GaldeLio.HardwareServiceCore6.DeviceBase.HardwareDeviceTypeEnum

''' <summary>
''' The local devices against their stand-ins (stubs/), each through the started server: found by
''' GetAllHardware, opened from the configuration, inputs seen as line events by a subscribed
''' Connection and outputs written from SetHardwareLine.
''' </summary>
Public Class LocalDeviceTests

    ''' <summary>
    ''' Test hooks in the loaded libraries: they set what the devices read and report what was
    ''' written, -1 for a group that has not been written.
    ''' </summary>
    Private Declare Sub usbpio_stub_set_inputs Lib "libad4" (group As Integer, value As UInteger)
    Private Declare Function usbpio_stub_output Lib "libad4" (group As Integer) As Integer
    Private Declare Sub joystick_stub_set Lib "winmm.dll" (buttons As UInteger, pov As UInteger, x As UInteger, y As UInteger, r As UInteger, u As UInteger)

    Private Const GpioPid As Integer = &H54A
    Private Const GpioInput1 As Integer = 1 << 13

    ''' <summary>
    ''' Builds one device element; with lines left empty, hardwareLines is an empty element.
    ''' </summary>
    Friend Shared Function DeviceXml(type As Integer, handle As Integer, reference As Integer, parameters As String, Optional lines As String = "") As String
        Return $"<device><deviceType>{type}</deviceType><deviceHandle>{handle}</deviceHandle><deviceReference>{reference}</deviceReference><description>device {reference}</description><availability>1</availability><additionalParameters>{parameters}</additionalParameters><hardwareLines>{lines}</hardwareLines></device>"
    End Function

    ''' <summary>Lines first to last, all of one type (1 input, 2 output).</summary>
    Friend Shared Function LinesXml(first As Integer, last As Integer, lineType As Integer) As String
        ' The range includes last: 9 to 16 gives eight lines.
        Return String.Concat(Enumerable.Range(first, last - first + 1).Select(Function(i) $"<hardwareLine><lineIndex>{i}</lineIndex><lineType>{lineType}</lineType><activeLow>0</activeLow><description>L{i}</description></hardwareLine>"))
    End Function

    ''' <summary>An X-keys USB GPIO unit: inputs 1-4, outputs 5-16.</summary>
    Private Shared Function XKeysXml(reference As Integer) As String
        Return DeviceXml(10, GpioPid, reference, "", LinesXml(1, 4, 1) & LinesXml(5, 16, 2))
    End Function

    ''' <summary>
    ''' True when GetAllHardware lists a device of that type and reference, that is, when the server
    ''' found the device.
    ''' </summary>
    Private Shared Function Found(ts As TestServer, type As HardwareDeviceTypeEnum, reference As Integer) As Boolean
        Return ts.Server.GetAllHardware().Devices.Any(Function(d) d.Type = type AndAlso d.DeviceReference = reference)
    End Function

    ''' <summary>The value last written to an X-keys output pin (command &amp;HB5), -1 if none.</summary>
    Private Shared Function XKeysOutput(unit As PIEDevice, pin As Integer) As Integer
        ' Written is locked while it is read because the server may add to it at the same time;
        ' each entry holds the command in byte 1, the pin in byte 2 and the value in byte 3, the
        ' latest entry for the pin wins, and DefaultIfEmpty gives -1 when there is none.
        SyncLock unit.Written
            Return unit.Written.Where(Function(d) d(1) = &HB5 AndAlso d(2) = pin).Select(Function(d) CInt(d(3))).DefaultIfEmpty(-1).Last()
        End SyncLock
    End Function

    ''' <summary>Under Mono a serial port opens a pseudo-terminal only with its modem lines preloaded, so this board is driven by the server program as the README starts it.</summary>
    <Fact>
    Public Sub Rs232BoardReportsInputsTakesOutputsAndLogs()
        ' The board's port name goes into the configuration of a server program running as a
        ' separate process.
        Using board As New SerialIoBoard(), server As New ServerProgram(DeviceXml(3, -1, 400, $"<portName>{board.DevicePortName}</portName>"))
            Dim c = server.Connect()
            Dim events As New LineWatch(c, 400, 1)
            ' Inputs are changed only after the board's Directions read 15, so that the server's
            ' setup of the board comes first.
            Assert.True(TestServer.WaitFor(Function() board.Directions = 15))
            board.SetInputs(1)
            Assert.True(events.Saw(400, 1, True))
            Assert.Equal(HardwareReturnCodeEnum.OK, c.SetHardwareLine(400, 5, HardwareLineStateEnum.Set, TimeSpan.Zero))
            Assert.True(TestServer.WaitFor(Function() board.Outputs = 16))
            ' The device log is named after the description DeviceXml gives it, device 400, and
            ' lies under the profile folder.
            Assert.True(File.Exists(Path.Combine(server.ProfileFolder, "Hardware Service v6", "Logs", "device 400.log")))
        End Using
    End Sub

    <Fact>
    Public Sub UsbPioBoardReadsInputsAndWritesOnlyItsOutputGroup()
        usbpio_stub_set_inputs(1, 0)
        Using ts As New TestServer(DeviceXml(5, -1, 600, "<deviceIdOrSerial>0</deviceIdOrSerial>"))
            Assert.True(Found(ts, HardwareDeviceTypeEnum.BmcmUsbPio, 600))
            Dim c = ts.Connect()
            Dim events As New LineWatch(c, 600, 1)
            usbpio_stub_set_inputs(1, 1)
            Assert.True(events.Saw(600, 1, True))
            Assert.Equal(HardwareReturnCodeEnum.OK, c.SetHardwareLine(600, 17, HardwareLineStateEnum.Set, TimeSpan.Zero))
            Assert.True(TestServer.WaitFor(Function() usbpio_stub_output(3) = 1))
            Assert.Equal(-1, usbpio_stub_output(1))
            Assert.Equal(-1, usbpio_stub_output(2))
        End Using
    End Sub

    <Fact>
    Public Sub DaqNaviBoardReadsInputsAndWritesOutputs()
        StubBoard.SetInputPort(0, 0)
        Using ts As New TestServer(DeviceXml(2, 0, 0, "", LinesXml(1, 8, 1) & LinesXml(9, 16, 2)))
            Assert.True(Found(ts, HardwareDeviceTypeEnum.AdvantechDAQNavi, 0))
            Dim c = ts.Connect()
            Dim events As New LineWatch(c, 0, 2)
            StubBoard.SetInputPort(0, 2)
            Assert.True(events.Saw(0, 2, True))
            Assert.Equal(HardwareReturnCodeEnum.OK, c.SetHardwareLine(0, 10, HardwareLineStateEnum.Set, TimeSpan.Zero))
            Assert.True(TestServer.WaitFor(Function() StubBoard.OutputPorts(0) = 2))
        End Using
    End Sub

    ''' <summary>A unit that stays busy for an output write holds up neither the update loop nor its keys.</summary>
    <Fact>
    Public Sub XKeysUnitReportsKeysAndSetsOutputsEvenAfterBeingBusy()
        ' The first attached unit, with its keys cleared before the server starts.
        Dim unit = PIEDevice.Attached(0)
        unit.SetInputs(0)
        Using ts As New TestServer(XKeysXml(1000))
            Assert.True(Found(ts, HardwareDeviceTypeEnum.XKeys, 1000))
            Dim c = ts.Connect()
            Dim events As New LineWatch(c, 1000, 1)
            Assert.Equal(HardwareReturnCodeEnum.OK, c.SetHardwareLine(1000, 5, HardwareLineStateEnum.Set, TimeSpan.Zero))
            Assert.True(TestServer.WaitFor(Function() XKeysOutput(unit, 1) = 1))
            unit.Busy = True
            Try
                Assert.Equal(HardwareReturnCodeEnum.OK, c.SetHardwareLine(1000, 6, HardwareLineStateEnum.Set, TimeSpan.Zero))
                Threading.Thread.Sleep(200)
                unit.SetInputs(GpioInput1)
                Assert.True(events.Saw(1000, 1, True))
            Finally
                unit.Busy = False
            End Try
            ' The next write of the unit sends the output it missed while busy.
            Assert.Equal(HardwareReturnCodeEnum.OK, c.SetHardwareLine(1000, 7, HardwareLineStateEnum.Set, TimeSpan.Zero))
            Assert.True(TestServer.WaitFor(Function() XKeysOutput(unit, 2) = 1))
        End Using
    End Sub

    <Fact>
    Public Sub TwoXKeysUnitsOfOneModelEachDriveTheirOwnDevice()
        ' A second unit with its own path is attached before the server starts and removed in
        ' Finally, so later tests see only the first unit.
        Dim second As New PIEDevice With {.Path = "stub-xkeys-1"}
        PIEDevice.Attached.Add(second)
        Try
            Using ts As New TestServer(XKeysXml(1000) & XKeysXml(1001))
                Dim events As New LineWatch(ts.Connect(), 1001, 1)
                ' Only the second unit's key changes, and the event comes on device 1001, so each
                ' configured device reads its own unit.
                second.SetInputs(GpioInput1)
                Assert.True(events.Saw(1001, 1, True))
            End Using
        Finally
            PIEDevice.Attached.Remove(second)
        End Try
    End Sub

    <Fact>
    Public Sub JoystickButtonsPovAndAxesBecomeLineEvents()
        joystick_stub_set(0, &HFFFF, 32767, 32767, 32767, 32767)
        Using ts As New TestServer(DeviceXml(1, 0, 100, "", LinesXml(1, 22, 1)))
            ' Single also checks that exactly one joystick with the 22 configured lines is listed.
            Assert.Single(ts.Server.GetAllHardware().Devices, Function(d) d.Type = HardwareDeviceTypeEnum.Joystick AndAlso d.Lines.Count = 22)
            Dim c = ts.Connect()
            Dim events As New LineWatch(c, 100, 1, 14, 22)
            joystick_stub_set(1, 9000, 65535, 32767, 32767, 32767)
            Assert.True(events.Saw(100, 1, True))
            Assert.True(events.Saw(100, 14, True))
            Assert.True(events.Saw(100, 22, True))
        End Using
    End Sub

    <Fact>
    Public Sub BrSwitcherLoadsShowsSetsAndSaves()
        Using ts As New TestServer(DeviceXml(7, -1, 700, "<serialNumber>SW-1</serialNumber><switcherType>0</switcherType>", LinesXml(1, 1, 2)))
            Dim c = ts.Connect()
            ' QueryHardware2 returns typed devices, so the switcher's SerialNumber comes back from
            ' its parameters.
            Dim config = c.QueryHardware2()
            Assert.Equal("SW-1", config.Devices.OfType(Of BRSwitcherDevice).Single().SerialNumber)
            Assert.Equal(HardwareReturnCodeEnum.OK, c.SetHardwareLine(700, 1, HardwareLineStateEnum.Set, TimeSpan.Zero))
            Assert.Equal(HardwareLineStateEnum.Set, c.GetLineState(700, 1))
            ' Saving the queried configuration writes the serial number back into the config file.
            Assert.Equal(HardwareReturnCodeEnum.OK, ts.Server.SetHardwareConfig(config))
            Assert.Contains("<serialNumber>SW-1</serialNumber>", File.ReadAllText(ts.ConfigFile))
        End Using
    End Sub

End Class

''' <summary>The server program (README: Start the server) in a process of its own, with libptymodem.so preloaded.</summary>
Friend NotInheritable Class ServerProgram
    Implements IDisposable

    Private ReadOnly _Process As Process
    Private ReadOnly _Connections As New List(Of Connection)
    ''' <summary>
    ''' Ports and a fresh profile folder are chosen for each instance; the folder's parent becomes
    ''' GALDELIO_PROFILES and its last part, test, is the profile name.
    ''' </summary>
    Public ReadOnly Property Port As Integer = TestServer.FreePort()
    Public ReadOnly Property ProfileFolder As String = Path.Combine(Path.GetTempPath(), "galdelio-tests", Guid.NewGuid().ToString("N"), "test")

    Public Sub New(devicesXml As String)
        Dim config = Path.Combine(ProfileFolder, "Hardware Service v6", "HardwareService6.xml")
        Directory.CreateDirectory(Path.GetDirectoryName(config))
        File.WriteAllText(config, $"<galdeLio.HardwareService6><tcpPort>{Port}</tcpPort><devices>{devicesXml}</devices></galdeLio.HardwareService6>")
        Dim folder = AppDomain.CurrentDomain.BaseDirectory
        Dim start As New ProcessStartInfo("mono", $"""{Path.Combine(folder, "GaldeLioHardwareServiceCore6.exe")}"" /profile=test") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        ' The program looks for its profile under GALDELIO_PROFILES, so /profile=test finds the
        ' config written above; LD_PRELOAD loads libptymodem.so into the process.
        start.EnvironmentVariables("GALDELIO_PROFILES") = Path.GetDirectoryName(ProfileFolder)
        start.EnvironmentVariables("GALDELIO_HTTP_PORT") = CStr(TestServer.FreePort())
        start.EnvironmentVariables("LD_PRELOAD") = Path.Combine(folder, "libptymodem.so")
        Dim listening As New Threading.ManualResetEventSlim()
        _Process = Process.Start(start)
        ' Output is read only from BeginOutputReadLine on, so the handler added after Start still
        ' sees the "Listening on net.tcp port" line.
        AddHandler _Process.OutputDataReceived, Sub(s, e) If e.Data IsNot Nothing AndAlso e.Data.StartsWith("Listening on net.tcp port") Then listening.Set()
        _Process.BeginOutputReadLine()
        ' The program gets up to 30 s to report that it is listening, or the test fails.
        Assert.True(listening.Wait(30000), "the server program did not start")
    End Sub

    Public Function Connect() As Connection
        Dim c As New Connection("test client")
        c.Server.Address = "127.0.0.1"
        c.Server.Port = Port
        Assert.Equal(HardwareReturnCodeEnum.OK, c.Connect())
        ' Kept so that Dispose can disconnect each connection before the process stops.
        _Connections.Add(c)
        Return c
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _Connections.ForEach(Sub(c) c.Disconnect())
        ' A blank line on standard input asks the program to stop; if it has not exited within 15
        ' s it is killed.
        _Process.StandardInput.WriteLine()
        If Not _Process.WaitForExit(15000) Then _Process.Kill()
    End Sub
End Class
