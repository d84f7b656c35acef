' Finds attached PIEHidDotNet devices and keeps a shared list of those whose HID usage page and
' write length match fixed values. For each device it keeps, the product ID selects a device type
' through XKeyTypeFromPID. The type sets the description, line counts and a fixed table of
' numbered input and output lines. EnumerateDevices is the only code here that fills the list: it
' clears and rebuilds it on each call, and Devices hands out that same list. Each new device
' starts disabled, with its PID as handle and a reference built from its enumeration position.
Option Explicit On
Option Infer Off
Imports System.Drawing
Imports PIEHidDotNet

#Region "XK Devices API"


Public Class XKeysApi
    ''' <summary>
    ''' Unknown is 0, the value returned for any product ID outside the mapped ranges.
    ''' </summary>
    Public Enum XKeysDeviceTypeEnum
        Unknown = 0
        XK3
        XK12
        GPIO
        HD15
    End Enum

    ''' <summary>
    ''' One list for the process. EnumerateDevices clears and refills it rather than replacing it,
    ''' so references obtained from Devices stay current.
    ''' </summary>
    Private Shared _Devices As New List(Of XKeysDevice)
    Public Shared ReadOnly Property Devices As List(Of XKeysDevice)
        Get
            Return _Devices
        End Get
    End Property


    ''' <summary>
    ''' The ranges are inclusive, so &amp;H4A9 falls in &amp;H4A8 to &amp;H4AB and maps to XK12,
    ''' while &amp;H4AC maps to Unknown.
    ''' </summary>
    Public Shared Function XKeyTypeFromPID(ByVal pid As Integer) As XKeysDeviceTypeEnum
        Select Case pid
            Case &H4A8 To &H4AB
                Return XKeysDeviceTypeEnum.XK12
            Case &H4C5 To &H4C8
                Return XKeysDeviceTypeEnum.XK3
            Case &H4DF
                Return XKeysDeviceTypeEnum.HD15
            Case &H54A
                Return XKeysDeviceTypeEnum.GPIO
            Case Else
                Return XKeysDeviceTypeEnum.Unknown
        End Select
    End Function

    Public Shared Sub EnumerateDevices()

        ' Clearing first stops repeated enumeration from duplicating entries and drops devices no
        ' longer present.
        _Devices.Clear()

        Dim available_devices() As PIEDevice = PIEDevice.EnumeratePIE()

        ' i counts every enumerated entry, including ones skipped below, and later feeds
        ' DeviceReference.
        For i As Integer = 0 To available_devices.Count - 1
            Dim dev_info As PIEDevice = available_devices(i)
            ' Every entry is logged, including those that fail the filter below.
            ___BRDebug.Append("Found X-Keys Device " &
                             "PID:" & dev_info.Pid & " " &
                             "HIDUsage:" & dev_info.HidUsage & " " &
                             "HIDUsagePage:" & dev_info.HidUsagePage & " " &
                             "VID:" & dev_info.Vid & " " &
                             "Path:" & dev_info.Path & " " &
                             "Version:" & dev_info.Version & " " &
                             "WriteLength:" & dev_info.WriteLength)

            If dev_info.HidUsagePage = &HC AndAlso dev_info.WriteLength = &H24 Then ' If this allows direct events then connect to it.
                Dim dev_type As XKeysDeviceTypeEnum = XKeyTypeFromPID(dev_info.Pid)
                Dim newXKeyDevice As New XKeysDevice
                ' An Unknown type matches no case here or in the line table, so it is still added
                ' with no description, zero line counts and no lines.
                Select Case dev_type
                    Case XKeysDeviceTypeEnum.XK3
                        newXKeyDevice.Description = "XK-3 Switch Interface (PID:" & dev_info.Pid & " VID:" & dev_info.Vid & ")"
                        newXKeyDevice.InputLineCount = 3
                        newXKeyDevice.ExtraInputLineCount = 0
                        newXKeyDevice.OutputLineCount = 0
                        newXKeyDevice.ExtraOutputLineCount = 0
                    Case XKeysDeviceTypeEnum.XK12
                        newXKeyDevice.Description = "XK-12 Switch Interface (PID:" & dev_info.Pid & " VID:" & dev_info.Vid & ")"
                        newXKeyDevice.InputLineCount = 12
                        newXKeyDevice.ExtraInputLineCount = 0
                        newXKeyDevice.OutputLineCount = 0
                        newXKeyDevice.ExtraOutputLineCount = 0
                    Case XKeysDeviceTypeEnum.GPIO
                        newXKeyDevice.Description = "USB GPIO Switch Interface (PID:" & dev_info.Pid & " VID:" & dev_info.Vid & ")"
                        newXKeyDevice.InputLineCount = 4
                        newXKeyDevice.ExtraInputLineCount = 0
                        newXKeyDevice.OutputLineCount = 12
                        newXKeyDevice.ExtraOutputLineCount = 0
                    Case XKeysDeviceTypeEnum.HD15
                        newXKeyDevice.Description = "HD15 Wire Interface (PID:" & dev_info.Pid & " VID:" & dev_info.Vid & ")"
                        newXKeyDevice.InputLineCount = 14
                        newXKeyDevice.ExtraInputLineCount = 0
                        newXKeyDevice.OutputLineCount = 2
                        newXKeyDevice.ExtraOutputLineCount = 0
                End Select

                Dim lineSW As New Line
                Select Case dev_type
                    Case XKeysApi.XKeysDeviceTypeEnum.GPIO
                        ' Inputs are paired left/right. cnt 1 and 2 give "Input 1L" and "Input 1R"
                        ' because Int((2+1)/2) = Int(1.5) = 1, and cnt 3 and 4 give "Input 2L" and
                        ' "Input 2R".
                        For cnt As Integer = 1 To newXKeyDevice.InputLineCount
                            lineSW = New Line
                            With lineSW
                                .LineType = HardwareLineTypeEnum.Input
                                .ActiveLow = False
                                .Available = True
                                .Color = Color.MediumSeaGreen.ToArgb()
                                If cnt Mod 2 = 0 Then
                                    .Description = "Input " & Int((cnt + 1) / 2) & "R"
                                Else
                                    .Description = "Input " & Int((cnt + 1) / 2) & "L"
                                End If
                                .LineIndex = cnt
                            End With
                            newXKeyDevice.Lines.Add(lineSW)
                        Next
                        For cnt As Integer = 1 To 8
                            lineSW = New Line
                            With lineSW
                                .LineType = HardwareLineTypeEnum.Output
                                .ActiveLow = False
                                .Available = True
                                .Color = Color.CornflowerBlue.ToArgb()
                                .Description = "I/O Line " & cnt
                                .LineIndex = 4 + cnt
                            End With
                            newXKeyDevice.Lines.Add(lineSW)
                        Next

                        lineSW = New Line
                        With lineSW
                            .LineType = HardwareLineTypeEnum.Output
                            .ActiveLow = False
                            .Available = True
                            .Color = Color.CornflowerBlue.ToArgb()
                            .Description = "I/O Line 9"
                            .LineIndex = 13
                        End With
                        newXKeyDevice.Lines.Add(lineSW)

                        lineSW = New Line
                        With lineSW
                            .LineType = HardwareLineTypeEnum.Output
                            .ActiveLow = False
                            .Available = True
                            .Color = Color.CornflowerBlue.ToArgb()
                            .Description = "I/O Line 10"
                            .LineIndex = 14
                        End With
                        newXKeyDevice.Lines.Add(lineSW)

                        lineSW = New Line
                        With lineSW
                            .LineType = HardwareLineTypeEnum.Output
                            .ActiveLow = False
                            .Available = True
                            .Color = Color.CornflowerBlue.ToArgb()
                            .Description = "Digital Output 1"
                            .LineIndex = 15
                        End With
                        newXKeyDevice.Lines.Add(lineSW)

                        lineSW = New Line
                        With lineSW
                            .LineType = HardwareLineTypeEnum.Output
                            .ActiveLow = False
                            .Available = True
                            .Color = Color.CornflowerBlue.ToArgb()
                            .Description = "Digital Output 2"
                            .LineIndex = 16
                        End With
                        newXKeyDevice.Lines.Add(lineSW)

                    Case XKeysApi.XKeysDeviceTypeEnum.XK3

                        For cnt As Integer = 1 To newXKeyDevice.InputLineCount
                            lineSW = New Line
                            With lineSW
                                .LineType = HardwareLineTypeEnum.Input
                                .ActiveLow = False
                                .Available = True
                                .Color = Color.MediumSeaGreen.ToArgb()
                                .Description = "SW " & cnt
                                .LineIndex = cnt
                            End With
                            newXKeyDevice.Lines.Add(lineSW)
                        Next

                    Case XKeysApi.XKeysDeviceTypeEnum.XK12

                        For cnt As Integer = 1 To newXKeyDevice.InputLineCount
                            lineSW = New Line
                            With lineSW
                                .LineType = HardwareLineTypeEnum.Input
                                .ActiveLow = False
                                .Available = True
                                .Color = Color.MediumSeaGreen.ToArgb()
                                If cnt Mod 2 = 0 Then
                                    .Description = "Input Line " & Int((cnt + 1) / 2) & "-R"
                                Else
                                    .Description = "Input Line " & Int((cnt + 1) / 2) & "-L"
                                End If
                                .LineIndex = cnt
                            End With
                            newXKeyDevice.Lines.Add(lineSW)
                        Next
                    Case XKeysApi.XKeysDeviceTypeEnum.HD15
                        ' Inputs take indices 1 to 14.
                        For cnt As Integer = 1 To newXKeyDevice.InputLineCount
                            lineSW = New Line
                            With lineSW
                                .LineType = HardwareLineTypeEnum.Input
                                .ActiveLow = False
                                .Available = True
                                .Color = Color.MediumSeaGreen.ToArgb()
                                .Description = "Input Line " & ToInvariantString(cnt)
                                .LineIndex = cnt
                            End With
                            newXKeyDevice.Lines.Add(lineSW)
                        Next
                        For cnt As Integer = newXKeyDevice.InputLineCount + 1 To newXKeyDevice.InputLineCount + newXKeyDevice.OutputLineCount
                            lineSW = New Line
                            With lineSW
                                .LineType = HardwareLineTypeEnum.Output
                                .ActiveLow = False
                                .Available = True
                                .Color = Color.MediumSeaGreen.ToArgb()
                                .Description = "Output Line " & ToInvariantString(cnt)
                                .LineIndex = cnt
                            End With
                            newXKeyDevice.Lines.Add(lineSW)
                        Next
                End Select


                ' The handle is the PID, so two devices of the same model share a handle value.
                newXKeyDevice.DeviceHandle = dev_info.Pid
                ' Because i counts skipped entries, references can have gaps. If entry 0 fails the
                ' filter and entry 1 passes, that device gets DeviceBaseIndexXKeys + 1.
                newXKeyDevice.DeviceReference = DeviceBase.DeviceBaseIndexXKeys + i
                ' Newly found devices start disabled.
                newXKeyDevice.Availability = DeviceBase.AvailabilityEnum.Disabled
                newXKeyDevice.XKeysDeviceType = dev_type
                _Devices.Add(newXKeyDevice)
            End If
        Next

    End Sub

End Class

#End Region
