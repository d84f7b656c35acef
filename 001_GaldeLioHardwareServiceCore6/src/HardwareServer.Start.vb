Imports System.Net
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher
Imports System.Threading

Partial Public NotInheritable Class HardwareServer

    ''' <summary>
    ''' Starts the server for a profile, the reverse of StopServer: reads the profile's
    ''' HardwareService6.xml (creating the default one when there is none), opens the enabled
    ''' devices, starts the update loop, the net.tcp endpoint and both HTTP listeners.
    ''' </summary>
    Public Function StartServer(profileName As String) As Boolean
        EnterMethod()

        _ProfileName = profileName
        _LogDir = IO.Path.Combine(GetLocalFilesDirectory(profileName), HardwareShared.HW_CONFIG_DIR_NAME_V6, "Logs")
        _LogFileAgeDays = 30
        _StartTimeUtc = Date.UtcNow
        MetricsWatcher = New Metrics.ObjectWatcher(Me)
        _DaqEnabled = DaqTester.IsDaqAvailable
        HWScriptingHelper2.AddHardwareScriptTypes()

        If Not ReadConfiguration(profileName) AndAlso _Config Is Nothing Then
            Console.WriteLine($"Could not read the configuration of profile '{profileName}'")
            ExitMethod()
            Return False
        End If
        ' A default configuration written just now sets no server information.
        If _ServerInfo Is Nothing Then _ServerInfo = New ServerInfo(-1, Dns.GetHostName(), My.Computer.Name, _TcpPort)

        GetScripts()
        If _Config.UseStartupWait Then WaitForStartup()
        InitialiseDAQDevices()
        OpenDevices()

        _StoppedEvent = New ManualResetEvent(False)
        _IsActive = True
        Dim updateThread As New Thread(AddressOf UpdateThreadEx) With {.IsBackground = True, .Name = "Hardware update"}
        updateThread.Start()

        Dim address As New Uri($"{HardwareShared.ServerAddressPrefix}localhost:{_TcpPort}{HardwareShared.ServerAddressSuffixv5}")
        _ServiceHost = New ServiceHost(Me, address)
        Dim binding As New NetTcpBinding(SecurityMode.None, True) With {
            .ReceiveTimeout = TimeSpan.MaxValue,
            .MaxReceivedMessageSize = Integer.MaxValue,
            .MaxBufferSize = Integer.MaxValue
        }
        binding.ReaderQuotas.MaxArrayLength = Integer.MaxValue
        binding.ReaderQuotas.MaxStringContentLength = Integer.MaxValue
        _ServiceHost.AddServiceEndpoint(GetType(IHardwareServer), binding, "")
        _ServiceHost.Description.Behaviors.Add(New RemoteEndpointBehavior())
        _ServiceHost.Open()
        Console.WriteLine($"Listening on net.tcp port {_TcpPort}")

        ' SignalR disposes the global resolver (its message bus with it) when a web app stops, so
        ' each start takes a fresh one; else a server started again in the same process has a dead hub.
        Microsoft.AspNet.SignalR.GlobalHost.DependencyResolver = New Microsoft.AspNet.SignalR.DefaultDependencyResolver()
        StartupHttpListenerv5()
        StartupHttpListenerv6()

        AddServerLogEntry(Nothing, "Service started", HardwareServerLogEntry.StatusEnum.OK)
        ExitMethod()
        Return True
    End Function

    ''' <summary>
    ''' Gives each incoming message the caller's RemoteEndpointMessageProperty where the WCF
    ''' runtime supplies none (Mono on net.tcp), from the address of the caller's channel.
    ''' </summary>
    Private NotInheritable Class RemoteEndpointBehavior
        Implements IServiceBehavior, IDispatchMessageInspector

        Public Sub ApplyDispatchBehavior(description As ServiceDescription, host As ServiceHostBase) Implements IServiceBehavior.ApplyDispatchBehavior
            For Each dispatcher As ChannelDispatcher In host.ChannelDispatchers
                For Each endpoint In dispatcher.Endpoints
                    endpoint.DispatchRuntime.MessageInspectors.Add(Me)
                Next
            Next
        End Sub

        Public Function AfterReceiveRequest(ByRef request As Message, channel As IClientChannel, instanceContext As InstanceContext) As Object Implements IDispatchMessageInspector.AfterReceiveRequest
            Dim remote = channel?.RemoteAddress?.Uri
            If Not request.Properties.ContainsKey(RemoteEndpointMessageProperty.Name) AndAlso remote IsNot Nothing Then
                request.Properties.Add(RemoteEndpointMessageProperty.Name, New RemoteEndpointMessageProperty(remote.Host, remote.Port))
            End If
            Return Nothing
        End Function

        Public Sub BeforeSendReply(ByRef reply As Message, correlationState As Object) Implements IDispatchMessageInspector.BeforeSendReply
        End Sub

        Public Sub AddBindingParameters(description As ServiceDescription, host As ServiceHostBase, endpoints As ObjectModel.Collection(Of ServiceEndpoint), parameters As BindingParameterCollection) Implements IServiceBehavior.AddBindingParameters
        End Sub

        Public Sub Validate(description As ServiceDescription, host As ServiceHostBase) Implements IServiceBehavior.Validate
        End Sub
    End Class

End Class
