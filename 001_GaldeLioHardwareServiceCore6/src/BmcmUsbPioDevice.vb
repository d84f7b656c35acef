' Drives a BMCM USB-PIO digital I/O device as 24 lines in three groups of eight, laid out by the
' constructor as inputs 1–16 and outputs 17–24. Open gets a handle from LIBAD, sets each group's
' direction from the type of its first line, and then seeds line states with ReadInputs and
' ReadOutputs. Both readers decode the 24-bit word from ReadAll, one byte per group. WriteOutputs
' packs each output group into a byte and sends it through WritePort. A per-group cache of the
' last byte written, created afresh in each Open, skips unchanged writes.
Imports System.Collections.Specialized
Imports System.Linq
Imports System.Net.Sockets
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Xml.Linq
Imports GaldeLio.Common6
Imports GaldeLio.HardwareServiceCore6.LIBAD4
Imports Newtonsoft.Json
Imports Serilog

<DataContract, DebuggerDisplay("DeviceIdOrSerial:{DeviceIdOrSerial}")>
Public Class BmcmUsbPioDevice
    Inherits DeviceBase

    <DataMember>
    Public Property DeviceIdOrSerial As String
        Get
            Return _DeviceIdOrSerial
        End Get
        Set(value As String)
            ' A value equal to the current one returns without raising a change notice; the first
            ' assignment, while the backing field is still Nothing, always notifies.
            If _DeviceIdOrSerial IsNot Nothing AndAlso _DeviceIdOrSerial.Equals(value) Then Return
            _DeviceIdOrSerial = value
            NotifyPropertyChanged("DeviceIdOrSerial")
        End Set
    End Property
    Private _DeviceIdOrSerial As String


    Public Sub New()

        Description = "BMCM USB-PIO Device"
        Me.InputLineCount = 16
        Me.ExtraInputLineCount = 0
        Me.OutputLineCount = 8
        Me.ExtraOutputLineCount = 0

        ' Line indices run on across both loops, so the outputs are numbered 17–24, and group n
        ' (1–3) covers indices (n-1)*8+1 to n*8.
        Dim line As Line
        For n = 1 To Me.InputLineCount
            line = New Line With {.LineType = HardwareLineTypeEnum.Input, .ActiveLow = False, .Available = True, .Color = Drawing.Color.MediumSeaGreen.ToArgb,
            .Description = "Input Line " & n, .LineIndex = n}
            Me.Lines.Add(line)
        Next
        For n = InputLineCount + 1 To InputLineCount + OutputLineCount
            line = New Line With {.LineType = HardwareLineTypeEnum.Output, .ActiveLow = False, .Available = True, .Color = Drawing.Color.CornflowerBlue.ToArgb,
            .Description = "Output Line " & n, .LineIndex = n}
            Me.Lines.Add(line)
        Next

    End Sub

    ''' <summary>
    ''' Packs the three groups into one integer, with group 1 in bits 0–7, group 2 in bits 8–15 and
    ''' group 3 in bits 16–23. For example, reads of 5, 1 and 128 give 5 + 256 + 8388608 = 8388869.
    ''' </summary>
    Public Function ReadAll() As Integer
        Dim ret = 0
        Dim tmp As UInt32
        Try

            For group = 1 To 3
                ' The group number is OR-ed into the fixed channel code, matching the channel form
                ' that Open and WritePort use for the same group.
                LIBAD.ad_discrete_in(_DeviceHandle, &H3000000 Or group, 0, tmp)
                Select Case group
                    Case 1
                        ret += tmp
                    Case 2
                        ret += tmp << 8
                    Case 3
                        ret += tmp << 16
                End Select
            Next

        Catch ex As Exception
            ' An exception stops the loop, so the caller gets the sum of only the groups read
            ' before the failure, with no error signalled.
            Logger?.Error(ex, "Failed to read all line states: {Exception}")
        End Try

        Return ret
    End Function


    Public Overrides ReadOnly Property Type As HardwareDeviceTypeEnum
        Get
            Return HardwareDeviceTypeEnum.BmcmUsbPio
        End Get
    End Property

    ''' <summary>
    ''' These are the direction masks that Open passes to ad_set_line_direction for a whole group,
    ''' one for output groups and one for input groups.
    ''' </summary>
    Private Const OUTPUT As UInteger = 0
    Private Const INPUT As UInteger = 65535

    Public Overrides Sub Close()
        LIBAD.ad_close(_DeviceHandle)
        Logger?.Information("Device Closed")
        Me.SetIsReady(False)
    End Sub

    Public Overrides Function Open(logDir As String) As Boolean
        MyBase.Open(logDir)

        InitLog(System.IO.Path.Combine(logDir, ___BRGeneral.SanitiseFilename(Description, "") & ".log"))

        Dim ret As Boolean = False
        Me.CanFlash = True
        Me.CanPulse = True

        'Initialise Port Values
        _LastPortValue = New Dictionary(Of Integer, Integer)


        Try
            _DeviceHandle = LIBAD.ad_open("usb-pio:" & DeviceIdOrSerial)
            ' The handle is treated as valid unless it is -1; any other value, zero included,
            ' counts as opened.
            ret = If(_DeviceHandle <> -1, True, False)
            If Not ret Then
                HardwareServer.Instance.AddServerLogEntry(Nothing, $"{Description}: Device failed to open: Error {LIBAD.errno}", HardwareServerLogEntry.StatusEnum.Error)
                ___BRDebug.Append($"Failed to open BMCM USB-PIO Device with ID '{DeviceIdOrSerial}'", DebugMode.Error)
                Logger?.Error("Failed to open: {Error}", LIBAD.errno)
            End If
        Catch ex As Exception
            HardwareServer.Instance.AddServerLogEntry(Nothing, $"{Description}: Device failed to open: {ex.Message}", HardwareServerLogEntry.StatusEnum.Error)
            ___BRDebug.Append($"Failed to open BMCM USB-PIO Device with ID '{DeviceIdOrSerial}' : {ex.Message}", DebugMode.Error)
            Logger?.Error(ex, "Failed to open: {Exception}")
        End Try

        If ret Then

            HardwareServer.Instance.AddServerLogEntry(Nothing, $"{Description}: Device opened", HardwareServerLogEntry.StatusEnum.OK)
            Logger?.Information("Device Opened")

            Try
                Dim line As Line
                ' Each group's direction follows the type of its first line (index 1, 9 or 17).
                ' With the constructor's layout, groups 1 and 2 become inputs and group 3 becomes
                ' an output.
                For group = 1 To 3
                    line = Nothing
                    Select Case group
                        Case 1
                            line = Lines.Where(Function(l) l.LineIndex = 1).FirstOrDefault
                        Case 2
                            line = Lines.Where(Function(l) l.LineIndex = 9).FirstOrDefault
                        Case 3
                            line = Lines.Where(Function(l) l.LineIndex = 17).FirstOrDefault
                    End Select
                    If line.LineType = HardwareLineTypeEnum.Input Then
                        LIBAD.ad_set_line_direction(_DeviceHandle, &H3000000 Or group, INPUT)
                    ElseIf line.LineType = HardwareLineTypeEnum.Output Then
                        LIBAD.ad_set_line_direction(_DeviceHandle, &H3000000 Or group, OUTPUT)
                    End If
                Next
                ' Reading back both kinds of line after the directions are set brings the Line
                ' objects in step with the hardware before IsReady is raised.
                ReadInputs()
                ReadOutputs()

            Catch ex As Exception
                HardwareServer.Instance.AddServerLogEntry(Nothing, $"{Description}: Failed to set line directions: {ex.Message}", HardwareServerLogEntry.StatusEnum.Error)
                ___BRDebug.Append($"Failed to set line directions on BMCM USB-PIO Device with ID '{DeviceIdOrSerial}' : {ex.Message}", DebugMode.Error)
                Logger?.Error(ex, "Error setting line directions: {Exception}")
                ' A failure while setting directions marks the device not ready even though the
                ' handle stays open.
                ret = False
            End Try
        End If

        ' IsReady is set on every path, so a failed Open also clears readiness.
        Me.SetIsReady(ret)
        Return ret
    End Function

    Public Overrides Function GetAdditionalParametersXml() As System.Xml.Linq.XElement
        Dim ele = New XElement(XName.Get("additionalParameters"))

        ele.Add("")
        ele.Add(New XElement(XName.Get("deviceIdOrSerial"), DeviceIdOrSerial))

        Return ele
    End Function

    Public Overrides Function SetAdditionalParametersXml(node As XElement) As Boolean
        If node Is Nothing Then Return False

        Dim ret As Boolean
        With node
            ___BRDebug.EnterMethod()

            Try
                ' Only the first deviceIdOrSerial element anywhere under the node is used. A null
                ' value becomes an empty string, and any exception here makes the method return
                ' False.
                DeviceIdOrSerial = If((.Descendants(XName.Get("deviceIdOrSerial")))(0).Value, "")
                ret = True

            Catch ex As Exception
                ret = False
            End Try

            ___BRDebug.ExitMethod()

        End With
        Return ret

    End Function


    Private _DeviceHandle As Integer


    ''' <summary>
    ''' The port argument is the 1-based group number, the same form ReadAll and Open use with the
    ''' channel code.
    ''' </summary>
    Public Function WritePort(port As Integer, data As Byte) As Boolean
        Try
            LIBAD.ad_discrete_out(_DeviceHandle, &H3000000 Or port, 0, data)
            Return True
        Catch ex As Exception
            ___BRDebug.Append(ex.Message, DebugMode.Error)
            Logger?.Error(ex, "Failed to write data {data} to Port {Port}", data, port)
            Return False
        End Try
    End Function

    Private _LastPortValue As Dictionary(Of Integer, Integer)

    ''' <summary>
    ''' Returns Nothing when no input line exists or when no line changed. The Lazy list is created
    ''' only once the first event is added.
    ''' </summary>
    Protected Overrides Function ReadInputs() As List(Of HardwareEvent)

        If Lines.FirstOrDefault(Function(l) l.LineType = HardwareLineTypeEnum.Input) Is Nothing Then Return Nothing

        Dim newevents As New Lazy(Of List(Of HardwareEvent))
        Dim readval = ReadAll()
        'This is a bit messy! The code is not readable!
        For port = 0 To 2

            Dim byteval As Integer
            Select Case port
                Case 0
                    ' For readval 8388869, the masks give bytes 5, 1 and 128 for ports 0, 1 and 2.
                    byteval = (readval And 255)
                Case 1
                    byteval = (readval And 65280) >> 8
                Case 2
                    byteval = (readval And 16711680) >> 16
            End Select

            Dim bv As New BitVector32(byteval)
            For l = 0 To 7
                Dim SearchIndex = port * 8 + l + 1
                Dim line = Lines.FirstOrDefault(Function(lin) lin.LineType = HardwareLineTypeEnum.Input AndAlso lin.LineIndex = SearchIndex)
                If line IsNot Nothing Then

                    Dim lineStateBool = bv(Math.Pow(2, l))
                    If line.ActiveLow Then lineStateBool = Not lineStateBool
                    Dim state As HardwareLineStateEnum = CType(If(lineStateBool, 1, 0), HardwareLineStateEnum)

                    ' An event is added only when ChangeLineState returns True for this line.
                    If ChangeLineState(line, lineStateBool, state, HWStateChange.LineStateChangeSourceEnum.Device, Nothing, Nothing, True) Then
                        newevents.Value.Add(New HardwareEvent(Me, line, ServerInfo))
                    End If

                End If
            Next
        Next

        Return If(newevents.IsValueCreated, newevents.Value, Nothing)

    End Function

    ''' <summary>
    ''' Decodes the same word as ReadInputs, but for output lines, and raises no events. Open uses
    ''' it to take on the outputs' current hardware state.
    ''' </summary>
    Public Sub ReadOutputs()
        If Lines.FirstOrDefault(Function(l) l.LineType = HardwareLineTypeEnum.Output) Is Nothing Then Return

        Dim readval = ReadAll()
        For port = 0 To 2

            Dim byteval As Integer
            Select Case port
                Case 0
                    byteval = (readval And 255)
                Case 1
                    byteval = (readval And 65280) >> 8
                Case 2
                    byteval = (readval And 16711680) >> 16
            End Select

            Dim bv As New BitVector32(byteval)
            For l = 0 To 7
                Dim SearchIndex = port * 8 + l + 1
                Dim line = Lines.Where(Function(lin) lin.LineType = HardwareLineTypeEnum.Output AndAlso lin.LineIndex = SearchIndex).FirstOrDefault
                If line IsNot Nothing Then

                    Dim lineStateBool = bv(Math.Pow(2, l))
                    If line.ActiveLow Then lineStateBool = Not lineStateBool
                    Dim state As HardwareLineStateEnum = CType(If(lineStateBool, 1, 0), HardwareLineStateEnum)

                    ' The result of ChangeLineState is not used, because this method only syncs
                    ' state and reports nothing.
                    ChangeLineState(line, lineStateBool, state, HWStateChange.LineStateChangeSourceEnum.Device, Nothing, Nothing, True)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Builds one byte per output group (set as outputs in Open by its line at index 1, 9 or 17)
    ''' from each line's current State and writes it only when it differs from the last byte
    ''' recorded for that group.
    ''' </summary>
    Friend Overrides Sub WriteOutputs(events As List(Of HardwareEvent))


        Dim outputvalues As New Lazy(Of List(Of HardwareEvent))

        Dim port As Integer, b As Boolean
        For p = 1 To 3

            port = p
            Dim groupLine = Lines.FirstOrDefault(Function(li) li.LineIndex = (port - 1) * 8 + 1)
            ' Groups whose first line is missing or is not an output are never written, even if
            ' they hold output lines further in.
            If groupLine Is Nothing OrElse groupLine.LineType <> HardwareLineTypeEnum.Output Then Continue For

            Dim i As Integer = 0
            For l = 0 To 7
                Dim line = Lines.Where(Function(li) li.LineIndex = (port - 1) * 8 + l + 1).FirstOrDefault
                If line IsNot Nothing Then
                    b = False
                    ' Flash follows the line's current IsOn phase, Pulse and Set drive the line
                    ' on, and Clear or any other state leaves it off.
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
                        If Not line.ActiveLow Then i = i Or Math.Pow(2, l)
                    Else
                        If line.ActiveLow Then i = i Or Math.Pow(2, l)
                    End If

                End If
            Next

            ' -1 never equals a byte value, so the first call after Open always writes every
            ' output group.
            If Not _LastPortValue.ContainsKey(port - 1) Then _LastPortValue.Add(port - 1, -1)

            If i <> _LastPortValue(port - 1) Then
                ' WritePort takes a Byte, so i, which is at most 255 here, is narrowed when
                ' passed.
                WritePort(port, i)
            End If
            ' The cache is updated whether or not WritePort reported success.
            _LastPortValue(port - 1) = i
        Next


    End Sub


End Class
