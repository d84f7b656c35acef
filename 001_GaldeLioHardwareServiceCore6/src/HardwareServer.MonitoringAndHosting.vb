Imports Automation.BDaq
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Threading
Imports System.Xml.Serialization
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Serialization.Json
Imports Newtonsoft.Json
Imports Serilog
Imports System.Net.NetworkInformation
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Security
Imports System.Web.Http
Imports GaldeLio.HardwareServiceCore6.Utilities
Imports GaldeLio.Common6.Metrics
Imports Namotion.Reflection
Imports Microsoft.Owin.Cors
Imports Owin
Imports System.Runtime.CompilerServices
Imports System.Security.Claims
Imports System.Security.Principal

Partial Public NotInheritable Class HardwareServer
    Implements IHardwareServer, IDisposable

    Public Const HARDCORE_SR_PORT As Integer = HardwareShared.DefaultHttpPort
    Public Const ServiceBasePathv5 As String = "Hardware"
    Public Const ServiceBasePathv6 As String = "HardwareV6"

    ''' <summary>The port of the HTTP listeners: HARDCORE_SR_PORT, or the environment variable GALDELIO_HTTP_PORT when set.</summary>
    Public Shared ReadOnly Property HttpPort As Integer
        Get
            Dim p As Integer
            Return If(Integer.TryParse(Environment.GetEnvironmentVariable("GALDELIO_HTTP_PORT"), p), p, HARDCORE_SR_PORT)
        End Get
    End Property

    Private _WebAppHostv5 As IDisposable
    Private _WebAppHostv6 As IDisposable

    ''' <summary>
    ''' Returns the states of all lines on enabled devices that are not in the default state, or
    ''' none when the password is not the admin one
    ''' </summary>
    Public Function GetAllLineStates(Password As String) As List(Of CurrentLineState) Implements IHardwareServer.GetAllLineStates
        Dim lineStates As New List(Of CurrentLineState)
        If Password <> HardwareShared.AdminPassword Then Return lineStates
        Dim devices As IEnumerable(Of DeviceBase) = Me._Config.Devices.Where(Function(dev) dev IsNot Nothing AndAlso dev.Availability = DeviceBase.AvailabilityEnum.Enabled)
        If devices IsNot Nothing AndAlso devices.Count <> 0 Then
            For Each theDevice As DeviceBase In devices
                Dim activeLines As IEnumerable(Of Line) = theDevice.Lines.Where(Function(theLine) theLine.State <> 0)
                If activeLines IsNot Nothing AndAlso activeLines.Count <> 0 Then
                    lineStates.AddRange(activeLines.Select(Function(theLine) New CurrentLineState With {.DeviceIndex = theDevice.DeviceReference, .LineIndex = theLine.LineIndex, .LineState = theLine.State, .IsOn = If(theLine.IsOn, 1, 0)}))
                End If
            Next
        End If
        Return lineStates
    End Function

    ''' <summary>
    ''' Subscribes a registered local client to monitoring
    ''' </summary>
    Public Function SubscribeToMonitoring(ClientHandle As Integer) As HardwareReturnCodeEnum Implements IHardwareServer.SubscribeToMonitoring
        ___BRDebug.EnterMethod()

        If OperationContext.Current IsNot Nothing Then
            Dim endpointProperty As RemoteEndpointMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties(RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty)
            Dim clientAddress As IPAddress = Nothing
            If Not IPAddress.TryParse(endpointProperty.Address, clientAddress) Then
                ___BRDebug.ExitMethod("Could not parse client address of '" & endpointProperty.Address & "'")
                Return HardwareReturnCodeEnum.InternalError
            End If
            Dim clientEndpoint As New IPEndPoint(clientAddress, endpointProperty.Port)
            If Not IPAddress.IsLoopback(clientEndpoint.Address) Then
                ___BRDebug.ExitMethod("Client address is not local, exiting")
                Return HardwareReturnCodeEnum.PermissionDenied
            End If
        End If

        If Me._Clients.Count >= HardwareShared.MaxClients Then
            ___BRDebug.ExitMethod(HardwareReturnCodeEnum.TooManyClients.ToString())
            Return HardwareReturnCodeEnum.TooManyClients
        Else
            Dim found As Boolean = False
            Dim client As ClientConnectionInfo = Nothing
            For Each theClient As ClientConnectionInfo In Me._Clients
                If theClient.ClientHandle = ClientHandle Then
                    theClient.LastCommunicationTime = DateTime.UtcNow
                    client = theClient
                    found = True
                    Exit For
                End If
            Next

            If Not found Then
                ___BRDebug.ExitMethod("Client handle not found")
                Return HardwareReturnCodeEnum.NotRegistered
            Else
                client.SubscribesToMonitoring = True
                AddServerLogEntry(client, String.Format("{0}: Subscribed to Monitoring", client.TheirConnectionReference), HardwareServerLogEntry.StatusEnum.OK)
                ___BRDebug.ExitMethod()
                Return HardwareReturnCodeEnum.OK
            End If
        End If
    End Function

    ''' <summary>
    ''' Unsubscribes a registered local client from monitoring
    ''' </summary>
    Public Function UnsubscribeFromMonitoring(ClientHandle As Integer) As HardwareReturnCodeEnum Implements IHardwareServer.UnsubscribeFromMonitoring
        ___BRDebug.EnterMethod()

        Try
            If OperationContext.Current IsNot Nothing Then
                Dim endpointProperty As RemoteEndpointMessageProperty = DirectCast(OperationContext.Current.IncomingMessageProperties(RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty)
                Dim clientAddress As IPAddress = Nothing
                If Not IPAddress.TryParse(endpointProperty.Address, clientAddress) Then
                    ___BRDebug.ExitMethod("Could not parse client address of '" & endpointProperty.Address & "'")
                    Return HardwareReturnCodeEnum.InternalError
                End If
                Dim clientEndpoint As New IPEndPoint(clientAddress, endpointProperty.Port)
                Dim hostEntry As IPHostEntry = Dns.GetHostEntry(My.Computer.Name)
                Dim isLocal As Boolean = IPAddress.IsLoopback(clientEndpoint.Address)
                For Each hostAddress As IPAddress In hostEntry.AddressList
                    If hostAddress.ToString().ToLower() = clientEndpoint.Address.ToString().ToLower() Then
                        isLocal = True
                        Exit For
                    End If
                Next
                If Not isLocal Then
                    ___BRDebug.ExitMethod("Client address is not local, exiting")
                    Return HardwareReturnCodeEnum.PermissionDenied
                End If
            End If

            Dim found As Boolean = False
            Dim client As ClientConnectionInfo = Nothing
            For Each theClient As ClientConnectionInfo In Me._Clients
                If theClient.ClientHandle = ClientHandle Then
                    found = True
                    client = theClient
                    Exit For
                End If
            Next

            If Not found Then
                ___BRDebug.ExitMethod(HardwareReturnCodeEnum.NotRegistered.ToString())
                Return HardwareReturnCodeEnum.NotRegistered
            End If

            client.SubscribesToMonitoring = False
            AddServerLogEntry(client, String.Format("{0}: Unsubscribed from Monitoring", client.TheirConnectionReference), HardwareServerLogEntry.StatusEnum.OK)
            Dim requestProperty As RemoteEndpointMessageProperty = If(OperationContext.Current Is Nothing, Nothing, DirectCast(OperationContext.Current.IncomingMessageProperties(RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty))
            ___BRDebug.ExitMethod("Unsubscribe request from " & requestProperty?.Address)
            UnsubscribeFromMonitoring = HardwareReturnCodeEnum.OK
        Catch ex As Exception
            ___BRDebug.Append("Error unsubscribing from monitoring: " & ex.Message, DebugMode.LongForm, DebugIndent.None)
            UnsubscribeFromMonitoring = HardwareReturnCodeEnum.CommunicationError
        End Try

        ___BRDebug.ExitMethod()
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean

    Protected Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Me._StoppedEvent?.Dispose()

                Me._ServiceHost?.Close()

                ' Dispose of the DaqNavi devices
                DaqNaviDevices.TerminateDevices()

                Me._StoppedEvent?.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Handles the Closed event of the mServiceHost control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
    Private Sub mServiceHost_Closed(sender As Object, e As EventArgs) Handles _ServiceHost.Closed
        RaiseEvent Closed(sender, e)
    End Sub

    ''' <summary>
    ''' Handles the Closing event of the mServiceHost control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
    Private Sub mServiceHost_Closing(sender As Object, e As EventArgs) Handles _ServiceHost.Closing
        ' Do nothing
    End Sub

    ''' <summary>
    ''' Handles the Faulted event of the mServiceHost control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
    Private Sub mServiceHost_Faulted(sender As Object, e As EventArgs) Handles _ServiceHost.Faulted
        RaiseEvent Faulted(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Handles the Opened event of the mServiceHost control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
    Private Sub mServiceHost_Opened(sender As Object, e As EventArgs) Handles _ServiceHost.Opened
        ' Do nothing
    End Sub

    ''' <summary>
    ''' Handles the Opening event of the mServiceHost control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="System.EventArgs" /> instance containing the event data.</param>
    Private Sub mServiceHost_Opening(sender As Object, e As EventArgs) Handles _ServiceHost.Opening
        ' Do nothing
    End Sub

    ''' <summary>
    ''' Handles the Timer event of the MetricsWatcher control.
    ''' </summary>
    ''' <param name="sender">The watcher.</param>
    ''' <param name="e">Custom event argument.</param>
    Private Sub MetricsWatcher_Timer(sender As GaldeLio.Common6.Metrics.ObjectWatcher, e As GaldeLio.Common6.Metrics.ObjectWatcher.TimerElapsedEventArgs) Handles MetricsWatcher.Timer
        SendMetricsStatistics()
    End Sub


    ''' <summary>
    ''' Send the metrics statistics
    ''' </summary>
    Public Sub SendMetricsStatistics()
        ' Create the custom dimensions
        If Me.MetricsWatcher IsNot Nothing Then
            Try
                Dim properties As New Dictionary(Of String, String)
                Dim metrics As New Dictionary(Of String, Double)
                If Not _FirstRunStatsSent Then
                    properties.Add("reason", "firstRun")
                    _FirstRunStatsSent = True
                Else
                    properties.Add("reason", "periodic")
                End If

                ' Event Log Stuff
                properties("StartupCompleteScript") = CStr(Me._Config.EnableStartupCompleteScript)
                properties("GlobalLineChangeScript") = CStr(Me._Config.EnableGlobalLineChangeScript)

                If Me._Scripts.IsValueCreated Then
                    If Me._Scripts.Value IsNot Nothing Then
                        properties("lineScriptsCount") = Me._Scripts.Value.Count.ToInvariantString()
                    End If
                End If

                ' Get the device counts
                Dim devicesCount As Integer
                Dim localConnectionCount As Integer = 0
                Dim remoteConnectionCount As Integer = 0
                Dim deviceTypeCounts As New Dictionary(Of HardwareDeviceTypeEnum, Integer)
                ' VND metrics
                Dim vndDeviceUdpSendCount As Integer
                Dim vndDeviceUdpListenCount As Integer
                Dim vndDeviceTcpSendCount As Integer
                Dim vndDeviceTcpListenCount As Integer
                For Each theDevice As DeviceBase In Me._Config.Devices.Where(Function(dev) dev IsNot Nothing AndAlso dev.Availability = DeviceBase.AvailabilityEnum.Enabled)
                    devicesCount += 1

                    If deviceTypeCounts.ContainsKey(theDevice.Type) Then
                        deviceTypeCounts(theDevice.Type) += 1
                    Else
                        deviceTypeCounts.Add(theDevice.Type, 1)
                    End If
                    Select Case theDevice.Type
                        Case DeviceBase.HardwareDeviceTypeEnum.VirtualNetwork
                            Dim vndDev = DirectCast(theDevice, VirtualNetworkDevice)
                            If vndDev.UdpSendEnabled Then
                                vndDeviceUdpSendCount += 1
                            End If
                            If vndDev.UdpListenEnabled Then
                                vndDeviceUdpListenCount += 1
                            End If
                            If vndDev.TcpConnectEnabled Then
                                vndDeviceTcpSendCount += 1
                            End If
                            If vndDev.TcpListenEnabled Then
                                vndDeviceTcpListenCount += 1
                            End If
                    End Select

                Next

                metrics.Add("devicesCount", devicesCount)

                ' Get the client counts
                For Each theClient As ClientConnectionInfo In Me._Clients
                    If Not theClient.TheirConnectionReference.EndsWith(" - Service Monitor") Then
                        Dim localAddresses As List(Of String) = Dns.GetHostEntry(Dns.GetHostName).AddressList.Select(Function(address) address.ToString).ToList
                        localAddresses.Add("127.0.0.1")
                        localAddresses.Add("::1")
                        If localAddresses.Distinct().ToList.Contains(theClient.IPEndpoint.Address.ToString) Then
                            localConnectionCount += 1
                        Else
                            remoteConnectionCount += 1
                        End If
                    End If
                Next

                With metrics
                    .Add("localConnectionCount", localConnectionCount)
                    .Add("remoteConnectionCount", remoteConnectionCount)
                    .Add("vndDeviceUdpSendCount", vndDeviceUdpSendCount)
                    .Add("vndDeviceUdpListenCount", vndDeviceUdpListenCount)
                    .Add("vndDeviceTcpSendCount", vndDeviceTcpSendCount)
                    .Add("vndDeviceTcpListenCount", vndDeviceTcpListenCount)
                    For Each pair As KeyValuePair(Of HardwareDeviceTypeEnum, Integer) In deviceTypeCounts
                        .Add($"deviceTypesCount.{pair.Key.ToString}", pair.Value)
                    Next
                End With
                Me.MetricsWatcher.TrackEvent("DeviceConnections.Statistics", properties, metrics)
            Catch ex As Exception
                ___BRDebug.AppendException(DebugMode.LongForm, ex)
            End Try
        End If

    End Sub

    Public Function GetPatchBayConfiguration(ByRef config As PatchBay) As HardwareReturnCodeEnum Implements IHardwareServer.GetPatchBayConfiguration
        config = Me._PatchBay
        Return HardwareReturnCodeEnum.OK
    End Function

    Public Function SetPatchBayConfiguration(config As PatchBay) As HardwareReturnCodeEnum Implements IHardwareServer.SetPatchBayConfiguration
        Me._PatchBay = config
        _patchBayTwoWayLinks = (From p As PatchBayLink In _PatchBay.Links Where p.Direction = PatchBayLink.DirectionEnum.TwoWay).ToList

        Dim configPath As String = Path.Combine(___BRGeneral.GetLocalFilesDirectory(_ProfileName), "Hardware Service v6", "HardwareService6.xml")
        If WriteConfiguration(Me._Config, configPath) Then
            Return HardwareReturnCodeEnum.OK
        Else
            Return HardwareReturnCodeEnum.InternalError
        End If
    End Function

    ''' <summary>
    ''' Returns the version number of this assembly
    ''' </summary>
    ''' <returns>The current version of the executing assembly</returns>
    Public Function GetVersion() As Version Implements IHardwareServer.GetVersion
        Return Assembly.GetExecutingAssembly.GetName.Version
    End Function


    ''' <summary>
    ''' Creates and starts the Web API HTTP listener
    ''' </summary>
    Private Sub StartupHttpListenerv5()
        ___BRDebug.EnterMethod2(DebugMode.LongForm, "")

        ' Listening on all ports
        Dim port As Integer = HttpPort
        Dim bindingUrl As String = $"http://+:{port}/" + String.Format("{0}", ServiceBasePathv5) + "/"

        Try
            ' Use this if you want to run the service without admin rights. This will not work on Windows 8+ since you cannot register a URL to listen on a service like this without
            ' admin privileges. You will have to register it using a command utility "netsh http add urlacl url=http://+:9180/Hardware/ user=Everyone"
            _WebAppHostv5 = Microsoft.Owin.Hosting.WebApp.Start(Of StartupWebApp)(url:=bindingUrl)

            AddServerLogEntry(Nothing, $"Started the HTTP listener on port {port}", HardwareServerLogEntry.StatusEnum.OK)
        Catch ex As Exception
            AddServerLogEntry(Nothing, $"Could not start the HTTP listener to listen for HTTP Get commands on port {port}: {ex.Message}", HardwareServerLogEntry.StatusEnum.Error)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.LongForm, "")
        End Try

    End Sub

    ''' <summary>
    ''' Stops and closes the Web API HTTP listener
    ''' </summary>
    Public Sub ShutdownHttpListenerv5()
        ___BRDebug.EnterMethod2(DebugMode.LongForm, "")

        Me._WebAppHostv5?.Dispose()
        Me._WebAppHostv5 = Nothing

        ___BRDebug.ExitMethod2(DebugMode.LongForm, "")

    End Sub

    ''' <summary>
    ''' Creates and starts the v6 Web API HTTP listener
    ''' </summary>
    Private Sub StartupHttpListenerv6()
        ___BRDebug.EnterMethod2(DebugMode.LongForm, "")

        ' Listening on all ports
        Dim port As Integer = HttpPort
        Dim bindingUrl As String = $"http://+:{port}/" + String.Format("{0}", ServiceBasePathv6) + "/"

        Try
            ' Use this if you want to run the service without admin rights. This will not work on Windows 8+ since you cannot register a URL to listen on a service like this without
            ' admin privileges. You will have to register it using a command utility "netsh http add urlacl url=http://+:9180/Hardware/ user=Everyone"
            _WebAppHostv6 = Microsoft.Owin.Hosting.WebApp.Start(Of StartupWebApp)(url:=bindingUrl)

            AddServerLogEntry(Nothing, $"Started the v6 HTTP listener on port {port}", HardwareServerLogEntry.StatusEnum.OK)
        Catch ex As Exception
            AddServerLogEntry(Nothing, $"Could not start the v6 HTTP listener to listen for HTTP Get commands on port {port}: {ex.Message}", HardwareServerLogEntry.StatusEnum.Error)
        Finally
            ___BRDebug.ExitMethod2(DebugMode.LongForm, "")
        End Try

    End Sub

    ''' <summary>
    ''' Stops and closes the v6 Web API HTTP listener
    ''' </summary>
    Public Sub ShutdownHttpListenerv6()
        ___BRDebug.EnterMethod2(DebugMode.LongForm, "")

        Me._WebAppHostv6?.Dispose()
        Me._WebAppHostv6 = Nothing

        ___BRDebug.ExitMethod2(DebugMode.LongForm, "")

    End Sub


End Class
