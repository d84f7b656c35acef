' Carries the details of one client hardware request to event handlers: the caller's endpoint and
' handle, plus a device and line index, a requested on/off state or a status message, depending on
' the constructor used.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Net

Public NotInheritable Class HardwareRequestEventArgs
    Inherits EventArgs

    Public Property ClientAddress As IPEndPoint = Nothing
    ''' <summary>
    ''' An Integer here, unlike the UInteger handle in ClientConnectionInfo, so under Option Strict
    ''' a caller passing that handle needs an explicit conversion.
    ''' </summary>
    Public Property ClientHandle As Integer = 0
    Public Property ServiceDeviceIndex As Integer = 0
    Public Property DeviceLineIndex As Integer = 0
    Public Property NewLineState As Boolean
    Public Property StatusMessage As String = ""

    Public Sub New(ByRef addr As IPEndPoint, ByRef connectionHandle As Integer, Optional ByRef message As String = "")
        ClientAddress = addr
        ClientHandle = connectionHandle
        StatusMessage = message
    End Sub
    Public Sub New(ByRef addr As IPEndPoint, ByRef deviceNum As Integer, ByRef lineNum As Integer, ByRef connectionHandle As Integer)
        ClientAddress = addr
        ServiceDeviceIndex = deviceNum
        DeviceLineIndex = lineNum
        ClientHandle = connectionHandle
    End Sub
    ''' <summary>
    ''' Only this overload sets NewLineState; the others leave it False.
    ''' </summary>
    Public Sub New(ByRef addr As IPEndPoint, ByRef deviceNum As Integer, ByRef lineNum As Integer, ByRef NewState As Boolean, ByRef connectionHandle As Integer)
        ClientAddress = addr
        ServiceDeviceIndex = deviceNum
        DeviceLineIndex = lineNum
        NewLineState = NewState
        ClientHandle = connectionHandle
    End Sub
End Class
