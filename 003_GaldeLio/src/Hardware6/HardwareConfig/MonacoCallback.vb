' A COM caller hands new editor text to OnMonacoEditorTextChanged, which wraps it in a read-only
' TextEventArgs and raises TextChanged to .NET subscribers.
Imports System.Security.Permissions
Imports System.Runtime.InteropServices

#If DEBUG Then
#End If

Namespace Hardware6.HardwareConfig
   ''' <summary>
   ''' AutoDual exposes a class interface so late- and early-bound COM clients can call the public
   ''' members.
   ''' </summary>
   <ComVisible(True)>
   <ClassInterface(ClassInterfaceType.AutoDual)>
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

      Public Event TextChanged(ByVal sender As Object, ByVal e As TextEventArgs)

      <ComVisible(True)>
      Public Sub OnMonacoEditorTextChanged(ByVal text As String)
         ' Handlers run synchronously on the caller's thread; with no subscribers nothing happens.
         RaiseEvent TextChanged(Me, New TextEventArgs(text))
      End Sub
   End Class

End Namespace
