' Drives an eight-relay board over either a serial port or UDP, chosen by KMtronicDeviceType, and
' saves its connection settings as XML. Open builds the transport for the chosen type and clears
' the read flag; ReadInputs then queries the board once for its relay states, copies them into the
' output lines and stores them as a bit mask in mLastState. WriteOutputs rebuilds that mask from
' the line states on each call and sends it only when it differs from mLastState. Close shuts
' whichever transport the current type names. Option Strict Off lets the Double results of the
' bit-mask arithmetic narrow implicitly to Byte.
Option Strict Off

Imports System.IO.Ports
Imports System.Runtime.Serialization
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

<DebuggerDisplay("Type:{KMTronicDeviceType}"), DataContract()> Public Class KMTronicDevice
    Inherits DeviceBase

    ''' <summary>
    ''' The numeric values are what GetAdditionalParametersXml writes and what
    ''' SetAdditionalParametersXml parses back.
    ''' </summary>
    Public Enum DeviceTypeEnum
        USB = 0
        LAN = 1
    End Enum

    Private _KMtronicDeviceType As DeviceTypeEnum = DeviceTypeEnum.USB

    <DataMember()> _
    Public Property KMtronicDeviceType() As DeviceTypeEnum
        Get
            Return Me._KMtronicDeviceType
        End Get
        Set(value As DeviceTypeEnum)
            ' Change events fire only when the value really changes, so setting the same value
            ' again raises nothing.
            If Not Me._KMtronicDeviceType.Equals(value) Then

                Me._KMtronicDeviceType = value

                Me.NotifyPropertyChanged("KMtronicDeviceType")
                Me.NotifyPropertyChanged("Description")
            End If
        End Set
    End Property

    Private _PortName As String = ""

    <DataMember()> _
    Public Property PortName() As String
        Get
            Return Me._PortName
        End Get
        Set(ByVal value As String)
            ' The Nothing check comes first because Equals cannot be called on a Nothing field.
            If Me._PortName Is Nothing OrElse Not Me._PortName.Equals(value) Then
                Me._PortName = value
                Me.NotifyPropertyChanged("PortName")
                Me.NotifyPropertyChanged("Description")
            End If
        End Set
    End Property

    Private _LanIPAddress As String = "10.1.100.101"

    <DataMember()> _
    Public Property LanIPAddress() As String
        Get
            Return Me._LanIPAddress
        End Get
        Set(ByVal value As String)
            If Me._LanIPAddress Is Nothing OrElse Not Me._LanIPAddress.Equals(value) Then
                Me._LanIPAddress = value
                Me.NotifyPropertyChanged("LanIPAddress")
            End If
        End Set
    End Property

    Private _LanUdpSourcePort As Integer = 12345

    <DataMember()> _
    Public Property LanUdpSourcePort() As Integer
        Get
            Return Me._LanUdpSourcePort
        End Get
        Set(ByVal value As Integer)
            If Not Me._LanUdpSourcePort.Equals(value) Then
                Me._LanUdpSourcePort = value
                Me.NotifyPropertyChanged("LanUdpSourcePort")
            End If
        End Set
    End Property

    Private _LanUdpDestinationPort As Integer = 12345

    <DataMember()> _
    Public Property LanUdpDestinationPort() As Integer
        Get
            Return Me._LanUdpDestinationPort
        End Get
        Set(ByVal value As Integer)
            If Not Me._LanUdpDestinationPort.Equals(value) Then
                Me._LanUdpDestinationPort = value
                Me.NotifyPropertyChanged("LanUdpDestinationPort")
            End If
        End Set
    End Property

    Const PAYLOAD_INDEX As Integer = 2
    Private _SerialPort As SerialPort
    Private _UdpClient As UdpClient
    ''' <summary>
    ''' Bit i-1 holds relay i, with 1 meaning the relay is driven. It is set by ReadInputs and by
    ''' each write, and WriteOutputs compares against it to skip sends that would change nothing.
    ''' </summary>
    Private mLastState As Byte

    Private _IsOpen As Boolean
    Private mHaveReadOutputStates As Boolean

    ''' <summary>
    ''' The device has no inputs and exactly eight outputs. The lines are added in relay order, so
    ''' with InputLineCount at 0, relay i sits at Lines(i - 1), the index used by both ReadInputs
    ''' and WriteOutputs.
    ''' </summary>
    Public Sub New()
        MyBase.New
        ___BRDebug.EnterMethod

        Me.Description = "KMTronic Device"

        Me.InputLineCount = 0
        Me.ExtraInputLineCount = 0

        Me.OutputLineCount = 8
        Me.ExtraOutputLineCount = 0

        Dim tmpLine As Line

        For index As Integer = 1 To Me.OutputLineCount

            tmpLine = New Line()
            tmpLine.LineType = HardwareLineTypeEnum.Output
            tmpLine.ActiveLow = False
            tmpLine.Available = True
            With tmpLine
                .Color = Drawing.Color.FromArgb(97, 132, 62).ToArgb
                .Description = "Output Line " & index
                .LineIndex = index
            End With

            Me.Lines.Add(tmpLine)

        Next

        ___BRDebug.ExitMethod
    End Sub

    Public Overrides ReadOnly Property Type As DeviceBase.HardwareDeviceTypeEnum
        Get
            Return DeviceBase.HardwareDeviceTypeEnum.KMTronic
        End Get
    End Property

    ''' <summary>
    ''' The transport is chosen by the current device type, so the type should not change while the
    ''' device is open.
    ''' </summary>
    Public Overrides Sub Close()
        ___BRDebug.EnterMethod

        Select Case KMtronicDeviceType
            Case DeviceTypeEnum.USB
                CloseUsb()

            Case DeviceTypeEnum.LAN
                CloseLan()

        End Select

        ' The flag is cleared even if closing the port or socket threw, because those errors are
        ' logged and swallowed.
        _IsOpen = False

        SetIsReady(False)
        Me.Logger?.Information("Device Closed")
        ___BRDebug.ExitMethod
    End Sub

    Private Sub CloseLan()
        Try
            Me._UdpClient?.Close()
        Catch ex As Exception
            Me.Logger?.Error(ex, "Failed to close LAN device: {Exception}")
        End Try
    End Sub

    Private Sub CloseUsb()
        Try
            Me._SerialPort?.Close()
        Catch ex As Exception
            Me.Logger?.Error(ex, "Failed to close Serial device: {Exception}")
        End Try
    End Sub

    ''' <summary>
    ''' Calling Open again while the device is open returns True and builds nothing new.
    ''' </summary>
    Public Overrides Function Open(ByVal logDir As String) As Boolean
        If _IsOpen Then
            Return True
        Else
            MyBase.Open(logDir)
            ' The log file name comes from the sanitised Description, so a device renamed before
            ' opening logs to a different file.
            Me.InitLog(System.IO.Path.Combine(logDir, ___BRGeneral.SanitiseFilename(Me.Description, "") & ".log"))
            ___BRDebug.EnterMethod

            Me.CanFlash = True
            Me.CanPulse = True
            ' Clearing this flag lets the next ReadInputs call fetch the relay states once more.
            Me.HaveReadOutputStates = False

            Select Case KMtronicDeviceType
                Case DeviceTypeEnum.USB
                    _IsOpen = OpenUsb()

                Case DeviceTypeEnum.LAN
                    _IsOpen = OpenLan()

            End Select

            If _IsOpen Then
                HardwareServer.Instance.AddServerLogEntry(Nothing, $"{Me.Description}: Device opened", HardwareServerLogEntry.StatusEnum.OK)
                Me.Logger?.Information("Device Opened")
            End If
            Me.SetIsReady(_IsOpen)
            ___BRDebug.ExitMethod
            Return _IsOpen
        End If
    End Function

    Private mLanRemoteEndPoint As IPEndPoint


    ''' <summary>
    ''' IPAddress.Parse throws on a badly formed address, and the UdpClient constructor throws if
    ''' the local port cannot be bound; both cases are logged and return False.
    ''' </summary>
    Private Function OpenLan() As Boolean
        Dim result As Boolean = False

        Try

            Me.mLanRemoteEndPoint = New IPEndPoint(IPAddress.Parse(Me.LanIPAddress), Me.LanUdpDestinationPort)

            ' The socket is bound to the local source port. Sends and the reply in ReadInputs use
            ' this one client.
            _UdpClient = New UdpClient(Me.LanUdpSourcePort)

            result = True
        Catch ex As Exception
            HardwareServer.Instance.AddServerLogEntry(Nothing, $"Failed to open KMTronic LAN device on local UDP port {Me.LanUdpSourcePort}: {ex.Message}", HardwareServerLogEntry.StatusEnum.Error)
            Me.Logger?.Error(ex, "Failed to open LAN device: {Exception}")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Opens the port at 9600 baud, 8 data bits, no parity and one stop bit on the configured
    ''' PortName. Any failure, such as a missing or busy port, is logged and returns False.
    ''' </summary>
    Private Function OpenUsb() As Boolean
        ___BRDebug.EnterMethod
        Try

            _SerialPort = New SerialPort()

            With _SerialPort
                .BaudRate = 9600
                .Parity = Parity.None
                .DataBits = 8
                .StopBits = StopBits.One

            End With
            _SerialPort.PortName = PortName

            ' With 50 ms timeouts, the Read in ReadInputs throws a TimeoutException if the board
            ' is silent, and ReadInputs catches it.
            _SerialPort.ReadTimeout = 50
            _SerialPort.WriteTimeout = 50

            _SerialPort.Open()
            ___BRDebug.ExitMethod
            Return True

        Catch ex As Exception
            ___BRDebug.AppendException(DebugMode.Information, ex)
            HardwareServer.Instance.AddServerLogEntry(Nothing, $"Failed to open KMTronic USB device: {ex.Message}", HardwareServerLogEntry.StatusEnum.Error)
            Me.Logger?.Error(ex, "Failed to open USB device: {Exception}")
            ___BRDebug.ExitMethod
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The device type is written as its integer value, and both strings go in CDATA so any
    ''' characters survive the round trip.
    ''' </summary>
    Public Overrides Function GetAdditionalParametersXml() As System.Xml.Linq.XElement
        Dim result As New XElement(XName.Get("additionalParameters", ""))

        result.Add(New XElement(XName.Get("deviceType", ""), CInt(Me.KMtronicDeviceType)))
        result.Add(New XElement(XName.Get("portName", ""), New XCData(Me.PortName)))
        result.Add(New XElement(XName.Get("lanIpAddress", ""), New XCData(Me.LanIPAddress)))
        result.Add(New XElement(XName.Get("lanUdpSourcePort", ""), Me.LanUdpSourcePort))
        result.Add(New XElement(XName.Get("lanUdpDestinationPort", ""), Me.LanUdpDestinationPort))


        Return result
    End Function

    ''' <summary>
    ''' Values are applied in order with no rollback, so if a later element is missing or not
    ''' numeric, the earlier properties keep their new values and the method returns False.
    ''' </summary>
    Public Overrides Function SetAdditionalParametersXml(node As XElement) As Boolean
        If node Is Nothing Then Return False

        ___BRDebug.EnterMethod

        Dim result As Boolean

        Try
            Dim deviceType As KMTronicDevice.DeviceTypeEnum

            ' Enum.TryParse accepts either the stored integer or the member name. If parsing
            ' fails, the current type is kept.
            If [Enum].TryParse(If(node.Descendants(XName.Get("deviceType", "")).ElementAtOrDefault(0).Value, ""), deviceType) Then
                Me.KMtronicDeviceType = deviceType
            End If
            Me.PortName = node.Descendants(XName.Get("portName", "")).ElementAtOrDefault(0).Value
            Me.LanIPAddress = node.Descendants(XName.Get("lanIpAddress", "")).ElementAtOrDefault(0).Value
            ' CInt throws on empty or non-numeric text, and the catch below turns that into False.
            Me.LanUdpSourcePort = CInt(node.Descendants(XName.Get("lanUdpSourcePort", "")).ElementAtOrDefault(0).Value)
            Me.LanUdpDestinationPort = CInt(node.Descendants(XName.Get("lanUdpDestinationPort", "")).ElementAtOrDefault(0).Value)

            result = True
        Catch ex As Exception
            result = False
        End Try
        ___BRDebug.ExitMethod

        Return result
    End Function


    ''' <summary>
    ''' Reads only the relay outputs, because the board has no inputs. It returns a list of events
    ''' only for lines whose state changed, and otherwise returns Nothing.
    ''' </summary>
    Protected Overrides Function ReadInputs() As List(Of HardwareEvent)
        ' After one attempt that reaches the end of its Try block, the states are not read again
        ' until Open clears the flag.
        If Me.HaveReadOutputStates Then
            Return Nothing
        End If

        ' Lazy means no list is made unless some line changes. IsValueCreated at the end then
        ' decides between the list and Nothing.
        Dim tmpResult As New Lazy(Of List(Of HardwareEvent))

        Select Case KMtronicDeviceType
            Case DeviceTypeEnum.LAN
                Try
                    Const PAYLOAD_LENGTH As Integer = 8
                    Dim receiveData As Byte() = Encoding.ASCII.GetBytes("FF0000")

                    Dim responseData() As Byte = Nothing
                    Dim receiveComplete As Boolean
                    Me._UdpClient.Send(receiveData, receiveData.Length, Me.mLanRemoteEndPoint)


                    ' The callback runs on another thread and sets receiveComplete, which the loop
                    ' below checks.
                    Me._UdpClient.BeginReceive(Sub(ar)
                                                   Try
                                                       responseData = Me._UdpClient.EndReceive(ar, Me.mLanRemoteEndPoint)
                                                       receiveComplete = True
                                                   Catch
                                                   End Try
                                               End Sub, Nothing)

                    Dim timer = Stopwatch.StartNew

                    ' The loop spins the CPU for at most 50 ms. If no reply arrives in that time,
                    ' no line changes, but the flag below is still set, so the read is not
                    ' retried.
                    While timer.ElapsedMilliseconds <= 50
                        If receiveComplete Then

                            Exit While
                        End If
                    End While

                    ' A reply shorter than eight bytes makes Array.Copy throw. The catch then logs
                    ' it and leaves the flag unset, so the next call retries.
                    If receiveComplete AndAlso responseData IsNot Nothing AndAlso responseData.Length <> 0 Then

                        Dim payloadData(PAYLOAD_LENGTH - 1) As Byte
                        Array.Copy(responseData, payloadData, PAYLOAD_LENGTH)

                        Dim output As String = Encoding.ASCII.GetString(payloadData)

                        Dim state As Byte = 0
                        For i As Integer = 1 To Me.OutputLineCount

                            Dim tmpLine As Line = Me.Lines(Me.InputLineCount + i - 1)

                            ' Each reply character is one relay. Under Option Strict Off,
                            ' CBool("0") gives False and CBool("1") gives True, while a
                            ' non-numeric character throws and is caught below.
                            Dim tmpIsOn As Boolean = CBool(output.Substring(i - 1, 1))

                            Dim tmpState As HardwareLineStateEnum = If(tmpIsOn, HardwareLineStateEnum.Set, HardwareLineStateEnum.Clear)

                            If Me.ChangeLineState(tmpLine, tmpIsOn, tmpState, HWStateChange.LineStateChangeSourceEnum.Device, Nothing, Nothing, True) Then
                                tmpResult.Value.Add(New HardwareEvent(Me, tmpLine, Me.ServerInfo))

                            End If

                            If tmpIsOn Then
                                ' This builds the mask bit by bit; for example, relays 1 and 3 on
                                ' give 1 + 4 = 5.
                                state = state Or 2 ^ (i - 1)
                            End If
                        Next

                        Me.mLastState = state

                    End If

                    ' The flag is set whether or not a usable reply arrived.
                    Me.HaveReadOutputStates = True

                Catch ex As Exception
                    Me.Logger?.Error(ex, "Failed to read LAN inputs: {Exception}")
                End Try

            Case DeviceTypeEnum.USB
                Dim data() As Byte = {&HFF, &H9, &H0}

                Try
                    Me._SerialPort.Write(data, 0, data.Length)

                    Dim output As Byte() = New Byte(7) {}
                    Dim numBytesRead As Integer

                    ' SerialPort.Read can return fewer bytes than asked for. Only a full
                    ' eight-byte reply is used, and a short one leaves the lines unchanged.
                    numBytesRead = Me._SerialPort.Read(output, 0, 8)

                    If numBytesRead = 8 Then

                        Dim state As Byte = 0
                        For i As Integer = 1 To Me.OutputLineCount

                            Dim tmpLine As Line = Me.Lines(Me.InputLineCount + i - 1)

                            ' Each reply byte is one relay, and any nonzero byte counts as on.
                            Dim tmpIsOn As Boolean = CBool(output(i - 1))

                            Dim tmpState As HardwareLineStateEnum = If(tmpIsOn, HardwareLineStateEnum.Set, HardwareLineStateEnum.Clear)

                            If Me.ChangeLineState(tmpLine, tmpIsOn, tmpState, HWStateChange.LineStateChangeSourceEnum.Device, Nothing, Nothing, True) Then
                                tmpResult.Value.Add(New HardwareEvent(Me, tmpLine, Me.ServerInfo))

                            End If

                            If tmpIsOn Then
                                state = state Or 2 ^ (i - 1)
                            End If
                        Next

                        Me.mLastState = state

                    End If

                    Me.HaveReadOutputStates = True

                Catch ex As Exception
                    Me.Logger?.Error(ex, "Failed to read USB inputs: {Exception}", ex)
                End Try

        End Select

        If tmpResult.IsValueCreated Then
            Return tmpResult.Value
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' The mask is rebuilt from every output line's state, not from the events passed in.
    ''' </summary>
    Friend Overrides Sub WriteOutputs(events As List(Of HardwareEvent))

        Dim tmpResult As New Lazy(Of List(Of HardwareEvent))

        Dim isOn As Boolean
        Dim state As Byte

        For i As Integer = 1 To Me.OutputLineCount

            Dim tmpLine As Line = Me.Lines(Me.InputLineCount + i - 1)

            isOn = False

            ' A flashing line follows its current IsOn phase. A pulsing line is held on, so the
            ' relay stays driven while the pulse lasts.
            Select Case tmpLine.State

                Case HardwareLineStateEnum.Flash
                    isOn = tmpLine.IsOn

                Case HardwareLineStateEnum.Pulse
                    isOn = True

                Case HardwareLineStateEnum.Set
                    isOn = True

                Case HardwareLineStateEnum.Clear

            End Select

            ' ActiveLow flips the bit: an ActiveLow line that is on leaves its bit clear, and one
            ' that is off sets it.
            If isOn Then

                If Not tmpLine.ActiveLow Then
                    state = state Or 2 ^ (i - 1)
                End If
            Else

                If tmpLine.ActiveLow Then
                    state = state Or 2 ^ (i - 1)
                End If
            End If
        Next

        ' When no line's bit changes, nothing is sent to the board.
        If state <> Me.mLastState Then

            Select Case KMtronicDeviceType
                Case DeviceTypeEnum.LAN
                    ' The mask goes out as two hex characters. For example, relays 2 and 4 driven
                    ' give 2 + 8 = 10, so the text sent is "FFE00A".
                    Dim bin As String = "FFE0" & state.ToString("X2")
                    ___BRDebug.Append($"Writing '{bin}' to KMTronic LAN device", DebugMode.Information, DebugIndent.None)
                    Dim stateString As Byte() = Encoding.ASCII.GetBytes(bin)
                    Try
                        Me._UdpClient.Send(stateString, stateString.Length, Me.mLanRemoteEndPoint)
                    Catch ex As Exception
                        Me.Logger?.Error(ex, "Failed to write LAN outputs: {Exception}")
                        ' The last state is kept, so the next call sends again.
                        Exit Sub
                    End Try

                Case DeviceTypeEnum.USB
                    ' This text is used only in the debug message. The bytes actually sent are
                    ' built on the next line and carry the mask as a raw byte.
                    Dim bin As String = "FF0A + " & Convert.ToString(state, 2)
                    ___BRDebug.Append($"Writing '{bin}' to KMTronic USB device", DebugMode.Information, DebugIndent.None)
                    Dim usbState As Byte() = {&HFF, &HA, state}
                    Try
                        Me._SerialPort.Write(usbState, 0, usbState.Length)
                    Catch ex As Exception
                        Me.Logger?.Error(ex, "Failed to write USB outputs: {Exception}")
                        Exit Sub
                    End Try
            End Select


        End If

        ' This line is reached only when the send succeeded or nothing needed sending, so
        ' mLastState always matches what the board was last told.
        Me.mLastState = state
    End Sub

End Class
