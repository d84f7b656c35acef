''' <summary>
''' Plain data holder for one line, with its type and colour held as integers.
''' </summary>
Public Class HardwareLineInformation

    Public Property Index As Integer
    Public Property Description As String
    Public Property Type As Integer
    Public Property Colour As Integer

End Class
