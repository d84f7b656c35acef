' Bundles a batch of hardware events with a client key for data-contract transfer.
Imports System.Xml.Serialization

Imports GaldeLio.Common6

Imports System.Runtime.Serialization

<DataContract()>
Public NotInheritable Class HardwareEventArgs
    Inherits EventArgs

    <DataMember()>
    Public Property ClientKey As String = ""

    <DataMember()>
    Public Property Events As List(Of HardwareEvent)

    Public Sub New(ByRef sClientKey As String, ByRef NewEvents As List(Of HardwareEvent))

        ' A Nothing list becomes an empty one, so Events is never Nothing after construction; a
        ' list that is given is stored, not copied.
        If NewEvents IsNot Nothing Then
            Events = NewEvents
        Else
            Events = New List(Of HardwareEvent)
        End If

        ClientKey = sClientKey

    End Sub

End Class
