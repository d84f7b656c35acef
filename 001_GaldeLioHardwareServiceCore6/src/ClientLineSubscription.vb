' Describes one client's subscription to a single hardware line, addressed by device index and
' line index, and passes subscribe requests to its Parent connection. Each subscribe call records
' its outcome in LastError: it is cleared on success and set to the exception message on failure.
' Any exception becomes CommunicationError instead of being thrown. Two subscriptions are equal
' when they share server reference, device index, line index and colour.
Imports System.Xml.Serialization

Imports GaldeLio.Common6

Public NotInheritable Class ClientLineSubscription

#Region "Public Properties"

    Public Property Reference As Integer = 0
    ''' <summary>
    ''' Both indices stay -1 until the two-argument constructor or a caller sets them, and they are
    ''' passed to Parent as they are.
    ''' </summary>
    Public Property ServerDeviceIndex As Integer = -1
    Public Property DeviceLineIndex As Integer = -1
    Public Property DeviceName As String = ""
    Public Property RemoteName As String = ""
    Public Property LocalName As String = ""

    ''' <summary>
    ''' The parent connection to use to subscribe the line.
    ''' </summary>
    <Runtime.Serialization.IgnoreDataMember> Public Property Parent As Connection

    Public Property LastError As String = ""

    Public Property LineType As HardwareLineTypeEnum


    Public Property Colour As System.Drawing.Color

#End Region

#Region "DO NOT SERIALIZE"

    <Runtime.Serialization.IgnoreDataMember> Public Property Tag As Object

    <Runtime.Serialization.IgnoreDataMember> Public Property Tag2 As Object

#End Region

#Region "Public Methods"

    Public Sub New()

    End Sub

    ''' <summary>
    ''' The ByRef arguments are only read, so the caller's variables are never changed.
    ''' </summary>
    Public Sub New(ByRef newServerDeviceIndex As Integer,
                   ByRef newDeviceLineIndex As Integer)

        ServerDeviceIndex = newServerDeviceIndex
        DeviceLineIndex = newDeviceLineIndex

    End Sub


    Public Function Subscribe() As HardwareReturnCodeEnum
        Call ___BRDebug.EnterMethod()

        Dim result As HardwareReturnCodeEnum

        Try
            ' A missing Parent throws here and is caught below, giving CommunicationError.
            result = Parent.Subscribe(ServerDeviceIndex, DeviceLineIndex)

            LastError = ""

        Catch ex As Exception
            Call ___BRDebug.ReportError("Subscribing to a Line", ex, True)

            result = HardwareReturnCodeEnum.CommunicationError
            LastError = ex.Message
        End Try

        Call ___BRDebug.ExitMethod()

        Return result

    End Function

    Public Function SubscribeWithStateReturn(ByRef currentLineState As Boolean) As HardwareReturnCodeEnum
        Call ___BRDebug.EnterMethod()

        Try

            Dim result As HardwareReturnCodeEnum
            ' currentLineState is passed by reference, so the caller receives whatever Parent
            ' writes into it.
            result = Parent.SubscribeWithStateReturn(ServerDeviceIndex, DeviceLineIndex, currentLineState)

            LastError = ""

            Return result

        Catch ex As Exception
            Call ___BRDebug.ReportError("Subscribing to a Line and returning State", ex, True)

            LastError = ex.Message
            Return HardwareReturnCodeEnum.CommunicationError
        Finally
            ' Runs on both the success return and the error return, so the debug enter and exit
            ' calls stay paired.
            Call ___BRDebug.ExitMethod()
        End Try

    End Function

    Public Overrides Function Equals(obj As Object) As Boolean

        Dim o As ClientLineSubscription = TryCast(obj, ClientLineSubscription)

        If o Is Nothing Then Return False

        ' Returns False whenever either side lacks a Parent or a Parent.Server, so such a
        ' subscription compares unequal to everything.
        If Me.Parent Is Nothing Then Return False
        If Me.Parent.Server Is Nothing Then Return False
        If o.Parent Is Nothing Then Return False
        If o.Parent.Server Is Nothing Then Return False

        If Not Me.Parent.Server.Reference = o.Parent.Server.Reference Then Return False
        If Not Me.ServerDeviceIndex = o.ServerDeviceIndex Then Return False
        If Not Me.DeviceLineIndex = o.DeviceLineIndex Then Return False

        ' Colour values are compared boxed through Object.Equals, so subscriptions that differ
        ' only in colour are unequal.
        If Not Object.Equals(Me.Colour, o.Colour) Then Return False

        Return True
    End Function

#End Region

End Class
