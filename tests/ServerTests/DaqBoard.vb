Imports System.ServiceModel
Imports Automation.BDaq

''' <summary>
''' The DAQNavi stand-in board as a configured device (type 2): inputs 1-8 read from port 0,
''' outputs 9-16 written to port 0; and a raw service channel as the configuration tools open one.
''' </summary>
Friend Module DaqBoard
    Public Const Ref As Integer = 7

    Public Function DeviceXml() As String
        Dim lines = String.Concat(Enumerable.Range(1, 16).Select(Function(i) $"<hardwareLine><lineIndex>{i}</lineIndex><lineType>{If(i <= 8, 1, 2)}</lineType><activeLow>0</activeLow><description>L{i}</description></hardwareLine>"))
        SetInputs(0)
        Return $"<device><deviceType>2</deviceType><deviceHandle>0</deviceHandle><deviceReference>{Ref}</deviceReference><description>DAQ</description><availability>1</availability><additionalParameters /><hardwareLines>{lines}</hardwareLines></device>"
    End Function

    ''' <summary>Sets input port 0 of the board, bit 0 being line 1.</summary>
    Public Sub SetInputs(value As Byte)
        StubBoard.SetInputPort(0, value)
    End Sub

    ''' <summary>Output line 9-16 as written to the board.</summary>
    Public Function OutputIsOn(line As Integer) As Boolean
        Return (StubBoard.OutputPorts(0) And (1 << (line - 9))) <> 0
    End Function

    Public Function ConfigChannel(ts As TestServer) As IHardwareServer
        Dim factory As New DuplexChannelFactory(Of IHardwareServer)(New Connection("config"), New NetTcpBinding(SecurityMode.None, True), $"net.tcp://127.0.0.1:{ts.Port}/GaldeLio.HardwareService5")
        Return factory.CreateChannel()
    End Function

    ''' <summary>Waits for a line of the board to reach a state, as a client reads it.</summary>
    Public Function WaitForLine(c As Connection, line As Integer, state As HardwareLineStateEnum) As Boolean
        Return TestServer.WaitFor(Function() c.GetLineState(Ref, line) = state)
    End Function
End Module
