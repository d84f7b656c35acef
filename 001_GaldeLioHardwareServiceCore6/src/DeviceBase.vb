' Defines the abstract hardware-device model that the server drives, plus a joystick
' implementation of it. DeviceBase holds serialized configuration (references, line counts, Lines)
' and runtime flags; each of these raises PropertyChanged only on a real change. Subclasses supply
' Open, Close, ReadInputs and WriteOutputs. Every line transition goes through ChangeLineState,
' which works under the HardwareEventSink lock: it records the change on the line's ChangeInfo and
' can queue a separate HWStateChange to the sink. UpdateFlashing and TurnOffPulses reuse it, and
' Open must run first because it creates each line's ChangeInfo. JoystickDevice polls native
' joystick calls, mapping buttons to the first input lines and POV and axis extremes to the extra
' lines.
Imports System.ComponentModel
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports System.Threading
Imports System.Xml.Linq
Imports GaldeLio.Common6
Imports Serilog
Imports Serilog.Core
Imports Serilog.Sinks.File

''' <summary>
''' The KnownType list lets DataContractSerializer resolve the concrete subclass when a DeviceBase
''' is deserialized, so a new device class must be listed here or on DeviceBase2 for its saved data
''' to be read back.
''' </summary>
<DataContract(),
 KnownType(GetType(DAQNaviDevice)),
 KnownType(GetType(JoystickDevice)),
 KnownType(GetType(RS232Device)),
 KnownType(GetType(VirtualNetworkDevice)),
 KnownType(GetType(BmcmUsbPioDevice)),
 KnownType(GetType(KMTronicDevice)),
 KnownType(GetType(DeviceBase2)),
 KnownType(GetType(DeviceBase3)),
 DebuggerDisplay("{Description}")>
Public MustInherit Class DeviceBase
    Implements INotifyPropertyChanged

    '---------------------------------------------------------------------------------
    ' The interface to the higher level server classes
    '
    Public Enum AvailabilityEnum
        Disabled
        Enabled
        Missing
    End Enum

    ''' <summary>
    ''' Values follow declaration order from Disabled = 0, so Joystick is 1 and XKeys is 10;
    ''' inserting a member renumbers every later one. Description attributes give display text for
    ''' the members that carry one.
    ''' </summary>
    Public Enum HardwareDeviceTypeEnum
        [Disabled] = 0
        [Joystick]
        <Description("Advantech DAQNavi")> AdvantechDAQNavi
        [RS232]
        <Description("Virtual Network")> VirtualNetwork
        <Description("BMCM USB-PIO")> BmcmUsbPio
        [KMTronic]
        [BrSwitcher]
        <Description("AEQ Receive GPO")> AeqReceiveGpo
        <Description("AEQ Send GPI")> AeqSendGpi
        <Description("X-Keys")> XKeys
    End Enum

    ''' <summary>
    ''' Fixed base numbers per device family, 100 apart, starting with DAQ at 0 and with no base at
    ''' 200.
    ''' </summary>
    Public Const DeviceBaseIndexDAQ As Integer = 0
    Public Const DeviceBaseIndexJoystick As Integer = 100
    Public Const DeviceBaseIndexVirtualNetwork As Integer = 300
    Public Const DeviceBaseIndexRS232 As Integer = 400
    Public Const DeviceBaseIndexKMTronic As Integer = 500
    Public Const DeviceBaseIndexBmcmUsbPio As Integer = 600
    Public Const DeviceBaseIndexBrSwitcher As Integer = 700
    Public Const DeviceBaseIndexAeqGpo As Integer = 800
    Public Const DeviceBaseIndexAeqGpi As Integer = 900
    Public Const DeviceBaseIndexXKeys As Integer = 1000

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Property names arrive as string literals, so renaming a property means changing its literal
    ''' too, or listeners keep receiving the old name.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Both go through the IsReady property, so SetIsReady raises PropertyChanged only when the
    ''' flag actually flips.
    ''' </summary>
    Protected Sub SetIsReady(ready As Boolean)
        IsReady = ready
    End Sub

    Public Function GetIsReady() As Boolean
        Return IsReady
    End Function

    ''' <summary>
    ''' -1 marks the handle and both references as unassigned; JoystickDevice.ReadInputs returns
    ''' early while DeviceHandle is negative. DataContractSerializer does not run constructors, so a
    ''' deserialized device gets these fields only from the serialized data.
    ''' </summary>
    Public Sub New()
        DeviceHandle = -1
        DeviceReference = -1
        UserReference = -1
        Description = ""
        Lines = New List(Of Line)
    End Sub

    Public Sub LogDebugMessage(mode As DebugMode, ByVal message As String)
        ' Prefixes each message with the device reference so output from several devices can be
        ' told apart.
        Debug.Append2(mode, $"Device {Me.DeviceReference}: {message}")
    End Sub


    ' Three ways of running
    ' 1. Periodic Read
    ' 2. Triggered Read, wait for periodic write
    ' 3. Triggered read, triggered write

    '---------------------------------------------------------------------------------
    ' Target properties for this collection
    '
    <IgnoreDataMember> Public MustOverride ReadOnly Property Type As HardwareDeviceTypeEnum

    Private _IsReady As Boolean
    ''' <summary>
    ''' This and the flag properties below raise PropertyChanged only when the value differs;
    ''' IgnoreDataMember keeps these runtime flags out of the saved configuration.
    ''' </summary>
    <IgnoreDataMember> Public Property IsReady As Boolean
        Get
            Return _IsReady
        End Get
        Set(value As Boolean)
            If Not _IsReady.Equals(value) Then
                _IsReady = value
                NotifyPropertyChanged("IsReady")
            End If
        End Set
    End Property

    Private _HaveReadOutputStates As Boolean
    <IgnoreDataMember> Public Property HaveReadOutputStates As Boolean
        Get
            Return _HaveReadOutputStates
        End Get
        Set(value As Boolean)
            If Not _HaveReadOutputStates.Equals(value) Then
                _HaveReadOutputStates = value
                NotifyPropertyChanged("HaveReadOutputStates")
            End If
        End Set
    End Property

    Private _IsFlashing As Boolean
    <IgnoreDataMember> Public Property IsFlashing As Boolean
        Get
            Return _IsFlashing
        End Get
        Set(value As Boolean)
            If Not _IsFlashing.Equals(value) Then
                _IsFlashing = value
                NotifyPropertyChanged("IsFlashing")
            End If
        End Set
    End Property

    Private _WasFlashing As Boolean
    <IgnoreDataMember> Public Property WasFlashing As Boolean
        Get
            Return _WasFlashing
        End Get
        Set(value As Boolean)
            If Not _WasFlashing.Equals(value) Then
                _WasFlashing = value
                NotifyPropertyChanged("WasFlashing")
            End If
        End Set
    End Property

    Private _CanPulse As Boolean
    <IgnoreDataMember> Public Property CanPulse As Boolean
        Get
            Return _CanPulse
        End Get
        Set(value As Boolean)
            If Not _CanPulse.Equals(value) Then
                _CanPulse = value
                NotifyPropertyChanged("CanPulse")
            End If
        End Set
    End Property

    Private _CanFlash As Boolean
    <IgnoreDataMember> Public Property CanFlash As Boolean
        Get
            Return _CanFlash
        End Get
        Set(value As Boolean)
            If Not _CanFlash.Equals(value) Then
                _CanFlash = value
                NotifyPropertyChanged("CanFlash")
            End If
        End Set
    End Property

    Private _ServerInfo As ServerInfo
    <IgnoreDataMember> Public Property ServerInfo As ServerInfo
        Get
            Return _ServerInfo
        End Get
        Set(value As ServerInfo)
            ' While the stored value is Nothing the setter assigns and notifies even when the new
            ' value is Nothing too; otherwise it acts only when Equals reports a difference.
            If _ServerInfo Is Nothing OrElse Not _ServerInfo.Equals(value) Then
                _ServerInfo = value
                NotifyPropertyChanged("ServerInfo")
            End If
        End Set
    End Property

    Private _Modified As Boolean
    <DataMember> Public Property Modified As Boolean
        Get
            Return _Modified
        End Get
        Set(value As Boolean)
            If Not _Modified.Equals(value) Then
                _Modified = value
                NotifyPropertyChanged("Modified")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Plain auto property with no change notification; JoystickDevice.ReadInputs addresses it by
    ''' position, so line order in this list matters.
    ''' </summary>
    <DataMember> Public Property Lines As List(Of Line)

    Private _UserReference As Integer
    <DataMember> Public Property UserReference As Integer
        Get
            Return _UserReference
        End Get
        Set(value As Integer)
            If Not _UserReference.Equals(value) Then
                _UserReference = value
                NotifyPropertyChanged("UserReference")
            End If
        End Set
    End Property

    Private _Availability As AvailabilityEnum
    <DataMember> Public Property Availability As AvailabilityEnum
        Get
            Return _Availability
        End Get
        Set(value As AvailabilityEnum)
            If Not _Availability.Equals(value) Then
                _Availability = value
                NotifyPropertyChanged("Availability")
            End If
        End Set
    End Property

    Private _DeviceHandle As Long
    <DataMember> Public Property DeviceHandle As Long
        Get
            Return _DeviceHandle
        End Get
        Set(value As Long)
            If Not _DeviceHandle.Equals(value) Then
                _DeviceHandle = value
                NotifyPropertyChanged("DeviceHandle")
            End If
        End Set
    End Property

    Private _DeviceReference As Integer
    <DataMember> Public Property DeviceReference As Integer
        Get
            Return _DeviceReference
        End Get
        Set(value As Integer)
            If Not _DeviceReference.Equals(value) Then
                _DeviceReference = value
                NotifyPropertyChanged("DeviceReference")
            End If
        End Set
    End Property

    Private _InputLineCount As Integer
    <DataMember> Public Property InputLineCount As Integer
        Get
            Return _InputLineCount
        End Get
        Set(value As Integer)
            If Not _InputLineCount.Equals(value) Then
                _InputLineCount = value
                NotifyPropertyChanged("InputLineCount")
            End If
        End Set
    End Property

    Private _ExtraInputLineCount As Integer
    <DataMember> Public Property ExtraInputLineCount As Integer
        Get
            Return _ExtraInputLineCount
        End Get
        Set(value As Integer)
            If Not _ExtraInputLineCount.Equals(value) Then
                _ExtraInputLineCount = value
                NotifyPropertyChanged("ExtraInputLineCount")
            End If
        End Set
    End Property

    Private _OutputLineCount As Integer
    <DataMember> Public Property OutputLineCount As Integer
        Get
            Return _OutputLineCount
        End Get
        Set(value As Integer)
            If Not _OutputLineCount.Equals(value) Then
                _OutputLineCount = value
                NotifyPropertyChanged("OutputLineCount")
            End If
        End Set
    End Property

    Private _ExtraOutputLineCount As Integer
    <DataMember> Public Property ExtraOutputLineCount As Integer
        Get
            Return _ExtraOutputLineCount
        End Get
        Set(value As Integer)
            If Not _ExtraOutputLineCount.Equals(value) Then
                _ExtraOutputLineCount = value
                NotifyPropertyChanged("ExtraOutputLineCount")
            End If
        End Set
    End Property

    Private _hasSubscribers As Boolean
    <IgnoreDataMember> Public Property HasSubscribers As Boolean
        Get
            Return _hasSubscribers
        End Get
        Set(value As Boolean)
            If Not _hasSubscribers.Equals(value) Then
                _hasSubscribers = value
                NotifyPropertyChanged("HasSubscribers")
            End If
        End Set
    End Property

    Private _Description As String
    <DataMember> Public Property Description As String
        Get
            Return _Description
        End Get
        Set(value As String)
            ' Same Nothing rule as ServerInfo; the constructor sets an empty string, so normally
            ' the Equals comparison decides.
            If _Description Is Nothing OrElse Not _Description.Equals(value) Then
                _Description = value
                NotifyPropertyChanged("Description")
            End If
        End Set
    End Property

    Public MustOverride Sub Close()
    Public MustOverride Function GetAdditionalParametersXml() As XElement
    Public MustOverride Function SetAdditionalParametersXml(node As XElement) As Boolean

    ''' <summary>
    ''' The base only prepares ChangeInfo; subclasses call it before opening hardware. Lines that
    ''' already hold a ChangeInfo keep it, so reopening preserves the last recorded change.
    ''' </summary>
    Public Overridable Function Open(logDir As String) As Boolean

        '---------------------------------------------------------------------------------
        ' Default behaviour is to traverse all lines and instantiate the change entry
        '
        For Each line In Lines
            If line.ChangeInfo Is Nothing Then
                line.ChangeInfo = New HWStateChange
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Does nothing unless the phase differs. Example: IsFlashing False and called with True gives
    ''' WasFlashing False, IsFlashing True, and every Flash line driven on.
    ''' </summary>
    Friend Sub UpdateFlashing(ByVal isFlashing As Boolean)
        '
        ' Turn all the flashing lines on/off
        '
        If Not isFlashing = Me.IsFlashing Then
            Me.WasFlashing = Me.IsFlashing
            Me.IsFlashing = isFlashing
            For Each line In Lines
                ' Flash lines stay Flash, on or off following the new phase, and are queued to
                ' the event sink like any other change.
                If line.State = HardwareLineStateEnum.Flash Then
                    ' Keeping Flash as the state while changing IsOn makes ChangeLineState see a
                    ' difference and record it, with Device replacing whatever source the line
                    ' had.
                    ChangeLineState(line, Me.IsFlashing, HardwareLineStateEnum.Flash, HWStateChange.LineStateChangeSourceEnum.Device, Nothing, Nothing, True)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Compares against UTC now, so PulseEnd must be UTC; the strict less-than leaves a pulse
    ''' ending exactly now for a later call.
    ''' </summary>
    Friend Overridable Sub TurnOffPulses()
        Dim dtNow As Date = DateTime.UtcNow
        For Each line In Lines
            If line.State = HardwareLineStateEnum.Pulse AndAlso line.PulseEnd < dtNow Then
                ' Reuses the line's recorded source and source data, so the clear is attributed to
                ' whatever started the pulse; ChangeInfo must already exist.
                ChangeLineState(line, False, HardwareLineStateEnum.Clear, line.ChangeInfo.Source, line.ChangeInfo.SourceData, Nothing, True)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns True only when IsOn or State differs from the line, so repeating an identical call
    ''' changes and queues nothing. ChangeInfo must exist, which Open ensures.
    ''' </summary>
    Friend Overridable Function ChangeLineState(ByRef theLine As Line, ByVal nowIsOn As Boolean, ByVal newState As HardwareLineStateEnum, source As HWStateChange.LineStateChangeSourceEnum?, sourceData As String, senderEndpoint As EndPoint, addToEventSink As Boolean) As Boolean
        ' Guards
        If theLine Is Nothing Then Return False

        Dim isChanged As Boolean = False

        ' Update the hardware state
        HardwareEventSink.Instance.Lock()
        With theLine
            ' Example: a line Set and on, called with True and Set, is unchanged and returns
            ' False; called with False and Clear, it gets WasOn True and PreviousState Set.
            If Not nowIsOn = .IsOn OrElse Not newState = .State Then
                .WasOn = .IsOn
                .PreviousState = .State
                .IsOn = nowIsOn
                .State = newState
                .Tag = senderEndpoint
                .ChangeInfo.State = newState
                .ChangeInfo.PreviousState = .PreviousState
                ' Records when the pulse was due to end rather than when the poll noticed, so
                ' pulse length in history matches PulseEnd whatever the polling delay.
                If .PreviousState = HardwareLineStateEnum.Pulse AndAlso .State = HardwareLineStateEnum.Clear Then
                    .ChangeInfo.TimestampUtc = .PulseEnd
                Else
                    .ChangeInfo.TimestampUtc = DateTime.UtcNow
                End If
                .ChangeInfo.Source = source
                .ChangeInfo.SourceData = sourceData
                .ChangeInfo.DeviceReference = DeviceReference
                .ChangeInfo.LineNumber = theLine.LineIndex
                ' A separate object, so later writes to ChangeInfo do not alter an already queued
                ' event; its Line field still refers to the live line, whose state can move on.
                Dim lineChange As New HWStateChange() With { '// The event to go into the sink
                        .State = newState,
                        .PreviousState = theLine.PreviousState,
                        .TimestampUtc = theLine.ChangeInfo.TimestampUtc,
                        .Source = source,
                        .SourceData = sourceData,
                        .DeviceReference = DeviceReference,
                        .LineNumber = theLine.LineIndex,
                        .Tag = senderEndpoint,
                        .IsOn = nowIsOn,
                        .WasOn = theLine.WasOn,
                        .LineType = theLine.LineType,
                        .Line = theLine
                    }
                ' With addToEventSink False the line and ChangeInfo still update and True is
                ' returned, but no event reaches the sink.
                If addToEventSink Then HardwareEventSink.Instance.Add(lineChange)
                isChanged = True
                Logger?.Information("Line {Line} changed to {State}", .LineIndex, .State)
            End If
        End With
        HardwareEventSink.Instance.Unlock()

        Return isChanged

    End Function

    ''' <summary>
    ''' Rewrites only attribution and timestamp on ChangeInfo; state is untouched, nothing is
    ''' queued, and the line must already have a ChangeInfo.
    ''' </summary>
    Public Sub SetLineStateChangeSource(line As Line, source As HWStateChange.LineStateChangeSourceEnum, sourceData As String)
        line.ChangeInfo.Source = source
        line.ChangeInfo.SourceData = sourceData
        line.ChangeInfo.DeviceReference = DeviceReference
        line.ChangeInfo.LineNumber = line.LineIndex
        line.ChangeInfo.TimestampUtc = Date.UtcNow
    End Sub

    ''' <summary>
    ''' The list ReadInputs returns is dropped here; consumers see changes through the sink when a
    ''' subclass passes addToEventSink True, as JoystickDevice does.
    ''' </summary>
    Public Overridable Sub ReadDevice()
        ' Hoovers up the potential server state change as input events
        ReadInputs()
    End Sub

    ''' <summary>
    ''' Empty in the base; subclasses override it where a device needs resetting.
    ''' </summary>
    Public Overridable Sub Reset()

    End Sub

    Public Overridable Sub ResetLineChanges()
        ' Hoover up all the pulsed line changes and reset the change state
        '   The changes don't hold much value over the poll period (latency)
        '   We are only interested in being able to signal when a line has changed
        '   but only given its prior state.
        For Each line In Lines
            line.ResetChangeState()
        Next
    End Sub

    Protected MustOverride Function ReadInputs() As List(Of HardwareEvent)
    Friend MustOverride Sub WriteOutputs(events As List(Of HardwareEvent))

    ''' <summary>
    ''' Builds a fresh snapshot of description, handle, reference, type and one entry per line in
    ''' Lines order; later changes to the device do not flow into it.
    ''' </summary>
    Public Overridable Function GetDeviceInformation() As HardwareDeviceInformation

        Dim deviceInfo As New HardwareDeviceInformation

        deviceInfo.Description = Description
        deviceInfo.Handle = CInt(DeviceHandle)
        deviceInfo.Reference = DeviceReference
        deviceInfo.Type = Type

        For Each line In Me.Lines
            Dim hwInfo = New HardwareLineInformation
            hwInfo.Colour = line.Color
            hwInfo.Description = line.Description
            hwInfo.Index = line.LineIndex
            hwInfo.Type = line.LineType
            deviceInfo.Lines.Add(hwInfo)
        Next

        Return deviceInfo

    End Function
    ''' <summary>
    ''' Stays Nothing until InitLog assigns its backing field, which is why every use is written
    ''' Logger?.
    ''' </summary>
    Friend ReadOnly Property Logger As ILogger

    ''' <summary>
    ''' Information level and above go to the file at path; IPEndPoint values logged with
    ''' destructuring become address text and port, each file is capped at 104,857,600 bytes, and
    ''' retention comes from HardwareServer.LogFileAgeDays.
    ''' </summary>
    Public Overridable Sub InitLog(ByVal path As String)
        _Logger = New LoggerConfiguration().
                MinimumLevel.Information().
                Destructure.ByTransforming(Of IPEndPoint)(Function(ip) New With {.Address = ip.Address.ToString, ip.Port}).
                WriteTo.File(path,
                             outputTemplate:="{Timestamp:yyyy-MM-dd HH:mm:ss.fff zzz} [{Level:u3}] {Message:lj}{NewLine}{Exception}",
                             fileSizeLimitBytes:=100 * 1024 * 1024,
                             retainedFileTimeLimit:=TimeSpan.FromDays(HardwareServer.LogFileAgeDays)).
                CreateLogger()
    End Sub
