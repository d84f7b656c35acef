' Stand-in for Advantech's DAQNavi library Automation.BDaq, which no registry serves. It holds one
' attached board (device number 0, two input and two output ports) in memory: Write changes the
' output ports, Read gives the input ports, and only a test's own call to SetInputPort changes those.
Namespace Automation.BDaq

    Public Enum ErrorCode
        Success = 0
        ErrorDeviceNotExist = &HE0000011
    End Enum

    Public Enum AccessMode
        ModeRead = 0
        ModeWrite
        ModeWriteWithReset
    End Enum

    Public Class DeviceInformation
        Public Property DeviceNumber As Integer = -1
        Public Property DeviceMode As AccessMode
        Public Property ModuleIndex As Integer
        Public Property Description As String
    End Class

    ''' <summary>The one attached board.</summary>
    Public NotInheritable Class StubBoard
        Public Const DeviceNumber As Integer = 0
        Public Const Description As String = "USB-4750,BID#0"
        Public Const PortCount As Integer = 2
        Public Shared ReadOnly InputPorts(PortCount - 1) As Byte
        Public Shared ReadOnly OutputPorts(PortCount - 1) As Byte

        ''' <summary>Sets an input port as if its pins had changed (a test's own call).</summary>
        Public Shared Sub SetInputPort(port As Integer, value As Byte)
            InputPorts(port) = value
        End Sub
    End Class

    Public MustInherit Class InstantCtrlBase
        Implements IDisposable

        Private _Selected As DeviceInformation

        Public Property SelectedDevice As DeviceInformation
            Get
                Return _Selected
            End Get
            Set(value As DeviceInformation)
                If value Is Nothing OrElse value.DeviceNumber <> StubBoard.DeviceNumber Then
                    Throw New InvalidOperationException("Device not exist")
                End If
                value.Description = StubBoard.Description
                _Selected = value
            End Set
        End Property

        Public ReadOnly Property Initialized As Boolean
            Get
                Return _Selected IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property PortCount As Integer
            Get
                Return If(Initialized, StubBoard.PortCount, 0)
            End Get
        End Property

        ''' <summary>
        ''' These five are fixed values here, while DAQNavi's control reads the board ID, versions
        ''' and location from the driver and the selected board.
        ''' </summary>
        Public ReadOnly Property BoardId As Integer = 0
        Public ReadOnly Property BoardVersion As String = "stand-in"
        Public ReadOnly Property DllVersion As String = "stand-in"
        Public ReadOnly Property DriverVersion As String = "stand-in"
        Public ReadOnly Property Location As String = "stand-in"

        Public Sub Cleanup()
            _Selected = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Cleanup()
        End Sub

        Protected Function CheckPort(port As Integer) As ErrorCode
            If Not Initialized OrElse port < 0 OrElse port >= StubBoard.PortCount Then Return ErrorCode.ErrorDeviceNotExist
            Return ErrorCode.Success
        End Function
    End Class

    Public Class InstantDiCtrl
        Inherits InstantCtrlBase

        Public Function Read(port As Integer, ByRef data As Byte) As ErrorCode
            Dim result = CheckPort(port)
            If result = ErrorCode.Success Then data = StubBoard.InputPorts(port)
            Return result
        End Function
    End Class

    Public Class InstantDoCtrl
        Inherits InstantCtrlBase

        Public Function Write(port As Integer, data As Byte) As ErrorCode
            Dim result = CheckPort(port)
            If result = ErrorCode.Success Then StubBoard.OutputPorts(port) = data
            Return result
        End Function
    End Class

    Public NotInheritable Class BDaqEnumerator
        Public Class EnumDeviceArgs
            Public Property DeviceNumber As Integer
            Public Property Description As String
        End Class

        Public Delegate Function EnumDeviceDelegate(args As EnumDeviceArgs) As Boolean

        Public Shared Sub EnumerateDevices(callback As EnumDeviceDelegate)
            callback(New EnumDeviceArgs With {.DeviceNumber = StubBoard.DeviceNumber, .Description = StubBoard.Description})
        End Sub
    End Class

End Namespace
