' Backs the WPF hardware configuration window. It watches the Windows service and a monitoring
' connection, loads the hardware configuration from the service and shows it as a device tree, and
' lets the user add, delete, validate, save and preset devices. A one-second timer runs the status
' loop: it refreshes the service status, pings a live connection every ten seconds and rebuilds
' the connection when it drops. QueryHardware needs the duplex channel that OpenServerConnection
' creates, and it replaces Configuration and DeviceTreeNodes; the add, delete and preset commands
' then edit that same Configuration.Devices list and the folder nodes in place. Selection flows
' from SelectedNode to CurrentDevice, which drives the per-device flags and which commands are
' enabled, while edits set BeenEdited until Validate and WriteConfiguration send the whole
' configuration back.
Imports System.ComponentModel
Imports System.IO
Imports System.IO.Ports
Imports System.ServiceModel
Imports System.Timers
Imports System.Windows
Imports System.Windows.Threading
Imports System.Xml
Imports Prism.Commands
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.HardwareServiceCore6
Imports GaldeLio.My.Resources


Namespace HWConfig6
Public Class HWConfigViewModel
    Implements INotifyPropertyChanged
    Implements IHardwareCallback
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises PropertyChanged on whatever thread calls it. Property names are passed as string
    ''' literals throughout the class, so renaming a property means changing its literal too, or
    ''' bindings stop updating without any error.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Raised at the end of every QueryHardware call, from its Finally block, after DeviceTreeNodes
    ''' has been replaced. It fires whether the query worked or not; after a failure the tree is
    ''' empty and Configuration is Nothing.
    ''' </summary>
    Public Event GotHardware(sender As Object, e As EventArgs)

    Private Const ColumnLine As Integer = 0
    Private Const ColumnType As Integer = 1
    Private Const ColumnColor As Integer = 2
    Private Const ColumnActiveLow As Integer = 3
    Private Const ColumnDescription As Integer = 4
    Private Const ColumnVNDTime As Integer = 5
    Private Const ColumnVNDTimeInfo As Integer = 6
    Private Const ColumnVNDOn As Integer = 7
    Private Const ColumnVNDOff As Integer = 8
    Private Const ColumnScript As Integer = 9

    ''' <summary>
    ''' Icon_AeqGpo and Icon_AeqGpi share the value 9. Icon_XKeys (10) is also used as a device type
    ''' value: QueryHardware, Validate and CanDeleteDevice compare a device's Type against it.
    ''' </summary>
    Const Icon_HardwareCard = 0
    Const Icon_Joystick = 1
    Const Icon_Folder = 2
    Const Icon_Exclamation = 3
    Const Icon_Network = 4
    Const Icon_RS232 = 5
    Const Icon_BMCMUSBPIO = 6
    Const Icon_KMTronic = 7
    Const Icon_BrSwitcher = 8
    Const Icon_AeqGpo = 9
    Const Icon_AeqGpi = 9
    Const Icon_XKeys = 10

    ''' <summary>
    ''' Owner window for every dialog this view model opens, and passed to each HWDeviceViewModel it
    ''' creates.
    ''' </summary>
    Private _mainWindow As MainWindow

    ''' <summary>
    ''' GetWindowsServiceStatus maps every controller status except Running, pending ones included,
    ''' to Stopped. Any failure to read the controller maps to NotInstalled, which disables both the
    ''' start and the stop command.
    ''' </summary>
    Enum ServiceStateEnum
        NotInstalled
        Stopped
        Running
    End Enum
    ''' <summary>
    ''' CheckStatus moves Disconnected to Connecting on one tick, then makes a connection attempt on
    ''' each later tick until the Connected event sets Connected.
    ''' </summary>
    Enum ConnectionStateEnum
        Disconnected
        Connecting
        Connected
    End Enum
    Private _serviceState As ServiceStateEnum
    Private _serviceControllerState As System.ServiceProcess.ServiceControllerStatus
    ''' <summary>
    ''' A System.Timers timer, so Elapsed runs on a thread-pool thread, not on the UI thread.
    ''' </summary>
    Private WithEvents _Timer As Timer
    Private mClientHandle As Integer
    ''' <summary>
    ''' Duplex WCF channel that OpenServerConnection creates. QueryHardware and WriteConfiguration
    ''' call through it, and it stays Nothing until OpenServerConnection has run.
    ''' </summary>
    Private _HardwareServer As IHardwareServer
    Private _ChannelFactory As DuplexChannelFactory(Of IHardwareServer)
    ''' <summary>
    ''' Declared WithEvents. Each time OpenServerConnection or CheckStatus assigns a new Connection,
    ''' the Handles methods below detach from the old object and attach to the new one.
    ''' </summary>
    Private WithEvents _Connection As Connection
    ''' <summary>
    ''' Starts at DateTime.MinValue, so the first tick that finds the state Connected sends a ping
    ''' at once.
    ''' </summary>
    Private _LastPingUtc As DateTime
    ''' <summary>
    ''' One port serves both the WCF endpoint and the monitoring Connection.
    ''' ReadTCPPortFromConfigFile overwrites it from the profile's config file.
    ''' </summary>
    Private _ServiceTcpPort As Integer = HardwareShared.DefaultPort

#Region "Binding Properties"
    Private _Configuration As HardwareConfiguration
    Public Property Configuration As HardwareConfiguration
        Get
            Configuration = _Configuration
        End Get
        Set(value As HardwareConfiguration)
            ' A different configuration raises the notification and then copies its startup and
            ' script settings into the bound properties below. _Configuration is assigned first,
            ' so when those setters write their values back they write into the new configuration,
            ' with the same values. Assigning Nothing clears the field but leaves the bound
            ' properties at their previous values.
            If _Configuration Is Nothing OrElse Not _Configuration.Equals(value) Then
                _Configuration = value
                NotifyPropertyChanged("Configuration")
                ' The service-level script and startup settings show the new configuration's.
                If value IsNot Nothing Then
                    WaitForDevicesOnStartup = value.UseStartupWait
                    ' StartupWaitSeconds becomes a TimeSpan here, and the WaitForDevicesDuration
                    ' setter turns it back with CInt(TotalSeconds), so a stored 30 round-trips as
                    ' 30.
                    WaitForDevicesDuration = TimeSpan.FromSeconds(value.StartupWaitSeconds)
                    RunScriptOnStartup = value.EnableStartupCompleteScript
                    StartupScript = value.StartupCompleteScript
                    RunScriptOnAnyLineChange = value.EnableGlobalLineChangeScript
                    AnyLineChangeScript = value.GlobalLineChangeScript
                    RunLineChangeScriptFromScript = value.AlwaysRunGlobalLineChangeScript
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property HardwareServer As IHardwareServer
        Get
            HardwareServer = _HardwareServer
        End Get
    End Property

    Private Property ServiceState As ServiceStateEnum
        Get
            ServiceState = _serviceState
        End Get
        Set(value As ServiceStateEnum)
            If value <> _serviceState Then
                _serviceState = value
                NotifyPropertyChanged("ServiceState")
                ' CanStartService and CanStopService read ServiceState, so every DelegateCommand
                ' is re-queried whenever the state changes.
                HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)
            End If
        End Set
    End Property

    Private _IgnoreService As Boolean
    ''' <summary>
    ''' When True, CheckStatus stops polling the service controller, the start and stop commands
    ''' refuse to run, and the connection state alone drives the status text.
    ''' </summary>
    Public Property IgnoreService As Boolean
        Get
            IgnoreService = _IgnoreService
        End Get
        Set(value As Boolean)
            If _IgnoreService <> value Then
                _IgnoreService = value
                NotifyPropertyChanged("IgnoreService")
            End If
        End Set
    End Property

    Private _ServiceController As System.ServiceProcess.ServiceController
    Public Property ServiceController As System.ServiceProcess.ServiceController
        Get
            ServiceController = _ServiceController
        End Get
        Set(value As System.ServiceProcess.ServiceController)
            If _ServiceController Is Nothing OrElse Not _ServiceController.Equals(value) Then
                _ServiceController = value
                NotifyPropertyChanged("ServiceController")
            End If
        End Set
    End Property

    Private Property ServiceControllerState As System.ServiceProcess.ServiceControllerStatus
        Get
            ServiceControllerState = _serviceControllerState
        End Get
        Set(value As System.ServiceProcess.ServiceControllerStatus)
            If value <> _serviceControllerState Then
                _serviceControllerState = value
                ' Writes StatusText only when the controller status changes. ConnectionState
                ' writes the same property, so the text that shows comes from whichever of the two
                ' changed last.
                If Not IgnoreService Then
                    StatusText = ServiceStateToString(_serviceControllerState)
                Else
                    StatusText = Nothing
                End If
            End If
        End Set
    End Property

    Private _connectionState As ConnectionStateEnum
    Public Property ConnectionState As ConnectionStateEnum
        Get
            ConnectionState = _connectionState
        End Get
        Private Set(value As ConnectionStateEnum)
            ' Each connection state maps to its resource text. CanOpenConfiguration,
            ' CanOpenPatchBay and CanDisplayOpenApiRestInfo all test for Connected, which is why
            ' the commands are re-queried after the notification.
            If value <> _connectionState Then
                _connectionState = value
                Dispatcher.CurrentDispatcher.Invoke(New Action(
                Sub()
                    Select Case value
                        Case ConnectionStateEnum.Disconnected
                            StatusText = GeneralResources.DisconnectedText
                        Case ConnectionStateEnum.Connecting
                            StatusText = GeneralResources.ConnectingText & "..."
                        Case ConnectionStateEnum.Connected
                            StatusText = GeneralResources.ConnectedText
                    End Select
                End Sub))
                NotifyPropertyChanged("ConnectionState")
                HelperWpf.RaiseAllDelegateCommandCanExecutes(Me)
            End If
        End Set
    End Property

    Private _ComPorts As List(Of String)
    Public Property ComPorts As List(Of String)
        Get
            ComPorts = _ComPorts
        End Get
        Set(value As List(Of String))
            If _ComPorts Is Nothing OrElse Not _ComPorts.Equals(value) Then
                _ComPorts = value
                NotifyPropertyChanged("ComPorts")
            End If
        End Set
    End Property

    Private _ProfileName As String
    ''' <summary>
    ''' Picks the profile folder whose config file holds the TCP port, and is passed to the service
    ''' as its /PROFILE argument when the service is started.
    ''' </summary>
    Public Property ProfileName As String
        Get
            ProfileName = _ProfileName
        End Get
        Set(value As String)
            ' As in the other reference-type setters here, a Nothing field lets every assignment
            ' through and raises a notification, even when Nothing is assigned again.
            If _ProfileName Is Nothing OrElse Not _ProfileName.Equals(value) Then
                _ProfileName = value
                NotifyPropertyChanged("ProfileName")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts with the connecting text before the first timer tick sets the real connection state.
    ''' </summary>
    Private _StatusText As String = GeneralResources.ConnectingText & "..."
    Public Property StatusText As String
        Get
            StatusText = _StatusText
        End Get
        Set(value As String)
            If _StatusText Is Nothing OrElse Not _StatusText.Equals(value) Then
                _StatusText = value
                NotifyPropertyChanged("StatusText")
            End If
        End Set
    End Property

    Private _WaitForDevicesOnStartup As Boolean
    Public Property WaitForDevicesOnStartup As Boolean
        Get
            WaitForDevicesOnStartup = _WaitForDevicesOnStartup
        End Get
        Set(value As Boolean)
            ' This property and the six startup and script properties below mirror fields of
            ' Configuration. A changed value is written straight into the current configuration,
            ' if there is one, so WriteConfiguration sends it with no separate copy step.
            If Not _WaitForDevicesOnStartup.Equals(value) Then
                _WaitForDevicesOnStartup = value
                NotifyPropertyChanged("WaitForDevicesOnStartup")
                If _Configuration IsNot Nothing Then _Configuration.UseStartupWait = value
            End If
        End Set
    End Property

    Private _WaitForDevicesDuration As TimeSpan
    Public Property WaitForDevicesDuration As TimeSpan
        Get
            WaitForDevicesDuration = _WaitForDevicesDuration
        End Get
        Set(value As TimeSpan)
            If Not _WaitForDevicesDuration.Equals(value) Then
                _WaitForDevicesDuration = value
                NotifyPropertyChanged("WaitForDevicesDuration")
                ' CInt rounds to whole seconds with ties to even, so 2.5 seconds is stored as 2.
                If _Configuration IsNot Nothing Then _Configuration.StartupWaitSeconds = CInt(value.TotalSeconds)
            End If
        End Set
    End Property

    Private _RunScriptOnStartup As Boolean
    Public Property RunScriptOnStartup As Boolean
        Get
            RunScriptOnStartup = _RunScriptOnStartup
        End Get
        Set(value As Boolean)
            If Not _RunScriptOnStartup.Equals(value) Then
                _RunScriptOnStartup = value
                NotifyPropertyChanged("RunScriptOnStartup")
                If _Configuration IsNot Nothing Then _Configuration.EnableStartupCompleteScript = value
            End If
        End Set
    End Property

    Private _StartupScript As String
    Public Property StartupScript As String
        Get
            StartupScript = _StartupScript
        End Get
        Set(value As String)
            If _StartupScript Is Nothing OrElse Not _StartupScript.Equals(value) Then
                _StartupScript = value
                NotifyPropertyChanged("StartupScript")
                If _Configuration IsNot Nothing Then _Configuration.StartupCompleteScript = value
            End If
        End Set
    End Property

    Private _RunScriptOnAnyLineChange As Boolean
    Public Property RunScriptOnAnyLineChange As Boolean
        Get
            RunScriptOnAnyLineChange = _RunScriptOnAnyLineChange
        End Get
        Set(value As Boolean)
            If Not _RunScriptOnAnyLineChange.Equals(value) Then
                _RunScriptOnAnyLineChange = value
                NotifyPropertyChanged("RunScriptOnAnyLineChange")
                If _Configuration IsNot Nothing Then _Configuration.EnableGlobalLineChangeScript = value
            End If
        End Set
    End Property

    Private _AnyLineChangeScript As String
    Public Property AnyLineChangeScript As String
        Get
            AnyLineChangeScript = _AnyLineChangeScript
        End Get
        Set(value As String)
            If _AnyLineChangeScript Is Nothing OrElse Not _AnyLineChangeScript.Equals(value) Then
                _AnyLineChangeScript = value
                NotifyPropertyChanged("AnyLineChangeScript")
                If _Configuration IsNot Nothing Then _Configuration.GlobalLineChangeScript = value
            End If
        End Set
    End Property

    Private _RunLineChangeScriptFromScript As Boolean
    Public Property RunLineChangeScriptFromScript As Boolean
        Get
            RunLineChangeScriptFromScript = _RunLineChangeScriptFromScript
        End Get
        Set(value As Boolean)
            If Not _RunLineChangeScriptFromScript.Equals(value) Then
                _RunLineChangeScriptFromScript = value
                NotifyPropertyChanged("RunLineChangeScriptFromScript")
                If _Configuration IsNot Nothing Then _Configuration.AlwaysRunGlobalLineChangeScript = value
            End If
        End Set
    End Property

    Private _EnableDeviceVisibility As Visibility
    ''' <summary>
    ''' Set only by the CurrentDevice and SelectedNode setters: Collapsed when no device is selected
    ''' or the selection is cleared, Visible when a device becomes CurrentDevice.
    ''' </summary>
    Public Property EnableDeviceVisibility As Visibility
        Get
            EnableDeviceVisibility = _EnableDeviceVisibility
        End Get
        Private Set(value As Visibility)
            If Not _EnableDeviceVisibility.Equals(value) Then
                _EnableDeviceVisibility = value
                NotifyPropertyChanged("EnableDeviceVisibility")
            End If
        End Set
    End Property

    Private _EnableDeviceIsEnabled As Boolean
    ''' <summary>
    ''' False for a Missing device, so the enable checkbox cannot change the availability of
    ''' hardware that was not found.
    ''' </summary>
    Public Property EnableDeviceIsEnabled As Boolean
        Get
            EnableDeviceIsEnabled = _EnableDeviceIsEnabled
        End Get
        Set(value As Boolean)
            If Not _EnableDeviceIsEnabled.Equals(value) Then
                _EnableDeviceIsEnabled = value
                NotifyPropertyChanged("EnableDeviceIsEnabled")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nothing until a configuration has been loaded. AddNewDevice runs its LINQ queries directly
    ''' over this list.
    ''' </summary>
    Public ReadOnly Property Devices As List(Of DeviceBase)
        Get
            Devices = _Configuration?.Devices
        End Get
    End Property

    Private _CurrentDevice As HWDeviceViewModel
    Public Property CurrentDevice As HWDeviceViewModel
        Get
            CurrentDevice = _CurrentDevice
        End Get
        Set(value As HWDeviceViewModel)
            If _CurrentDevice Is Nothing OrElse Not _CurrentDevice.Equals(value) Then
                _CurrentDevice = value

                IsBusy = True ' Show the busy animation whilst changins devices

                NotifyPropertyChanged("CurrentDevice")

                ' Button enabling is programatic
                LoadPresetCommand.RaiseCanExecuteChanged()
                SavePresetCommand.RaiseCanExecuteChanged()
                DeleteDeviceCommand.RaiseCanExecuteChanged()

                ' Setting CurrentDeviceIsEnabled from the device's own availability never changes
                ' that availability. Enabled maps to True and writes Enabled back, Disabled maps
                ' to False and writes Disabled, and the CurrentDeviceIsEnabled setter skips
                ' Missing.
                If _CurrentDevice Is Nothing Then
                    CurrentDeviceIsEnabled = False
                    EnableDeviceVisibility = Windows.Visibility.Collapsed
                    EnableDeviceIsEnabled = False
                Else
                    CurrentDeviceIsEnabled = _CurrentDevice.Device.Availability = DeviceBase.AvailabilityEnum.Enabled
                    EnableDeviceVisibility = Windows.Visibility.Visible
                    EnableDeviceIsEnabled = _CurrentDevice.Device.Availability <> DeviceBase.AvailabilityEnum.Missing
                End If

                ' These read-only flags are computed from CurrentDevice, so each bound one has to
                ' be notified by name whenever the selection changes.
                NotifyPropertyChanged("CurrentDeviceIsBMCM")
                NotifyPropertyChanged("CurrentDeviceIsKMTronic")
                NotifyPropertyChanged("CurrentDeviceIsVirtualNetwork")
                NotifyPropertyChanged("CurrentDeviceIsRS232")
                NotifyPropertyChanged("CurrentDeviceIsAEQGPO")
                NotifyPropertyChanged("CurrentDeviceIsAEQGPI")
                NotifyPropertyChanged("CurrentDeviceIsJoystick")

                NotifyPropertyChanged("HasCurrentDevice")

                ' IsBusy goes True and back to False within this one synchronous setter call.
                IsBusy = False
            End If
        End Set
    End Property

    Public ReadOnly Property HasCurrentDevice As Boolean
        Get
            Return CurrentDevice IsNot Nothing
        End Get
    End Property

    Private _SelectedNode As Object
    Public Property SelectedNode As Object
        Get
            SelectedNode = _SelectedNode
        End Get
        Set(value As Object)
            Dim IsRootNodeSelected As Boolean

            ' A tree item whose Tag is 999 clears CurrentDevice and marks the root as selected. A
            ' HWDeviceViewModel becomes CurrentDevice, and anything else, such as a DeviceClass
            ' folder, clears CurrentDevice. Selecting Nothing only collapses the enable controls
            ' and leaves CurrentDevice as it was.
            If _SelectedNode Is Nothing OrElse Not _SelectedNode.Equals(value) Then
                _SelectedNode = value
                NotifyPropertyChanged("SelectedNode")

                If _SelectedNode Is Nothing Then
                    EnableDeviceVisibility = Windows.Visibility.Collapsed
                Else
                    Dim TreeNode = TryCast(_SelectedNode, Telerik.Windows.Controls.RadTreeViewItem)
                    ' Val turns the Tag into a number, so a missing or non-numeric Tag gives 0 and
                    ' the node is not treated as the root.
                    If TreeNode IsNot Nothing AndAlso Val(TreeNode.Tag) = 999 Then
                        ' Constants.vb ROOTNODE
                        IsRootNodeSelected = True
                        CurrentDevice = Nothing
                    Else
                        Dim device = TryCast(_SelectedNode, HWDeviceViewModel)
                        If device IsNot Nothing Then
                            CurrentDevice = device
                        Else
                            CurrentDevice = Nothing
                        End If
                    End If
                End If

                ' The local starts False, so every branch except the root one clears
                ' IsRootNodeSelected.
                Me.IsRootNodeSelected = IsRootNodeSelected
            End If
        End Set
    End Property

    Private _IsRootNodeSelected As Boolean
    Public Property IsRootNodeSelected As Boolean
        Get
            IsRootNodeSelected = _IsRootNodeSelected
        End Get
        Set(value As Boolean)
            If Not _IsRootNodeSelected.Equals(value) Then
                _IsRootNodeSelected = value
                NotifyPropertyChanged("IsRootNodeSelected")
            End If
        End Set
    End Property

    Private _CurrentDeviceIsEnabled As Boolean
    Public Property CurrentDeviceIsEnabled As Boolean
        Get
            CurrentDeviceIsEnabled = _CurrentDeviceIsEnabled
        End Get
        Set(value As Boolean)
            If Not _CurrentDeviceIsEnabled.Equals(value) Then
                _CurrentDeviceIsEnabled = value
                NotifyPropertyChanged("CurrentDeviceIsEnabled")

                ' A device reported as Missing never has its Availability overwritten from
                ' the checkbox.
                If CurrentDevice IsNot Nothing AndAlso CurrentDevice.Device.Availability <> DeviceBase.AvailabilityEnum.Missing Then
                    ' As a result, the checkbox switches a device only between Enabled and
                    ' Disabled.
                    CurrentDevice.Device.Availability = If(_CurrentDeviceIsEnabled,
                        DeviceBase.AvailabilityEnum.Enabled,
                        DeviceBase.AvailabilityEnum.Disabled)
                End If
            End If
        End Set
    End Property

    Private _BeenEdited As Boolean
    ''' <summary>
    ''' Set by the two script editors, AddDevice, DeleteDevice and a successful preset load. Refresh
    ''' reads it to offer saving first, and clears it after re-querying.
    ''' </summary>
    Public Property BeenEdited As Boolean
        Get
            BeenEdited = _BeenEdited
        End Get
        Set(value As Boolean)
            If Not _BeenEdited.Equals(value) Then
                _BeenEdited = value
                NotifyPropertyChanged("BeenEdited")
            End If
        End Set
    End Property

    Private _DeviceTreeNodes As List(Of DeviceClass)
    ''' <summary>
    ''' The folder nodes that QueryHardware builds, one per device type. AddDevice and DeleteDevice
    ''' find the matching folder here by DeviceType and IsFolder.
    ''' </summary>
    Public Property DeviceTreeNodes As List(Of DeviceClass)
        Get
            DeviceTreeNodes = _DeviceTreeNodes
        End Get
        Set(value As List(Of DeviceClass))
            If _DeviceTreeNodes Is Nothing OrElse Not _DeviceTreeNodes.Equals(value) Then
                _DeviceTreeNodes = value
                NotifyPropertyChanged("DeviceTreeNodes")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Each of these flags is False when nothing is selected; otherwise it compares the selected
    ''' device's Type with one enum value.
    ''' </summary>
    Public ReadOnly Property CurrentDeviceIsBMCM As Boolean
        Get
            Return CurrentDevice IsNot Nothing AndAlso CurrentDevice.Device.Type = DeviceBase.HardwareDeviceTypeEnum.BmcmUsbPio
        End Get
    End Property

    Public ReadOnly Property CurrentDeviceIsKMTronic As Boolean
        Get
            Return CurrentDevice IsNot Nothing AndAlso CurrentDevice.Device.Type = DeviceBase.HardwareDeviceTypeEnum.KMTronic
        End Get
    End Property

    Public ReadOnly Property CurrentDeviceIsVirtualNetwork As Boolean
        Get
            Return CurrentDevice IsNot Nothing AndAlso CurrentDevice.Device.Type = DeviceBase.HardwareDeviceTypeEnum.VirtualNetwork
        End Get
    End Property

    Public ReadOnly Property CurrentDeviceIsJoystick As Boolean
        Get
            Return CurrentDevice IsNot Nothing AndAlso CurrentDevice.Device.Type = DeviceBase.HardwareDeviceTypeEnum.Joystick
        End Get
    End Property

    Public ReadOnly Property CurrentDeviceIsRS232 As Boolean
        Get
            Return CurrentDevice IsNot Nothing AndAlso CurrentDevice.Device.Type = DeviceBase.HardwareDeviceTypeEnum.RS232
        End Get
    End Property

    Public ReadOnly Property CurrentDeviceIsBrSwitcher As Boolean
        Get
            Return CurrentDevice IsNot Nothing AndAlso CurrentDevice.Device.Type = DeviceBase.HardwareDeviceTypeEnum.BrSwitcher
        End Get
    End Property

    Public ReadOnly Property CurrentDeviceIsAEQGPO As Boolean
        Get
            Return CurrentDevice IsNot Nothing AndAlso CurrentDevice.Device.Type = DeviceBase.HardwareDeviceTypeEnum.AeqReceiveGpo
        End Get
    End Property

    Public ReadOnly Property CurrentDeviceIsAEQGPI As Boolean
        Get
            Return CurrentDevice IsNot Nothing AndAlso CurrentDevice.Device.Type = DeviceBase.HardwareDeviceTypeEnum.AeqSendGpi
        End Get
    End Property

    Private _IsBusy As Boolean
    Public Property IsBusy As Boolean
        Get
            IsBusy = _IsBusy
        End Get
        Set(value As Boolean)
            If Not _IsBusy.Equals(value) Then
                _IsBusy = value
                NotifyPropertyChanged("IsBusy")
            End If
        End Set
    End Property
