''' <summary>
''' Plain data holder for one device and its lines, whose list starts empty.
''' </summary>
Public Class HardwareDeviceInformation
    Public Property Handle As Integer
    Public Property Reference As Integer
    Public Property Description As String
    Public Property Type As Integer
    Public Property Lines As New List(Of HardwareLineInformation)

End Class
