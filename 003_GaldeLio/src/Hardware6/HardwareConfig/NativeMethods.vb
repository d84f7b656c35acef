Imports System.Reflection

Namespace Hardware6.HardwareConfig
    ''' <summary>
    ''' SendMessage for the dialogs: hands the message to the window procedure of the control that
    ''' owns hWnd, which passes what it doesn't handle on to the native window. It needs no user32,
    ''' so it also works under Mono.
    ''' </summary>
    Friend NotInheritable Class NativeMethods
        Private Shared ReadOnly WndProcMethod As MethodInfo = GetType(Control).GetMethod("WndProc", BindingFlags.Instance Or BindingFlags.NonPublic)

        Public Shared Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As Integer, lParam As Integer) As IntPtr
            Dim target = Control.FromHandle(hWnd)
            If target Is Nothing Then Return IntPtr.Zero
            Dim args As Object() = {Message.Create(hWnd, msg, New IntPtr(wParam), New IntPtr(lParam))}
            WndProcMethod.Invoke(target, args)
            Return CType(args(0), Message).Result
        End Function
    End Class
End Namespace
