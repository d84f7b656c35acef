' Exposes a COM-visible object: code outside .NET calls OnMonacoEditorTextChanged with the
' editor's text, and it is passed on to .NET listeners through the TextChanged event.
Imports System.Runtime.InteropServices

Namespace HWConfig6
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class MonacoCallback

    Public Class TextEventArgs
        Inherits EventArgs
        Private _Text As String

        Public ReadOnly Property Text As String
            Get
                Return _Text
            End Get
        End Property

        Public Sub New(newText As String)
            _Text = newText
        End Sub
    End Class
    Public Event TextChanged(sender As Object, e As TextEventArgs)

    <ComVisible(True)>
    Public Sub OnMonacoEditorTextChanged(text As String)
        ' Each call wraps the text in a new TextEventArgs; with no subscribers RaiseEvent does
        ' nothing.
        RaiseEvent TextChanged(Me, New TextEventArgs(text))
    End Sub
End Class
End Namespace
