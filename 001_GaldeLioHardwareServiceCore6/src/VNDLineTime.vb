' Describes a span of time on one weekday, from StartTime to EndTime, as a data contract so that
' its three properties serialize, and raises PropertyChanged on each real change. The setters take
' any TimeSpan and store it as given, with no ordering enforced between StartTime and EndTime.
Imports System.ComponentModel
Imports System.Runtime.Serialization
<DebuggerDisplay("{StartTime} to {EndTime} on day {DayOfWeek}")>
<DataContract()>
Public Class VNDLineTime
    Implements INotifyPropertyChanged

    Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
    ''' <summary>
    ''' An object made with the empty constructor starts on Sunday, the zero value of DayOfWeek.
    ''' </summary>
    Private _DayOfWeek As DayOfWeek

    Private _StartTime As TimeSpan

    Private _EndTime As TimeSpan

    Sub New()
    End Sub

    ''' <summary>
    ''' DataMember is on the property, so the serializer reads and writes through the getter and
    ''' setter rather than the field.
    ''' </summary>
    <DataMember()>
    Public Property DayOfWeek As DayOfWeek
        Get
            Return _DayOfWeek
        End Get
        Set(value As DayOfWeek)
            If Not _DayOfWeek.Equals(value) Then
                _DayOfWeek = value
                NotifyPropertyChanged("DayOfWeek")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property StartTime As TimeSpan
        Get
            Return _StartTime
        End Get
        Set(value As TimeSpan)
            If Not _StartTime.Equals(value) Then
                _StartTime = value
                NotifyPropertyChanged("StartTime")
            End If
        End Set
    End Property

    <DataMember()>
    Public Property EndTime As TimeSpan
        Get
            Return _EndTime
        End Get
        Set(value As TimeSpan)
            If Not _EndTime.Equals(value) Then
                _EndTime = value
                NotifyPropertyChanged("EndTime")
            End If
        End Set
    End Property


End Class
