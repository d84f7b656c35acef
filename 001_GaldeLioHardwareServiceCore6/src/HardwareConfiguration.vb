' Holds the service-wide hardware settings: switches and script texts for startup completion and
' global line changes, an optional startup wait, a status code and the device list. Each setting
' stores its value in a backing field and raises PropertyChanged only when the value actually
' changes, so bound views are not refreshed for repeated assignments. Status and Devices are plain
' properties that raise no event. The whole object is a DataContract, so it serializes together
' with its device list.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.ComponentModel
Imports System.Runtime.Serialization

<DataContract()> _
Public NotInheritable Class HardwareConfiguration
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises PropertyChanged with the given name, and does nothing when no handler is attached;
    ''' the name strings passed in must match the property names exactly for bindings to react.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Defaults to OK; as an auto-property, changing it raises no PropertyChanged.
    ''' </summary>
    <DataMember()> Public Property Status As HardwareReturnCodeEnum = HardwareReturnCodeEnum.OK

    <DataMember()> Public Property EnableStartupCompleteScript As Boolean
        Get
            Return _EnableStartupCompleteScript
        End Get
        Set(value As Boolean)
            If Not Me._EnableStartupCompleteScript.Equals(value) Then
                Me._EnableStartupCompleteScript = value
                Me.NotifyPropertyChanged("EnableStartupCompleteScript")
            End If
        End Set
    End Property
    Dim _EnableStartupCompleteScript As Boolean

    <DataMember()> Public Property StartupCompleteScript As String
        Get
            Return _StartupCompleteScript
        End Get
        Set(value As String)
            ' A Nothing current value always counts as a change, so assigning Nothing while the
            ' field is already Nothing still raises the event each time; otherwise String.Equals
            ' compares ordinally and case-sensitively, so changing only letter case is a change.
            If Me._StartupCompleteScript Is Nothing OrElse Not Me._StartupCompleteScript.Equals(value) Then
                Me._StartupCompleteScript = value
                Me.NotifyPropertyChanged("StartupCompleteScript")
            End If
        End Set
    End Property
    Dim _StartupCompleteScript As String


    <DataMember()> Public Property EnableGlobalLineChangeScript As Boolean
        Get
            Return _EnableGlobalLineChangeScript
        End Get
        Set(value As Boolean)
            If Not Me._EnableGlobalLineChangeScript.Equals(value) Then
                Me._EnableGlobalLineChangeScript = value
                Me.NotifyPropertyChanged("EnableGlobalLineChangeScript")
            End If
        End Set
    End Property
    Dim _EnableGlobalLineChangeScript As Boolean

    <DataMember()> Public Property GlobalLineChangeScript As String
        Get
            Return _GlobalLineChangeScript
        End Get
        Set(value As String)
            If Me._GlobalLineChangeScript Is Nothing OrElse Not Me._GlobalLineChangeScript.Equals(value) Then
                Me._GlobalLineChangeScript = value
                Me.NotifyPropertyChanged("GlobalLineChangeScript")
            End If
        End Set
    End Property
    Dim _GlobalLineChangeScript As String

    <DataMember()> Public Property AlwaysRunGlobalLineChangeScript As Boolean
        Get
            Return _AlwaysRunGlobalLineChangeScript
        End Get
        Set(value As Boolean)
            If Not Me._AlwaysRunGlobalLineChangeScript.Equals(value) Then
                Me._AlwaysRunGlobalLineChangeScript = value
                Me.NotifyPropertyChanged("AlwaysRunGlobalLineChangeScript")
            End If
        End Set
    End Property
    Dim _AlwaysRunGlobalLineChangeScript As Boolean

    ''' <summary>
    ''' Stored exactly as given with no range check, so zero or negative values are kept.
    ''' </summary>
    <DataMember()> Public Property StartupWaitSeconds As Integer
        Get
            Return _StartupWaitSeconds
        End Get


        Set(value As Integer)
            If Not Me._StartupWaitSeconds.Equals(value) Then
                Me._StartupWaitSeconds = value
                Me.NotifyPropertyChanged("StartupWaitSeconds")
            End If
        End Set
    End Property
    Dim _StartupWaitSeconds As Integer

    <DataMember()> Public Property UseStartupWait As Boolean
        Get
            Return _UseStartupWait
        End Get
        Set(value As Boolean)
            If Not Me._UseStartupWait.Equals(value) Then
                Me._UseStartupWait = value
                Me.NotifyPropertyChanged("UseStartupWait")
            End If
        End Set
    End Property
    Private _UseStartupWait As Boolean

    ''' <summary>
    ''' The field itself is ignored and the Devices property carries the DataMember, so
    ''' serialization reads and writes the list through the property.
    ''' </summary>
    <IgnoreDataMember()> Private mDevices As List(Of DeviceBase)


    <DataMember()> Public Property Devices As List(Of DeviceBase)
        Get
            Return mDevices
        End Get
        Set(value As List(Of DeviceBase))
            mDevices = value
        End Set
    End Property

    Public Sub New()
        ' Gives every new configuration an empty, usable device list.
        Devices = New List(Of DeviceBase)
    End Sub
    ''' <summary>
    ''' Empties the current list in place, so any other reference to the same list sees it emptied
    ''' too; no PropertyChanged is raised.
    ''' </summary>
    Public Sub Clear()
        mDevices.Clear()
    End Sub
End Class
