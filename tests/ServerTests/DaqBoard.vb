Imports Automation.BDaq

''' <summary>
''' The DAQNavi stand-in board as a configured device (type 2): inputs 1-8 read from port 0,
''' outputs 9-16 written to port 0.
''' </summary>
Friend NotInheritable Class DaqBoard
    Public Const Ref As Integer = 7

    Public Shared Function DeviceXml() As String
        SetInputs(0)
        Return LocalDeviceTests.DeviceXml(2, 0, Ref, "", LocalDeviceTests.LinesXml(1, 8, 1) & LocalDeviceTests.LinesXml(9, 16, 2))
    End Function

    ''' <summary>Sets input port 0 of the board, bit 0 being line 1.</summary>
    Public Shared Sub SetInputs(value As Byte)
        StubBoard.SetInputPort(0, value)
    End Sub

    ''' <summary>Output line 9-16 as written to the board.</summary>
    Public Shared Function OutputIsOn(line As Integer) As Boolean
        Return (StubBoard.OutputPorts(0) And (1 << (line - 9))) <> 0
    End Function

    ''' <summary>Waits for a line of the board to reach a state, as a client reads it.</summary>
    Public Shared Function WaitForLine(c As Connection, line As Integer, state As HardwareLineStateEnum) As Boolean
        Return TestServer.WaitFor(Function() c.GetLineState(Ref, line) = state)
    End Function
End Class
