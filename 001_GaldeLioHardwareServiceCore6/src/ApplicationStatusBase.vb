''' <summary>
''' Abstract status result whose constructors copy an exception's message, or Nothing when no
''' exception is given, plus optional failure text; LocalTime and UtcTime stay default until
''' InitialiseProperties sets both.
''' </summary>
Public MustInherit Class ApplicationStatusBase
    Inherits ObjectResult(Of ApplicationStatusBase)

    Public Sub New()
    End Sub

    Public Sub New(ex As Exception)
        ExceptionMessage = ex?.Message
    End Sub

    Public Sub New(ex As Exception, ByVal failMessage As String)
        ExceptionMessage = ex?.Message
        Me.FailMessage = failMessage
    End Sub

    Public Property LocalTime() As DateTime

    Public Property UtcTime() As DateTime

    Public Sub InitialiseProperties()
        LocalTime = DateTime.Now
        UtcTime = DateTime.UtcNow
    End Sub
End Class
