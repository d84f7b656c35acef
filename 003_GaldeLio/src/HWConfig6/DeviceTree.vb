' Represents a captioned tree whose top-level entries are DeviceClass objects. Caption and
' DeviceTreeNodes raise PropertyChanged only when they are assigned a value that differs from the
' stored one.
Imports System.ComponentModel

Namespace HWConfig6
Public Class DeviceTree
    Implements INotifyPropertyChanged

    Public Sub New()
        MyBase.New()
    End Sub

#Region "NotifierPropertyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
#End Region

    Private _Caption As String
    Public Property Caption As String
        Get
            Return _Caption
        End Get
        Set(value As String)
            If _Caption Is Nothing OrElse Not _Caption.Equals(value) Then
                _Caption = value
                NotifyPropertyChanged("Caption")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A List raises no events, so items added or removed after binding are not seen by a view.
    ''' Only assigning a different list through the property triggers a refresh.
    ''' </summary>
    Private _DeviceTreeNodes As New List(Of DeviceClass)
    Public Property DeviceTreeNodes As List(Of DeviceClass)
        Get
            Return _DeviceTreeNodes
        End Get
        Set(value As List(Of DeviceClass))
            If _DeviceTreeNodes Is Nothing OrElse Not _DeviceTreeNodes.Equals(value) Then
                _DeviceTreeNodes = value
                NotifyPropertyChanged("DeviceTreeNodes")
            End If
        End Set
    End Property
End Class
End Namespace