End Class

''' <summary>
''' Adds no members of its own; its KnownType list lets the serializer resolve the BR switcher and
''' AEQ device classes through this intermediate base.
''' </summary>
<DataContract(),
 KnownType(GetType(BRSwitcherDevice)),
 KnownType(GetType(ReceiveAEQVirtualGPO)),
 KnownType(GetType(SendAEQVirtualGPI)),
 DebuggerDisplay("{Description}")>
Public MustInherit Class DeviceBase2
    Inherits DeviceBase

#Region "Support placement of DeviceType into specific collections"

    Protected Sub New()
        MyBase.New()
    End Sub
#End Region

End Class

''' <summary>
''' Input-only device: the constructor sets no output lines and Open turns off flashing and pulsing.
''' </summary>
<DataContract()>
Public Class JoystickDevice
    Inherits DeviceBase

    ''' <summary>
    ''' One JOYINFOEX is reused by every poll; Open sets the size and flags that joyGetPosEx reads,
    ''' so ReadInputs relies on Open having run.
    ''' </summary>
    Private _joyInfo As JOYINFOEX

    Public Sub New()
        MyBase.New()
        Description = "Joystick Device"
        OutputLineCount = 0
        ExtraOutputLineCount = 0
    End Sub

    ''' <summary>
    ''' Returns True only when the capability query succeeds; on failure IsReady is left unchanged
    ''' and the error goes to both the server log and the device log.
    ''' </summary>
    Public Overrides Function Open(logDir As String) As Boolean
        MyBase.Open(logDir)
        ' The log file name comes from the sanitised Description, so renaming a device changes
        ' which file it writes to.
        InitLog(IO.Path.Combine(logDir, GaldeLio.Common6.SanitiseFilename(Description, "") & ".log"))
        Me.CanFlash = False
        Me.CanPulse = False

        '---------------------------------------------------------------------------------
        ' The device is quite fussy about being able to modify the info record
        ' until it knows what type we are after.
        '
        ' I tried JOY_RETURNALL and the driver wouldn't respond! I have modified the default
        ' behaviour here to mark all as "X" is greater than 512, every combination has been
        ' verified against my joystick.
        '
        _joyInfo.dwSize = 64UI
        ' 1243 asks for the buttons, the POV, centred axes and the X, Y, R and U axes that
        ' ReadInputs reads.
        _joyInfo.dwFlags = 1243UI

        Dim retVal As UInteger
        Dim joyCaps As New JOYCAPSW
        ' DeviceHandle serves as the joystick identifier for the capability query.
        retVal = modJoystick.NativeMethods.joyGetDevCapsW(CInt(Me.DeviceHandle), joyCaps, CUInt(Marshal.SizeOf(joyCaps)))
        If retVal = modJoystick.NativeConstants.JOYERR_NOERROR Then
            ' A loaded configuration counts every line in InputLineCount, but ReadInputs reads the
            ' lines after the buttons as POV and axis lines.
            If InputLineCount > joyCaps.wNumButtons Then
                ExtraInputLineCount += InputLineCount - CInt(joyCaps.wNumButtons)
                InputLineCount = CInt(joyCaps.wNumButtons)
            End If
            HardwareServer.Instance.AddServerLogEntry(Nothing, $"{Description}: Device opened", HardwareServerLogEntry.StatusEnum.OK)
            Logger?.Information("Device Opened")
            SetIsReady(True)
        Else
            Dim lastError As String = ""
            ' Some return codes get fixed text; all others take the message Win32Exception gives
            ' for that code.
            Select Case retVal
                Case &HA6
                    lastError = "No can do"
                Case 6, 165
                    lastError = "The joystick driver is not present, or the specified joystick identifier is invalid."
                Case 11
                    lastError = "Invalid parameter"
                Case Else
                    lastError = (New Win32Exception(CInt(retVal))).Message
            End Select
            HardwareServer.Instance.AddServerLogEntry(Nothing, $"{Description}: Failed to open Device: {lastError}", HardwareServerLogEntry.StatusEnum.Error)
            Logger?.Error("Failed to Open: {Error} ({ret})", lastError, retVal)
        End If

        ' Same success test as above, so the return value always matches whether IsReady was set.
        Return retVal = modJoystick.NativeConstants.JOYERR_NOERROR
    End Function

    ''' <summary>
    ''' Only clears the ready flag and logs; DeviceHandle stays as it is, and ReadInputs checks only
    ''' the handle.
    ''' </summary>
    Public Overrides Sub Close()
        SetIsReady(False)
        Logger?.Information("Device Closed")
    End Sub

    Friend Overrides Sub WriteOutputs(events As List(Of HardwareEvent))
        ' No outputs
    End Sub

    Protected Overrides Function ReadInputs() As List(Of HardwareEvent)
        '---------------------------------------------------------------------------------
        ' The action that we perform
        '
        If DeviceHandle < 0 Then Return Nothing

        ' Lazy creates the list only on the first change, so Nothing comes back when nothing
        ' changed or the read failed.
        Dim events = New Lazy(Of List(Of HardwareEvent))

        With Me
            Dim isOn As Boolean
            Dim newState As HardwareLineStateEnum

            ' A failed read leaves every line as it was and produces no events.
            If modJoystick.NativeMethods.joyGetPosEx(CUInt(.DeviceHandle), _joyInfo) = modJoystick.NativeConstants.JOYERR_NOERROR Then

                ' Set the buttons first
                Dim buttons = New BitArray(New Integer() {CInt(_joyInfo.dwButtons)})
                For idx = 1 To Me.InputLineCount
                    ' Only buttons 1 to 31 are read; higher button lines keep their previous
                    ' state.
                    If idx < 32 Then
                        Dim thisLine = Lines(idx - 1)
                        With thisLine
                            isOn = buttons(idx - 1)
                            If .ActiveLow Then isOn = Not isOn
                            newState = If(isOn, HardwareLineStateEnum.Set, HardwareLineStateEnum.Clear)
                            ' Join in with the other joystick lines
                            If ChangeLineState(thisLine, isOn, newState, HWStateChange.LineStateChangeSourceEnum.Device, Nothing, Nothing, True) Then events.Value.Add(New HardwareEvent(Me, thisLine, Me.ServerInfo))
                        End With
                    End If
                Next

                ' The extra lines follow the buttons in Lines, so Lines must hold at least
                ' InputLineCount plus ExtraInputLineCount entries or indexing throws.
                For idx = Me.InputLineCount + 1 To Me.InputLineCount + Me.ExtraInputLineCount
                    Dim thisLine = Lines(idx - 1)
                    With thisLine

                        ' Add the POV buttons
                        isOn = False
                        ' Cases match the absolute line number idx; any line outside 11 to 22
                        ' stays off before the ActiveLow inversion.
                        Select Case idx
                            Case 11, 12, 13, 14
                                If _joyInfo.dwPOV = Choose(idx - Me.InputLineCount, 0, 9000 * 2, 9000 * 3, 9000) Then
                                    isOn = True
                                End If
                            Case 15
                                isOn = _joyInfo.dwRpos <= 512
                            Case 16
                                isOn = _joyInfo.dwRpos >= 65535 - 512
                            Case 17
                                isOn = _joyInfo.dwUpos <= 512
                            Case 18
                                isOn = _joyInfo.dwUpos >= 65535 - 512
                            Case 19
                                isOn = _joyInfo.dwYpos <= 512
                            Case 20
                                isOn = _joyInfo.dwYpos >= 65535 - 512
                            Case 21
                                isOn = _joyInfo.dwXpos <= 512
                            Case 22
                                isOn = _joyInfo.dwXpos >= 65535 - 512
                            Case 23 ' POV not in use (virtual)
                            Case 24 ' POV not in use (virtual)
                            Case 25 ' POV not in use (virtual)
                            Case 26 ' POV not in use (virtual)
                        End Select
                        ' Inversion comes after the select, so an ActiveLow line in 23 to 26
                        ' reports on.
                        If .ActiveLow Then isOn = Not isOn
                        newState = If(isOn, HardwareLineStateEnum.Set, HardwareLineStateEnum.Clear)
                        ' Join in with the other joystick lines
                        If ChangeLineState(thisLine, isOn, newState, HWStateChange.LineStateChangeSourceEnum.Device, Nothing, Nothing, True) Then events.Value.Add(New HardwareEvent(Me, thisLine, Me.ServerInfo))
                    End With
                Next
            End If

            ' A list is returned only if at least one line changed during this poll.
            If events.IsValueCreated Then
                Return events.Value
            Else
                Return Nothing
            End If
        End With

    End Function

    ''' <summary>
    ''' Fixed for this class; not serialized, since the base marks Type IgnoreDataMember.
    ''' </summary>
    Public Overrides ReadOnly Property Type As HardwareDeviceTypeEnum
        Get
            Return HardwareDeviceTypeEnum.Joystick
        End Get
    End Property

    ''' <summary>
    ''' Add("") gives the element an empty text node, so it serializes with separate open and close
    ''' tags rather than self-closing.
    ''' </summary>
    Public Overrides Function GetAdditionalParametersXml() As XElement
        ' No additional params
        Dim additionalParametersNode As New XElement("additionalParameters")

        additionalParametersNode.Add("")
        Return additionalParametersNode
    End Function

    ''' <summary>
    ''' The node is ignored and success is always reported.
    ''' </summary>
    Public Overrides Function SetAdditionalParametersXml(node As XElement) As Boolean
        ' No additional params
        Return True
    End Function
End Class
