' Tracks one connected client: its handle, identifying key, callback, network endpoint, timing and
' the set of device/line pairs it subscribes to. Subscriptions are stored as (service device
' number, line number) tuples in one list. AddSubscription, RemoveSubscription and
' ClearSubscriptions change that list, and SubscribesToLine and SubscribesToDevice search it. Most
' state is marked for DataContract serialization, but the callback is excluded, so a deserialized
' copy carries the data without a way to call the client back.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization

<DataContract()> Public NotInheritable Class ClientConnectionInfo
    ''' <summary>
    ''' Holds the shared invalid-handle value until the three-argument constructor or a caller
    ''' assigns a real handle.
    ''' </summary>
    <DataMember()> Public Property ClientHandle As UInteger = HardwareShared.InvalidClientHandle
    <DataMember()> Public Property HeartbeatLine As ClientLineSubscription
    <DataMember()> Public Property ClientIdKey As String
    <DataMember()> Public Property SubscribesToMonitoring As Boolean


    ''' <summary>
    ''' Excluded from serialization, so Callback returns Nothing on a deserialized instance; only
    ''' the three-argument constructor sets it.
    ''' </summary>
    <IgnoreDataMember()> Private mCallback As IHardwareCallback
    <DataMember()> Private mEndPoint As System.Net.IPEndPoint
    <DataMember()> Private mLastCommTime As DateTime
    <DataMember()> Property TheirConnectionReference As String = ""
    <DataMember()> Property ConnectTime As DateTime

    <DataMember()> Private mDeviceLines As List(Of Tuple(Of Integer, Integer))
    <DataMember()> Private mLogEvents As New List(Of HardwareServerLogEntry)

    ''' <summary>
    ''' Leaves mDeviceLines unset; the Nothing checks in SubscribesToLine and SubscribesToDevice
    ''' cover instances built this way.
    ''' </summary>
    Public Sub New()

    End Sub
    Public Sub New(ByRef iClientHandle As UInteger, ByRef callback As IHardwareCallback, ByRef sClientIDKey As String)
        ClientHandle = iClientHandle
        mCallback = callback
        ClientIdKey = sClientIDKey
        mDeviceLines = New List(Of Tuple(Of Integer, Integer))
    End Sub

    Public Property LogEvents As List(Of HardwareServerLogEntry)
        Get
            Return mLogEvents
        End Get
        Set(value As List(Of HardwareServerLogEntry))
            mLogEvents = value
        End Set
    End Property

    Public Property LastCommunicationTime As DateTime
        Get
            Return mLastCommTime
        End Get
        Set(value As DateTime)
            mLastCommTime = value
        End Set
    End Property
    Public Function ClearSubscriptions() As Boolean
        mDeviceLines.Clear()
        Return True
    End Function
    Public Function AddSubscription(ByRef ServiceDeviceNumber As Integer, ByRef LineNumber As Integer) As Boolean
        Dim entryToAdd As New Tuple(Of Integer, Integer)(ServiceDeviceNumber, LineNumber)
        ' Tuple equality compares both items by value, so adding (2, 5) a second time returns
        ' False and keeps a single entry.
        If mDeviceLines.Contains(entryToAdd) Then
            Return False
        Else
            mDeviceLines.Add(entryToAdd)
            Return True
        End If
    End Function
    Public Function RemoveSubscription(ByRef ServiceDeviceNumber As Integer, ByRef LineNumber As Integer) As Boolean
        ' Matches are gathered first because removing from mDeviceLines inside its own For Each
        ' would end the loop with an exception; the result is True even when nothing matched.
        Dim lstToRemove As New List(Of Tuple(Of Integer, Integer))
        For Each tup As Tuple(Of Integer, Integer) In mDeviceLines
            If tup.Item1 = ServiceDeviceNumber AndAlso tup.Item2 = LineNumber Then
                lstToRemove.Add(tup)
            End If
        Next
        For Each item As Tuple(Of Integer, Integer) In lstToRemove
            mDeviceLines.Remove(item)
        Next
        Return True

    End Function


    Public Function SubscribesToLine(ServiceDeviceNumber As Integer, LineNumber As Integer) As Boolean
        If mDeviceLines Is Nothing OrElse mDeviceLines.Count = 0 Then Return False
        For Each tup As Tuple(Of Integer, Integer) In mDeviceLines
            If tup.Item1 = ServiceDeviceNumber AndAlso tup.Item2 = LineNumber Then
                Return True
            End If
        Next
        Return False
    End Function
    Public Function SubscribesToDevice(ServiceDeviceNumber As Integer) As Boolean
        If mDeviceLines Is Nothing OrElse mDeviceLines.Count = 0 Then Return False
        For Each tup As Tuple(Of Integer, Integer) In mDeviceLines
            ' Only the device number is checked, so a subscription to any line of that device
            ' counts.
            If tup.Item1 = ServiceDeviceNumber Then
                Return True
            End If
        Next
        Return False
    End Function
    Public Function Callback() As IHardwareCallback
        Return mCallback
    End Function
    Public Property IPEndpoint As System.Net.IPEndPoint
        Get
            Return mEndPoint
        End Get
        Set(value As System.Net.IPEndPoint)
            mEndPoint = value
        End Set
    End Property
    ''' <summary>
    ''' Hands out the live list, not a copy, so changes made through it alter this client's
    ''' subscriptions directly.
    ''' </summary>
    Public ReadOnly Property Subscriptions() As List(Of Tuple(Of Integer, Integer))
        Get
            Return mDeviceLines
        End Get
    End Property
End Class