#End Region

#Region "Contructor"
    ''' <summary>
    ''' Reads the last profile name, prepares the service controller and the port list, reads the
    ''' profile's TCP port, and starts the status timer. No connection is opened here. Because the
    ''' connection state starts as Disconnected, the first tick moves it to Connecting and the
    ''' second tick makes the first connection attempt.
    ''' </summary>
    Public Sub New(parent As MainWindow)
        _mainWindow = parent

        Dim ProfileName = "profile1"

        ' Load profile name from the registry
        Using key = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\GaldeLio\HardwareService v6", False)
            If key IsNot Nothing Then
                ProfileName = CStr(key.GetValue("LastProfileName", "profile1"))
            End If
        End Using

        If String.IsNullOrWhiteSpace(ProfileName) Then
            ProfileName = "profile1"
        End If

        ' Me. is needed because the local ProfileName hides the property of the same name.
        Me.ProfileName = ProfileName

        ' If no installed service has this name, reading the controller in GetWindowsServiceStatus
        ' fails and the state becomes NotInstalled.
        ServiceController = New System.ServiceProcess.ServiceController()
        ServiceController.ServiceName = "GaldeLio Hardware Service v6"
        ' Read once here, so ports that appear later are not listed until a new view model is
        ' created.
        ComPorts = SerialPort.GetPortNames.ToList
        ' The timer's connection uses the profile's port from the start.
        ReadTCPPortFromConfigFile()

        ' AutoReset is on, but _Timer_Elapsed stops and restarts the timer around each check.
        ' Checks therefore never overlap, and each one starts about a second after the previous
        ' one ends.
        _Timer = New Timer With {
            .AutoReset = True,
            .Interval = 1000
            }
        _Timer.Start()
    End Sub
