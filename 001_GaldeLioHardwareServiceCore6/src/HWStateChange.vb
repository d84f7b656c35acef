' Carries one hardware line's change of state as a plain record: device reference and line number,
' new and previous state, on/off flags, and what raised it (device, client, HTTP client, script or
' patch bay) with free-form source data and a UTC timestamp.
Imports GaldeLio.Common6

Public Class HWStateChange

    Public Enum LineStateChangeSourceEnum
        Device
        ClientConnection
        ClientHttpConnection
        Script
        PatchBay
    End Enum

    Public Property DeviceReference As Integer
    Public Property LineNumber As Integer
    Public Property State As HardwareLineStateEnum
    Public Property PreviousState As HardwareLineStateEnum
    Public Property Source As LineStateChangeSourceEnum
    Public Property SourceData As String
    Public Property TimestampUtc As DateTime
    Public Property IsOn As Boolean
    Public Property WasOn As Boolean
    ''' <summary>
    ''' Stays Unused unless a caller sets a line type.
    ''' </summary>
    Public Property LineType As HardwareLineTypeEnum = HardwareLineTypeEnum.Unused
    Public Property Tag As Object
    Public Property Line As Line

End Class
