' Records one hardware line's state change as a data-contract object, holding the device and line
' indices, new and previous state, on flags, line type, time and server. The constructor copies
' these values from a device, a line and a server at the moment it runs, so later changes to the
' line do not alter the copied fields.
Imports System.Xml.Serialization
Imports System.Drawing

Imports GaldeLio.Common6

Imports System.Runtime.Serialization

<DataContract()>
<DebuggerDisplay("Device:{ServiceDeviceIndex} Line:{DeviceLineIndex} ON={IsOn} WASON:{WasOn} STATE:{NewState}")>
Public NotInheritable Class HardwareEvent

#Region "Public Properties"

    <DataMember()>
    Public Property ServiceDeviceIndex As Integer = -1
    <DataMember()>
    Public Property DeviceLineIndex As Integer = -1
    <DataMember()>
    Public Property NewState As HardwareLineStateEnum
    <DataMember()>
    Public Property PreviousState As HardwareLineStateEnum
    <DataMember()>
    Public Property IsOn As Boolean
    <DataMember()>
    Public Property WasOn As Boolean
    <DataMember()>
    Public Property Timestamp As Date
    <DataMember()>
    Public Property Server As ServerInfo

    <DataMember()>
    Public Property LineType As HardwareLineTypeEnum = HardwareLineTypeEnum.Unused

    <IgnoreDataMember()>
    Public Property RunThroughPatchBay As Boolean = True

#End Region

#Region "Extra"

    ''' <summary>
    ''' Excluded from the data contract, so a deserialized event has no Line and only the copied
    ''' fields travel.
    ''' </summary>
    <IgnoreDataMember()>
    Public Property Line As Line

#End Region

#Region "Public Methods"

    Public Sub New()
    End Sub

    Public Sub New(ByRef theDevice As DeviceBase,
                   ByRef theLine As Line,
                   ByRef serverInfo As ServerInfo)

        ServiceDeviceIndex = theDevice.DeviceReference
        DeviceLineIndex = theLine.LineIndex
        NewState = theLine.State
        PreviousState = theLine.PreviousState
        LineType = theLine.LineType
        ' Local clock time at the moment this object is built.
        Timestamp = Now
        Server = serverInfo
        IsOn = theLine.IsOn
        WasOn = theLine.WasOn

        Line = theLine

    End Sub

#End Region

End Class
