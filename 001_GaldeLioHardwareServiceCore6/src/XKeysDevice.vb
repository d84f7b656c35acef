' Drives an X-keys USB unit through the PIEHidDotNet library, exposing its keys, jack inputs and
' GPIO pins as hardware lines. Open picks the matching unit, registers this object for data and
' error callbacks, builds the line-to-bit map from the model, and then sends setup commands. Input
' reports then arrive asynchronously in HandlePIEHidData, which turns two report bytes into line
' state changes. Outputs are pushed by WriteOutputs, which sends one report per output line whose
' level differs from the last one the unit accepted. Open must succeed before writes happen,
' because _pieDevice, _lastOutputs and _lineBits are only set there, and writes are gated on the
' ready flag Open sets last.
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Xml.Serialization
Imports GaldeLio.HardwareServiceCore6.XKeysApi
Imports PIEHidDotNet

<DataContract()>
Public Class XKeysDevice
    Inherits DeviceBase3
    Implements PIEDataHandler
    Implements PIEErrorHandler

    ''' <summary>
    ''' Each command byte goes in byte 1 of a freshly zeroed write report, byte 0 stays zero, and
    ''' the bytes after it carry the command's arguments.
    ''' </summary>
    Private Const XK_SET_LINE_DIRS As Byte = &HA0 'The command to set all pin directions - in or out 
    Private Const XK_SET_OUTPUTS As Byte = &HB5 'The command to set all output pins
    Private Const XK_SET_DIGITAL_OUTPUT As Byte = &HB3 'The command to set a single output pin
    Private Const XK_GET_DATA_NOW As Byte = &HB1 'The command to get data now
    Private Const XK_ENABLE_TIMESTAMP As Byte = &HD2 'The command to enable/disable timestamp
    ''' <summary>
    ''' The two report bytes read as 16 input bits, least significant bit first: byte 3 gives bits 0
    ''' to 7 and byte 4 gives bits 8 to 15, so bit 13 is bit 5 of byte 4.
    ''' </summary>
    Private Const INPUTS_BYTEINDEX1 As Integer = 3
    Private Const INPUTS_BYTEINDEX2 As Integer = 4

    ''' <summary>
    ''' Stays Nothing until Open finds a unit; Close uses ?. so that it tolerates this.
    ''' </summary>
    Private _pieDevice As PIEDevice
    Private _readData As Byte() = New Byte(-1) {}
    Private _deviceType As XKeysApi.XKeysDeviceTypeEnum
    ''' <summary>
    ''' Line index to the level the unit last accepted; recreated empty by each Open, so every
    ''' output is sent again after reopening.
    ''' </summary>
    Private _lastOutputs As Dictionary(Of Integer, Boolean)
    ''' <summary>
    ''' Pairs of (line index, bit position in the 16-bit input BitArray), filled by AssignLineBits
    ''' from the model type.
    ''' </summary>
    Private _lineBits As List(Of Tuple(Of Integer, Integer))

    ' current XKeys  device type (GPIO, XK16, XK24 etc)  
    Private _XKeysDeviceType As XKeysApi.XKeysDeviceTypeEnum

    Private Enum XKeysLineStateEnum
        Off
        [On]
        Flash
    End Enum

    Public Overrides ReadOnly Property Type() As DeviceBase.HardwareDeviceTypeEnum
        Get
            Return DeviceBase.HardwareDeviceTypeEnum.XKeys
        End Get
    End Property

    <DataMember()>
    Public Property XKeysDeviceType() As XKeysApi.XKeysDeviceTypeEnum
        Get
            Return _XKeysDeviceType
        End Get
        Set(ByVal value As XKeysApi.XKeysDeviceTypeEnum)
            ' Raises the change notification only for a real change, so reassigning the same type
            ' on reopen is silent.
            If Not _XKeysDeviceType.Equals(value) Then
                _XKeysDeviceType = value
                NotifyPropertyChanged("XKeysDeviceType")
            End If
        End Set
    End Property

    Public Overrides Sub Close()
        ___BRDebug.EnterMethod()

        ' Closing before any successful Open does nothing here, because _pieDevice is still
        ' Nothing.
        _pieDevice?.CloseInterface()

        ' Clearing the ready flag makes WriteOutputs return at once until the next Open.
        SetIsReady(False)

        Logger?.Information("Device Closed")
        ___BRDebug.ExitMethod()
    End Sub

    Protected Overrides Function ReadInputs() As List(Of HardwareEvent)
        ' XKeys devices report their inputs through async callback, not on a polling basis.
        Return Nothing
    End Function

    Friend Overrides Sub WriteOutputs(events As List(Of HardwareEvent))
        If Not GetIsReady() Then
            Return
        End If

        Dim data As Byte() = GetNewWriteArray()
        data(1) = XK_SET_OUTPUTS

        Dim isOn As Boolean

        For Each l As Line In Lines.Where(Function(ln) ln.LineType = HardwareLineTypeEnum.Output)
            isOn = False
            ' Flash follows the line's current blink phase, Pulse and Set drive the output on,
            ' Invalid lines are skipped, and any other state (such as Clear) leaves isOn False.
            Select Case l.State
                Case HardwareLineStateEnum.Flash
                    isOn = l.IsOn
                Case HardwareLineStateEnum.Pulse
                    isOn = True
                Case HardwareLineStateEnum.Set
                    isOn = True
                Case HardwareLineStateEnum.Invalid
                    Continue For
            End Select

            ' A line never sent before, or whose level changed, is written; repeated calls with
            ' unchanged state send nothing.
            If _lastOutputs.ContainsKey(l.LineIndex) = False OrElse _lastOutputs(l.LineIndex) <> isOn Then

                Select Case l.LineIndex
                    Case 5, 6, 7, 8, 9, 10, 11, 12
                        data(2) = CByte(l.LineIndex - 4)
                    Case 13, 14
                        data(2) = CByte(l.LineIndex - 2)
                    Case 15, 16
                        data(1) = XK_SET_DIGITAL_OUTPUT
                        data(2) = CByte(l.LineIndex - 15)
                End Select

                ' Byte 3 carries the level, 1 for on and 0 for off.
                data(3) = If(isOn, 1, 0)

                ' 404 is the value treated as busy; seeding it forces the first write, any other
                ' return ends the loop, and ten busy returns give up.
                Dim retVal As Integer = 404

                ' Loop while device is still busy. Note that the WriteData
                ' call may block, so this will attempt to retry for up to 1 second
                Dim retryCounter As Integer = 0
                While retVal = 404 AndAlso retryCounter < 10
                    retVal = _pieDevice.WriteData(data)
                    retryCounter += 1
                End While

                ' Only a write the unit took is recorded, so a failed one is sent again next time.
                If retVal = 0 Then _lastOutputs(l.LineIndex) = isOn
            End If


        Next

    End Sub

    ''' <summary>
    ''' Called by the library for each input report. Every mapped input line is passed to
    ''' ChangeLineState on every report, whether or not it changed. The report must hold at least
    ''' five bytes, because bytes 3 and 4 are read directly.
    ''' </summary>
    Public Sub HandlePIEHidData(data As Byte(), sourceDevice As PIEDevice) Implements PIEDataHandler.HandlePIEHidData

        ' Only lines configured as inputs are matched, so a mapped index configured as an output
        ' finds no line and is skipped.
        Dim inputLines As List(Of Line) = Lines.Where(Function(l) l.LineType = HardwareLineTypeEnum.Input).ToList()

        ' Now match up the inputs as BitArray
        Dim ba As BitArray = New BitArray(New Byte() {data(INPUTS_BYTEINDEX1), data(INPUTS_BYTEINDEX2)})

        Dim ln As Line
        Dim val As Boolean
        For Each bitpair As Tuple(Of Integer, Integer) In _lineBits

            ln = inputLines.Where(Function(l) l.LineIndex = bitpair.Item1).FirstOrDefault()

            If ln IsNot Nothing Then
                val = ba.[Get](bitpair.Item2)

                ' Update the line state
                ChangeLineState(ln, val, If(val, HardwareLineStateEnum.Set, HardwareLineStateEnum.Clear), HWStateChange.LineStateChangeSourceEnum.Device, Nothing, Nothing, True)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Errors are written to both this device's log and the server log; the device's ready state is
    ''' left unchanged.
    ''' </summary>
    Public Sub HandlePIEHidError([error] As Integer, sourceDevices As PIEDevice) Implements PIEErrorHandler.HandlePIEHidError
        Logger?.Information($"XKeys Error ({Description}): {[error]}")

        HardwareServer.Instance.AddServerLogEntry(Nothing, $"XKeys Error: {[error]}", HardwareServerLogEntry.StatusEnum.[Error])
    End Sub

    Private Sub AssignLineBits()
        _lineBits = New List(Of Tuple(Of Integer, Integer))()

        Select Case XKeysDeviceType
            Case XKeysApi.XKeysDeviceTypeEnum.GPIO
                _lineBits.Add(New Tuple(Of Integer, Integer)(5, 8))
                _lineBits.Add(New Tuple(Of Integer, Integer)(6, 9))
                _lineBits.Add(New Tuple(Of Integer, Integer)(7, 10))
                _lineBits.Add(New Tuple(Of Integer, Integer)(8, 11))
                _lineBits.Add(New Tuple(Of Integer, Integer)(9, 0))
                _lineBits.Add(New Tuple(Of Integer, Integer)(10, 1))
                _lineBits.Add(New Tuple(Of Integer, Integer)(11, 2))
                _lineBits.Add(New Tuple(Of Integer, Integer)(12, 3))
                _lineBits.Add(New Tuple(Of Integer, Integer)(13, 4))
                _lineBits.Add(New Tuple(Of Integer, Integer)(14, 5))
                _lineBits.Add(New Tuple(Of Integer, Integer)(1, 13))
                _lineBits.Add(New Tuple(Of Integer, Integer)(2, 12))
                _lineBits.Add(New Tuple(Of Integer, Integer)(3, 15))
                _lineBits.Add(New Tuple(Of Integer, Integer)(4, 14))
            Case XKeysApi.XKeysDeviceTypeEnum.XK3
                _lineBits.Add(New Tuple(Of Integer, Integer)(1, 1))
                _lineBits.Add(New Tuple(Of Integer, Integer)(2, 0))
                _lineBits.Add(New Tuple(Of Integer, Integer)(3, 4))
            Case XKeysApi.XKeysDeviceTypeEnum.XK12
                _lineBits.Add(New Tuple(Of Integer, Integer)(1, 1))
                _lineBits.Add(New Tuple(Of Integer, Integer)(2, 0))
                _lineBits.Add(New Tuple(Of Integer, Integer)(3, 3))
                _lineBits.Add(New Tuple(Of Integer, Integer)(4, 2))
                _lineBits.Add(New Tuple(Of Integer, Integer)(5, 5))
                _lineBits.Add(New Tuple(Of Integer, Integer)(6, 4))
                _lineBits.Add(New Tuple(Of Integer, Integer)(7, 7))
                _lineBits.Add(New Tuple(Of Integer, Integer)(8, 6))
                _lineBits.Add(New Tuple(Of Integer, Integer)(9, 9))
                _lineBits.Add(New Tuple(Of Integer, Integer)(10, 8))
                _lineBits.Add(New Tuple(Of Integer, Integer)(11, 11))
                _lineBits.Add(New Tuple(Of Integer, Integer)(12, 10))
            Case XKeysApi.XKeysDeviceTypeEnum.HD15
                _lineBits.Add(New Tuple(Of Integer, Integer)(1, 8))
                _lineBits.Add(New Tuple(Of Integer, Integer)(2, 9))
                _lineBits.Add(New Tuple(Of Integer, Integer)(3, 10))
                _lineBits.Add(New Tuple(Of Integer, Integer)(4, 11))
                _lineBits.Add(New Tuple(Of Integer, Integer)(5, 0))
                _lineBits.Add(New Tuple(Of Integer, Integer)(6, 1))
                _lineBits.Add(New Tuple(Of Integer, Integer)(7, 2))
                _lineBits.Add(New Tuple(Of Integer, Integer)(8, 3))
                _lineBits.Add(New Tuple(Of Integer, Integer)(9, 4))
                _lineBits.Add(New Tuple(Of Integer, Integer)(10, 5))
                _lineBits.Add(New Tuple(Of Integer, Integer)(11, 15))
                _lineBits.Add(New Tuple(Of Integer, Integer)(12, 14))
                _lineBits.Add(New Tuple(Of Integer, Integer)(13, 13))
                _lineBits.Add(New Tuple(Of Integer, Integer)(14, 12))
        End Select
    End Sub

    Public Overrides Function Open(logDir As String) As Boolean
        ___BRDebug.EnterMethod()

        ' The base open runs first; the device's own log file is named from its sanitised
        ' Description.
        MyBase.Open(logDir)

        InitLog(Path.Combine(logDir, ___BRGeneral.SanitiseFilename(Description, "") & ".log"))

        ' The unit is declared unable to flash or pulse in hardware.
        CanFlash = False
        CanPulse = False

        ' One device matching this product ID, usage page 12 and a 36-byte write length is used:
        ' the one enumerated at this device's index (DeviceReference - 1000, as EnumerateDevices
        ' numbers them) when it matches, so two units of one model each get their own, else the first.
        Dim allDevices = PIEDevice.EnumeratePIE()
        ' OrderBy is stable, so the unit at the expected enumeration index comes first and the
        ' rest keep enumeration order. The index is taken from the full enumeration, not from the
        ' filtered list.
        Dim devices = allDevices.Where(Function(d) d.Pid = Me.DeviceHandle AndAlso d.HidUsagePage = 12 AndAlso d.WriteLength = 36).OrderBy(Function(d) If(Array.IndexOf(allDevices, d) = DeviceReference - DeviceBaseIndexXKeys, 0, 1)).ToList()

        If devices.Count <> 0 Then
            _pieDevice = devices(0)
            ' The type must be set before AssignLineBits and the GPIO check below, both of which
            ' depend on it.
            Me.XKeysDeviceType = XKeyTypeFromPID(_pieDevice.Pid)
            _pieDevice.SetupInterface(False)
            ' Registering this object routes incoming reports to HandlePIEHidData and failures to
            ' HandlePIEHidError.
            _pieDevice.SetDataCallback(Me, DataCallbackFilterType.IgnoreUsage)
            _pieDevice.SetErrorCallback(Me)
            _readData = New Byte(_pieDevice.ReadLength - 1) {}
            _lastOutputs = New Dictionary(Of Integer, Boolean)()

            ' The map is built before GetDataNow, because the report that request triggers is
            ' decoded through _lineBits in HandlePIEHidData.
            AssignLineBits()
            EnableTimestamp(False)
            If XKeysDeviceType = XKeysApi.XKeysDeviceTypeEnum.GPIO Then
                ' Pin directions are sent only for GPIO units, before the first data request, so
                ' the pins are configured before any input report is requested.
                SetPinDirections()
            End If
            RenameLines()
            GetDataNow()
            HardwareServer.Instance.AddServerLogEntry(Nothing, $"{Description}: Device opened", HardwareServerLogEntry.StatusEnum.OK)
            Logger?.Information("Device Opened")

            ' Ready is set last, so WriteOutputs sends nothing during setup; input callbacks do
            ' not check this flag.
            SetIsReady(True)
        Else
            HardwareServer.Instance.AddServerLogEntry(Nothing, $"{Description}: Device failed to open: No XKeys devices found", HardwareServerLogEntry.StatusEnum.[Error])
            Logger?.Information("Failed to Open: No XKeys devices found")
        End If

        ___BRDebug.ExitMethod()

        ' True exactly when a matching unit was found and set up.
        Return devices.Count > 0
    End Function

    Private Function GetNewReadArray() As Byte()
        Return New Byte(_pieDevice.ReadLength - 1) {}
    End Function

    ''' <summary>
    ''' The report is sized to the unit's write length, and every byte starts at zero.
    ''' </summary>
    Private Function GetNewWriteArray() As Byte()
        Return New Byte(_pieDevice.WriteLength - 1) {}
    End Function

    ''' <summary>
    ''' Only HD15 units get renamed lines: their indices 11 to 14 are the jack inputs.
    ''' </summary>
    Private Sub RenameLines()
        If XKeysDeviceType = XKeysApi.XKeysDeviceTypeEnum.HD15 Then
            For Each ln As Line In Lines
                Select Case ln.LineIndex
                    Case 11
                        ln.Description = "Jack Input 1L"
                    Case 12
                        ln.Description = "Jack Input 1R"
                    Case 13
                        ln.Description = "Jack Input 2L"
                    Case 14
                        ln.Description = "Jack Input 2R"
                End Select
            Next
        End If
    End Sub

    Private Sub SetPinDirections()
        ' First all GPIO pins. Hardware supports 0 = Input, 1 = Output

        Dim data As Byte() = GetNewWriteArray()
        data(1) = XK_SET_LINE_DIRS

        Dim pinLine As Line = Lines.Where(Function(l) l.LineIndex = 5).FirstOrDefault()
        If pinLine IsNot Nothing Then
            If pinLine.LineType = HardwareLineTypeEnum.Input Then
                data(2) = data(2) Or &H1
            End If
        End If

        pinLine = Lines.Where(Function(l) l.LineIndex = 6).FirstOrDefault()
        If pinLine IsNot Nothing Then
            If pinLine.LineType = HardwareLineTypeEnum.Input Then
                data(2) = data(2) Or &H2
            End If
        End If

        pinLine = Lines.Where(Function(l) l.LineIndex = 7).FirstOrDefault()
        If pinLine IsNot Nothing Then
            If pinLine.LineType = HardwareLineTypeEnum.Input Then
                data(2) = data(2) Or &H4
            End If
        End If

        pinLine = Lines.Where(Function(l) l.LineIndex = 8).FirstOrDefault()
        If pinLine IsNot Nothing Then
            If pinLine.LineType = HardwareLineTypeEnum.Input Then
                data(2) = data(2) Or &H8
            End If
        End If

        pinLine = Lines.Where(Function(l) l.LineIndex = 9).FirstOrDefault()
        If pinLine IsNot Nothing Then
            If pinLine.LineType = HardwareLineTypeEnum.Input Then
                data(3) = data(3) Or &H1
            End If
        End If

        pinLine = Lines.Where(Function(l) l.LineIndex = 10).FirstOrDefault()
        If pinLine IsNot Nothing Then
            If pinLine.LineType = HardwareLineTypeEnum.Input Then
                data(3) = data(3) Or &H2
            End If
        End If

        pinLine = Lines.Where(Function(l) l.LineIndex = 11).FirstOrDefault()
        If pinLine IsNot Nothing Then
            If pinLine.LineType = HardwareLineTypeEnum.Input Then
                data(3) = data(3) Or &H4
            End If
        End If

        pinLine = Lines.Where(Function(l) l.LineIndex = 12).FirstOrDefault()
        If pinLine IsNot Nothing Then
            If pinLine.LineType = HardwareLineTypeEnum.Input Then
                data(3) = data(3) Or &H8
            End If
        End If

        pinLine = Lines.Where(Function(l) l.LineIndex = 13).FirstOrDefault()
        If pinLine IsNot Nothing Then
            If pinLine.LineType = HardwareLineTypeEnum.Input Then
                data(3) = data(3) Or &H10
            End If
        End If

        pinLine = Lines.Where(Function(l) l.LineIndex = 14).FirstOrDefault()
        If pinLine IsNot Nothing Then
            If pinLine.LineType = HardwareLineTypeEnum.Input Then
                data(3) = data(3) Or &H20
            End If
        End If

        pinLine = Lines.Where(Function(l) l.LineIndex = 15).FirstOrDefault()
        If pinLine IsNot Nothing Then
            If pinLine.LineType = HardwareLineTypeEnum.Input Then
                data(3) = data(3) Or &H40
            End If
        End If

        pinLine = Lines.Where(Function(l) l.LineIndex = 16).FirstOrDefault()
        If pinLine IsNot Nothing Then
            If pinLine.LineType = HardwareLineTypeEnum.Input Then
                data(3) = data(3) Or &H80
            End If
        End If

        ' The same busy-retry as WriteOutputs, but the final return value is discarded.
        Dim retVal As Integer = 404

        ' Loop while device is still busy. Note that the WriteData
        ' call may block, so this will attempt to retry for up to 1 second
        Dim retryCounter As Integer = 0
        While retVal = 404 AndAlso retryCounter < 10
            retVal = _pieDevice.WriteData(data)
            retryCounter += 1
        End While
    End Sub

    ''' <summary>
    ''' Byte 2 is 1 to enable and stays 0 to disable; Open always sends disable.
    ''' </summary>
    Private Sub EnableTimestamp(enable As Boolean)
        Dim data As Byte() = GetNewWriteArray()
        data(1) = XK_ENABLE_TIMESTAMP
        If enable Then data(2) = 1

        Dim retVal As Integer = 404

        ' Loop while device is still busy. Note that the WriteData
        ' call may block, so this will attempt to retry for up to 1 second
        Dim retryCounter As Integer = 0
        While retVal = 404 AndAlso retryCounter < 10
            retVal = _pieDevice.WriteData(data)
            retryCounter += 1
        End While
    End Sub

    ''' <summary>
    ''' Asks the unit for an immediate input report, so line states are filled in at open without
    ''' waiting for a key press.
    ''' </summary>
    Private Sub GetDataNow()
        Dim data As Byte() = GetNewWriteArray()
        data(1) = XK_GET_DATA_NOW

        Dim retVal As Integer = 404

        ' Loop while device is still busy. Note that the WriteData
        ' call may block, so this will attempt to retry for up to 1 second
        Dim retryCounter As Integer = 0
        While retVal = 404 AndAlso retryCounter < 10
            retVal = _pieDevice.WriteData(data)
            retryCounter += 1
        End While
    End Sub

    ''' <summary>
    ''' This device has no extra parameters, so the element carries no child elements.
    ''' </summary>
    Public Overrides Function GetAdditionalParametersXml() As XElement
        Dim el As New XElement((XName.Get("additionalParameters")))

        el.Add("")

        Return el
    End Function

    ''' <summary>
    ''' The node is ignored, and success is always reported.
    ''' </summary>
    Public Overrides Function SetAdditionalParametersXml(ByVal node As XElement) As Boolean

        Return True
    End Function


End Class
