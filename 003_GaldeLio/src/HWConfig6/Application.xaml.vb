' Starts the WPF application and sets up its theme, metrics, debugging and background update
' checks. Startup applies an optional culture taken from the command line, picks a Telerik theme,
' and then copies palette colours into application resources under fixed keys. Startup also begins
' a NetSparkle update check without waiting for it, and that check keeps its settings under the
' application's shared HKCU key. The updater's events record metrics and shut the application down
' on its dispatcher thread.
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.HardwareServiceCore6
Imports NetSparkleUpdater
Imports NetSparkleUpdater.SignatureVerifiers
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Telerik.Windows.Controls

Namespace HWConfig6
Partial Public Class Application
    ''' <summary>
    ''' Startup initialises this instance, and both PreparingToExit handlers then use it to record
    ''' events.
    ''' </summary>
    Public AppMetrics As New Common6.Metrics


    ''' <summary>
    ''' WithEvents makes the Handles clauses below attach to whichever updater is assigned here, so
    ''' SetupUpdateHandlerAsync can replace it and keep the handlers.
    ''' </summary>
    Friend WithEvents SparkleHandler As SparkleUpdater

    ''' <summary>
    ''' Redirects the registry location where NetSparkle stores its update settings.
    ''' </summary>
    Private Class SparkleBRRegistryConfiguration
        Inherits NetSparkleUpdater.Configurations.RegistryConfiguration

        Public Sub New(referenceAssembly As String)
            MyBase.New(New NetSparkleUpdater.AssemblyAccessors.AssemblyReflectionAccessor(referenceAssembly))
        End Sub

        ''' <summary>
        ''' The result is the shared HKCU key with "\AutoUpdate" appended.
        ''' </summary>
        Public Overrides Function BuildRegistryPath() As String
            Return HardwareShared.SharedHkcuRegistryKey & "\AutoUpdate"
        End Function

    End Class

    ''' <summary>
    ''' The order matters: the culture is set before any UI is built, and UpdateTheme branches on
    ''' TelerikMethods.Current.Theme, so it runs after SetTheme.
    ''' </summary>
    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        ' The value is fixed at 1, so the If below picks BRBlack; a 0 would pick BRWhite.
        Dim theme As Integer = 1

        Xceed.Wpf.Toolkit.Licenser.LicenseKey = "XXXXX-XXXXX-XXXXX-XXXX"

        Dim cultureLocale = GetStringSection2(Environment.CommandLine, "/culture", "=", False, " ", True)
        ' Any non-empty string passes this comparison, so an absent /culture setting leaves the
        ' default culture unchanged.
        If cultureLocale > "" Then
            SetApplicationDefaultCulture(cultureLocale)
        End If

        TelerikMethods.SetTheme(If(theme <> 0, TelerikMethods.ThemeEnum.BRBlack, TelerikMethods.ThemeEnum.BRWhite), My.Application.Resources.MergedDictionaries)

        UpdateTheme()

        AppMetrics.InitializeApplication(New Common6.Metrics.InitMetricsParams("InstrumentationKey=00000000-0000-0000-0000-000000000000;IngestionEndpoint=https://uksouth-1.in.applicationinsights.azure.com/;LiveEndpoint=https://uksouth.livediagnostics.monitor.azure.com/", "<metrics-secret>", False), "HWConfig")

        ' The call is not awaited, so startup carries on as soon as the method reaches its first
        ' Await; its errors are caught inside it.
        SetupUpdateHandlerAsync()

        HWScriptingHelper2.AddHardwareScriptTypes()

        ' The debug helper receives the full argument list, and its error display is routed to the
        ' WPF helper.
        BRDebug.InitDebug(Environment.GetCommandLineArgs().ToList())
        ___BRDebug.ShowError = AddressOf HelperWpf.ShowError
        BRDebug.EnterMethod()
    End Sub

    ''' <summary>
    ''' Writes each themed colour both as a Color and as a SolidColorBrush under paired resource
    ''' keys, so styles can use either form.
    ''' </summary>
    Public Sub UpdateTheme()
        Select Case TelerikMethods.Current.Theme
            Case TelerikMethods.ThemeEnum.BRWhite

                ' Only the white theme changes the palette's alternative background, and it does
                ' so before that colour is read below for the tab resources.
                Office2019Palette.Palette.AlternativeBackgroundColor = Color.FromArgb(255, 227, 227, 227)

                ' The white theme uses a fixed dark grey (64,64,64), while the black theme reuses
                ' the palette's main background.
                Dim darkBackground = Color.FromArgb(255, 64, 64, 64)
                Application.Current.Resources.Item("MainWindowBackgroundDarkColor") = darkBackground
                Application.Current.Resources.Item("MainWindowBackgroundDarkBrush") = New SolidColorBrush(darkBackground)

            Case TelerikMethods.ThemeEnum.BRBlack

                Application.Current.Resources.Item("MainWindowBackgroundDarkColor") = Office2019Palette.Palette.MainBackgroundColor
                Application.Current.Resources.Item("MainWindowBackgroundDarkBrush") = New SolidColorBrush(Office2019Palette.Palette.MainBackgroundColor)

            ' Other themes leave the dark-background keys as they were.
            Case Else

        End Select

        ' These keys are written for every theme and come after the Select, so they pick up any
        ' palette change made above.
        Application.Current.Resources.Item("MainWindowBackgroundColor") = Office2019Palette.Palette.MainBackgroundColor
        Application.Current.Resources.Item("MainWindowForegroundColor") = Office2019Palette.Palette.MainForegroundColor
        Application.Current.Resources.Item("MainWindowForegroundBrush") = New SolidColorBrush(Office2019Palette.Palette.MainForegroundColor)

        ' *****************************************************
        ' For TabControl styling
        ' *****************************************************

        Dim tc = Office2019Palette.Palette.MainForegroundColor
        Dim tcb = New SolidColorBrush(tc)
        Application.Current.Resources.Item("MainWindowTabForegroundColor") = tc
        Application.Current.Resources.Item("MainWindowTabForegroundBrush") = tcb


        Dim tbc = Office2019Palette.Palette.AlternativeBackgroundColor
        Dim tbb = New SolidColorBrush(tbc)
        Application.Current.Resources.Item("MainWindowTabBackgroundColor") = tbc
        Application.Current.Resources.Item("MainWindowTabBackgroundBrush") = tbb


        ' The selected tab header shares the same brush instance as the tab body, so the two
        ' always match.
        Application.Current.Resources.Item("TabStripHeaderSelectedColor") = tbc
        Application.Current.Resources.Item("TabStripHeaderSelectedBrush") = tbb
        Application.Current.Resources.Item("TabStripHeaderFocusBrush") = tbb

        ' Unselected headers use the palette's read-only background instead.
        Dim hc = Office2019Palette.Palette.ReadOnlyBackgroundColor
        Dim hb = New SolidColorBrush(hc)
        Application.Current.Resources.Item("TabStripHeaderColor") = hc
        Application.Current.Resources.Item("TabStripHeaderBrush") = hb

        Dim txth = Office2019Palette.Palette.MainForegroundColor
        Dim txthb = New SolidColorBrush(txth)
        Application.Current.Resources.Item("TabStripTextColor") = txth
        Application.Current.Resources.Item("TabStripTextBrush") = txthb

        ' Keyboard focus on tab headers is shown with the accent colour.
        Dim khb = New SolidColorBrush(Office2019Palette.Palette.AccentBackgroundColor)
        Application.Current.Resources.Item("TabStripKeyboardFocusBrush") = khb

    End Sub

    Private Sub SparkleHandler_PreparingToExit(sender As Object, e As CancelEventArgs) Handles SparkleHandler.PreparingToExit
        AppMetrics.TrackEvent("ExitForAutomaticUpdate")
    End Sub

    ''' <summary>
    ''' This records the same event name as the synchronous handler, so both exit notifications end
    ''' up under one metric.
    ''' </summary>
    Private Async Function SparkleHandler_PreparingToExitAsync(sender As Object, e As CancelEventArgs) As Task Handles SparkleHandler.PreparingToExitAsync
        AppMetrics.TrackEvent("ExitForAutomaticUpdate")
        Await Task.CompletedTask
    End Function

    ''' <summary>
    ''' The attached TextBlock.Foreground lets text elements that inherit it pick up the palette
    ''' foreground as well as the window.
    ''' </summary>
    Public Shared Sub SetWindowColors(win As Window)
        win.Background = New SolidColorBrush(Office2019Palette.Palette.MainBackgroundColor)
        win.Foreground = New SolidColorBrush(Office2019Palette.Palette.MainForegroundColor)
        TextBlock.SetForeground(win, New SolidColorBrush(Office2019Palette.Palette.MainForegroundColor))
    End Sub

    ''' <summary>
    ''' Each call disposes any earlier updater and builds a new one, then checks quietly and shows
    ''' UI only when an update exists.
    ''' </summary>
    Friend Async Sub SetupUpdateHandlerAsync()

        ' First, maybe a previous update checker exists. If so, let's dispose it
        If SparkleHandler IsNot Nothing Then
            SparkleHandler.Dispose()
            SparkleHandler = Nothing
        End If

        ' Set the URI that will check for updates
        Dim updateUri = "https://portal.example/updates/apps/00000000-0000-0000-0000-000000000000"

        Try

            ' Strict mode enforces DSA signature checks against the named public-key file, and the
            ' configuration moves the updater's state into the registry path above.
            SparkleHandler = New SparkleUpdater(updateUri, New DSAChecker(NetSparkleUpdater.Enums.SecurityMode.Strict, Nothing, "NetSparkle_DSA.pub")) With
        {
            .Configuration = New SparkleBRRegistryConfiguration(Nothing)
        }

            ' The icon comes from the entry assembly's executable file and is converted to an
            ' ImageSource for the update windows; Using disposes the GDI icon afterwards.
            Using exeAppIcon As System.Drawing.Icon = System.Drawing.Icon.ExtractAssociatedIcon(System.Reflection.Assembly.GetEntryAssembly().ManifestModule.FullyQualifiedName)
                Dim uiFactory As New NetSparkleUpdater.UI.WPF.UIFactory(NetSparkleUpdater.UI.WPF.IconUtilities.ToImageSource(exeAppIcon))

                ' Only in a dark theme does each update window get recoloured and brought forward;
                ' any failure to activate or focus it is ignored.
                If TelerikMethods.Current.IsDarkTheme Then
                    uiFactory.ProcessWindowAfterInit = Sub(win As Window, factory As NetSparkleUpdater.UI.WPF.UIFactory)
                                                           SetWindowColors(win)
                                                           Try
                                                               win.Activate()
                                                               win.Focus()
                                                           Catch ex As Exception
                                                           End Try
                                                       End Sub
                End If

                ' Use the factory to build your required windows
                SparkleHandler.UIFactory = uiFactory
            End Using

            ' Tell SparkleUpdater if it should call ShowUpdateNeededUI() or ShowUpToDateUI() on the main thread
            SparkleHandler.ShowsUIOnMainThread = True
            SparkleHandler.SecurityProtocolType = System.Net.SecurityProtocolType.Tls12

            ' now start checking...
            Dim info = Await SparkleHandler.CheckForUpdatesQuietly(True)
            ' Statuses other than UpdateAvailable end the check without any UI.
            If info.Status = NetSparkleUpdater.Enums.UpdateStatus.UpdateAvailable Then

                'wait 10 seconds
                Await Task.Delay(10000)

                ' The prompt appears 10000 ms (10 s) after the check completes.
                SparkleHandler.ShowUpdateNeededUI(False)
            End If

        Catch ex As Exception
            ' Failures are reported through BRDebug together with the product name, rather than
            ' being thrown from this Async Sub.
            BRDebug.ReportError($"checking the Updates server for any updates for {My.Application.Info.ProductName}", ex, False)
        End Try
    End Sub

    Private Async Function SparkleHandler_CloseApplicationAsync() As Task Handles SparkleHandler.CloseApplicationAsync
        Await Task.CompletedTask
        Try
            ' The shutdown is marshalled onto the application's dispatcher thread, because the
            ' updater may raise this event from another thread.
            Me.Dispatcher.Invoke(
                Sub()
                    My.Application.Shutdown()
                End Sub)
        Catch ex As Exception

        End Try

    End Function

End Class
End Namespace
