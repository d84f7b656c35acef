Imports Newtonsoft.Json
Imports System.Collections.Generic
Imports System.Runtime.Serialization
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

<DebuggerDisplay("Line {LineNumber} ({TimeType})")>
<DataContract()>
Public Class VNDLineCommand
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Event handler for property change notification
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Fires the PropertyChanged event
    ''' </summary>
    ''' <param name="propName"></param>
    ''' <remarks></remarks>
    Friend Protected Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

    End Sub


#Region "Stored Properties"

    ''' <summary>
    ''' Gets or sets the physical line number (ie integer index)
    ''' </summary>
    ''' <value>Integer</value>
    ''' <returns>Integer</returns>
    ''' <remarks></remarks>
    <DataMember()>
    Public Property LineNumber() As Integer
        Get
            Return _LineNumber
        End Get
        Set(ByVal value As Integer)
            ' Each setter raises PropertyChanged only when the value actually changes.
            If _LineNumber.Equals(value) = False Then
                _LineNumber = value
                NotifyPropertyChanged("LineNumber")
            End If
        End Set
    End Property
    Private _LineNumber As Integer

    ''' <summary>
    ''' Gets or sets the VND protocol command to line on (sent to VND)
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    <DataMember()>
    Public Property OnCommand As String
        Get
            Return _OnCommand
        End Get
        Set(ByVal value As String)
            ' While the field is Nothing, any assignment raises the event, even assigning Nothing
            ' again.
            If _OnCommand Is Nothing OrElse _OnCommand.Equals(value) = False Then
                _OnCommand = value
                NotifyPropertyChanged("OnCommand")
            End If
        End Set
    End Property
    Private _OnCommand As String

    ''' <summary>
    ''' Gets or sets the VND protocol command to line off (sent to VND)
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    <DataMember()>
    Public Property OffCommand As String
        Get
            Return _OffCommand
        End Get
        Set(ByVal value As String)
            If _OffCommand Is Nothing OrElse _OffCommand.Equals(value) = False Then
                _OffCommand = value
                NotifyPropertyChanged("OffCommand")
            End If
        End Set
    End Property
    Private _OffCommand As String


    ''' <summary>
    ''' Members take 0, 1 and 2 from their order, so Never is the type's default value.
    ''' </summary>
    Public Enum LineTimeEnum
        ''' <summary>
        ''' Never line/unline this line
        ''' </summary>
        ''' <remarks></remarks>
        Never

        ''' <summary>
        ''' Always leave this line dropped
        ''' </summary>
        ''' <remarks></remarks>
        Always

        ''' <summary>
        ''' Only within given time slots
        ''' </summary>
        ''' <remarks></remarks>
        Specific
    End Enum

    ''' <summary>
    ''' Gets or sets the type of time control for this line
    ''' </summary>
    ''' <value>LineTimeEnum</value>
    ''' <returns>LineTimeEnum</returns>
    ''' <remarks></remarks>
    <DataMember()>
    Public Property TimeType As LineTimeEnum
        Get
            Return _TimeType
        End Get
        Set(ByVal value As LineTimeEnum)
            If _TimeType.Equals(value) = False Then
                _TimeType = value
                NotifyPropertyChanged("TimeType")
            End If
        End Set
    End Property
    ''' <summary>
    ''' New instances start at Always rather than the enum default. DataContractSerializer runs no
    ''' constructors or field initializers. A payload without TimeType therefore leaves Never, and
    ''' one without Times leaves Times Nothing.
    ''' </summary>
    Private _TimeType As LineTimeEnum = LineTimeEnum.Always

    ''' <summary>
    ''' Gets or sets the list of times that a line can be connected
    ''' </summary>
    ''' <value>List of VNDLineTime Objects</value>
    ''' <returns>List of VNDLineTime Objects</returns>
    ''' <remarks></remarks>
    <DataMember()>
    Public Property Times As ObservableCollection(Of VNDLineTime)
        Get
            Return _Times
        End Get
        Set(ByVal value As ObservableCollection(Of VNDLineTime))
            ' Equals compares references here, so assigning a different collection notifies even
            ' when it holds the same items. Adding or removing items raises the collection's own
            ' events, not "Times".
            If _Times Is Nothing OrElse _Times.Equals(value) = False Then
                _Times = value
                NotifyPropertyChanged("Times")
            End If
        End Set
    End Property
    Private _Times As ObservableCollection(Of VNDLineTime) = New ObservableCollection(Of VNDLineTime)

#End Region

End Class
