' Watches a local Windows service and a client connection to it, lists the enabled devices and
' lines it reports, and sends the line changes the user makes. Initialise reads the profile's
' config file for the TCP port and starts a one-second timer. Each tick checks the service status,
' then connects, pings or runs a requested hardware refresh on the window's dispatcher. The
' ServiceState and ConnectionState setters pass changes to handlers on the UI thread, and
' OnConnected sets a flag that the next tick acts on. A per-line map's ChangingSource keeps user
' clicks, server events and the checkbox callback from undoing each other.
Imports Prism.Commands
Imports System.ServiceProcess
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Input
Imports GaldeLio.HardwareServiceCore6
Imports GaldeLio.HardwareServiceCore6.HardwareShared
Imports GaldeLio.Common6.Logging
Imports System.ComponentModel
Imports System.Threading

Namespace HWMonitor6
Public Class HWMonitorViewModel
    Implements INotifyPropertyChanged

    Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises the event on the calling thread, which for ConnectionState can be the timer's pool
    ''' thread.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

    Private StatusTextConnected As String = Localisation.My.Resources.GeneralResources.ConnectedText
    Private StatusTextServiceStopped As String = My.Resources.HWMonitorResources.HardwareServiceNotRunningText
    Private StatusTextServiceConnecting As String = Localisation.My.Resources.GeneralResources.ConnectingText

    Private Const ApplicationName As String = "HWMonitor v6 by GaldeLio"
    ''' <summary>
    ''' Service name given to the ServiceController that GetWindowsServiceStatus polls each tick.
    ''' </summary>
    Private Const HardwareServiceName As String = "GaldeLio Hardware Service v6"
    Public Const ServiceMonitorRegistryKey As String = "SOFTWARE\GaldeLio\HardwareService v6\Service Monitor"

    ''' <summary>
    ''' WithEvents makes the Handles clauses below attach to whichever Connection is assigned here,
    ''' including ones created lazily in CheckStatusAsync or OnWindowsServiceRunning.
    ''' </summary>
    Private WithEvents _WCFClient As Connection
    Private _profileName As String = "Profile1"
    ''' <summary>
    ''' Kept only until Initialise reads tcpPort from the profile's config file.
    ''' </summary>
    Private _port As Integer = HardwareShared.DefaultPort
    Private _hardwareConfig As HardwareConfiguration
    ''' <summary>
    ''' Used as a 0/1 flag through Interlocked, because it is set on the UI thread and read and
    ''' cleared on the timer thread.
    ''' </summary>
    Private _RefreshHardwareCount As Long
    Private _serviceController As ServiceController
    ''' <summary>
    ''' Starts at -1, outside the enum's values, so the first status check always counts as a change
    ''' and runs one of the service handlers.
    ''' </summary>
    Private _serviceState As ServiceStateEnum = -1
    Private _connectionReference As String
    ''' <summary>
    ''' Set first by Shutdown so the connection event handlers stop changing state while the client
    ''' disconnects.
    ''' </summary>
    Private _isClosing As Boolean
    Private _forceRefresh As Boolean
    Private _CheckServiceTimer As System.Timers.Timer
    Private _Parent As Window
    Private _LastPingUtc As DateTime

    Private _IgnoreService As Boolean
    ''' <summary>
    ''' When True, ticks skip the Windows service check and only manage the connection.
    ''' </summary>
    Public Property IgnoreService As Boolean
        Get
            Return _IgnoreService
        End Get
        Set(value As Boolean)
            If Not _IgnoreService.Equals(value) Then
                _IgnoreService = value
                NotifyPropertyChanged("IgnoreService")
            End If
        End Set
    End Property

    Private _Devices As New ObjectModel.ObservableCollection(Of HWMonitorDeviceViewModel)
    Public Property Devices As ObjectModel.ObservableCollection(Of HWMonitorDeviceViewModel)
        Get
            If _Devices Is Nothing Then
                _Devices = New ObjectModel.ObservableCollection(Of HWMonitorDeviceViewModel)
            End If
            Return _Devices
        End Get
        Set(value As ObjectModel.ObservableCollection(Of HWMonitorDeviceViewModel))
            ' The old collection is cleared before it is replaced, so views bound to it drop its
            ' items. Assigning the same instance changes nothing.
            If _Devices Is Nothing OrElse Not _Devices.Equals(value) Then
                If _Devices IsNot Nothing Then
                    _Devices.Clear()
                End If
                _Devices = value
                NotifyPropertyChanged("Devices")
            End If
        End Set
    End Property

    Private Enum ServiceStateEnum
        NotInstalled
        [Stopped]
        Running
    End Enum

    Private Property ServiceState As ServiceStateEnum
        Get
            Return _serviceState
        End Get
        Set(value As ServiceStateEnum)
            ' Private, so no PropertyChanged is raised. Invoke runs the handler on the UI thread,
            ' and the timer thread waits until it finishes.
            If value <> _serviceState Then
                _serviceState = value

                _Parent.Dispatcher.Invoke(Sub()
                                              Select Case _serviceState
                                                  Case ServiceStateEnum.NotInstalled
                                                      OnWindowsServiceMissing()
                                                  Case ServiceStateEnum.Stopped
                                                      OnWindowsServiceStopped()
                                                  Case ServiceStateEnum.Running
                                                      OnWindowsServiceRunning()
                                              End Select
                                          End Sub)
            End If
        End Set
    End Property

    Private _IsQueryingServer As Boolean
    Public Property IsQueryingServer As Boolean
        Get
            Return _IsQueryingServer
        End Get
        Set(value As Boolean)
            If Not _IsQueryingServer.Equals(value) Then
                _IsQueryingServer = value
                NotifyPropertyChanged("IsQueryingServer")
                ' The refresh command is disabled while a query runs, so its enablement must be
                ' rechecked on every change.
                RefreshHardwareCommand.RaiseCanExecuteChanged()
            End If
        End Set
    End Property

    Private _Cursor As Cursor
    Public Property Cursor As Cursor
        Get
            Return _Cursor
        End Get
        Set(value As Cursor)
            If _Cursor Is Nothing OrElse Not _Cursor.Equals(value) Then
                _Cursor = value
                NotifyPropertyChanged("Cursor")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Connecting is 0, the field's default, so the first tick creates the client and calls
    ''' Connect.
    ''' </summary>
    Public Enum ConnectionStateEnum
        Connecting
        Connected
    End Enum
    Private _connectionState As ConnectionStateEnum
    Public Property ConnectionState As ConnectionStateEnum
        Get
            Return _connectionState
        End Get
        Set(value As ConnectionStateEnum)
            ' The handler runs on the UI thread before PropertyChanged is raised. Connecting
            ' clears the device list, and Connected queues a hardware refresh.
            If value <> _connectionState Then
                _WasConnected = _connectionState = ConnectionStateEnum.Connected
                _connectionState = value

                Select Case _connectionState
                    Case ConnectionStateEnum.Connecting
                        _Parent.Dispatcher.Invoke(Sub()
                                                      OnDisconnected()
                                                  End Sub)
                    Case ConnectionStateEnum.Connected
                        _Parent.Dispatcher.Invoke(Sub()
                                                      OnConnected()
                                                  End Sub)
                End Select

                NotifyPropertyChanged("ConnectionState")
                ' This command's enablement depends only on ConnectionState, so it is refreshed
                ' here.
                OpenServiceLogCommand.RaiseCanExecuteChanged()
            End If
        End Set
    End Property

    Private _isConnected As Boolean?
    Private _WasConnected As Boolean

    Private _VersionText As String
    Public Property VersionText As String
        Get
            Return _VersionText
        End Get
        Set(value As String)
            If _VersionText Is Nothing OrElse Not _VersionText.Equals(value) Then
                _VersionText = value
                NotifyPropertyChanged("VersionText")
            End If
        End Set
    End Property

    Private _WindowText As String
    Public Property WindowText As String
        Get
            Return _WindowText
        End Get
        Set(value As String)
            If _WindowText Is Nothing OrElse Not _WindowText.Equals(value) Then
                _WindowText = value
                NotifyPropertyChanged("WindowText")
            End If
        End Set
    End Property

    Private _BuildDateText As String
    Public Property BuildDateText As String
        Get
            Return _BuildDateText
        End Get
        Set(value As String)
            If _BuildDateText Is Nothing OrElse Not _BuildDateText.Equals(value) Then
                _BuildDateText = value
                NotifyPropertyChanged("BuildDateText")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A blank or null profile name falls back to "profile1". Initialise must be called afterwards
    ''' to start monitoring.
    ''' </summary>
    Public Sub New(profileName As String, parent As Window)
        _profileName = profileName
        If String.IsNullOrWhiteSpace(_profileName) Then
            _profileName = "profile1"
        End If
        _Parent = parent
    End Sub

    ''' <summary>
    ''' The DelegateCommands below rerun their CanExecute check only when RaiseCanExecuteChanged is
    ''' called on them.
    ''' </summary>
    Private _ShowAboutCommand As New DelegateCommand(AddressOf ShowAbout, AddressOf CanShowAbout)
    Public ReadOnly Property ShowAboutCommand As DelegateCommand
        Get
            Return _ShowAboutCommand
        End Get
    End Property

    ''' <summary>
    ''' Modal, owned by the main window so it stays in front of it.
    ''' </summary>
    Private Sub ShowAbout()
        Dim AboutDlg As New AboutDialog
        AboutDlg.Owner = _Parent
        AboutDlg.ShowDialog()
    End Sub

    Private Function CanShowAbout() As Boolean
        Return True
    End Function

    Private _CheckForUpdatesCommand As New DelegateCommand(AddressOf CheckForUpdates, AddressOf CanCheckForUpdates)
    Public ReadOnly Property CheckForUpdatesCommand As DelegateCommand
        Get
            Return _CheckForUpdatesCommand
        End Get
    End Property

    Private Function CanCheckForUpdates() As Boolean
        Return True
    End Function

    Private Sub CheckForUpdates()
        My.Application.SparkleHandler.CheckForUpdatesAtUserRequest(True)
    End Sub

    Private _OpenServiceLogCommand As New DelegateCommand(AddressOf OpenServiceLog, AddressOf CanOpenServiceLog)
    Public ReadOnly Property OpenServiceLogCommand As DelegateCommand
        Get
            Return _OpenServiceLogCommand
        End Get
    End Property

    ''' <summary>
    ''' The log window uses the same connection instance as this view model, so it can only open
    ''' while Connected.
    ''' </summary>
    Private Sub OpenServiceLog()
        Dim slWindow As New ServiceLogWindow(_WCFClient)
        slWindow.Owner = _Parent
        slWindow.ShowDialog()
    End Sub

    Private Function CanOpenServiceLog() As Boolean
        Return ConnectionState = ConnectionStateEnum.Connected
    End Function

    Private _ExitAppCommand As New DelegateCommand(AddressOf ExitApp, AddressOf CanExitApp)
    Public ReadOnly Property ExitAppCommand As DelegateCommand
        Get
            Return _ExitAppCommand
        End Get
    End Property

    Private Function CanExitApp() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' ExitApp and the ExitCommand below share this handler. It does nothing when no parent window
    ''' was given.
    ''' </summary>
    Private Sub ExitApp()
        If _Parent IsNot Nothing Then
            _Parent.Close()
        End If
    End Sub

    Private _RefreshHardwareCommand As New DelegateCommand(AddressOf RequestRefreshHardware, AddressOf CanRefreshHardware)
    Public ReadOnly Property RefreshHardwareCommand As DelegateCommand
        Get
            Return _RefreshHardwareCommand
        End Get
    End Property

    ''' <summary>
    ''' Does not query anything itself. It sets the flag that the next Connected tick consumes, and
    ''' the wait cursor stays until RefreshHardware sets it back to Arrow.
    ''' </summary>
    Private Sub RequestRefreshHardware()
        Cursor = Cursors.Wait
        Interlocked.Exchange(_RefreshHardwareCount, 1)
    End Sub

    Private Function CanRefreshHardware() As Boolean
        Return ConnectionState = ConnectionStateEnum.Connected AndAlso Not IsQueryingServer
    End Function

    Private _OpenHWMonitorCommand As New DelegateCommand(AddressOf OpenHWMonitor)
    Public ReadOnly Property OpenHWMonitorCommand As DelegateCommand
        Get
            Return _OpenHWMonitorCommand
        End Get
    End Property

    ''' <summary>
    ''' Restores the window only when it is minimized and leaves it alone otherwise.
    ''' </summary>
    Private Sub OpenHWMonitor()
        If _Parent.WindowState = WindowState.Minimized Then
            _Parent.Show()
            _Parent.WindowState = WindowState.Normal
        End If
    End Sub

    Private _ExitCommand As New DelegateCommand(AddressOf ExitApp)
    Public ReadOnly Property ExitCommand As DelegateCommand
        Get
            Return _ExitCommand
        End Get
    End Property


    ''' <summary>
    ''' The steps must run in this order, because the connection reference uses VersionText. If the
    ''' config step fails, the method returns before the timer starts, so no connection is ever
    ''' attempted.
    ''' </summary>
    Public Sub Initialise()
        EnterMethod()

        ' Only configured here. Its status is first read on the first timer tick.
        _serviceController = New ServiceController With {
            .ServiceName = HardwareServiceName
        }

        GetVersionText()

        _connectionReference = $"{My.Computer.Name.ToUpper} - Service Monitor ({VersionText})"
        WindowText = ApplicationName

        Dim CfgFilename As String = IO.Path.Combine(HardwareShared.ProfilePath(_profileName), "Hardware Service v6", "HardwareService6.xml")

        ' Without the config file there is no port to use, so the user is told which profile and
        ' folder were expected.
        If Not My.Computer.FileSystem.FileExists(CfgFilename) Then
            MsgBox(String.Format(My.Resources.HWMonitorResources.ErrCannotConnectToHWNoConfigFileText, _profileName, My.Computer.FileSystem.GetParentPath(CfgFilename)), MsgBoxStyle.Exclamation, My.Application.Info.Title)
            Return
        End If


        Dim doc As Xml.Linq.XDocument = Nothing
        Try
            ' Shares ReadWrite and Delete so the read does not fail while another process holds
            ' the file open for writing or replaces it.
            Using fs As IO.FileStream = IO.File.Open(CfgFilename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite Or IO.FileShare.Delete)
                doc = Xml.Linq.XDocument.Load(fs)
            End Using
        Catch ex As Exception
            ' A read or parse failure is logged and, as above, leaves the timer unstarted.
            AppendException2(ex)
            Return
        End Try

        ' Looks only at tcpPort elements directly under the root and in no namespace, and takes
        ' the first one.
        Dim el As Xml.Linq.XElement = (
                    From n In doc.Root.Elements(Xml.Linq.XName.Get("tcpPort", "")) Select n
                ).FirstOrDefault

        If el Is Nothing Then
            _port = HardwareShared.DefaultPort
        Else
            ' Val reads the leading number, so "8080x" gives 8080 and a non-numeric value gives 0.
            ' CInt rounds fractions, so "80.6" gives 81.
            _port = CInt(Val(el.Value))
        End If

        ' Elapsed fires on a thread-pool thread. That is why the state setters and refreshes go
        ' through the window's dispatcher.
        _CheckServiceTimer = New System.Timers.Timer With {.Interval = 1000}
        AddHandler _CheckServiceTimer.Elapsed, AddressOf CheckServiceTimerTick
        _CheckServiceTimer.Start()

        ExitMethod()

    End Sub

    ''' <summary>
    ''' The handler is removed and the timer stopped so no further checks start. Any exception from
    ''' Disconnect is swallowed, including the case where no client was ever created.
    ''' </summary>
    Public Sub Shutdown()
        _isClosing = True
        If _CheckServiceTimer IsNot Nothing Then
            RemoveHandler _CheckServiceTimer.Elapsed, AddressOf CheckServiceTimerTick
            _CheckServiceTimer.Stop()
        End If
        Try
            _WCFClient.Disconnect()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Awaiting an already completed task does not yield, so the whole body runs synchronously on
    ''' the timer's thread.
    ''' </summary>
    Private Async Function CheckStatusAsync() As Task
        Await Task.CompletedTask
        Try
            If Not IgnoreService Then
                GetWindowsServiceStatus()
            End If

            Select Case ConnectionState
                Case ConnectionStateEnum.Connecting
                    ' The client is created once, on the first Connecting tick, and is reused for
                    ' later reconnect attempts.
                    If _WCFClient Is Nothing Then
                        _WCFClient = New Connection(_connectionReference)
                        _WCFClient.Server.Address = "localhost"
                        _WCFClient.Server.Port = _port
                    End If

                    ' Called on every tick while Connecting. Only the Connected event handler
                    ' moves the state to Connected.
                    _WCFClient.Connect()
                Case ConnectionStateEnum.Connected
                    Try
                        ' Pings at most once every 10 seconds. _LastPingUtc starts at
                        ' DateTime.MinValue, so the first Connected tick pings at once. A failed
                        ' ping (Ping answers False) moves the state back to Connecting.
                        If (_LastPingUtc + TimeSpan.FromSeconds(10)) < DateTime.UtcNow Then
                            _LastPingUtc = DateTime.UtcNow
                            If Not _WCFClient.Ping() Then ConnectionState = ConnectionStateEnum.Connecting
                        End If
                        ' Exchange reads and clears the flag in one step. Two refresh requests
                        ' before a tick therefore cause a single refresh, and a request made
                        ' during a refresh is kept for the next tick.
                        If Interlocked.Exchange(_RefreshHardwareCount, 0) = 1 Then
                            ' RefreshHardware changes the bound Devices collection, so it runs on
                            ' the UI thread. The tick waits for it to finish.
                            _Parent.Dispatcher.Invoke(AddressOf RefreshHardware)
                        End If
                    Catch ex As Exception
                        ' A ping or dispatch exception is treated like a lost connection. The
                        ' setter clears the devices, and later ticks reconnect.
                        ConnectionState = ConnectionStateEnum.Connecting
                    End Try

            End Select

        Catch ex As Exception
            AppendException2(ex)
        End Try
    End Function

    ''' <summary>
    ''' Stopping and restarting the timer around the check keeps ticks from overlapping. The next
    ''' second is counted from the end of this check.
    ''' </summary>
    Private Async Sub CheckServiceTimerTick(sender As Object, e As System.Timers.ElapsedEventArgs)
        _CheckServiceTimer.Stop()
        Await CheckStatusAsync()
        _CheckServiceTimer.Start()
    End Sub

    Private Sub GetWindowsServiceStatus()
        Try
            ' ServiceController caches the status, so it must be refreshed before Status is read.
            _serviceController.Refresh()
            ' Any status other than Running, such as a pending start or a pause, counts as
            ' Stopped.
            If _serviceController.Status = ServiceControllerStatus.Running Then
                ServiceState = ServiceStateEnum.Running
            Else
                ServiceState = ServiceStateEnum.Stopped
            End If
        Catch
            ' Reading Status throws when the named service does not exist, and that case is mapped
            ' to NotInstalled.
            ServiceState = ServiceStateEnum.NotInstalled
        End Try
    End Sub

    Private Sub GetVersionText()
        Dim assem As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim s As String = ""

        Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(assem.Location)
        Dim FileVersion As String = fvi.FileVersion
        Dim ProductVersion As String = GetInformationalVersion(Assembly.GetExecutingAssembly())
        ' In VB a string comparison treats Nothing as empty, so this is true only for a null or
        ' empty product version. Then the assembly version is used instead.
        If ProductVersion <= "" Then
            ProductVersion = My.Application.Info.Version.ToString
        End If

        s = $"Version {ProductVersion} (v{FileVersion})"

        GetBuildText(fvi)
        VersionText = s
    End Sub

    Private Sub GetBuildText(fvi As FileVersionInfo)
        ' The build part is read as two digits of year after 2000 followed by a three-digit day of
        ' the year, and the revision part as hours and minutes. Build parts of 17000 or less get
        ' no build text.
        If (fvi.FileBuildPart > 17000) Then
            Dim BuildNumbers As Integer = fvi.FileBuildPart
            Dim RevisionNumbers As Integer = fvi.FilePrivatePart
            Try
                ' Worked case: build 18123 gives year 2000+18 and day 123. Starting from 1 January
                ' and adding 123 days minus one lands on day 123. Revision 1430 then adds 14 hours
                ' and 30 minutes.
                Dim dt As DateTime = New DateTime(2000 + BuildNumbers \ 1000, 1, 1)
                dt = dt.AddDays(BuildNumbers Mod 1000)
                dt = dt.AddDays(-1)
                dt = dt.AddHours(RevisionNumbers \ 100)
                Dim d2 As DateTime = dt.AddMinutes(RevisionNumbers Mod 100)

                ' ToString uses the current culture's date format. Any exception from the
                ' arithmetic leaves BuildDateText unset.
                BuildDateText = String.Format(" (Built: {0})", d2.ToString)
            Catch ex As Exception
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Returns the file's ProductVersion resource, read from the file at the assembly's location.
    ''' </summary>
    Private Function GetInformationalVersion(myAssembly As Assembly) As String
        Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(myAssembly.Location)
        Return fvi.ProductVersion
    End Function

    Private Sub ClearHardware()
        Devices?.Clear()
    End Sub

    ''' <summary>
    ''' Must run on the UI thread because it replaces the contents of Devices. Callers in this class
    ''' reach it through the dispatcher.
    ''' </summary>
    Private Sub RefreshHardware(Optional bSilent As Boolean = False)
        EnterMethod2()

        Cursor = Cursors.Wait
        IsQueryingServer = True

        Try
            ' Line states are fetched only when a configuration comes back. A null configuration
            ' leaves the device list empty.
            _hardwareConfig = _WCFClient.QueryHardware3

            Dim CurrentStates As List(Of CurrentLineState) = Nothing
            If _hardwareConfig IsNot Nothing Then
                CurrentStates = _WCFClient.GetAllLineStates(HardwareShared.AdminPassword)
            End If

            ListDevicesEx(_hardwareConfig?.Devices, CurrentStates)

            ' Monitoring is subscribed after the list is built, so incoming hardware events can
            ' find the view models they update.
            _WCFClient.SubscribeToMonitoring()
        Catch ex As Exception
            ' Any failure in the query, the listing or the subscription empties the list. The
            ' error dialog is shown unless bSilent is set, and no caller here sets it.
            ClearHardware()
            If Not bSilent Then
                ReportError(My.Resources.HWMonitorResources.ErrConnectingToHwServiceText, ex, False)
            End If
        End Try

        ' Reached on both paths, so the refresh command is enabled again and the cursor restored
        ' even after an error.
        IsQueryingServer = False
        Cursor = Cursors.Arrow

        ExitMethod2()
    End Sub

    ''' <summary>
    ''' Replaces the whole list on each refresh. Devices that are not Enabled are left out, and null
    ''' input gives an empty list.
    ''' </summary>
    Private Sub ListDevicesEx(deviceList As List(Of DeviceBase), currentStates As List(Of CurrentLineState))
        Devices.Clear()
        If deviceList Is Nothing Then
            Return
        End If

        ' Sorts the caller's list in place by Description, so the order shown follows that text.
        deviceList.Sort(Function(a, b) a.Description.CompareTo(b.Description))

        For Each device In deviceList.Where(Function(d) d.Availability = DeviceBase.AvailabilityEnum.Enabled)
            Dim deviceVm As New HWMonitorDeviceViewModel(device)
            ListLinesEx(deviceVm, currentStates)
            Devices.Add(deviceVm)
        Next
    End Sub

    ''' <summary>
    ''' Each line gets a view model and a map that links its device reference, line index and view
    ''' model. Event handling and check changes both work through this map.
    ''' </summary>
    Private Sub ListLinesEx(deviceVm As HWMonitorDeviceViewModel, currentStates As List(Of CurrentLineState))
        For Each ln In deviceVm.Device.Lines
            Dim lnVm As New HWMonitorLineViewModel(ln)
            Dim lnMap As New HWMonitorLineMap(deviceVm.Device.DeviceReference, ln.LineIndex, Nothing, lnVm)
            lnVm.LineMap = lnMap

            ' Whether a state entry exists for this device and line is all that is checked: any
            ' matching entry marks the line on with source None, and lines without one keep their
            ' defaults.
            If currentStates IsNot Nothing AndAlso currentStates.Any Then
                Dim currState As CurrentLineState = currentStates.Where(Function(c) c.DeviceIndex = deviceVm.Device.DeviceReference AndAlso c.LineIndex = ln.LineIndex).FirstOrDefault
                If currState IsNot Nothing Then
                    lnMap.LineIsOn = True
                    lnMap.ChangingSource = LineChangeSourceEnum.None
                    lnMap.LineState = HardwareLineStateEnum.Set

                    lnVm.Line.IsOn = True
                    lnVm.IsOn = True
                End If
            End If

            deviceVm.Lines.Add(lnVm)
        Next
    End Sub

    ''' <summary>
    ''' ChangingSource tells a real click apart from a checkbox change caused by code. Only None is
    ''' taken as a user action and sent to the service. The other cases copy the map's state back
    ''' into the view and end the pending change without contacting the service.
    ''' </summary>
    Public Sub OnLineCheckStateChanged(vm As HWMonitorLineViewModel, isChecked As Boolean)
        Select Case vm.LineMap.ChangingSource
            Case LineChangeSourceEnum.None
                Dim lineMap As HWMonitorLineMap = vm.LineMap

                ' The map is flipped before the call, so a later callback in the User case
                ' re-applies this value.
                lineMap.LineIsOn = Not lineMap.LineIsOn
                lineMap.LineState = If(isChecked, HardwareLineStateEnum.Set, HardwareLineStateEnum.Clear)

                lineMap.LastChangedSource = lineMap.ChangingSource
                lineMap.ChangingSource = LineChangeSourceEnum.User

                ' Sends the new Set or Clear state for this device's line to the service.
                _WCFClient.SetHardwareLine(lineMap.DeviceReference, lineMap.LineNumber, lineMap.LineState, TimeSpan.Zero)

            Case LineChangeSourceEnum.User
                Dim lineMap As HWMonitorLineMap = vm.LineMap

                ' The check change that follows the user's own change. The view is re-synced to
                ' the map, and the source cleared so the next click is sent again.
                vm.IsOn = lineMap.LineIsOn
                vm.Line.IsOn = lineMap.LineIsOn

                lineMap.ChangingSource = LineChangeSourceEnum.None

            Case LineChangeSourceEnum.Service
                Dim lineMap As HWMonitorLineMap = vm.LineMap

                vm.IsOn = lineMap.LineIsOn
                vm.Line.IsOn = lineMap.LineIsOn

                lineMap.LastChangedSource = lineMap.ChangingSource
                lineMap.ChangingSource = LineChangeSourceEnum.None

            Case LineChangeSourceEnum.ServiceUserCallback
                Dim lineMap As HWMonitorLineMap = vm.LineMap

                vm.IsOn = lineMap.LineIsOn
                vm.Line.IsOn = lineMap.LineIsOn

                lineMap.LastChangedSource = lineMap.ChangingSource
                lineMap.ChangingSource = LineChangeSourceEnum.None
        End Select
    End Sub

    Private Sub mClient_OnHardwareEvents(ByVal sender As Object, ByVal e As HardwareEventArgs) Handles _WCFClient.OnHardwareEvents
        Append($"{e.Events.Count} events received.", DebugMode.Debug)
        For Each ev In e.Events
            Append($" (Received {Now.ToString()}: Device {ev.ServiceDeviceIndex} Line {ev.DeviceLineIndex} has state {ev.NewState.ToString} and is {If(ev.IsOn, "ON", "OFF")}", DebugMode.Debug)
            ' Events are matched by device reference and then line index. Events for devices or
            ' lines not in the current list are ignored.
            Dim deviceVm As HWMonitorDeviceViewModel = (From d In Devices Where d.Device.DeviceReference = ev.ServiceDeviceIndex Select d).FirstOrDefault
            If deviceVm IsNot Nothing Then
                Dim lineVm As HWMonitorLineViewModel = (From l In deviceVm.Lines Where l.Line.LineIndex = ev.DeviceLineIndex Select l).FirstOrDefault
                If lineVm IsNot Nothing Then
                    Dim lineMap As HWMonitorLineMap = lineVm.LineMap
                    ' The map is updated before the view, so a check-change callback triggered
                    ' below already sees the new state.
                    lineMap.LineIsOn = ev.IsOn
                    lineMap.LastChangedSource = lineMap.ChangingSource



                    ' A server event during a pending client change becomes Both.
                    If lineMap.ChangingSource = LineChangeSourceEnum.None Then
                        lineMap.ChangingSource = LineChangeSourceEnum.Service
                    ElseIf lineMap.ChangingSource = LineChangeSourceEnum.User Then
                        lineMap.ChangingSource = LineChangeSourceEnum.ServiceUserCallback
                    End If

                    ' If the view already shows the new state, no check-change callback will
                    ' follow. That is so after a click (Both): the box already shows what was
                    ' clicked. The source is reset here so it cannot stay stuck on Server or Both.
                    Dim callbackFollows = lineMap.LineViewModel.IsOn <> ev.IsOn AndAlso lineMap.ChangingSource = LineChangeSourceEnum.Service
                    lineMap.LineViewModel.Line.IsOn = ev.IsOn
                    lineMap.LineViewModel.IsOn = ev.IsOn
                    If Not callbackFollows Then
                        lineMap.LastChangedSource = lineMap.ChangingSource
                        lineMap.ChangingSource = LineChangeSourceEnum.None
                    End If

                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs on the UI thread through the ServiceState setter. The client is set up the same way as
    ''' in the timer tick.
    ''' </summary>
    Private Sub OnWindowsServiceRunning()
        If _WCFClient Is Nothing Then
            _WCFClient = New Connection(_connectionReference)
            _WCFClient.Server.Address = "localhost"
            _WCFClient.Server.Port = _port
        End If

        ' A client that is not open is told to connect, and its Connected event updates the state.
        ' An open client is pinged, and the result decides which handler runs.
        If _WCFClient.ConnectionState <> HardwareCommunicationState.Opened Then
            'Connect
            _WCFClient.Connect()
        Else
            If _WCFClient.Ping Then
                ' Called directly, so ConnectionState itself does not change here.
                OnConnected()
            Else
                OnDisconnected()
            End If
        End If
    End Sub

    Private Sub OnWindowsServiceStopped()
        OnDisconnected()
    End Sub

    ''' <summary>
    ''' Only the device list is cleared. ConnectionState is left as it was.
    ''' </summary>
    Private Sub OnWindowsServiceMissing()
        ClearHardware()
    End Sub

    Private Sub OnConnected()
        ' Queues a refresh for the next Connected tick instead of querying at once.
        Interlocked.Exchange(_RefreshHardwareCount, 1)
        ' Rechecks every command, because several of them depend on the connection.
        HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)
    End Sub

    Private Sub OnDisconnected()
        ClearHardware()
        HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)
    End Sub

    Private Sub mClient_Connected(sender As Object, e As EventArgs) Handles _WCFClient.Connected
        If _isClosing Then
            Return
        End If
        ' The only place that moves the state to Connected. The setter then queues the first
        ' hardware refresh.
        ConnectionState = ConnectionStateEnum.Connected
    End Sub

    Private Sub mClient_Disconnected(sender As Object, e As EventArgs) Handles _WCFClient.Disconnected
        If _isClosing Then
            Return
        End If
        ' Back to Connecting so the next tick calls Connect again. The setter clears the device
        ' list.
        ConnectionState = ConnectionStateEnum.Connecting
    End Sub

    Private Sub mClient_Faulted(sender As Object, e As EventArgs) Handles _WCFClient.Faulted
        If _isClosing Then
            Return
        End If
        ' A faulted connection is handled the same way as a disconnect.
        ConnectionState = ConnectionStateEnum.Connecting
    End Sub

    Private Sub _WCFClient_OnServiceTerminating(sender As Object, e As HardwareServerEventArgs) Handles _WCFClient.OnServiceTerminating
        If _isClosing Then
            Return
        End If
        ' When the service announces that it is terminating, the state drops back to Connecting
        ' and ticks keep trying to reconnect.
        ConnectionState = ConnectionStateEnum.Connecting
    End Sub

    Private Sub _WCFClient_ConfigurationChanged(sender As Object, e As HardwareConfigEventArgs) Handles _WCFClient.ConfigurationChanged
        ' Refreshes at once instead of through the tick flag, and shows an error dialog on
        ' failure. The callback comes on a pool thread, and Devices is bound to the UI.
        _Parent.Dispatcher.Invoke(Sub() RefreshHardware())
    End Sub

End Class
End Namespace
