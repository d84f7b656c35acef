' Represents one hardware line as a bindable, serializable object: index, type, color,
' availability, current and previous state, on flag, pulse and flash timing, description, script
' and line command. Every property except Tag and ChangeInfo raises PropertyChanged only when its
' value changes, so observers see real transitions only. Change detection works in pairs, IsOn
' against WasOn and State against PreviousState, with ResetChangeState copying the current values
' into the previous ones. ChangePulseEnd only moves PulseEnd later, though the PulseEnd setter
' itself accepts any value.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.ComponentModel
Imports System.Runtime.Serialization

''' <summary>
''' The debugger shows each line as its index, on flag, state and Tag instead of the type name.
''' </summary>
<DataContract()> _
<DebuggerDisplay("Line {LineIndex} ON={IsOn}, {State}, Tag: {Tag}")> _
Public Class Line
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Both state fields begin as Clear, so a fresh line shows no difference between State and
    ''' PreviousState; any PropertyChanged raised here reaches no handler because none can be
    ''' attached yet.
    ''' </summary>
    Public Sub New()
        State = HardwareLineStateEnum.Clear
        PreviousState = HardwareLineStateEnum.Clear
    End Sub
    <DataMember()> Public Property LineIndex As Integer
        Get
            Return _LineIndex
        End Get
        Set(value As Integer)
            ' Comparing with Equals on the backing field is the pattern every value-type property
            ' below follows: assigning the current value is ignored and raises nothing.
            If Not Me._LineIndex.Equals(value) Then
                Me._LineIndex = value
                Me.NotifyPropertyChanged("LineIndex")
            End If
        End Set
    End Property
    Dim _LineIndex As Integer
    <DataMember()> Public Property LineType As HardwareLineTypeEnum
        Get
            Return _LineType
        End Get
        Set(value As HardwareLineTypeEnum)
            If Not Me._LineType.Equals(value) Then
                Me._LineType = value
                Me.NotifyPropertyChanged("LineType")
            End If
        End Set
    End Property
    Dim _LineType As HardwareLineTypeEnum
    <DataMember()> Public Property Color As Integer
        Get
            Return _Color
        End Get
        Set(value As Integer)
            If Not _Color.Equals(value) Then
                _Color = value
                Me.NotifyPropertyChanged("Color")
            End If
        End Set
    End Property
    Dim _Color As Integer
    <DataMember()> Public Property Available As Boolean
        Get
            Return _Available
        End Get
        Set(value As Boolean)
            If Not Me._Available.Equals(value) Then
                Me._Available = value
                Me.NotifyPropertyChanged("Available")
            End If
        End Set
    End Property
    Dim _Available As Boolean
    ''' <summary>
    ''' Differs from PreviousState only after State changes and before ResetChangeState copies it
    ''' across, or when either one is set directly.
    ''' </summary>
    <DataMember()> Public Property State As HardwareLineStateEnum
        Get
            Return _State
        End Get
        Set(value As HardwareLineStateEnum)
            If Not Me._State.Equals(value) Then
                Me._State = value
                Me.NotifyPropertyChanged("State")
            End If
        End Set
    End Property
    Dim _State As HardwareLineStateEnum
    <DataMember()> Public Property PreviousState As HardwareLineStateEnum
        Get
            Return _PreviousState
        End Get
        Set(value As HardwareLineStateEnum)
            If Not Me._PreviousState.Equals(value) Then
                Me._PreviousState = value
                Me.NotifyPropertyChanged("PreviousState")
            End If
        End Set
    End Property
    Dim _PreviousState As HardwareLineStateEnum
    <DataMember()> Public Property ActiveLow As Boolean
        Get
            Return _ActiveLow
        End Get
        Set(value As Boolean)
            If Not Me._ActiveLow.Equals(value) Then
                Me._ActiveLow = value
                Me.NotifyPropertyChanged("ActiveLow")
            End If
        End Set
    End Property
    Dim _ActiveLow As Boolean
    <DataMember()> Public Property LastChangeTimestamp As DateTime
        Get
            Return _LastChangeTimestamp
        End Get
        Set(value As DateTime)
            If Not Me._LastChangeTimestamp.Equals(value) Then
                Me._LastChangeTimestamp = value
                Me.NotifyPropertyChanged("LastChangeTimestamp")
            End If
        End Set
    End Property
    Dim _LastChangeTimestamp As DateTime
    ''' <summary>
    ''' Holds the IsOn value captured by the last ResetChangeState, so IsOn differing from WasOn
    ''' shows an on/off change since then.
    ''' </summary>
    <DataMember()> Public Property WasOn As Boolean
        Get
            Return _WasOn
        End Get
        Set(value As Boolean)
            If Not Me._WasOn.Equals(value) Then
                Me._WasOn = value
                Me.NotifyPropertyChanged("WasOn")
            End If
        End Set
    End Property
    Dim _WasOn As Boolean
    <DataMember()> Public Property FlashDuration As TimeSpan
        Get
            Return _FlashDuration
        End Get
        Set(value As TimeSpan)
            If Not Me._FlashDuration.Equals(value) Then
                Me._FlashDuration = value
                Me.NotifyPropertyChanged("FlashDuration")
            End If
        End Set
    End Property
    Dim _FlashDuration As TimeSpan
    <DataMember()> Public Property PulseEnd As DateTime
        Get
            Return _PulseEnd
        End Get
        Set(value As DateTime)
            If Not Me._PulseEnd.Equals(value) Then
                Me._PulseEnd = value
                Me.NotifyPropertyChanged("PulseEnd")
            End If
        End Set
    End Property
    Dim _PulseEnd As DateTime

    ''' <summary>
    ''' Attempts to change the PulseEnd and returns whether we did it or not
    ''' </summary>
    ''' <param name="newEnd"></param>
    ''' <remarks></remarks>
    Public Function ChangePulseEnd(ByVal newEnd As DateTime) As Boolean
        Dim bDidIt As Boolean = False
        ' Only a strictly later time is accepted: with PulseEnd at T+5s, a newEnd of T+3s or T+5s
        ' returns False and leaves it alone, while T+8s is stored and returns True; an unset
        ' PulseEnd is DateTime.MinValue, so any later time succeeds.
        If newEnd > PulseEnd Then
            PulseEnd = newEnd
            bDidIt = True
        End If
        Return bDidIt
    End Function

    <DataMember()> Public Property PulseDuration As TimeSpan
        Get
            Return _PulseDuration
        End Get
        Set(value As TimeSpan)
            If Not Me._PulseDuration.Equals(value) Then
                Me._PulseDuration = value
                Me.NotifyPropertyChanged("PulseDuration")
            End If
        End Set
    End Property
    Dim _PulseDuration As TimeSpan
    <DataMember()> Public Property Description As String
        Get
            Return _Description
        End Get
        Set(value As String)
            ' A Nothing current value always counts as a change, so setting Nothing over Nothing
            ' still raises the event; Script and LineCommand follow the same rule.
            If _Description Is Nothing OrElse Not Me._Description.Equals(value) Then
                Me._Description = value
                Me.NotifyPropertyChanged("Description")
            End If
        End Set
    End Property
    Dim _Description As String
    <DataMember()> Public Property RunScript As Boolean
        Get
            Return _RunScript
        End Get
        Set(value As Boolean)
            If Not Me._RunScript.Equals(value) Then
                Me._RunScript = value
                Me.NotifyPropertyChanged("RunScript")
            End If
        End Set
    End Property
    Dim _RunScript As Boolean
    <DataMember()> Public Property Script As String
        Get
            Return _Script
        End Get
        Set(value As String)
            If _Script Is Nothing OrElse Not _Script.Equals(value) Then
                _Script = value
                Me.NotifyPropertyChanged("Script")
            End If
        End Set
    End Property
    Dim _Script As String
    ' this is so a driver can keep track of which Line object is tied to which real line in the hardware.

    <IgnoreDataMember()> Friend Property Tag As Object
    ''' <summary>
    ''' Neither Tag nor ChangeInfo is carried across serialization or raises PropertyChanged, so
    ''' changes to them go unobserved by bindings.
    ''' </summary>
    <IgnoreDataMember()> Public Property ChangeInfo As HWStateChange

    <DataMember()> Public Property LineCommand As VNDLineCommand
        Get
            Return _LineCommand
        End Get
        Set(value As VNDLineCommand)
            ' Compares with VNDLineCommand's own Equals, so whether an equal-looking command
            ' counts as a change depends on that type.
            If _LineCommand Is Nothing OrElse Not _LineCommand.Equals(value) Then
                _LineCommand = value
                Me.NotifyPropertyChanged("LineCommand")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Initialized so that a newly constructed Line has a LineCommand object rather than Nothing.
    ''' </summary>
    Dim _LineCommand As New VNDLineCommand


    <DataMember()> Public Property IsOn As Boolean
        Get
            Return _IsOn
        End Get
        Set(value As Boolean)
            ' Uses = instead of Equals with the same effect: assigning the current value exits
            ' before notifying.
            If value = _IsOn Then Exit Property
            _IsOn = value
            NotifyPropertyChanged("IsOn")
        End Set
    End Property

    Dim _IsOn As Boolean

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
    ''' <summary>
    ''' Snapshots the current values by copying IsOn into WasOn and State into PreviousState, each
    ''' raising PropertyChanged only if it differed, so the next comparison measures change from
    ''' this point.
    ''' </summary>
    Public Sub ResetChangeState()
        WasOn = IsOn
        PreviousState = State
    End Sub
    Public Overrides Function ToString() As String
        Return String.Format("Line {0}, {1}", LineIndex, LineType)
    End Function
End Class
