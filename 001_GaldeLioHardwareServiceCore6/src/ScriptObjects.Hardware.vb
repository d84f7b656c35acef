''' <summary>
''' Script-facing wrapper that passes line reads and writes straight to the shared HardwareServer
''' instance and returns the server's result unchanged; both write methods tag the change with the
''' Script source and pass no extra arguments.
''' </summary>
Public Class HardwareScriptObject
    Public Function ReadLine(ByVal deviceReference As Integer, ByVal lineNumber As Integer) As HardwareLineStateEnum
        Return HardwareServer.Instance.InternalGetLineState(deviceReference, lineNumber)
    End Function

    Public Function WriteLine(deviceReference As Integer, lineNumber As Integer, newState As HardwareLineStateEnum) As HardwareReturnCodeEnum
        ' Always passes TimeSpan.FromSeconds(1.0) as the time argument, whatever state is
        ' requested.
        Return HardwareServer.Instance.InternalSetHardwareLine(deviceReference, lineNumber, newState, TimeSpan.FromSeconds(1.0), HWStateChange.LineStateChangeSourceEnum.Script, Nothing, Nothing)
    End Function

    Public Function PulseLine(deviceReference As Integer, lineNumber As Integer, pulseDurationSeconds As Double) As HardwareReturnCodeEnum
        ' The seconds value becomes a TimeSpan as given, so 0.5 gives 500 ms.
        Return HardwareServer.Instance.InternalSetHardwareLine(deviceReference, lineNumber, HardwareLineStateEnum.Pulse, TimeSpan.FromSeconds(pulseDurationSeconds), HWStateChange.LineStateChangeSourceEnum.Script, Nothing, Nothing)
    End Function
End Class
