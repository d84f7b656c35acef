Imports System.Collections.Specialized
Imports System.Runtime.Serialization
Imports GaldeLio.Common6
Imports System.Xml.Linq

''' <summary>
''' Audio switcher stub: Open always succeeds, it reports no input events and writes nothing; its
''' serial number and type are its additional parameters.
''' </summary>
<DataContract, DebuggerDisplay("BRSwitcherDevice {SerialNumber}")>
Public Class BRSwitcherDevice
    Inherits DeviceBase2

    <IgnoreDataMember>
    Private _LastOutputValues As New BitVector32(0)

    Public Sub New()
        MyBase.New()
    End Sub

    <DataMember> Public Property SerialNumber As String = ""
    <DataMember> Public Property SwitcherType As SwitcherApi.SwitcherType = SwitcherApi.SwitcherType.Channelx8

    Public Overrides ReadOnly Property Type As DeviceBase.HardwareDeviceTypeEnum
        Get
            Return HardwareDeviceTypeEnum.BrSwitcher
        End Get
    End Property

    Public Sub SetType(newType As SwitcherApi.SwitcherType)
    End Sub

    Public Overrides Sub Close()
    End Sub

    Protected Overrides Function ReadInputs() As List(Of HardwareEvent)
        Return Nothing
    End Function

    Friend Overrides Sub WriteOutputs(events As List(Of HardwareEvent))
    End Sub

    Public Overrides Function Open(logDir As String) As Boolean
        MyBase.Open(logDir)
        Return True
    End Function

    Public Overrides Function GetAdditionalParametersXml() As XElement
        Return <additionalParameters>
                   <serialNumber><%= SerialNumber %></serialNumber>
                   <switcherType><%= CInt(SwitcherType) %></switcherType>
               </additionalParameters>
    End Function

    ''' <summary>
    ''' Returns False when there is no node; a missing element leaves its property unchanged.
    ''' </summary>
    Public Overrides Function SetAdditionalParametersXml(node As XElement) As Boolean
        Dim ret As Boolean = node IsNot Nothing
        If ret Then
            If node.<serialNumber>.Any Then SerialNumber = node.<serialNumber>.Value
            If node.<switcherType>.Any Then SwitcherType = CType(Val(node.<switcherType>.Value), SwitcherApi.SwitcherType)
        End If
        Return ret

    End Function

End Class
