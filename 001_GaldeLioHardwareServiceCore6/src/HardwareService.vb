Imports System.ServiceProcess

''' <summary>
''' The server as the service HardwareShared.HardwareServiceName: the service manager's start
''' arguments name the profile as the command line does (/profile=NAME, default profile1).
''' </summary>
Public NotInheritable Class HardwareService
    Inherits ServiceBase

    Private _Server As HardwareServer

    Public Sub New()
        ServiceName = HardwareShared.HardwareServiceName
    End Sub

    Protected Overrides Sub OnStart(args As String())
        _Server = New HardwareServer()
        If Not _Server.StartServer(Program.ProfileName(args)) Then Throw New InvalidOperationException("The server did not start")
    End Sub

    Protected Overrides Sub OnStop()
        _Server.StopServer()
        _Server.Dispose()
    End Sub

End Class
