' Describes a hardware server endpoint and wraps it with a client key as event arguments; both are
' data contracts, so their marked members serialize, while the display-only LongDescription is
' left out.
Imports System.Runtime.Serialization

<DataContract>
Public NotInheritable Class ServerInfo

    <DataMember>
    Public Property Reference As Integer = 0

    <DataMember>
    Public Property Address As String = ""

    <DataMember>
    Public Property Port As Integer = HardwareShared.DefaultPort

    <DataMember>
    Public Property Description As String = ""

    <DataMember>
    Public Property OpenTimeout As TimeSpan = TimeSpan.FromSeconds(20)

    <DataMember>
    Public Property CloseTimeout As TimeSpan = TimeSpan.FromSeconds(20)

    <IgnoreDataMember>
    Public ReadOnly Property LongDescription As String
        Get
            ' For Description "Main" and Address "host1" this returns "Main (host1)".
            Return Description & " (" & Address & ")"
        End Get
    End Property

    ''' <summary>
    ''' Keeps all property defaults: the port from HardwareShared.DefaultPort and 20-second open and
    ''' close timeouts.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' The ByRef arguments are only read, and the timeouts keep their defaults.
    ''' </summary>
    Public Sub New(ByRef ID As Integer, ByRef sAddress As String, ByRef desc As String, Optional ByRef iPort As Integer = HardwareShared.DefaultPort)
        Reference = ID
        Address = sAddress
        Description = desc
        Port = iPort
    End Sub

End Class

<DataContract>
Public NotInheritable Class HardwareServerEventArgs : Inherits EventArgs

    <DataMember>
    Public Property ClientKey As String
    <DataMember>
    Public Server As ServerInfo

    Public Sub New(ByRef sClientKey As String, ByRef objServer As ServerInfo)
        Server = objServer
        ClientKey = sClientKey
    End Sub
End Class
