Option Strict On
Option Explicit On


Namespace HWConfig6

    Partial Public Class Application

        <Global.System.Diagnostics.DebuggerHiddenAttribute()>  _
        Friend ReadOnly Property Info() As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
            Get
                Dim Ret As Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo = New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Global.System.Reflection.Assembly.GetExecutingAssembly)
                Return Ret
            End Get
        End Property
    End Class
End Namespace
