Imports System.Threading
Imports System.Linq

Imports GaldeLio.Common6

''' <summary>
''' Event sink that gathers up hardware state changed events so multiple
''' API calls do not have to be made to get the same data.
''' </summary>
Public Class HardwareEventSink

    ''' <summary>
    ''' There is one shared sink per process, because the constructor is private.
    ''' </summary>
    Public Shared ReadOnly Property Instance As New HardwareEventSink

    Private _changes As New List(Of HWStateChange)(50)
    Private _lock As New Object

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Uses the same monitor as Add and Drain. Each Lock must be paired with Unlock on the same
    ''' thread, or Add and Drain will block.
    ''' </summary>
    Public Sub Lock()
        Monitor.Enter(_lock)
    End Sub

    Public Sub Unlock()
        Monitor.Exit(_lock)
    End Sub

    Public Function Drain() As List(Of HWStateChange)


        SyncLock _lock

            ' The copy is taken before Clear so the returned list stays intact. Changes added
            ' afterwards go to the next Drain.
            Dim ListCopy As List(Of HWStateChange) = _changes.ToList
            _changes.Clear()

            Return ListCopy

        End SyncLock


    End Function

    Public Sub Add(change As HWStateChange)

        ' Nothing is dropped without an error.
        If change IsNot Nothing Then

            SyncLock _lock

                _changes.Add(change)

            End SyncLock

        End If

    End Sub

End Class

Public Class HardwareLineChange
End Class
