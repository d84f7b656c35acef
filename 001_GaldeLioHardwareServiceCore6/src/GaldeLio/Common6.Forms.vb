Imports System.Reflection
Imports System.Windows.Forms

Namespace Global.GaldeLio.Common6

    ''' <summary>The maker's library members that the Windows Forms dialogs call.</summary>
    Public Module ___BRForms

        ''' <summary>Turns the control's double buffering on or off (its DoubleBuffered is protected).</summary>
        Public Sub EnableDoubleBuffering(target As Control, enable As Boolean)
            GetType(Control).GetProperty("DoubleBuffered", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(target, enable, Nothing)
        End Sub

    End Module

End Namespace
