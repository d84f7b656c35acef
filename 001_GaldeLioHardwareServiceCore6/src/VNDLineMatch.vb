' Holds two flags, OnMatch and OffMatch, for one line number, and raises PropertyChanged whenever
' a setter stores a different value so that bound views can refresh. The three-argument
' constructor goes through the property setters, so it raises events too, though no handler can be
' attached yet at that point.
Imports System.ComponentModel

<DebuggerDisplay("Line {LineNumber}, OnMatch {OnMatch}, OffMatch {OffMatch}")>
Public Class VNDLineMatch
    Implements INotifyPropertyChanged

    Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Each setter passes its own property name as a literal, so a renamed property must also have
    ''' its string changed here.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Private _LineNumber As Integer

    Private _OnMatch As Boolean

    Private _OffMatch As Boolean

    Sub New()
    End Sub

    Sub New(lineNum As Integer, onMatch As Boolean, offMatch As Boolean)
        Me.LineNumber = lineNum
        Me.OnMatch = onMatch
        Me.OffMatch = offMatch
    End Sub

    Public Property LineNumber As Integer
        Get
            Return _LineNumber
        End Get
        Set(value As Integer)
            ' The Equals check skips both the store and the event when the value is unchanged, so
            ' setting LineNumber to 5 twice raises only one event.
            If Not _LineNumber.Equals(value) Then
                _LineNumber = value
                NotifyPropertyChanged("LineNumber")
            End If
        End Set
    End Property

    Public Property OnMatch As Boolean
        Get
            Return _OnMatch
        End Get
        Set(value As Boolean)
            If Not _OnMatch.Equals(value) Then
                _OnMatch = value
                NotifyPropertyChanged("OnMatch")
            End If
        End Set
    End Property

    Public Property OffMatch As Boolean
        Get
            Return _OffMatch
        End Get
        Set(value As Boolean)
            If Not _OffMatch.Equals(value) Then
                _OffMatch = value
                NotifyPropertyChanged("OffMatch")
            End If
        End Set
    End Property


End Class