#End Region

#Region "Helper Functions"
    ''' <summary>
    ''' Maps each controller status to its resource text. A status outside the seven listed gives an
    ''' empty string.
    ''' </summary>
    Private Function ServiceStateToString(state As System.ServiceProcess.ServiceControllerStatus) As String
        Select Case state
            Case ServiceProcess.ServiceControllerStatus.ContinuePending
                Return GeneralResources.ContinuePendingText
            Case ServiceProcess.ServiceControllerStatus.Paused
                Return GeneralResources.PausedText
            Case ServiceProcess.ServiceControllerStatus.PausePending
                Return GeneralResources.PausePendingText
            Case ServiceProcess.ServiceControllerStatus.Running
                Return GeneralResources.RunningText
            Case ServiceProcess.ServiceControllerStatus.StartPending
                Return GeneralResources.StartPendingText
            Case ServiceProcess.ServiceControllerStatus.Stopped
                Return GeneralResources.StoppedText
            Case ServiceProcess.ServiceControllerStatus.StopPending
                Return GeneralResources.StopPendingText
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Runs on every tick unless IgnoreService is set. Any exception while refreshing or reading
    ''' the status, as when no service of that name exists, counts as NotInstalled.
    ''' </summary>
    Private Sub GetWindowsServiceStatus()
        Try
            ServiceController.Refresh()
            ServiceControllerState = ServiceController.Status
            If ServiceController.Status = ServiceProcess.ServiceControllerStatus.Running Then
                ServiceState = ServiceStateEnum.Running
            Else
                ServiceState = ServiceStateEnum.Stopped
            End If
        Catch ex As Exception
            ServiceState = ServiceStateEnum.NotInstalled
        End Try
    End Sub

    ''' <summary>
    ''' Tears down any earlier channel and connection, re-reads the port, then opens two links on
    ''' that port. The first is a duplex WCF channel to this machine's name, used for configuration
    ''' calls. The second is a monitoring Connection to localhost that delivers line events. A
    ''' failed Connect is not retried here; the timer's state loop handles reconnecting.
    ''' </summary>
    Public Sub OpenServerConnection()
        EnterMethod()
        CloseServerConnection()

        ReadTCPPortFromConfigFile()


        ' No transport security, a reliable session, and every timeout set to TimeSpan.MaxValue,
        ' so slow or idle calls never time the channel out.
        Dim binding As New NetTcpBinding(SecurityMode.None, True) With {
            .SendTimeout = TimeSpan.MaxValue,
            .ReceiveTimeout = TimeSpan.MaxValue,
            .CloseTimeout = TimeSpan.MaxValue,
            .OpenTimeout = TimeSpan.MaxValue
            }
        ' 1073741824 is 2^30 bytes (1 GiB). It is applied to the message, buffer, array and string
        ' limits so a large configuration fits in one message; reader depth stays at 32.
        Dim maxSize As Integer = 1073741824
        binding.MaxReceivedMessageSize = maxSize
        binding.MaxBufferSize = maxSize
        binding.MaxBufferPoolSize = maxSize

        binding.ReaderQuotas.MaxDepth = 32
        binding.ReaderQuotas.MaxArrayLength = maxSize
        binding.ReaderQuotas.MaxStringContentLength = maxSize

        Dim rs As New ServiceModel.Channels.ReliableSessionBindingElement() With {
            .MaxPendingChannels = 16384
            }
        ' The session's inactivity timeout is infinite as well, so long idle periods do not drop
        ' the reliable session.
        Dim ors = New OptionalReliableSession(rs) With {
            .Enabled = True,
            .InactivityTimeout = TimeSpan.MaxValue
            }
        binding.ReliableSession = ors

        Dim endPoint = New EndpointAddress(New Uri("net.tcp://" & My.Computer.Name & ":" & CStr(_ServiceTcpPort) & "/GaldeLio.HardwareService5"), New ServiceModel.Channels.AddressHeader() {})
        ' Me is the callback instance, so the service's duplex callbacks arrive at this object's
        ' IHardwareCallback methods.
        _ChannelFactory = New DuplexChannelFactory(Of IHardwareServer)(Me, binding, endPoint)
        _HardwareServer = _ChannelFactory.CreateChannel

        ' The monitoring Connection targets localhost on the same port as the WCF channel, and
        ' assigning it rewires the Handles methods to the new object.
        _Connection = New Connection("HWConfig6")
        _Connection.Server.Address = "localhost"
        _Connection.Server.Port = _ServiceTcpPort

        Dim r = _Connection.Connect()
        If r = HardwareReturnCodeEnum.OK Then
            _Connection.SubscribeToMonitoring()
        Else
            ' Do nothing - timer will try again to connect
        End If
        ExitMethod()
    End Sub

    ''' <summary>
    ''' Reads the service's TCP port from HardwareService6.xml in the current profile's folder. It
    ''' shows a message and returns False when the file is missing, cannot be parsed, or holds a
    ''' non-numeric or out-of-range port. A missing tcpPort element is not an error and keeps the
    ''' current port.
    ''' </summary>
    Public Function ReadTCPPortFromConfigFile() As Boolean
        EnterMethod()
        Dim ConfigFileName = Path.Combine(HardwareShared.ProfilePath(ProfileName), "Hardware Service v6", "HardwareService6.xml")
        If Not My.Computer.FileSystem.FileExists(ConfigFileName) Then
            MsgBox(String.Format(My.Resources.HWConfigResources.ErrCouldNotReadtcpPortFromConfigurationFileText, "GaldeLio Hardware Service v6", ProfileName, StrDup(2, Environment.NewLine)), MsgBoxStyle.Exclamation, My.Application.Info.Title)
            ExitMethod()
            Return False
        End If


        Dim doc As New XmlDocument()
        Try
            doc.Load(ConfigFileName)
        Catch ex As Exception
            MsgBox(String.Format(My.Resources.HWConfigResources.ErrConfigFileWrongFormatText, "GaldeLio Hardware Service v6"), MsgBoxStyle.Exclamation, My.Application.Info.Title)
            Return False
        End Try

        ' The XPath takes the tcpPort child of the root element, so the element has to sit
        ' directly under the root to be found.
        Dim v As XmlNode = doc.SelectSingleNode("galdeLio.HardwareService6/tcpPort")
        If v Is Nothing Then
            ' OK not defined - leave it at the existing setting
        ElseIf Not IsNumeric(v.InnerText) Then
            MsgBox(String.Format(My.Resources.HWConfigResources.ErrTcpPortInvalidValueText, "GaldeLio Hardware Service v6"), MsgBoxStyle.Exclamation, My.Application.Info.Title)
            Return False
        Else
            ' Val takes the numeric value of the text: "8001" gives 8001, and "1.5" passes
            ' IsNumeric and becomes 2 through CInt.
            _ServiceTcpPort = CInt(Val(v.InnerText))
            ' A value such as 70000 or -1 is refused, and the port is set to 0 rather than kept at
            ' its previous value.
            If _ServiceTcpPort < 0 Or _ServiceTcpPort > 65535 Then
                MsgBox(String.Format(My.Resources.HWConfigResources.ErrTcpPortOutOfRangeText, "GaldeLio Hardware Service v6", 0, 65535), MsgBoxStyle.Exclamation, My.Application.Info.Title)
                _ServiceTcpPort = 0
                Return False
            End If
        End If
        ExitMethod()
        Return True
    End Function

    ''' <summary>
    ''' Aborts the channel and its factory instead of closing them, so teardown does not wait on a
    ''' service that may already be gone. Abort errors are swallowed, and the monitoring Connection
    ''' is disconnected last.
    ''' </summary>
    Private Sub CloseServerConnection()
        EnterMethod()
        ' Close the client
        Dim ClientChannel As IClientChannel = Nothing
        Try
            ' TryCast yields Nothing when no channel exists yet, and the null-conditional call
            ' then does nothing.
            ClientChannel = TryCast(_HardwareServer, IClientChannel)
            ClientChannel?.Abort()
        Catch ex As Exception
            ClientChannel?.Abort()
        End Try

        Try
            If _ChannelFactory IsNot Nothing Then
                _ChannelFactory.Abort()
            End If
        Catch ex As Exception
            ' do nothing
        End Try

        If _Connection IsNot Nothing Then
            _Connection.Disconnect()
        End If
        ExitMethod()
    End Sub
#End Region

#Region "Callback - Connection"
    ''' <summary>
    ''' Raised by the monitoring Connection. Apart from CheckStatus, these handlers and the Faulted
    ''' one below are the only code that changes the connection state.
    ''' </summary>
    Private Sub _connection_Connected(sender As Object, e As EventArgs) Handles _Connection.Connected
        ConnectionState = ConnectionStateEnum.Connected
    End Sub

    Private Sub _connection_Disconnected(sender As Object, e As EventArgs) Handles _Connection.Disconnected
        ConnectionState = ConnectionStateEnum.Disconnected
    End Sub


#Region "Callbacks"
    ''' <summary>
    ''' Duplex callbacks from the WCF channel, each with an empty body. Live line states reach this
    ''' class through the monitoring Connection's OnHardwareEvents instead.
    ''' </summary>
    Public Sub HardwareEvents(ClientKey As String, Events As List(Of HardwareEvent)) Implements IHardwareCallback.HardwareEvents
    End Sub

    Public Sub ServiceTerminating() Implements IHardwareCallback.ServiceTerminating
    End Sub

    Public Sub HardwareConfigurationChanged(newConfig As HardwareConfiguration) Implements IHardwareCallback.HardwareConfigurationChanged
    End Sub

#End Region

    ''' <summary>
    ''' Applies live line states to the selected device only. An event counts when its
    ''' ServiceDeviceIndex equals the device's DeviceReference, and its DeviceLineIndex picks the
    ''' line view model by LineIndex. Events for other devices, or for indexes with no matching
    ''' line, are dropped.
    ''' </summary>
    Private Sub mConnection_OnHardwareEvents(sender As Object, e As HardwareEventArgs) Handles _Connection.OnHardwareEvents
        If CurrentDevice?.Device IsNot Nothing Then
            For Each Evt In e.Events
                If Evt.ServiceDeviceIndex = CurrentDevice.Device.DeviceReference Then
                    Dim l = CurrentDevice.Lines.FirstOrDefault(Function(item) item.Line.LineIndex = Evt.DeviceLineIndex)
                    If l IsNot Nothing Then
                        l.IsOn = Evt.IsOn
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' A faulted connection is treated like a disconnect, so the timer goes on to rebuild it.
    ''' </summary>
    Private Sub mClient_Faulted(sender As Object, e As EventArgs) Handles _Connection.Faulted
        ConnectionState = ConnectionStateEnum.Disconnected
    End Sub
