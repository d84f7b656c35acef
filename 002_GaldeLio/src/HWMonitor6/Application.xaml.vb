Imports System.Windows
Imports GaldeLio.HardwareServiceCore6
Imports NetSparkleUpdater
Imports NetSparkleUpdater.SignatureVerifiers

Namespace HWMonitor6
''' <summary>
''' Starts the monitor: debug log, error display, theme and the update checker, then WPF opens
''' MainWindow, which reads /profile= and MINIMISED from the command line.
''' </summary>
Partial Public Class Application

    Friend SparkleHandler As SparkleUpdater

    Friend ReadOnly Property Info As New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Reflection.Assembly.GetExecutingAssembly())

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        HardwareShared.InitDebug("HWMonitor6")
        ___BRDebug.ShowError = AddressOf HelperWpf.ShowError
        TelerikMethods.SetTheme(TelerikMethods.ThemeEnum.BRBlack, Resources.MergedDictionaries)
        SparkleHandler = New SparkleUpdater(HardwareShared.HWSERVICE_UPDATE_FEED_LOCATION, New DSAChecker(Enums.SecurityMode.Strict))
        SparkleHandler.CheckForUpdatesQuietly(True)
    End Sub

End Class
End Namespace
