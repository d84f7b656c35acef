Imports System.Runtime.Serialization
Imports GaldeLio.Common6


''' <summary>
''' Advantech DAQNavi driver. Device details are filled in by DaqNaviDevices.GetDeviceInfo during
''' Open.
''' </summary>
<DataContract>
Public Class DAQNaviDevice
    Inherits DeviceBase


    Public Sub New()
        MyBase.New()
        Description = "Advantech DAQNavi Device"
    End Sub

    ''' <summary>
    ''' Always returns True, even when GetDeviceInfo throws. In that case the error is logged and
    ''' the device is not marked ready.
    ''' </summary>
    Public Overrides Function Open(logDir As String) As Boolean
        MyBase.Open(logDir)

        InitLog(System.IO.Path.Combine(logDir, ___BRGeneral.SanitiseFilename(Description, "") & ".log"))

        Me.CanFlash = True
        Me.CanPulse = True

        ' Reset on every Open, so the first WriteOutputs after a reopen writes every port again.
        mLastPortValue = New Dictionary(Of Integer, Integer)
        Try
            DaqNaviDevices.GetDeviceInfo(Me)
            HardwareServer.Instance.AddServerLogEntry(Nothing, $"{Description}: Device opened", HardwareServerLogEntry.StatusEnum.OK)
            Logger?.Information("Device Opened")
            SetIsReady(True)
        Catch ex As Exception
            HardwareServer.Instance.AddServerLogEntry(Nothing, $"{Description}: Failed to open Device: {ex.Message}", HardwareServerLogEntry.StatusEnum.Error)
            Logger?.Error(ex, "Failed to open: {Exception}")
        End Try

        Return True
    End Function

    Public Overrides Sub Close()
        SetIsReady(False)
        Logger?.Information("Device Closed")
    End Sub

    Public Overrides ReadOnly Property Type As HardwareDeviceTypeEnum
        Get
            Return HardwareDeviceTypeEnum.AdvantechDAQNavi
        End Get
    End Property

    Public Overrides Function GetAdditionalParametersXml() As XElement
        Dim ele = New XElement(XName.Get("additionalParameters"))
        ele.Add("")
        Return ele
    End Function
    Public Overrides Function SetAdditionalParametersXml(node As XElement) As Boolean
        Return True
    End Function


    'This deals only with Single Byte Devices
    'Non-Referenced port bits are immaterial as the end result of them is not read from these registers
    'This means the state of e.g. Port 40 bit 1 is, at the hardware level, not read from Port40 bit 1, but from the physical input  (e.g. PORT0B BIT4)
    'The result of this muddied situation is that the Line.Index value of inputs are all internal - they have no relation to any port + bit on the DAQNavi


    Protected Overrides Function ReadInputs() As List(Of HardwareEvent)

        Dim newevents As New Lazy(Of List(Of HardwareEvent))
        Dim value As Byte
        Dim readvalue As BitArray
        Dim statebool As Boolean
        Dim state As HardwareLineStateEnum
        Dim port As Integer

        ' One port is read per eight input lines; for example, 16 inputs reads ports 0 and 1.
        For group = 0 To (Me.InputLineCount / 8) - 1

            port = group
            DaqNaviDevices.Read(DeviceHandle, port, value)
            group = port

            ' BitArray maps bit l of the byte to Item(l), least significant bit first.
            readvalue = New BitArray(New Byte() {value})
            For l = 0 To 7 'read each discrete bit that makes up this port value
                ' Port 0 bit 0 is line index 1, and port 1 bit 7 is index 16.
                Dim SearchIndex As Integer = group * 8 + l + 1
                Dim line = Lines.FirstOrDefault(Function(lin) lin.LineType = HardwareLineTypeEnum.Input AndAlso lin.LineIndex = SearchIndex)
                If line IsNot Nothing Then 'we should always expect each port bit to have a matching line index (eventually!)
                    'get current line state
                    statebool = readvalue.Item(l)
                    If line.ActiveLow Then statebool = Not statebool

                    state = CType(If(statebool, 1, 0), HardwareLineStateEnum)

                    If ChangeLineState(line, statebool, state, HWStateChange.LineStateChangeSourceEnum.Device, Nothing, Nothing, True) Then
                        newevents.Value.Add(New HardwareEvent(Me, line, ServerInfo))
                    End If
                End If
            Next
        Next

        Return If(newevents.IsValueCreated, newevents.Value, Nothing)

    End Function

    Private mLastPortValue As Dictionary(Of Integer, Integer)

    'This deals only with Single Byte Devices
    Friend Overrides Sub WriteOutputs(events As List(Of HardwareEvent))

        'Check we have something to write and quit if we dont
        If events.Any(Function(ev) ev.Line.LineType = HardwareLineTypeEnum.Output AndAlso Not ev.Line.State = HardwareLineStateEnum.Invalid) Then

            Dim newevents As New Lazy(Of List(Of HardwareEvent))
            Dim b As Boolean
            ' Output ports are numbered from 0, but output line indexes start after the inputs.
            ' With 16 inputs, port 0 bit 1 is index 17.
            For port As Integer = 0 To (Me.OutputLineCount / 8) - 1 'Port == Group
                Dim i As Integer = 0
                For l = 1 To 8 'Bit == discrete
                    Dim searchIndex = Me.InputLineCount + port * 8 + l
                    Dim line = Lines.Where(Function(li) li.LineIndex = searchIndex).FirstOrDefault
                    If line IsNot Nothing Then

                        b = False
                        ' Flash follows IsOn, Pulse and Set drive the line on, and Clear or any
                        ' other state drives it off. ActiveLow inverts the written bit.
                        Select Case line.State
                            Case HardwareLineStateEnum.Flash
                                b = line.IsOn
                            Case HardwareLineStateEnum.Pulse
                                b = True
                            Case HardwareLineStateEnum.Set
                                b = True
                            Case HardwareLineStateEnum.Clear
                        End Select

                        If b Then
                            If Not line.ActiveLow Then i = i Or Math.Pow(2, (l - 1))
                        Else
                            If line.ActiveLow Then i = i Or Math.Pow(2, (l - 1))
                        End If

                    End If
                Next

                'Avoid  repetitive writes to the same port
                'but they are off the key path and thus dont really matter

                If Not mLastPortValue.ContainsKey(port) Then mLastPortValue.Add(port, -1)

                ' The -1 sentinel never matches a byte, so each port is written once before
                ' repeats are skipped.
                If i <> mLastPortValue(port) Then
                    DaqNaviDevices.Write(DeviceHandle, port, i)
                End If
                mLastPortValue(port) = i

            Next

        End If


    End Sub


End Class
