Imports System.Drawing
Imports System.IO.Ports
Imports System.Runtime.Serialization
Imports System.Security.Permissions
Imports System.Text
Imports GaldeLio.Common6
Imports Serilog

<DataContract()>
<DebuggerDisplay("Port:{PortName}")>
Public Class RS232Device
    Inherits DeviceBase

    Private _PortName As String

    <IgnoreDataMember>
    Private mLastPortValue As Integer

    ''' <summary>Mono raises no DataReceived (and has no ReceivedBytesThreshold): ReadInputs polls there.</summary>
    Private Shared ReadOnly NoDataReceivedEvent As Boolean = System.Type.GetType("Mono.Runtime") IsNot Nothing


    Public Sub New()
        Me.Description = "Serial Device"
        Me.PortName = String.Empty
        Me.InputLineCount = 4
        Me.ExtraInputLineCount = 0
        Me.OutputLineCount = 4
        Me.ExtraOutputLineCount = 0

        Dim Line As Line
        For N = 1 To Me.InputLineCount
            Line = New Line
            Line.LineType = HardwareLineTypeEnum.Input
            Line.ActiveLow = False
            Line.Available = True
            With Line
                .Color = Color.MediumSeaGreen.ToArgb
                .Description = "Input Line " & N
                .LineIndex = N
            End With
            Me.Lines.Add(Line)
        Next

        For N = Me.InputLineCount + 1 To Me.InputLineCount + Me.OutputLineCount
            Line = New Line
            Line.LineType = HardwareLineTypeEnum.Output
            Line.ActiveLow = False
            Line.Available = True
            With Line
                .Color = Color.CornflowerBlue.ToArgb
                .Description = "Output Line " & N
                .LineIndex = N
            End With
            Me.Lines.Add(Line)
        Next
    End Sub

    <DataMember>
    Public Property PortName As String
        Get
            Return _PortName
        End Get
        Set(value As String)
            If _PortName Is Nothing OrElse Not _PortName.Equals(value) Then
                _PortName = value
                NotifyPropertyChanged("PortName")
                NotifyPropertyChanged("Description")
            End If
        End Set
    End Property

    Public Overrides Function Open(logDir As String) As Boolean
        MyBase.Open(logDir)
        Me.InitLog(IO.Path.Combine(logDir, SanitiseFilename(Me.Description, "") & ".log"))

        Dim Value As Integer

        EnterMethod()

        Me.CanFlash = True
        Me.CanPulse = True
        Try
            mSerialPort = New SerialPort
            With mSerialPort
                If Not NoDataReceivedEvent Then .ReceivedBytesThreshold = 1
                .BaudRate = 1200
                .Parity = Parity.None
                .DataBits = 8
                .StopBits = StopBits.One
                .ReadBufferSize = 1024
                .WriteBufferSize = 512
            End With
            mSerialPort.PortName = Me.PortName
            mSerialPort.Open()

            'build directional bits
            For N = 1 To 8
                If Me.Lines(N - 1).LineType = HardwareLineTypeEnum.Input Then
                    Value = CInt(Value Or CLng(2 ^ (N - 1)))
                End If
            Next
            'Set port direction:
            Me.Write(-1, True, System.Text.Encoding.ASCII.GetBytes("!C" & Value.ToString & vbCr))
            'Log device open
            HardwareServer.Instance.AddServerLogEntry(Nothing, $"{Me.Description}: Device opened", HardwareServerLogEntry.StatusEnum.OK)

            Logger?.Information("Device Opened")

            SetIsReady(True)
            Open = True
        Catch ex As Exception
            'log device open failure:
            HardwareServer.Instance.AddServerLogEntry(Nothing, $"{Me.Description}: Device failed to open: {ex.Message}", HardwareServerLogEntry.StatusEnum.Error)
            Logger?.Error(ex, "Failed to open: {Exception}")
            AppendException(DebugMode.Error, ex)
            Open = False
        End Try
        ExitMethod()
    End Function

    Public Overrides Sub Close()
        EnterMethod()
        'close the serial port:
        If Me.mSerialPort IsNot Nothing Then
            Try
                mSerialPort.Close()

            Catch ex As Exception
                Append("Error closing device: " & ex.Message, DebugMode.Error)
                Logger?.Error(ex, "Error closing Serial Port: {Exception}")
            End Try
        End If
        SetIsReady(False)
        Logger?.Information("Device Closed")
        ExitMethod()
    End Sub

    Private WithEvents mSerialPort As SerialPort

    Private mBuffer As String = String.Empty

    Public Function Write(LineIndex As Integer, NewLineState As Boolean, Data() As Byte) As Boolean
        If LineIndex <> -100 Then EnterMethod(DebugMode.Comms, "Data: " & BitConverter.ToString(Data))
        Try
            mSerialPort.Write(Data, 0, Data.Length)
            Write = True
        Catch ex As Exception
            Write = False
            Append("Error Writing to device: " & ex.Message, DebugMode.Error)
            Logger?.Error(ex, "Error writing to device: {Exception}")
        End Try
        If LineIndex <> -100 Then ExitMethod()
    End Function

    Public Overrides ReadOnly Property Type As HardwareDeviceTypeEnum
        Get
            Return HardwareDeviceTypeEnum.RS232
        End Get
    End Property

    Public Overrides Function GetAdditionalParametersXml() As XElement
        Dim Parameters As XElement = <additionalParameters>
                                         <portName><%= New XCData(Me.PortName) %></portName>
                                     </additionalParameters>
        Return Parameters
    End Function

    Public Overrides Function SetAdditionalParametersXml(node As XElement) As Boolean
        Dim Result As Boolean
        If node Is Nothing Then
            Result = False
        Else
            EnterMethod()
            Try
                Me.PortName = node...<portName>(0).Value
                Result = True
            Catch ex As Exception
                Result = False
            End Try
            Append($"COM Port name is: {Me.PortName}", DebugMode.Error)
            ExitMethod()
        End If
        Return Result
    End Function

    Private Sub mSerialPort_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles mSerialPort.DataReceived
        EnterMethod(DebugMode.Comms)

        Dim NewData(1023) As Byte
        Dim Count As Integer
        Dim headerIndex As Integer
        Dim cmd As String

        Try
            Count = Me.mSerialPort.Read(NewData, 0, mSerialPort.BytesToRead)
        Catch ex As Exception
            ExitMethod(DebugMode.Comms, "Error Reading Serial Port: " & ex.Message)
            Logger?.Error(ex, "Error reading Serial Port: {Exception}")
            Exit Sub
        End Try

        cmd = System.Text.Encoding.Default.GetString(NewData, 0, Count)

        mBuffer += cmd
        Append("Serial Device Buffer is now: " & mBuffer, DebugMode.Comms)
        Logger?.Information("Message: {Str}", cmd)

        'get start char:
        If Me.mBuffer.StartsWith("!") = False Then
            'look for first '!
            headerIndex = Me.mBuffer.IndexOf("!")
            If headerIndex > 0 Then
                Me.mBuffer = mBuffer.Substring(headerIndex)
            ElseIf headerIndex = 0 Then
                'ok... it's already starting with '!'
            Else
                'no header, empty buffer
                mBuffer = ""
            End If
        End If
        Dim Index As Integer = Me.mBuffer.IndexOf(ChrW(&HD))
        If Index > -1 Then
            'got a complete packet:
            Dim s As String = Me.mBuffer.Substring(0, Index)
            If s.Trim.Length Then
                Me.mBuffer = Me.mBuffer.Substring(Index + 1)
                'process it as input or receive acknowledgement
                If s.StartsWith("!I") Then
                    'Input message:
                    Dim Value As Integer = CInt(Val(s.Substring(2)))
                    For Each Line As Line In Me.Lines

                        If Line.LineType = HardwareLineTypeEnum.Input Then
                            'get value of this bit, taking into account also 
                            'active low:
                            Dim NewCurrentValue As Long = (CInt(Line.ActiveLow) Xor Value) And CLng(2 ^ (Line.LineIndex - 1))
                            ChangeLineState(Line, (NewCurrentValue <> 0), If(NewCurrentValue = 0, HardwareLineStateEnum.Clear, HardwareLineStateEnum.Set), HWStateChange.LineStateChangeSourceEnum.Device, Nothing, Nothing, True)
                        End If
                    Next
                ElseIf s.StartsWith("!A") Then
                    'Ack Message:
                ElseIf s.StartsWith("!N") Then
                    'Nack Message:
                End If
            End If
        End If
        ExitMethod(DebugMode.Comms)
    End Sub

    Private Sub mSerialPort_ErrorReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialErrorReceivedEventArgs) Handles mSerialPort.ErrorReceived
        'Errors reported here
    End Sub

    Private Sub mSerialPort_PinChanged(ByVal sender As Object, ByVal e As System.IO.Ports.SerialPinChangedEventArgs) Handles mSerialPort.PinChanged
        'pin state has changed
        'do nothing for now
    End Sub

    Protected Overrides Function ReadInputs() As List(Of HardwareEvent)
        'This is an event driven device, but Mono never raises DataReceived: there the update
        'loop's poll hands waiting bytes to the same handler.
        If NoDataReceivedEvent AndAlso mSerialPort IsNot Nothing AndAlso mSerialPort.IsOpen AndAlso mSerialPort.BytesToRead > 0 Then mSerialPort_DataReceived(mSerialPort, Nothing)
        Return Nothing
    End Function

    ''' <summary>
    ''' Write Output value to Relay board
    ''' </summary>'''<param name="events"></param>
    Friend Overrides Sub WriteOutputs(events As List(Of HardwareEvent))
        Dim lbevents As New System.Lazy(Of List(Of HardwareEvent))
        Dim oneState As Boolean
        Dim Value As Integer = 0
        Dim line As Line
        For N = 1 To 8
            line = Me.Lines(N - 1)
            oneState = False
            Select Case line.LineType
                Case HardwareLineTypeEnum.Output
                    'set the bit accordingly
                    oneState = False
                    Select Case line.State
                        Case HardwareLineStateEnum.Invalid
                            Continue For
                        Case HardwareLineStateEnum.Flash
                            'set current output according to the flash phase (phase is either +vep half cycle or -vep half cycle of flash)
                            oneState = line.IsOn
                        Case HardwareLineStateEnum.Pulse, HardwareLineStateEnum.Set
                            oneState = True
                    End Select
                    'set or reset the bit accordingly:
                    If oneState Then
                        'line is supposed to be On (or High)
                        If line.ActiveLow Then
                            'relay drive active low, me set bit low
                            '(turn off) by doing nothing.
                        Else
                            'set Bit high (turn on)
                            Value = CInt(Value Or CLng(2 ^ (N - 1)))
                        End If
                    Else
                        'line is supposed to be Off
                        If line.ActiveLow Then
                            'relay drive is active low, to turn off, set
                            'output bit high (no current)
                            Value = CInt(Value Or CLng(2 ^ (N - 1)))
                        Else
                            'line is supposed to be off, and drive is Active High
                            'turn output off by setting bit low (do nothing)
                        End If
                    End If

                Case Else
                    'otherwise unused, or an Input line
                    'don't do anything with input or unused lines
            End Select
        Next
        If Value <> mLastPortValue Then
            Me.Write(-1, True, System.Text.Encoding.ASCII.GetBytes("!W" & Value & vbCr))
        End If
        mLastPortValue = Value
    End Sub

End Class