#End Region


#Region "Command - Add New Device"
    ''' <summary>
    ''' Takes the folder node the command was invoked on, and adds the new node straight into that
    ''' folder.
    ''' </summary>
    Private _AddNewDeviceCommand As New DelegateCommand(Of DeviceClass)(AddressOf AddNewDevice)
    Public ReadOnly Property AddNewDeviceCommand As DelegateCommand(Of DeviceClass)
        Get
            AddNewDeviceCommand = _AddNewDeviceCommand
        End Get
    End Property

    ''' <summary>
    ''' Only the five types the first Select lets through can be added this way; every other type
    ''' returns with nothing changed. The second Select then builds the device for the chosen type.
    ''' </summary>
    Private Sub AddNewDevice(obj As DeviceClass)
        If obj Is Nothing Then Exit Sub

        Select Case obj.DeviceType
            Case DeviceBase.HardwareDeviceTypeEnum.BmcmUsbPio
                Exit Sub
            Case DeviceBase.HardwareDeviceTypeEnum.BrSwitcher
                Exit Sub
            Case DeviceBase.HardwareDeviceTypeEnum.RS232
            Case DeviceBase.HardwareDeviceTypeEnum.VirtualNetwork
            Case DeviceBase.HardwareDeviceTypeEnum.KMTronic
            Case DeviceBase.HardwareDeviceTypeEnum.AeqReceiveGpo
            Case DeviceBase.HardwareDeviceTypeEnum.AeqSendGpi

            Case Else
                Exit Sub
        End Select

        Dim tmp As DeviceBase = Nothing

        Select Case obj.DeviceType
            Case DeviceBase.HardwareDeviceTypeEnum.KMTronic
                ' The new reference is one above the highest reference of this type, or the type's
                ' base index for the first device, and the name number is the count plus one. With
                ' references base and base+1 present, the new device gets base+2 and a name ending
                ' in 3.
                Dim t = From dev In Devices
                        Where dev.Type = obj.DeviceType

                Dim relevantDevices = (From dev In t
                                                 Let _dev = TryCast(dev, KMTronicDevice)
                                                 Select _dev).ToList

                Dim nextRelay As New KMTronicDevice With {
                                    .KMtronicDeviceType = KMTronicDevice.DeviceTypeEnum.USB}
                If relevantDevices.Any Then
                    nextRelay.DeviceReference = relevantDevices.OrderByDescending(Function(dev) dev.DeviceReference).Select(Function(dev) dev.DeviceReference + 1).FirstOrDefault
                Else
                    nextRelay.DeviceReference = DeviceBase.DeviceBaseIndexKMTronic
                End If
                nextRelay.Description = "KMTronic Relay Device " & ToInvariantString(relevantDevices.Count + 1)
                tmp = nextRelay

            Case DeviceBase.HardwareDeviceTypeEnum.RS232
                Dim relevantDevices = (From dev In Devices
                                       Where dev.Type = obj.DeviceType
                                       Select TryCast(dev, RS232Device)).ToList

                Dim nextRs232 As New RS232Device()
                If relevantDevices.Any Then
                    nextRs232.DeviceReference = relevantDevices.OrderByDescending(Function(dev) dev.DeviceReference).Select(Function(dev) dev.DeviceReference).FirstOrDefault + 1
                Else
                    nextRs232.DeviceReference = DeviceBase.DeviceBaseIndexRS232
                End If
                nextRs232.Description = "Serial Port Device " & ToInvariantString(relevantDevices.Count + 1)
                tmp = nextRs232

            Case DeviceBase.HardwareDeviceTypeEnum.VirtualNetwork
                Dim relevantDevices = (From dev In Devices
                                       Where dev.Type = obj.DeviceType
                                       Select TryCast(dev, VirtualNetworkDevice)).ToList

                ' The TCP listen port is one above the highest port among existing devices of this
                ' type, whether they listen or not. With none present, FirstOrDefault gives 0 and
                ' the port is 1.
                Dim lastPort As Integer = (From dev In relevantDevices
                                           Order By dev.TcpListenPort Descending
                                           Select dev.TcpListenPort).FirstOrDefault

                Dim nextVnd = New VirtualNetworkDevice With {
                    .TcpListenPort = (lastPort + 1)
                    }

                If relevantDevices.Any Then
                    nextVnd.DeviceReference = relevantDevices.OrderByDescending(Function(dev) dev.DeviceReference).Select(Function(dev) dev.DeviceReference).FirstOrDefault + 1
                Else
                    nextVnd.DeviceReference = DeviceBase.DeviceBaseIndexVirtualNetwork
                End If
                nextVnd.Description = "Virtual Network Device " & ToInvariantString(relevantDevices.Count + 1)
                nextVnd.TcpListenEnabled = True
                tmp = nextVnd

            Case DeviceBase.HardwareDeviceTypeEnum.AeqReceiveGpo
                Dim relevantDevices = (From dev In Devices
                                       Where dev.Type = obj.DeviceType
                                       Select TryCast(dev, ReceiveAEQVirtualGPO)).ToList

                ' At most one receive device of this type may exist; a second attempt shows a
                ' message and adds nothing.
                If relevantDevices.Any Then
                    MessageBox.Show(My.Resources.HWConfigResources.ErrOnlyOneAeqGpoAllowedText, My.Application.Info.Description, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Exit Sub
                Else
                    Dim nextVnd As New ReceiveAEQVirtualGPO()
                    nextVnd.DeviceReference = DeviceBase.DeviceBaseIndexAeqGpo
                    nextVnd.Description = "Receive From AEQ Virtual GPO " & ToInvariantString(relevantDevices.Count + 1)
                    tmp = nextVnd
                End If

            Case DeviceBase.HardwareDeviceTypeEnum.AeqSendGpi
                Dim relevantDevices = (From dev In Devices
                                       Where dev.Type = obj.DeviceType
                                       Select TryCast(dev, SendAEQVirtualGPI)).ToList

                Dim nextVnd As New SendAEQVirtualGPI()
                If relevantDevices.Any Then
                    nextVnd.DeviceReference = relevantDevices.OrderByDescending(Function(dev) dev.DeviceReference).Select(Function(dev) dev.DeviceReference).FirstOrDefault + 1
                Else
                    nextVnd.DeviceReference = DeviceBase.DeviceBaseIndexAeqGpi
                End If
                nextVnd.Description = "Send To AEQ Virtual GPI " & ToInvariantString(relevantDevices.Count + 1)
                tmp = nextVnd
        End Select

        ' The device is marked Enabled and joins Configuration.Devices, its view model joins the
        ' folder, and selecting it makes it CurrentDevice through the SelectedNode setter.
        If tmp IsNot Nothing Then
            tmp.Availability = DeviceBase.AvailabilityEnum.Enabled
            _Configuration.Devices.Add(tmp)
            ' The third argument is True here and in AddDevice, and False for the nodes that
            ' QueryHardware builds.
            Dim newDeviceVm = New HWDeviceViewModel(tmp, _mainWindow, True)
            obj.DeviceTreeNodes.Add(newDeviceVm)
            SelectedNode = newDeviceVm
        End If

    End Sub
#End Region

#Region "Query Hardware"
    ''' <summary>
    ''' Replaces Configuration with the server's current configuration, then builds one folder
    ''' DeviceClass per device type in a fixed order, each holding one view model per matching
    ''' device. Any failure, including a call before OpenServerConnection has created the channel,
    ''' empties the tree, clears Configuration and reports the error.
    ''' </summary>
    Public Sub QueryHardware()
        EnterMethod()
        IsBusy = True
        Dim madeNodes As New DeviceTree

        Try
            ' Going through the Configuration setter also reloads the startup and script
            ' properties from the new configuration.
            Configuration = _HardwareServer.QueryHardware3()

            Dim DaqNaviClass As New DeviceClass()
            DaqNaviClass.Caption = My.Resources.HWConfigResources.AdvantechDAQNaviDevicesText
            DaqNaviClass.DeviceType = DeviceBase.HardwareDeviceTypeEnum.AdvantechDAQNavi
            ' The ObservableCollection copies the query result once. Later changes to
            ' Configuration.Devices show in the tree only when the code also updates the folder,
            ' as AddDevice, AddNewDevice and DeleteDevice do.
            DaqNaviClass.DeviceTreeNodes = New ObjectModel.ObservableCollection(Of HWDeviceViewModel)(From dev In _Configuration.Devices
                                                                                                       Where dev.Type = DeviceBase.HardwareDeviceTypeEnum.AdvantechDAQNavi
                                                                                                       Select New HWDeviceViewModel(dev, _mainWindow, False))
            DaqNaviClass.ViewModel = Me
            madeNodes.DeviceTreeNodes.Add(DaqNaviClass)

            Dim BmcmUsbPioClass As New DeviceClass()
            BmcmUsbPioClass.Caption = My.Resources.HWConfigResources.BMCMUSBPIODevicesText
            BmcmUsbPioClass.DeviceType = DeviceBase.HardwareDeviceTypeEnum.BmcmUsbPio
            BmcmUsbPioClass.DeviceTreeNodes = New ObjectModel.ObservableCollection(Of HWDeviceViewModel)(From dev In _Configuration.Devices
                                                                                                         Where dev.Type = DeviceBase.HardwareDeviceTypeEnum.BmcmUsbPio
                                                                                                         Select New HWDeviceViewModel(dev, _mainWindow, False))
            BmcmUsbPioClass.ViewModel = Me
            madeNodes.DeviceTreeNodes.Add(BmcmUsbPioClass)

            Dim JoystickClass As New DeviceClass()
            JoystickClass.Caption = My.Resources.HWConfigResources.JoystickDevicesText
            JoystickClass.DeviceType = DeviceBase.HardwareDeviceTypeEnum.Joystick
            JoystickClass.DeviceTreeNodes = New ObjectModel.ObservableCollection(Of HWDeviceViewModel)(From dev In _Configuration.Devices
                                                                                                        Where dev.Type = DeviceBase.HardwareDeviceTypeEnum.Joystick
                                                                                                        Select New HWDeviceViewModel(dev, _mainWindow, False))
            JoystickClass.ViewModel = Me
            madeNodes.DeviceTreeNodes.Add(JoystickClass)

            Dim KmTronicClass As New DeviceClass()
            KmTronicClass.Caption = My.Resources.HWConfigResources.KMTronicRelayDevicesText
            KmTronicClass.DeviceType = DeviceBase.HardwareDeviceTypeEnum.KMTronic
            KmTronicClass.DeviceTreeNodes = New ObjectModel.ObservableCollection(Of HWDeviceViewModel)(From dev In _Configuration.Devices
                                                                                                       Where dev.Type = DeviceBase.HardwareDeviceTypeEnum.KMTronic
                                                                                                       Select New HWDeviceViewModel(dev, _mainWindow, False))
            KmTronicClass.ViewModel = Me
            madeNodes.DeviceTreeNodes.Add(KmTronicClass)

            Dim rs232Class As New DeviceClass()
            rs232Class.Caption = My.Resources.HWConfigResources.SerialPortDevicesText
            rs232Class.DeviceType = DeviceBase.HardwareDeviceTypeEnum.RS232
            rs232Class.DeviceTreeNodes = New ObjectModel.ObservableCollection(Of HWDeviceViewModel)(From dev In _Configuration.Devices
                                                                                                        Where dev.Type = DeviceBase.HardwareDeviceTypeEnum.RS232
                                                                                                        Select New HWDeviceViewModel(dev, _mainWindow, False))
            rs232Class.ViewModel = Me
            madeNodes.DeviceTreeNodes.Add(rs232Class)

            Dim vndClass As New DeviceClass()
            vndClass.Caption = My.Resources.HWConfigResources.VirtualNetworkDevicesText
            vndClass.DeviceType = DeviceBase.HardwareDeviceTypeEnum.VirtualNetwork
            vndClass.DeviceTreeNodes = New ObjectModel.ObservableCollection(Of HWDeviceViewModel)(From dev In _Configuration.Devices
                                                                                                        Where dev.Type = DeviceBase.HardwareDeviceTypeEnum.VirtualNetwork
                                                                                                        Select New HWDeviceViewModel(dev, _mainWindow, False))
            vndClass.ViewModel = Me
            madeNodes.DeviceTreeNodes.Add(vndClass)

            Dim aeqGpoClass As New DeviceClass()
            aeqGpoClass.Caption = My.Resources.HWConfigResources.ReceiveFromAEQVirtualGPOText
            aeqGpoClass.DeviceType = DeviceBase.HardwareDeviceTypeEnum.AeqReceiveGpo
            aeqGpoClass.DeviceTreeNodes = New ObjectModel.ObservableCollection(Of HWDeviceViewModel)(From dev In _Configuration.Devices
                                                                                                         Where dev.Type = DeviceBase.HardwareDeviceTypeEnum.AeqReceiveGpo
                                                                                                         Select New HWDeviceViewModel(dev, _mainWindow, False))
            aeqGpoClass.ViewModel = Me
            madeNodes.DeviceTreeNodes.Add(aeqGpoClass)

            Dim aeqGpiClass As New DeviceClass()
            aeqGpiClass.Caption = My.Resources.HWConfigResources.SendToAEQVirtualGPIText
            aeqGpiClass.DeviceType = DeviceBase.HardwareDeviceTypeEnum.AeqSendGpi
            aeqGpiClass.DeviceTreeNodes = New ObjectModel.ObservableCollection(Of HWDeviceViewModel)(From dev In _Configuration.Devices
                                                                                                        Where dev.Type = DeviceBase.HardwareDeviceTypeEnum.AeqSendGpi
                                                                                                        Select New HWDeviceViewModel(dev, _mainWindow, False))
            aeqGpiClass.ViewModel = Me
            madeNodes.DeviceTreeNodes.Add(aeqGpiClass)

            Dim xkeysClass As New DeviceClass()
            xkeysClass.Caption = My.Resources.HWConfigResources.XKeysDevicesText
            ' This folder's type value is Icon_XKeys (10), and its devices are those whose Type
            ' equals 10.
            xkeysClass.DeviceType = Icon_XKeys
            xkeysClass.DeviceTreeNodes = New ObjectModel.ObservableCollection(Of HWDeviceViewModel)(From dev In _Configuration.Devices
                                                                                                        Where dev.Type = Icon_XKeys
                                                                                                        Select New HWDeviceViewModel(dev, _mainWindow, False))
            xkeysClass.ViewModel = Me
            madeNodes.DeviceTreeNodes.Add(xkeysClass)

        Catch ex As Exception
            madeNodes.DeviceTreeNodes.Clear()
            Configuration = Nothing
            ReportError(My.Resources.HWConfigResources.ErrQueryingHardwareServiceText, ex, False)
        Finally
            DeviceTreeNodes = madeNodes.DeviceTreeNodes

            RaiseEvent GotHardware(Me, EventArgs.Empty)

            ExitMethod()
            IsBusy = False
        End Try
    End Sub
#End Region

#Region "Commands - Edit Line Change Script"
    Private _EditLineChangeScriptCommand As New DelegateCommand(AddressOf EditLineChangeScript)
    Public ReadOnly Property EditLineChangeScriptCommand As DelegateCommand
        Get
            EditLineChangeScriptCommand = _EditLineChangeScriptCommand
        End Get
    End Property

    ''' <summary>
    ''' The editor works on a copy of the script. Only an OK result writes it back through
    ''' AnyLineChangeScript, which also updates Configuration, and marks the configuration as
    ''' edited.
    ''' </summary>
    Private Sub EditLineChangeScript()
        Dim w As New MonacoEditorWindow(MonacoEditorWindow.ScriptTypeEnum.GlobalDeviceLineChanged, Nothing, Nothing) With {
            .Owner = _mainWindow
            }
        w.Script = AnyLineChangeScript
        If w.ShowDialog = True Then
            AnyLineChangeScript = w.Script
            BeenEdited = True
        End If
    End Sub

#End Region

#Region "Commands - Edit Startup Script"
    Private _EditStartupScriptCommand As New DelegateCommand(AddressOf EditStartupScript)
    Public ReadOnly Property EditStartupScriptCommand As DelegateCommand
        Get
            EditStartupScriptCommand = _EditStartupScriptCommand
        End Get
    End Property

    ''' <summary>
    ''' Same flow as EditLineChangeScript, for the startup script and the ServiceStartup editor
    ''' type.
    ''' </summary>
    Private Sub EditStartupScript()
        Dim w As New MonacoEditorWindow(MonacoEditorWindow.ScriptTypeEnum.ServiceStartup, Nothing, Nothing) With {
            .Owner = _mainWindow
            }
        w.Script = StartupScript
        If w.ShowDialog = True Then
            StartupScript = w.Script
            BeenEdited = True
        End If
    End Sub
#End Region

#Region "Command - Edit Command Terminators"
    Private _EditCommandTerminatorCommand As New DelegateCommand(AddressOf EditCommandTerminator)
    Public ReadOnly Property EditCommandTerminatorCommand As DelegateCommand
        Get
            EditCommandTerminatorCommand = _EditCommandTerminatorCommand
        End Get
    End Property

    ''' <summary>
    ''' Needs a selected device, because CurrentDevice is dereferenced before the type check.
    ''' Devices that are not virtual network devices are ignored, and the accepted text is stored in
    ''' the encoded form the window returns.
    ''' </summary>
    Private Sub EditCommandTerminator()
        Dim w As New VNDLineCommandWindow With {
            .Owner = _mainWindow
            }
        Dim vnd = TryCast(CurrentDevice.Device, VirtualNetworkDevice)
        If vnd IsNot Nothing Then
            w.EncodedText = vnd.Terminator
            w.AllowInsertEncoded = True
            If w.ShowDialog = True Then
                vnd.Terminator = w.EncodedText
            End If
        End If
    End Sub
#End Region

#Region "Command - Edit Connected Command"
    Private _EditConnectedCommandCommand As New DelegateCommand(AddressOf EditConnectedCommand)
    Public ReadOnly Property EditConnectedCommandCommand As DelegateCommand
        Get
            EditConnectedCommandCommand = _EditConnectedCommandCommand
        End Get
    End Property

    ''' <summary>
    ''' Same flow as EditCommandTerminator, for the command a virtual network device sends on
    ''' connect.
    ''' </summary>
    Private Sub EditConnectedCommand()
        Dim w As New VNDLineCommandWindow With {
            .Owner = _mainWindow
            }
        Dim vnd = TryCast(CurrentDevice.Device, VirtualNetworkDevice)
        If vnd IsNot Nothing Then
            w.EncodedText = vnd.OnConnectCommand
            w.AllowInsertEncoded = True
            If w.ShowDialog = True Then
                vnd.OnConnectCommand = w.EncodedText
            End If
        End If
    End Sub

#End Region

#Region "Command - Show Command Terminator Help"
    Private _ShowCommandTerminatorHelpCommand As New DelegateCommand(AddressOf ShowCommandTerminatorHelp)
    Public ReadOnly Property ShowCommandTerminatorHelpCommand As DelegateCommand
        Get
            ShowCommandTerminatorHelpCommand = _ShowCommandTerminatorHelpCommand
        End Get
    End Property

    ''' <summary>
    ''' Shows the user the percent codes that encoded command text uses: %0D for carriage return,
    ''' %0A for line feed and %22 for a double quote, with tabs aligning the columns.
    ''' </summary>
    Private Sub ShowCommandTerminatorHelp()
        Dim s1 = String.Format(My.Resources.HWConfigResources.ToEncodeLineFeedText, My.Resources.HWConfigResources.InsertEncodedTextText, vbLf)
        Dim s2 = GeneralResources.CarriageReturnText & String.Format(" (\r){0}%0D", vbTab) & Environment.NewLine
        Dim s3 = GeneralResources.LineFeedText & String.Format(" (\n){0}{1}%0A", vbTab, vbTab) & Environment.NewLine
        Dim s4 = GeneralResources.DoubleQuoteText & String.Format("{0}{1}%22", vbTab, vbTab) & Environment.NewLine
        System.Windows.Forms.MessageBox.Show(s1 & s2 & s3 & s4, My.Application.Info.Title, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
    End Sub
#End Region

#Region "Command - Copy Device Reference to Clipboard"
    Private _CopyDeviceReferenceCommand As New DelegateCommand(AddressOf CopyDeviceReference)
    Public ReadOnly Property CopyDeviceReferenceCommand As DelegateCommand
        Get
            CopyDeviceReferenceCommand = _CopyDeviceReferenceCommand
        End Get
    End Property

    ''' <summary>
    ''' Needs a selected device; the reference is copied to the clipboard as decimal text.
    ''' </summary>
    Private Sub CopyDeviceReference()
        Clipboard.SetText(CStr(CurrentDevice.Device.DeviceReference))
    End Sub
#End Region

#Region "Command - Open Configuration"
    Private _OpenConfigurationCommand As New DelegateCommand(AddressOf OpenConfiguration, AddressOf CanOpenConfiguration)
    Public ReadOnly Property OpenConfigurationCommand As DelegateCommand
        Get
            OpenConfigurationCommand = _OpenConfigurationCommand
        End Get
    End Property

    ''' <summary>
    ''' The configuration, patch bay and REST info commands all need an established monitoring
    ''' connection, and the ConnectionState setter re-queries them on each change.
    ''' </summary>
    Private Function CanOpenConfiguration() As Boolean
        CanOpenConfiguration = (ConnectionState = ConnectionStateEnum.Connected)
    End Function

    ''' <summary>
    ''' The window is created and the port re-read under the wait cursor, which is restored before
    ''' the modal dialog opens.
    ''' </summary>
    Private Sub OpenConfiguration()
        My.Application.AppMetrics.TrackEvent("ConfigurationButtonClicked")

        Dim ConfigWindow As ConfigurationWindow
        Using New WaitCursor
            ConfigWindow = New ConfigurationWindow(Me) With {
            .Owner = _mainWindow
            }
            ReadTCPPortFromConfigFile()
        End Using
        ConfigWindow.ShowDialog()
    End Sub

    ''' <summary>
    ''' Checks every device and throws on the first problem, with a message meant for display,
    ''' without changing anything; Refresh runs it before WriteConfiguration and stops on the
    ''' exception. Each device needs a description and each send device an address. Virtual network
    ''' devices need distinct ports and, in Single match mode, a {0} placeholder in both
    ''' expressions.
    ''' </summary>
    Public Sub Validate()
        For Each dev As DeviceBase In Configuration.Devices
            If String.IsNullOrWhiteSpace(dev.Description) Then
                Throw New Exception(String.Format(My.Resources.HWConfigResources.ErrDeviceDescriptionRequiredText, dev.Type, ToInvariantString(dev.DeviceReference)))
            End If

            Select Case dev.Type
                Case DeviceBase.HardwareDeviceTypeEnum.AeqSendGpi
                    Dim vnd As SendAEQVirtualGPI = dev
                    If String.IsNullOrWhiteSpace(vnd.IPAddress) Then
                        Throw New Exception($"No IP Address/Name specified for Send To AEQ Device '{vnd.Description}'.")
                    End If
                Case DeviceBase.HardwareDeviceTypeEnum.VirtualNetwork
                    Dim vnd As VirtualNetworkDevice = dev
                    ' A device that listens on both TCP and UDP may not use the same number for
                    ' both, as TCP 10000 with UDP 10000.
                    If vnd.TcpListenEnabled AndAlso vnd.UdpListenEnabled AndAlso vnd.TcpListenPort = vnd.UdpListenPort Then
                        Throw New Exception(My.Resources.HWConfigResources.ErrTCPandUDPportsTheSameText)
                    End If

                    ' Uniqueness is checked against other enabled virtual network devices only,
                    ' and a device with the same DeviceHandle counts as itself. The device under
                    ' check is tested whatever its own availability: two devices on TCP 10000 fail
                    ' when at least one is enabled, and pass only when both are Disabled.
                    Dim allVnds = From d In Configuration.Devices
                                  Where d IsNot Nothing AndAlso
                                      d.Type = DeviceBase.HardwareDeviceTypeEnum.VirtualNetwork AndAlso
                                      d.Availability = DeviceBase.AvailabilityEnum.Enabled AndAlso
                                      d.DeviceHandle <> vnd.DeviceHandle

                    ' Check TCP and UDP ports are unique
                    If allVnds.Any Then
                        If vnd.TcpListenEnabled Then
                            For Each otherVnd As VirtualNetworkDevice In allVnds
                                If otherVnd.TcpListenEnabled AndAlso otherVnd.TcpListenPort = vnd.TcpListenPort Then
                                    Throw New Exception(String.Format(My.Resources.HWConfigResources.ErrTcpPortsNotUniqueText, vnd.TcpListenPort, vnd.Description, otherVnd.Description))
                                End If
                            Next
                        End If

                        If vnd.UdpListenEnabled Then
                            For Each otherVnd As VirtualNetworkDevice In allVnds
                                If otherVnd.UdpListenEnabled AndAlso otherVnd.UdpListenPort = vnd.UdpListenPort Then
                                    Throw New Exception(String.Format(My.Resources.HWConfigResources.ErrUdpPortsNotUniqueText, vnd.UdpListenPort, vnd.Description, otherVnd.Description))
                                End If
                            Next
                        End If
                    End If

                    ' In Single match mode the on and off expressions must each contain {0}.
                    If vnd.StringMatchMode = VirtualNetworkDevice.StringMatchEnum.Single Then
                        If Not vnd.OnExpression.Contains("{0}") Then
                            Throw New Exception(My.Resources.HWConfigResources.ErrLineOnHasNoPlaceHolderText)
                        End If

                        If Not vnd.OffExpression.Contains("{0}") Then
                            Throw New Exception(My.Resources.HWConfigResources.ErrLineOffHasNoPlaceHolderText)
                        End If
                    End If
                ' These types have no checks beyond the description.
                Case DeviceBase.HardwareDeviceTypeEnum.Joystick
                Case DeviceBase.HardwareDeviceTypeEnum.AdvantechDAQNavi
                Case DeviceBase.HardwareDeviceTypeEnum.RS232
                Case Icon_XKeys
            End Select
        Next

    End Sub

    ''' <summary>
    ''' Sends the whole configuration to the service. Any return code other than OK becomes an
    ''' exception whose message is the code's text.
    ''' </summary>
    Public Sub WriteConfiguration()
        Dim response = _HardwareServer.SetHardwareConfig(_Configuration)
        If response <> HardwareReturnCodeEnum.OK Then
            Throw New Exception($"{response}")
        End If
    End Sub
#End Region


#Region "Command - Open Patch Bay"
    Private _OpenPatchBayCommand As New DelegateCommand(AddressOf OpenPatchBay, AddressOf CanOpenPatchBay)
    Public ReadOnly Property OpenPatchBayCommand As DelegateCommand
        Get
            OpenPatchBayCommand = _OpenPatchBayCommand
        End Get
    End Property

    Private Function CanOpenPatchBay() As Boolean
        CanOpenPatchBay = (ConnectionState = ConnectionStateEnum.Connected)
    End Function

    ''' <summary>
    ''' Builds the patch bay view model and window under the wait cursor, handing this view model to
    ''' both, then shows the window modally with the main window's icon.
    ''' </summary>
    Private Sub OpenPatchBay()
        My.Application.AppMetrics.TrackEvent("PatchBayButtonClicked")

        Dim PatchBay As PatchBayWindow
        Using New WaitCursor
            Dim pbvm As New PatchBayViewModel(Me, _mainWindow)
            PatchBay = New PatchBayWindow(pbvm, Me) With {
                .Owner = _mainWindow,
                .Icon = _mainWindow.Icon
                }
        End Using
        PatchBay.ShowDialog()
    End Sub
#End Region

#Region "Command - Display OpenApi/REST info page"

    Private _DisplayOpenApiRestInfoCommand As New DelegateCommand(AddressOf DisplayOpenApiRestInfo, AddressOf CanDisplayOpenApiRestInfo)
    Public ReadOnly Property DisplayOpenApiRestInfoCommand As DelegateCommand
        Get
            DisplayOpenApiRestInfoCommand = _DisplayOpenApiRestInfoCommand
        End Get
    End Property

    Private Function CanDisplayOpenApiRestInfo() As Boolean
        CanDisplayOpenApiRestInfo = (ConnectionState = ConnectionStateEnum.Connected)
    End Function

    Private Sub DisplayOpenApiRestInfo()
        Try
            Process.Start(modHardware.GetServiceAddressv6("127.0.0.1", HardwareShared.DefaultHttpPort, False) & "/swagger/ui/index")
        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Command - Refresh"
    Private _RefreshCommand As New DelegateCommand(AddressOf Refresh, AddressOf CanRefresh)
    Public ReadOnly Property RefreshCommand As DelegateCommand
        Get
            RefreshCommand = _RefreshCommand
        End Get
    End Property

    Private Function CanRefresh() As Boolean
        CanRefresh = True
    End Function

    ''' <summary>
    ''' Re-queries the server's hardware, as the Windows Forms dialog's Refresh does: edits are
    ''' first offered for saving (Yes saves and refreshes only if the save works, No drops them,
    ''' Cancel stays).
    ''' </summary>
    Private Sub Refresh()
        If BeenEdited Then
            Select Case MessageBox.Show("The configuration has been modified.  Do you want to save your changes before re-querying the server's hardware?",
                                        GetApplicationTitle(), MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                Case MessageBoxResult.Yes
                    Try
                        ' Validate runs first, so an invalid configuration is reported, nothing is
                        ' sent, and the refresh is abandoned.
                        Validate()
                        WriteConfiguration()
                    Catch ex As Exception
                        ReportError(My.Resources.HWConfigResources.ErrSavingHardwareConfigText, ex, False)
                        Return
                    End Try
                Case MessageBoxResult.Cancel
                    Return
            End Select
        End If
        ' QueryHardware reports its own errors, so BeenEdited is cleared even when the query fails
        ' and the tree comes back empty.
        QueryHardware()
        BeenEdited = False
    End Sub
#End Region

#Region "Command - Load Preset"
    Private _LoadPresetCommand As New DelegateCommand(AddressOf LoadPreset, AddressOf CanLoadPreset)
    Public ReadOnly Property LoadPresetCommand As DelegateCommand
        Get
            LoadPresetCommand = _LoadPresetCommand
        End Get
    End Property

    ''' <summary>
    ''' Loading and saving a preset both need a selected device; the CurrentDevice setter re-queries
    ''' both commands.
    ''' </summary>
    Private Function CanLoadPreset() As Boolean
        CanLoadPreset = (CurrentDevice IsNot Nothing)
    End Function

    ''' <summary>
    ''' Reads an .hwp preset into the selected device. A v6 or v5 root is accepted, and its
    ''' deviceType must name the device's own type. The device is then reset, its lines are matched
    ''' by index, and the extra parameters are handed to the device.
    ''' </summary>
    Private Sub LoadPreset()
        Dim FileName = ""
        Dim ofd = New Microsoft.Win32.OpenFileDialog()
        ofd.Filter = "Hardware Device Preset Files (*.hwp)|*.hwp|All Files (*.*)|*.*"
        ofd.FilterIndex = 1
        ofd.FileName = "*.hwp"
        ofd.Title = My.Resources.HWConfigResources.SelectPresetFileText
        ofd.CheckFileExists = True
        ofd.CheckPathExists = True
        ofd.Multiselect = False
        ofd.AddExtension = True
        ofd.DefaultExt = ".hwp"

        If ofd.ShowDialog(_mainWindow) <> True Then Exit Sub

        FileName = ofd.FileName

        ' The JSON snapshot and the runtime type are taken before anything changes, so the catch
        ' block can rebuild an object of the same concrete class.
        Dim dataString = Newtonsoft.Json.JsonConvert.SerializeObject(CurrentDevice.Device)

        Dim type = CurrentDevice.Device.GetType

        ' An exception in the load, including a wrong device type, puts the device back as it was,
        ' in the configuration too, and is shown. BeenEdited is set only when the whole preset has
        ' been read.
        Try
            Dim doc = XDocument.Load(FileName)

            Dim deviceElement = If(doc.Element("galdeLio.HardwareService6")?.
                Element("devicePreset"),
                doc.Element("galdeLio.HardwareService5")?.
                    Element("devicePreset"))

            If deviceElement Is Nothing Then
                Throw New InvalidOperationException(My.Resources.HWConfigResources.PresetFileIsMalformedText)
            End If

            ' deviceType holds the enum member name, as SavePreset writes it. A missing attribute
            ' throws and is handled like any other load error.
            Dim deviceTypeName As HardwareDeviceTypeEnum = Nothing
            If Not [Enum].TryParse(deviceElement.Attribute("deviceType").Value, deviceTypeName) Then
                Throw New InvalidOperationException(My.Resources.HWConfigResources.PresetFileDeviceTypeUnrecognisedText)
            End If

            If deviceTypeName <> CurrentDevice.Device.Type Then
                Throw New InvalidOperationException(My.Resources.HWConfigResources.PresetFileWrongDeviceTypeText)
            End If

            ' Reset its handle and pos
            CurrentDevice.Device.Reset()

            ' Read the lines
            Dim hardwareLines = deviceElement.Element("hardwareLines")
            ' Lines absent from the file keep what Reset gave them, and a file without
            ' hardwareLines throws and restores the device. A lineType that fails to parse becomes
            ' 0, since TryParse writes its default and VB copies the ByRef property back. A
            ' missing colour gives 0, any non-zero activeLow means True, a missing description
            ' keeps the current one, and a missing script clears it.
            For Each l In CurrentDevice.Device.Lines
                Dim matchingLine = (From hardwareLine In hardwareLines.Elements("hardwareLine")
                                    Where hardwareLine.Element("lineIndex").Value = l.LineIndex).FirstOrDefault
                If matchingLine IsNot Nothing Then
                    ' We found a matching line, so can import its info
                    [Enum].TryParse(matchingLine.Element("lineType").Value, l.LineType)
                    l.Color = CInt(Val(matchingLine.Element("colour")?.Value))
                    l.ActiveLow = Val(matchingLine.Element("activeLow")?.Value) <> False
                    l.Description = If(matchingLine.Element("description")?.Value, l.Description)
                    l.Script = matchingLine.Element("script")?.Value
                End If
            Next

            CurrentDevice.Device.SetAdditionalParametersXml(deviceElement.Element("additionalParameters"))

            ' Update control status
            BeenEdited = True
        Catch ex As Exception
            ' The restored copy replaces the modified device both in Configuration.Devices, at the
            ' same index, and in the view model, so the tree and the configuration hold one object
            ' again.
            Dim restored = CType(Newtonsoft.Json.JsonConvert.DeserializeObject(dataString, type), DeviceBase)
            _Configuration.Devices(_Configuration.Devices.IndexOf(CurrentDevice.Device)) = restored
            CurrentDevice.Device = restored
            ReportError(My.Resources.HWConfigResources.ErrLoadingThePresetFileText, ex, False)
        End Try
    End Sub
#End Region

#Region "Command - Save Preset"
    Private _SavePresetCommand As New DelegateCommand(AddressOf SavePreset, AddressOf CanSavePreset)
    Public ReadOnly Property SavePresetCommand As DelegateCommand
        Get
            SavePresetCommand = _SavePresetCommand
        End Get
    End Property

    Private Function CanSavePreset() As Boolean
        CanSavePreset = (CurrentDevice IsNot Nothing)
    End Function

    ''' <summary>
    ''' Writes the selected device as an .hwp file under a v6 root, in the layout that LoadPreset
    ''' reads, suggesting the sanitised description as the file name. Both success and failure are
    ''' reported in a message box.
    ''' </summary>
    Private Sub SavePreset()
        Dim FileName = ""
        Dim sfd = New Microsoft.Win32.SaveFileDialog()
        sfd.Filter = "Hardware Device Preset Files (*.hwp)|*.hwp|All Files (*.*)|*.*"
        sfd.FilterIndex = 1
        sfd.FileName = $"{SanitiseString(CurrentDevice.Device.Description)}.hwp"
        sfd.Title = My.Resources.HWConfigResources.SavePresetFileText
        sfd.CheckPathExists = True
        sfd.AddExtension = True
        sfd.DefaultExt = ".hwp"

        If sfd.ShowDialog(_mainWindow) <> True Then Exit Sub

        FileName = sfd.FileName

        Try
            ' XElement.ToString leaves out an XML declaration, so the UTF-8 declaration is
            ' prefixed by hand.
            Dim encoding = "<?xml version=""1.0"" encoding=""UTF-8"" ?>"
            Dim rootElement = New XElement("galdeLio.HardwareService6")
            rootElement.Add("")

            Dim deviceElement = New XElement("devicePreset")
            deviceElement.Add("")

            ' The enum is written by its member name, which is what LoadPreset's Enum.TryParse
            ' expects.
            deviceElement.Add(New XAttribute("deviceType", CurrentDevice.Device.Type))
            rootElement.Add(deviceElement)


            ' Now save the hardware line settings
            Dim hardwareLines = New XElement("hardwareLines")
            hardwareLines.Add("")
            deviceElement.Add(hardwareLines)

            For Each l In CurrentDevice.Device.Lines
                ' Lines whose LineType is 0 are left out of the file, so loading this preset
                ' leaves those lines as Reset sets them.
                If l.LineType = 0 Then Continue For

                Dim hardwareLine = New XElement("hardwareLine")
                hardwareLine.Add("")

                hardwareLine.Add(New XElement("lineIndex", l.LineIndex))
                hardwareLine.Add(New XElement("lineType", l.LineType))
                hardwareLine.Add(New XElement("colour", l.Color))
                hardwareLine.Add(New XElement("activeLow", Val(l.ActiveLow)))
                Dim lineDescription = New XElement("description")
                lineDescription.Add("")
                ' The description and the script go into CDATA sections, so markup characters in
                ' them are kept as written.
                lineDescription.Add(New XCData(l.Description))
                hardwareLine.Add(lineDescription)
                ' Nothing > "" is False under VB string comparison, so a missing or empty script
                ' writes no script element.
                If l?.Script > "" Then
                    Dim lineScript = New XElement("script")
                    lineScript.Add("")
                    lineScript.Add(New XCData(l.Script))
                    hardwareLine.Add(lineScript)
                End If

                hardwareLines.Add(hardwareLine)
            Next

            deviceElement.Add(CurrentDevice.Device.GetAdditionalParametersXml)
            File.WriteAllText(FileName, encoding & rootElement.ToString)

            MessageBox.Show(String.Format(My.Resources.HWConfigResources.YourProfileHasBeenExportedToMessageText, FileName), GetApplicationTitle, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            ReportError(My.Resources.HWConfigResources.ErrSavingThePresetFileText, ex, False)
        End Try
    End Sub
#End Region

#Region "Command - Start Service"
    Private _StartServiceCommand As New DelegateCommand(AddressOf StartService, AddressOf CanStartService)
    Public ReadOnly Property StartServiceCommand As DelegateCommand
        Get
            StartServiceCommand = _StartServiceCommand
        End Get
    End Property

    ''' <summary>
    ''' Start is allowed whenever the controller reports anything but Running, since pending states
    ''' also map to Stopped; stop is allowed only while Running.
    ''' </summary>
    Private Function CanStartService() As Boolean
        CanStartService = (Not IgnoreService AndAlso ServiceState = ServiceStateEnum.Stopped)
    End Function

    ''' <summary>
    ''' The service starts with /PROFILE= and the profile name as its only argument, as
    ''' /PROFILE=profile1, so it runs the profile this window shows. On failure, the wait cursor
    ''' override is dropped before the error dialog appears.
    ''' </summary>
    Private Sub StartService()
        If IgnoreService Then
                MessageBox.Show(My.Resources.HWConfigResources.ServiceCannotStartWithIgnoreServiceCommandLineText, My.Application.Info.Title, MessageBoxButton.OK)
                Exit Sub
        End If

        My.Application.AppMetrics.TrackEvent("StartServiceButtonClicked")
        If ProfileName.Trim.Length = 0 Then
            MsgBox(GeneralResources.MustSpecifyProfileText, MsgBoxStyle.Exclamation, My.Application.Info.Title)
            Exit Sub
        End If
        Using wc As New WaitCursor
            Try
                ServiceController.Start({"/PROFILE=" & ProfileName})
            Catch ex As Exception
                wc.DisableCursorOverride = True
                ReportError(My.Resources.HWConfigResources.ErrStartingHardwareServiceText, ex, False, True)
            End Try
        End Using
    End Sub
#End Region

#Region "Command - Stop Service"
    Private _StopServiceCommand As New DelegateCommand(AddressOf StopService, AddressOf CanStopService)
    Public ReadOnly Property StopServiceCommand As DelegateCommand
        Get
            StopServiceCommand = _StopServiceCommand
        End Get
    End Property

    Private Function CanStopService() As Boolean
        CanStopService = (Not IgnoreService AndAlso ServiceState = ServiceStateEnum.Running)
    End Function

    ''' <summary>
    ''' Same guard and error handling as StartService, with Stop in place of Start.
    ''' </summary>
    Private Sub StopService()
        If IgnoreService Then
                MessageBox.Show(My.Resources.HWConfigResources.ServiceCannotStartWithIgnoreServiceCommandLineText, My.Application.Info.Title, MessageBoxButton.OK)
                Exit Sub
        End If

        My.Application.AppMetrics.TrackEvent("StopServiceButtonClicked")
        Using wc As New WaitCursor
            Try
                ServiceController.Stop()
            Catch ex As Exception
                wc.DisableCursorOverride = True
                ReportError(My.Resources.HWConfigResources.ErrStoppingHardwareServiceText, ex, False, True)
            End Try
        End Using
    End Sub
#End Region

#Region "Command - Check for updates"
    Private _CheckForUpdatesCommand As New DelegateCommand(AddressOf CheckForUpdates, AddressOf CanCheckForUpdates)

    Public ReadOnly Property CheckForUpdatesCommand As DelegateCommand
        Get
            Return _CheckForUpdatesCommand
        End Get
    End Property
    Private Function CanCheckForUpdates() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Asks the application's update handler for a check that the user requested.
    ''' </summary>
    Private Sub CheckForUpdates()
        My.Application.SparkleHandler.CheckForUpdatesAtUserRequest(True)
    End Sub

#End Region

#Region "Command - Show About Info"
    Private _ShowAboutInfoCommand As New DelegateCommand(AddressOf ShowAboutInfo)
    Public ReadOnly Property ShowAboutInfoCommand As DelegateCommand
        Get
            ShowAboutInfoCommand = _ShowAboutInfoCommand
        End Get
    End Property

    Private Sub ShowAboutInfo()
        With New HWMonitor6.AboutDialog With {.Owner = _mainWindow}
            .ShowDialog()
        End With
    End Sub
#End Region

#Region "Command - Add Device"
    ''' <summary>
    ''' Takes a nullable device type. Nothing, or a type without a Case in AddDevice, adds no
    ''' device.
    ''' </summary>
    Private _AddDeviceCommand As New DelegateCommand(Of DeviceBase.HardwareDeviceTypeEnum?)(AddressOf AddDevice, AddressOf CanAddDevice)

    Public ReadOnly Property AddDeviceCommand As DelegateCommand(Of DeviceBase.HardwareDeviceTypeEnum?)
        Get
            Return _AddDeviceCommand
        End Get
    End Property

    Private Function CanAddDevice() As Boolean
        Return True
    End Function

    Private Sub AddDevice(deviceType As DeviceBase.HardwareDeviceTypeEnum?)
        Dim tmp As DeviceBase = Nothing

        Select Case deviceType
            Case DeviceBase.HardwareDeviceTypeEnum.KMTronic : tmp = GetNewKMTronicDevice()
            Case DeviceBase.HardwareDeviceTypeEnum.RS232 : tmp = GetNewRS232Device()
            Case DeviceBase.HardwareDeviceTypeEnum.VirtualNetwork : tmp = GetNewVirtualNetworkDevice()
            Case DeviceBase.HardwareDeviceTypeEnum.AeqReceiveGpo : tmp = GetNewAeqReceiveDevice()
            Case DeviceBase.HardwareDeviceTypeEnum.AeqSendGpi : tmp = GetNewAeqSendDevice()
        End Select

        If tmp IsNot Nothing Then
            tmp.Availability = DeviceBase.AvailabilityEnum.Enabled

            Dim newNode = New HWDeviceViewModel(tmp, _mainWindow, True)

            ' The folder is looked up by DeviceType and IsFolder among the nodes that
            ' QueryHardware built, so the tree must be loaded first. The view model joins the
            ' folder before the device joins Configuration.Devices.
            Dim parent = DeviceTreeNodes.Where(Function(node) node.DeviceType = deviceType AndAlso node.IsFolder).FirstOrDefault

            parent.DeviceTreeNodes.Add(newNode)
            _Configuration.Devices.Add(tmp)

            ' CurrentDevice is set first, so the SelectedNode setter's own CurrentDevice
            ' assignment finds an equal value and does nothing, while the setter still updates the
            ' selection and clears the root flag.
            CurrentDevice = newNode
            SelectedNode = CurrentDevice
            BeenEdited = True
        End If
    End Sub


    ''' <summary>
    ''' The handle is one above the highest handle of this type: existing handles 3 and 7 give 8,
    ''' and none gives 1. The reference starts at base index minus one, so the first device gets the
    ''' base index and later ones the highest reference plus one. The name number is reference minus
    ''' base plus one, so reference base+2 is named with 3.
    ''' </summary>
    Private Function GetNewKMTronicDevice() As KMTronicDevice
        Dim devPrefix = "KMTronic Relay Device "
        Dim tmp As New KMTronicDevice

        ' Find a suitable new KMTronic device name, Com Port, device reference
        Dim kmTronicRelayDevices = _Configuration.Devices.Where(Function(d) d IsNot Nothing AndAlso
                                                               d.Type = DeviceBase.HardwareDeviceTypeEnum.KMTronic)

        Dim maxHandle As Long = 0
        For Each Device As DeviceBase In _Configuration.Devices.Where(Function(d) d.Type = DeviceBase.HardwareDeviceTypeEnum.KMTronic)
            If Device.DeviceHandle > maxHandle Then
                maxHandle = Device.DeviceHandle
            End If
        Next
        tmp.DeviceHandle = maxHandle + 1

        Dim highestReference = DeviceBase.DeviceBaseIndexKMTronic - 1
        For Each existing In _Configuration.Devices.Where(Function(device) device IsNot Nothing AndAlso
                                                            device.Type = DeviceBase.HardwareDeviceTypeEnum.KMTronic)
            If existing.DeviceReference > highestReference Then
                highestReference = existing.DeviceReference
            End If

            Dim dev = CType(existing, KMTronicDevice)
        Next

        Dim rnewDevice = CType(tmp, KMTronicDevice)
        rnewDevice.DeviceReference = highestReference + 1

        devPrefix &= CStr(rnewDevice.DeviceReference - DeviceBase.DeviceBaseIndexKMTronic + 1)
        tmp.Description = devPrefix
        tmp.Modified = True
        tmp.Availability = DeviceBase.AvailabilityEnum.Enabled
        Return tmp

    End Function

    ''' <summary>
    ''' Same handle, reference and name numbering as the factory above, using the serial device base
    ''' index.
    ''' </summary>
    Private Function GetNewRS232Device() As RS232Device
        Dim devPrefix = "Serial Port Device "
        Dim tmp As New RS232Device()

        ' Find a suitable new serial port device name, Com Port, device reference
        Dim RsDevices = _Configuration.Devices.Where(Function(d) d IsNot Nothing AndAlso
                                                               d.Type = DeviceBase.HardwareDeviceTypeEnum.RS232)

        Dim maxHandle As Long = 0
        For Each Device As DeviceBase In _Configuration.Devices.Where(Function(d) d.Type = DeviceBase.HardwareDeviceTypeEnum.RS232)
            If Device.DeviceHandle > maxHandle Then
                maxHandle = Device.DeviceHandle
            End If
        Next
        tmp.DeviceHandle = maxHandle + 1

        Dim highestReference = DeviceBase.DeviceBaseIndexRS232 - 1
        For Each existing In _Configuration.Devices.Where(Function(device) device IsNot Nothing AndAlso
                                                            device.Type = DeviceBase.HardwareDeviceTypeEnum.RS232)
            If existing.DeviceReference > highestReference Then
                highestReference = existing.DeviceReference
            End If

            Dim dev = CType(existing, RS232Device)
        Next

        Dim rnewDevice = CType(tmp, RS232Device)
        rnewDevice.DeviceReference = highestReference + 1

        devPrefix &= CStr(rnewDevice.DeviceReference - DeviceBase.DeviceBaseIndexRS232 + 1)
        tmp.Description = devPrefix
        tmp.Modified = True
        tmp.Availability = DeviceBase.AvailabilityEnum.Enabled
        Return tmp

    End Function

    ''' <summary>
    ''' Same handle, reference and name numbering as the factories above. The TCP port is one above
    ''' the highest TCP port among devices that listen on TCP, with 9999 as the floor: no such
    ''' device gives 10000, and an existing 10005 gives 10006. Ports of devices with TCP listening
    ''' off are not considered.
    ''' </summary>
    Private Function GetNewVirtualNetworkDevice() As VirtualNetworkDevice
        Dim devPrefix = "Virtual Network Device "
        Dim tmp As New VirtualNetworkDevice

        ' Find a suitable new virtual network device name, ports, device reference
        Dim vndDevices = _Configuration.Devices.Where(Function(d) d IsNot Nothing AndAlso
                                                               d.Type = DeviceBase.HardwareDeviceTypeEnum.VirtualNetwork)

        Dim maxHandle As Long = 0
        For Each Device As DeviceBase In _Configuration.Devices.Where(Function(d) d.Type = DeviceBase.HardwareDeviceTypeEnum.VirtualNetwork)
            If Device.DeviceHandle > maxHandle Then
                maxHandle = Device.DeviceHandle
            End If
        Next
        tmp.DeviceHandle = maxHandle + 1

        Dim nextTcpListenPort = 9999
        Dim nextUdpListenPort = 19999
        Dim highestReference = DeviceBase.DeviceBaseIndexVirtualNetwork - 1
        For Each Device In _Configuration.Devices
            If Device.Type = DeviceBase.HardwareDeviceTypeEnum.VirtualNetwork Then
                If Device.DeviceReference > highestReference Then highestReference = Device.DeviceReference

                Dim dev = CType(Device, VirtualNetworkDevice)
                If dev.TcpListenEnabled AndAlso dev.TcpListenPort > nextTcpListenPort Then nextTcpListenPort = dev.TcpListenPort
                If dev.UdpListenEnabled AndAlso dev.UdpListenPort > nextUdpListenPort Then nextUdpListenPort = dev.UdpListenPort
            End If
        Next

        Dim rnewDevice = CType(tmp, VirtualNetworkDevice)
        rnewDevice.TcpListenEnabled = True
        rnewDevice.TcpListenPort = nextTcpListenPort + 1

        rnewDevice.DeviceReference = highestReference + 1

        devPrefix &= CStr(rnewDevice.DeviceReference - DeviceBase.DeviceBaseIndexVirtualNetwork + 1)
        tmp.Description = devPrefix
        tmp.Modified = True
        tmp.Availability = DeviceBase.AvailabilityEnum.Enabled
        Return tmp

    End Function

    ''' <summary>
    ''' Only one receive device of this type is allowed. A second request shows a message and
    ''' returns Nothing, which AddDevice treats as nothing to add; the single device always takes
    ''' the base reference and a name ending in 1.
    ''' </summary>
    Private Function GetNewAeqReceiveDevice() As ReceiveAEQVirtualGPO
        Dim tmp As New ReceiveAEQVirtualGPO()

        ' Find a suitable new device name
        Dim aeqGpoDevices = _Configuration.Devices.Where(Function(d) d IsNot Nothing AndAlso
                                                         d.Type = DeviceBase.HardwareDeviceTypeEnum.AeqReceiveGpo)

        If aeqGpoDevices IsNot Nothing AndAlso aeqGpoDevices.Count > 0 Then
            MsgBox(My.Resources.HWConfigResources.ErrOnlyOneAeqGpoAllowedText, MsgBoxStyle.Exclamation, My.Application.Info.Title)
            Return Nothing
        End If

        tmp.DeviceReference = DeviceBase.DeviceBaseIndexAeqGpo
        tmp.Description = "Receive From AEQ Virtual GPO 1"

        tmp.Modified = True
        tmp.Availability = DeviceBase.AvailabilityEnum.Enabled
        Return tmp
    End Function

    Private Function GetNewAeqSendDevice() As SendAEQVirtualGPI
        Dim tmp As New SendAEQVirtualGPI()

        ' Find a suitable new device name
        Dim aeqGpiDevices = _Configuration.Devices.Where(Function(d) d IsNot Nothing AndAlso
                                                         d.Type = DeviceBase.HardwareDeviceTypeEnum.AeqSendGpi)

        ' As in AddNewDevice: the reference is one above the highest AEQ send reference, or 900
        ' for the first, and the name number is the count plus one.
        Dim existingVnds = aeqGpiDevices.Count
        ' For example, with references 900 and 902 present, the new device gets 903 and is named
        ' with 3 (a count of 2, plus 1).
        Dim proposedReference = If(existingVnds = 0, DeviceBase.DeviceBaseIndexAeqGpi, aeqGpiDevices.Max(Function(d) d.DeviceReference) + 1)

        tmp.DeviceReference = proposedReference
        tmp.Description = "Send To AEQ Virtual GPI " & ToInvariantString(existingVnds + 1)
        tmp.Modified = True
        tmp.Availability = DeviceBase.AvailabilityEnum.Enabled
        Return tmp

    End Function
#End Region

#Region "Command - Delete Device"
    Private _DeleteDeviceCommand As New DelegateCommand(AddressOf DeleteDevice, AddressOf CanDeleteDevice)
    Public ReadOnly Property DeleteDeviceCommand As DelegateCommand
        Get
            Return _DeleteDeviceCommand
        End Get
    End Property

    ''' <summary>
    ''' Deletion is offered for the listed types and for the Icon_XKeys value; Joystick and every
    ''' other type return False.
    ''' </summary>
    Private Function CanDeleteDevice() As Boolean
        If CurrentDevice Is Nothing Then Return False

        Select Case CurrentDevice.Device.Type
            Case DeviceBase.HardwareDeviceTypeEnum.AdvantechDAQNavi : Return True
            Case DeviceBase.HardwareDeviceTypeEnum.BmcmUsbPio : Return True
            Case DeviceBase.HardwareDeviceTypeEnum.KMTronic : Return True
            Case DeviceBase.HardwareDeviceTypeEnum.RS232 : Return True
            Case DeviceBase.HardwareDeviceTypeEnum.VirtualNetwork : Return True
            Case DeviceBase.HardwareDeviceTypeEnum.AeqReceiveGpo : Return True
            Case DeviceBase.HardwareDeviceTypeEnum.AeqSendGpi : Return True
            Case Icon_XKeys : Return True
        End Select

        Return False
    End Function

    ''' <summary>
    ''' After the user confirms, the view model leaves its folder and the device leaves
    ''' Configuration.Devices. CurrentDevice stays set until the last step, when selecting the
    ''' folder clears it through the SelectedNode setter, because a folder is neither the root item
    ''' nor a device view model.
    ''' </summary>
    Private Sub DeleteDevice()
        Dim message = String.Format(My.Resources.HWConfigResources.DeleteDevicePromptText, CurrentDevice.Device.Description)
        If MessageBox.Show(message, GetApplicationTitle, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            Dim parent = DeviceTreeNodes.Where(Function(node) node.DeviceType = CurrentDevice.DeviceType AndAlso node.IsFolder).FirstOrDefault

            parent.DeviceTreeNodes.Remove(CurrentDevice)
            _Configuration.Devices.Remove(CurrentDevice.Device)

            SelectedNode = parent
            BeenEdited = True
        End If
    End Sub
#End Region

#Region "Timer - Check Status"
    ''' <summary>
    ''' CheckStatus catches its own exceptions, so the timer is always restarted.
    ''' </summary>
    Private Sub _Timer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles _Timer.Elapsed
        _Timer.Stop()
        CheckStatus()
        _Timer.Start()
    End Sub

    ''' <summary>
    ''' One step of the status loop per tick: refresh the service status unless it is ignored, then
    ''' act on the connection state.
    ''' </summary>
    Private Sub CheckStatus()
        Try
            If Not IgnoreService Then GetWindowsServiceStatus()

            Select Case ConnectionState
                Case ConnectionStateEnum.Connected
                    ' Pings at most once every ten seconds. With the last ping at time t, a tick
                    ' at t+9 s does nothing and the first tick after t+10 s pings. The stamp is
                    ' taken before the ping is sent.
                    If DateTime.Compare(_LastPingUtc + TimeSpan.FromSeconds(10), DateTime.UtcNow) < 0 Then
                        _LastPingUtc = DateTime.UtcNow

                        ' Send a ping to make sure the connection is still active. Ping answers
                        ' False when it fails.
                        If Not _Connection.Ping() Then ConnectionState = ConnectionStateEnum.Disconnected
                    End If
                Case ConnectionStateEnum.Disconnected

                    ' Disconnected from the service, probably because we were connected too soon after the service
                    ' started - we need to completely rebuild the connection before trying to reconnect
                    ConnectionState = ConnectionStateEnum.Connecting

                Case ConnectionStateEnum.Connecting
                    ' Each Connecting tick builds a fresh Connection and tries it once. The state
                    ' stays Connecting, and the attempt repeats every tick, until the Connected
                    ' event sets Connected.
                    _Connection = New Connection("HWConfig6")
                    _Connection.Server.Address = "localhost"
                    _Connection.Server.Port = _ServiceTcpPort
                    ' As in OpenServerConnection, so live line states go on after a reconnect.
                    If _Connection.Connect() = HardwareReturnCodeEnum.OK Then _Connection.SubscribeToMonitoring()
            End Select
        Catch ex As Exception
            ' Errors are recorded and the loop carries on at the next tick.
            AppendException2(ex)
        End Try
    End Sub

#End Region

End Class
End Namespace
