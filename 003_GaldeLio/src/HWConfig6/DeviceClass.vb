' Holds one entry of the hardware-configuration tree: a caption, a folder flag, a device type, an
' owning HWConfigViewModel and a collection of HWDeviceViewModel children. Each setter stores a
' new value and raises PropertyChanged only when the value differs from the stored one, so bound
' views refresh only on real changes.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports GaldeLio.HardwareServiceCore6.DeviceBase

Namespace HWConfig6
Public Class DeviceClass
    Implements INotifyPropertyChanged

    Public Sub New()
        MyBase.New()
    End Sub

#Region "NotifierPropertyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' With no subscribers, RaiseEvent does nothing. The name passed in must match the property
    ''' exactly, or bindings will not refresh.
    ''' </summary>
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
            ' When the stored caption is Nothing, Equals is skipped, so the value is always stored
            ' and announced, even if it is Nothing again. String Equals is case-sensitive, so
            ' "Pump" to "pump" counts as a change.
            If _Caption Is Nothing OrElse Not _Caption.Equals(value) Then
                _Caption = value
                NotifyPropertyChanged("Caption")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts True, so a new entry counts as a folder until this is set otherwise.
    ''' </summary>
    Private _IsFolder As Boolean = True
    Public Property IsFolder As Boolean
        Get
            Return _IsFolder
        End Get
        Set(value As Boolean)
            If Not _IsFolder.Equals(value) Then
                _IsFolder = value
                NotifyPropertyChanged("IsFolder")
            End If
        End Set
    End Property

    Private _DeviceType As HardwareDeviceTypeEnum
    Public Property DeviceType As HardwareDeviceTypeEnum
        Get
            Return _DeviceType
        End Get
        Set(value As HardwareDeviceTypeEnum)
            If Not _DeviceType.Equals(value) Then
                _DeviceType = value
                NotifyPropertyChanged("DeviceType")
            End If
        End Set
    End Property

    Private _ViewModel As HWConfigViewModel
    Public Property ViewModel As HWConfigViewModel
        Get
            Return _ViewModel
        End Get
        Set(value As HWConfigViewModel)
            If _ViewModel Is Nothing OrElse Not _ViewModel.Equals(value) Then
                _ViewModel = value
                NotifyPropertyChanged("ViewModel")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts empty rather than Nothing. Assigning a new collection raises PropertyChanged, while
    ''' item adds and removes are reported by the collection's own CollectionChanged event.
    ''' </summary>
    Private _DeviceTreeNodes As New ObservableCollection(Of HWDeviceViewModel)
    Public Property DeviceTreeNodes As ObservableCollection(Of HWDeviceViewModel)
        Get
            Return _DeviceTreeNodes
        End Get
        Set(value As ObservableCollection(Of HWDeviceViewModel))
            If _DeviceTreeNodes Is Nothing OrElse Not _DeviceTreeNodes.Equals(value) Then
                _DeviceTreeNodes = value
                NotifyPropertyChanged("DeviceTreeNodes")
            End If
        End Set
    End Property
End Class
End Namespace
