' Gives scripts a WriteLine that passes text to ___BRDebug at Verbose level, and logs a fixed note
' instead when the text is Nothing.
Imports GaldeLio.Common6

Public Class ScriptDebugObject
    Public Sub WriteLine(value As String)
        If (value Is Nothing) Then
            ___BRDebug.Append2(DebugMode.Verbose, "value is null")
            Return
        End If

        ___BRDebug.Append2(DebugMode.Verbose, value.ToString())
    End Sub
End Class
