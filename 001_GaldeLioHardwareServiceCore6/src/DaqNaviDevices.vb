' Keeps one digital-input and one digital-output control per board in shared arrays, indexed by
' the driver's device number, and drives them through the Automation.BDaq library. QueryDevices
' enumerates the installed boards and builds a DAQNaviDevice for each, with one Line per bit of
' every input and output port, all marked Disabled. InitialiseDevices then opens controls for each
' listed AdvantechDAQNavi device into the slot given by its DeviceHandle. The presence checks,
' Read and Write look up that same slot. TerminateDevices releases every initialised control.
' Until InitialiseDevices has filled a slot, Read and Write on it return the fixed error code and
' the presence checks report it absent.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports GaldeLio.Common
Imports Automation.BDaq

Public Class DaqNaviDevices

    ''' <summary>
    ''' Input controls, one slot per driver device number from 0 to MaxDevices-1; every shared call
    ''' uses them, InitialiseDevices fills them and TerminateDevices releases them.
    ''' </summary>
    Shared mInputDevices(HardwareShared.MaxDevices - 1) As InstantDiCtrl
    ''' <summary>
    ''' Output controls, indexed the same way as mInputDevices so that one DeviceHandle selects both
    ''' directions of a board.
    ''' </summary>
    Shared mOutputDevices(HardwareShared.MaxDevices - 1) As InstantDoCtrl

    ''' <summary>
    ''' Builds a multi-line text of board id, versions and location by opening a temporary output
    ''' control on device.DeviceHandle; it does not touch the shared arrays, so it can run before
    ''' InitialiseDevices.
    ''' </summary>
    Public Shared Function GetDeviceInfo(ByVal device As DAQNaviDevice) As String
        Dim sb As New StringBuilder("")
        Dim ret As String = ""

        Try
            Using dev As New InstantDoCtrl
                Dim deviceInfo As New DeviceInformation

                deviceInfo.DeviceNumber = device.DeviceHandle
                dev.SelectedDevice = deviceInfo

                sb.AppendLine(String.Format("Board Id: {0}", dev.BoardId))
                sb.AppendLine(String.Format("Board Version: {0}", dev.BoardVersion))
                sb.AppendLine(String.Format("DLL Version: {0}", dev.DllVersion))
                sb.AppendLine(String.Format("Driver Version: {0}", dev.DriverVersion))
                sb.AppendLine(String.Format("Location: {0}", dev.Location))
                ' The text is captured before Cleanup, so the report does not depend on the
                ' control after release; Using then disposes it.
                ret = sb.ToString
                dev.Cleanup()
            End Using
        Catch ex As Exception
            ' Any driver failure, such as an unknown device number, reaches the caller as the
            ' exception rather than as an empty string.
            Throw
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Starts from Enabled and downgrades to Missing for an out-of-range number, an empty slot or a
    ''' control whose Initialized flag is False, so a board that exists but was never initialised
    ''' also reads as Missing.
    ''' </summary>
    Friend Shared Function GetInputDevicePresent(ByRef DeviceNumber As Integer) As DeviceBase.AvailabilityEnum
        Dim ret As DeviceBase.AvailabilityEnum = DeviceBase.AvailabilityEnum.Enabled

        If DeviceNumber < 0 OrElse DeviceNumber > mInputDevices.GetUpperBound(0) Then
            ret = DeviceBase.AvailabilityEnum.Missing
        ElseIf mInputDevices(DeviceNumber) Is Nothing Then 'May not be missing. But it's not initialized.
            ret = DeviceBase.AvailabilityEnum.Missing
        ElseIf mInputDevices(DeviceNumber).Initialized = False Then
            ret = DeviceBase.AvailabilityEnum.Missing
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Makes the same three checks as GetInputDevicePresent against the output slots, answered as a
    ''' Boolean instead of an availability value.
    ''' </summary>
    Friend Shared Function GetOutputDevicePresent(ByRef DeviceNumber As Integer) As Boolean
        Dim ret As Boolean = True

        If DeviceNumber < 0 OrElse DeviceNumber > mOutputDevices.GetUpperBound(0) Then
            ret = False
        ElseIf mOutputDevices(DeviceNumber) Is Nothing Then 'May not be missing. But it's not initialized.
            ret = False
        ElseIf mOutputDevices(DeviceNumber).Initialized = False Then
            ret = False
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Reads one port byte into Data from the input control in the DeviceHandle slot; the driver's
    ''' result code is passed back unchanged.
    ''' </summary>
    Friend Shared Function Read(ByRef DeviceHandle As Integer, ByRef PortNumber As Integer, ByRef Data As Byte) As Integer
        Dim ret As Integer
        Try
            ret = mInputDevices(DeviceHandle).Read(PortNumber, Data)
        Catch ex As Exception
            ' Any exception, including an empty slot or a handle outside 0 to MaxDevices-1,
            ' becomes this fixed error code instead of propagating.
            ret = -536805377
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Writes one byte to a port on the output control in the DeviceHandle slot and returns the
    ''' driver's result code.
    ''' </summary>
    Friend Shared Function Write(ByRef DeviceHandle As Integer, ByRef PortNumber As Integer, ByRef Data As Byte) As Integer
        Dim ret As Integer
        Try
            ret = mOutputDevices(DeviceHandle).Write(PortNumber, Data)
            ' Any nonzero result code counts as failure and is logged with the device, port and
            ' byte; the code is still returned to the caller.
            If ret Then
                ___BRDebug.Append(String.Format("Failed to write to DAQ Device {0} port {1} byte {2} : ", DeviceHandle, PortNumber, Data) & ret)
            End If
        Catch ex As Exception
            ___BRDebug.Append(String.Format("Failed to write to DAQ Device {0} port {1} byte {2} : 0x{3} {4}", DeviceHandle, PortNumber, Data, ex.HResult.ToString("X8"), ex.Message))
            ' Exceptions are logged with their HResult in hex and mapped to the same fixed error
            ' code that Read uses.
            ret = -536805377
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Instance method, unlike the rest of the class; it lists boards without opening them for use,
    ''' so the shared arrays are not changed.
    ''' </summary>
    Friend Function QueryDevices() As List(Of DeviceBase)
        Dim de As Integer = 0
        Dim count As Integer = 0
        Dim ret As New List(Of DeviceBase)
        Dim device As DAQNaviDevice

        Try

            ' The enumerator calls this once per board; returning True asks for the next board and
            ' False stops the enumeration.
            Dim enumDelegate As BDaqEnumerator.EnumDeviceDelegate = Function(ByVal args As BDaqEnumerator.EnumDeviceArgs)
                                                                         Dim dout As InstantDoCtrl

                                                                         ' Caps the list at MaxDevices boards, matching the
                                                                         ' size of the control arrays.
                                                                         If count = HardwareShared.MaxDevices Then
                                                                             Return False
                                                                         End If

                                                                         device = New DAQNaviDevice
                                                                         device.Description = args.Description
                                                                         device.DeviceHandle = args.DeviceNumber
                                                                         ' DeviceReference is the zero-based position in
                                                                         ' enumeration order, while DeviceHandle is the
                                                                         ' driver's own device number, which serves as the
                                                                         ' array index.
                                                                         device.DeviceReference = de
                                                                         'Create a device object to read the input count
                                                                         Dim din As New InstantDiCtrl()
                                                                         Dim deviceInfo As New DeviceInformation()
                                                                         deviceInfo.DeviceNumber = args.DeviceNumber
                                                                         din.SelectedDevice = deviceInfo
                                                                         ' Each port carries eight lines, so a board with 3
                                                                         ' input ports gets an InputLineCount of 24.
                                                                         device.InputLineCount = din.PortCount * 8
                                                                         device.ExtraInputLineCount = 0

                                                                         din.Cleanup()

                                                                         ' Input lines are numbered from 1, coloured green
                                                                         ' and marked active-low.
                                                                         For i As Integer = 1 To device.InputLineCount
                                                                             Dim l As New Line
                                                                             l.LineType = HardwareLineTypeEnum.Input
                                                                             l.LineIndex = i
                                                                             l.Description = "Input Line " & i
                                                                             l.Color = Drawing.Color.Green.ToArgb
                                                                             l.ActiveLow = True
                                                                             device.Lines.Add(l)
                                                                         Next

                                                                         ' create them for the output
                                                                         dout = New InstantDoCtrl()
                                                                         deviceInfo = New DeviceInformation()
                                                                         deviceInfo.DeviceNumber = args.DeviceNumber
                                                                         dout.SelectedDevice = deviceInfo
                                                                         device.OutputLineCount = dout.PortCount * 8
                                                                         device.ExtraOutputLineCount = 0

                                                                         dout.Cleanup()

                                                                         ' Output numbering continues after the inputs: with
                                                                         ' 16 input lines and 8 output lines, the outputs are
                                                                         ' indexed 17 to 24.
                                                                         For i As Integer = device.InputLineCount + 1 To device.InputLineCount + device.OutputLineCount
                                                                             Dim l As New Line
                                                                             l.LineType = HardwareLineTypeEnum.Output
                                                                             l.LineIndex = i
                                                                             l.Description = "Output Line " & i
                                                                             l.Color = Drawing.Color.Blue.ToArgb
                                                                             device.Lines.Add(l)
                                                                         Next

                                                                         ___BRDebug.Append("Found DAQ device " & device.Description)
                                                                         ' Listed boards start Disabled because this method
                                                                         ' never opens them; callers must run
                                                                         ' InitialiseDevices before use.
                                                                         device.Availability = DeviceBase.AvailabilityEnum.Disabled
                                                                         ret.Add(device)
                                                                         de += 1
                                                                         count += 1
                                                                         Return True
                                                                     End Function

            ___BRDebug.Append("Enumerating DAQ devices")
            ' Runs the callback for each board before returning, so ret is complete once this call
            ' ends.
            BDaqEnumerator.EnumerateDevices(enumDelegate)

        Catch ex As Exception
            ' On failure, the boards already added are still returned, so the list may be partial.
            ___BRDebug.Append("Error enumerating DAQ devices : " & ex.Message)
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' For each AdvantechDAQNavi entry, replaces the input and output controls in the slot named by
    ''' its DeviceHandle with newly opened ones; other device types and Nothing entries are skipped.
    ''' </summary>
    Friend Shared Function InitialiseDevices(ByRef hardwareDevs() As DeviceBase) As Boolean
        Dim ret As Boolean
        Dim i As Integer

        Try
            'Terminate any existing instances, just to clean out the arrays
            For i = 0 To HardwareShared.MaxDevices - 1
                ' Stops at whichever comes first: the end of hardwareDevs or MaxDevices entries.
                If i > hardwareDevs.Count - 1 Then Exit For

                'close the existing device instance first
                If hardwareDevs(i) Is Nothing = False AndAlso hardwareDevs(i).Type = DeviceBase.HardwareDeviceTypeEnum.AdvantechDAQNavi Then

                    ' Initialize the control first
                    ___BRDebug.Append("Initialising DAQ device " & hardwareDevs(i).DeviceHandle)

                    ' Don't look at the DeviceReference here...
                    ' seems like if you happen to have more than one serial line
                    ' it can see the comport is not open on both serial lines or
                    ' something - so let's look at something else in our device class instead
                    ' (and fixed later)

                    ' Initialize the control first
                    If mInputDevices(hardwareDevs(i).DeviceHandle) Is Nothing = False AndAlso mInputDevices(hardwareDevs(i).DeviceHandle).Initialized Then
                        ' An already initialised control in this slot is released before it is
                        ' replaced, so reinitialising does not leave the old one open.
                        mInputDevices(hardwareDevs(i).DeviceHandle).Cleanup()
                        mInputDevices(hardwareDevs(i).DeviceHandle) = Nothing
                    End If

                    'Setup the control. This control is setup for one module in the target device,
                    'so specify the application scenario in the next chapter, maybe you will get a better idea.
                    mInputDevices(hardwareDevs(i).DeviceHandle) = New InstantDiCtrl()
                    ' Declared outside the inner Try so that the Catch below can log the device
                    ' number.
                    Dim selected As New DeviceInformation
                    Try
                        selected.DeviceNumber = hardwareDevs(i).DeviceHandle
                        'specify your device number.
                        selected.DeviceMode = AccessMode.ModeWriteWithReset
                        'write access mode is required for outputtting data.
                        selected.ModuleIndex = 0 'the module index is zero.

                        ' Selecting the device opens the board; if this throws, the new unselected
                        ' control stays in the slot and the Catch only logs.
                        mInputDevices(hardwareDevs(i).DeviceHandle).SelectedDevice = selected
                        ' Each successful open is reported both to the server log and to the debug
                        ' trace.
                        HardwareServer.Instance.AddServerLogEntry(Nothing, String.Format("Opened DAQNavi device {0} {1} for input", selected.DeviceNumber, selected.Description), HardwareServerLogEntry.StatusEnum.OK)
                        ___BRDebug.Append("Input Device is: " & mInputDevices(hardwareDevs(i).DeviceHandle).SelectedDevice.Description)
                    Catch ex As Exception
                        ' Input and output have separate Try blocks, so a failed input open still
                        ' lets the output control be attempted.
                        HardwareServer.Instance.AddServerLogEntry(Nothing, String.Format("Failed to open DAQNavi device {0} {1} for input: {2}", selected.DeviceNumber, selected.Description, ex.Message), HardwareServerLogEntry.StatusEnum.Error)
                        ___BRDebug.Append("Error initialising DAQ input device " & i & " : " & ex.Message)
                    End Try

                    ' Don't look at the DeviceReference here...
                    ' seems like if you happen to have more than one serial line
                    ' it can see the comport is not open on both serial lines or
                    ' something - so let's look at something else in our device class instead
                    ' (and fixed later)

                    ' Initialize the control first
                    If mOutputDevices(hardwareDevs(i).DeviceHandle) Is Nothing = False AndAlso mOutputDevices(hardwareDevs(i).DeviceHandle).Initialized Then
                        ' Applies the same replacement rule as for the input slot above.
                        mOutputDevices(hardwareDevs(i).DeviceHandle).Cleanup()
                        mOutputDevices(hardwareDevs(i).DeviceHandle) = Nothing
                    End If

                    'Setup the control. This control is setup for one module in the target device,
                    'so specify the application scenario in the next chapter, maybe you will get a better idea.
                    mOutputDevices(hardwareDevs(i).DeviceHandle) = New InstantDoCtrl()
                    Try
                        ' A fresh DeviceInformation is filled for the output control rather than
                        ' reusing the one given to the input control.
                        selected = New DeviceInformation()
                        selected.DeviceNumber = hardwareDevs(i).DeviceHandle
                        'specify your device number.
                        selected.DeviceMode = AccessMode.ModeWriteWithReset
                        'write access mode is required for outputtting data.
                        selected.ModuleIndex = 0 'the module index is zero.

                        ' Opens the board for output with the same access mode and module index as
                        ' the input side.
                        mOutputDevices(hardwareDevs(i).DeviceHandle).SelectedDevice = selected
                        HardwareServer.Instance.AddServerLogEntry(Nothing, String.Format("Opened DAQNavi device {0} {1} for output", selected.DeviceNumber, selected.Description), HardwareServerLogEntry.StatusEnum.OK)
                        ___BRDebug.Append("Output Device is: " & mOutputDevices(hardwareDevs(i).DeviceHandle).SelectedDevice.Description)
                    Catch ex As Exception
                        HardwareServer.Instance.AddServerLogEntry(Nothing, String.Format("Failed to open DAQNavi device {0} {1} for output: {2}", selected.DeviceNumber, selected.Description, ex.Message), HardwareServerLogEntry.StatusEnum.Error)
                        ___BRDebug.Append("Error initialising DAQ output device " & i & " : " & ex.Message)
                    End Try
                End If
            Next

            ' True means the loop finished, not that every board opened, since individual open
            ' failures are only logged.
            ret = True
        Catch ex As Exception
            ' Reached when an index outside the arrays (a DeviceHandle of MaxDevices or more) or
            ' another error escapes the inner blocks; slots handled before that point keep their
            ' new controls.
            ret = False
            ___BRDebug.Append("Error initialising DAQ devices: " & ex.Message)
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Releases every initialised control in both arrays and returns True unless the loop itself
    ''' fails, because each Cleanup and Dispose failure is caught and ignored separately.
    ''' </summary>
    Friend Shared Function TerminateDevices() As Boolean
        Dim ret As Boolean
        Dim i As Integer

        Try
            'Terminate any existing instances
            For i = 0 To HardwareShared.MaxDevices - 1
                ' Cleanup and Dispose are tried independently, so a Cleanup failure does not stop
                ' disposal.
                If mInputDevices(i) Is Nothing = False AndAlso mInputDevices(i).Initialized = True Then
                    Try
                        'Ensure the task is stopped before closing
                        mInputDevices(i).Cleanup()
                    Catch ex As Exception
                    End Try

                    Try
                        mInputDevices(i).Dispose()
                    Catch ex As Exception
                    End Try
                End If
                ' The output control of each slot is released the same way, after the input
                ' control.
                If mOutputDevices(i) Is Nothing = False AndAlso mOutputDevices(i).Initialized = True Then
                    Try
                        'Ensure the task is stopped before closing
                        mOutputDevices(i).Cleanup()
                    Catch ex As Exception
                    End Try

                    Try
                        mOutputDevices(i).Dispose()
                    Catch ex As Exception
                    End Try
                End If
            Next

            ___BRDebug.Append("DAQ Devices terminated")
            ret = True
        Catch ex As Exception
            ret = False
            ___BRDebug.Append("Error terminating DAQ devices: " & ex.Message)
        End Try

        Return ret
    End Function

End Class
