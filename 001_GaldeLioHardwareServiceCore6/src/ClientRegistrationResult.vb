''' <summary>
''' Result of a client registration: an integer client handle and a hardware return code.
''' </summary>
Public Class ClientRegistrationResult
    Public Sub New()

    End Sub
    Public Property ClientHandle As Integer
    Public Property Result As HardwareReturnCodeEnum
End Class
