' Defines serializable data contracts for a server snapshot: start time, devices, clients, version
' and a list of timestamped log entries.
Option Explicit On
Option Infer Off

Imports System.Runtime.Serialization

<DataContract>
Public Class HardwareServerLogEntry

    <DataMember> Public Timestamp As DateTime
    <DataMember> Public EventText As String
    <DataMember> Public Status As StatusEnum
    <DataMember> Public Client As ClientConnectionInfo

    Public Enum StatusEnum
        OK
        ''' <summary>
        ''' Brackets are needed because Error is a Visual Basic keyword.
        ''' </summary>
        [Error]
    End Enum

    Public Sub New(text As String, status As StatusEnum, client As ClientConnectionInfo)
        ' Now gives local time, not UTC.
        Timestamp = Now
        EventText = text
        Me.Status = status
        Me.Client = client
    End Sub

End Class

<DataContract>
Public Class HardwareServerState
    <DataMember> Public StartTime As DateTime
    ''' <summary>
    ''' Lists start empty at construction, so callers can add without a null check.
    ''' </summary>
    <DataMember> Public Devices As New List(Of DeviceBase)
    <DataMember> Public Clients As New List(Of ClientConnectionInfo)
    <DataMember> Public ServerVersion As Version
    <DataMember> Public ServerEvents As New List(Of HardwareServerLogEntry)

End Class
