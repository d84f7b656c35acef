' SKELETON - replaced in full by the issue-6 work.
Imports System.Runtime.Serialization
<DataContract()>
Public Class VirtualNetworkDevice
    Inherits DeviceBase
    Public Enum StringMatchEnum
        [Single]
    End Enum
    <DataMember> Public Property TcpListenPort As Integer
    <DataMember> Public Property TcpListenEnabled As Boolean
    <DataMember> Public Property TcpConnectEnabled As Boolean
    <DataMember> Public Property UdpSendEnabled As Boolean
    <DataMember> Public Property UdpListenEnabled As Boolean
    <DataMember> Public Property StringMatchMode As StringMatchEnum
    Public ReadOnly Property ConnectedClients As List(Of Net.Sockets.Socket)
    Public Overrides ReadOnly Property Type As HardwareDeviceTypeEnum
        Get
            Return HardwareDeviceTypeEnum.VirtualNetwork
        End Get
    End Property
    Public Overrides Sub Close()
    End Sub
    Public Overrides Function GetAdditionalParametersXml() As XElement
        Return Nothing
    End Function
    Public Overrides Function SetAdditionalParametersXml(node As XElement) As Boolean
        Return False
    End Function
    Protected Overrides Function ReadInputs() As List(Of HardwareEvent)
        Return Nothing
    End Function
    Friend Overrides Sub WriteOutputs(events As List(Of HardwareEvent))
    End Sub
End Class
