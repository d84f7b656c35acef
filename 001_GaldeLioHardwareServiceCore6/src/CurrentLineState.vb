''' <summary>
''' Snapshot of one line's state, addressed by device index and line index within that device.
''' </summary>
Public Class CurrentLineState
    Public Sub New()

    End Sub

    Public Property DeviceIndex As Integer
    Public Property LineIndex As Integer
    Public Property LineState As Integer
    Public Property IsOn As Integer
End Class
