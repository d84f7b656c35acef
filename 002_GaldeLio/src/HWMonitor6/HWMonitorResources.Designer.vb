Option Strict On
Option Explicit On

Namespace My.Resources
    ''' <summary>The monitor's texts, from HWMonitorResources.resx.</summary>
    Public Class HWMonitorResources
        Private Shared ReadOnly resourceMan As New Global.System.Resources.ResourceManager("GaldeLio.HWMonitor6.HWMonitorResources", GetType(HWMonitorResources).Assembly)

        Public Shared ReadOnly Property ErrCannotConnectToHWNoConfigFileText As String
            Get
                Return resourceMan.GetString("ErrCannotConnectToHWNoConfigFileText")
            End Get
        End Property

        Public Shared ReadOnly Property ErrConnectingToHwServiceText As String
            Get
                Return resourceMan.GetString("ErrConnectingToHwServiceText")
            End Get
        End Property

        Public Shared ReadOnly Property HardwareServiceNotRunningText As String
            Get
                Return resourceMan.GetString("HardwareServiceNotRunningText")
            End Get
        End Property

        Public Shared ReadOnly Property UnknownLineText As String
            Get
                Return resourceMan.GetString("UnknownLineText")
            End Get
        End Property
    End Class
End Namespace
