' Serves hardware clients over WCF. Register gives each caller a client handle and a client
' record, UnRegister removes one, and QueryHardware returns a trimmed copy of the hardware
' configuration. Registered clients live in _Clients, and handles held by either _Clients or
' _SrClients count as taken when a new handle is chosen. All adds and removals on _Clients happen
' under _SrClientsLock. Each request reads the caller's address from the current OperationContext,
' so these methods must run inside a service call. ClientRegistered and ClientUnregistered fire
' after that lock is released.
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Net
Imports GaldeLio.Common6
Imports GaldeLio.Common6.AutomationUtilities
Imports GaldeLio.Common6.GeneralUtilities

Partial Public NotInheritable Class HardwareServer
    Implements IHardwareServer, IDisposable

    ''' <summary>
    ''' Lock taken by Register and UnRegister around every change to _Clients, and while Register
    ''' reads _SrClients to choose a handle.
    ''' </summary>
    Private ReadOnly _SrClientsLock As New Object()
    ''' <summary>
    ''' Clients whose handles count as used when Register picks a new handle, even though they are
    ''' not in _Clients.
    ''' </summary>
    Private _SrClients As New List(Of ClientConnectionInfo)

#Region "Events Exposed to Clients"

    Public Event ClientRegistered As ClientRegisteredEventHandler 'fired when a client registers with us
    Public Event ClientUnregistered As ClientUnregisteredEventHandler 'fired when a client unregisters with us
    Public Event ClientQueryHardware As ClientQueryHardwareEventHandler 'noticed a query hardware request
    Public Event ClientSubscribe As ClientSubscribeEventHandler
    Public Event ClientUnsubscribe As ClientUnsubscribeEventHandler
    Public Event ClientCommunicationError As ClientCommunicationErrorEventHandler 'Fires when a communication error occured with a client
    Public Event ClientTimedOut As ClientTimedOutEventHandler
    Public Event Faulted As FaultedEventHandler 'fired when the server goes into faulted mode
    Public Event Closed As ClosedEventHandler 'fired when the server closes (because of user action)

#End Region

    Public WithEvents MetricsWatcher As GaldeLio.Common6.Metrics.ObjectWatcher
    ''' <summary>
    ''' Set by the constructor to the most recently constructed server, so shared code can reach it.
    ''' </summary>
    Friend Shared Property Instance As HardwareServer
    Private Shared _LogFileAgeDays As Integer
    ''' <summary>
    ''' The constructor sets this to 25.
    ''' </summary>
    Private _Latency As UInt16 'Heartbeat latency in seconds
    Private Shared _UdpBindAddress As String
    Private WithEvents _ServiceHost As ServiceHost
    Private _Config As HardwareConfiguration
    ''' <summary>
    ''' Registered clients. Register adds entries and UnRegister removes them. Each entry's
    ''' ClientHandle was free in both this list and _SrClients when it was assigned.
    ''' </summary>
    Private ReadOnly _Clients As List(Of ClientConnectionInfo)
    Private ReadOnly _BadClients As New List(Of ClientConnectionInfo)
    Public Property LogEvents As New List(Of HardwareServerLogEntry)
    Private _PatchBay As New PatchBay()
    Private ReadOnly _Mutex As Threading.Mutex
    Private _Scripts As New Lazy(Of List(Of ServerScriptInfo))

#Region "Main Loop Variables"

    Dim _newEvents As New List(Of HardwareEvent)(50)
    Dim _patchBayEvents As New List(Of HardwareEvent)(50)
    Dim _pass As Long = 1
    Dim _FirstRunStatsSent As Boolean = False

#End Region

    Friend Shared ReadOnly Property LogFileAgeDays As Integer
        Get
            Return _LogFileAgeDays
        End Get
    End Property

    Public Shared ReadOnly Property UdpBindAddress As String
        Get
            Return _UdpBindAddress
        End Get
    End Property

    Public Sub New()
        Dim sTempLogPath As String = ""
        ' The full command line, executable path included, goes to the debug logger for its setup.
        Dim arrCMD = Environment.GetCommandLineArgs().ToList()
        ___BRDebug.InitDebug(sTempLogPath, arrCMD)
        Instance = Me
        _Clients = New List(Of ClientConnectionInfo)
        _Latency = 25
        _Mutex = New Threading.Mutex()
    End Sub

    ''' <summary>
    ''' Register the connecting client (the ADC versions use ClientHandle and SessionData even though they dont use them.
    ''' This is for backwards compatibility)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Register(ByVal RegistrationKey As String, ByVal YourConnectionReference As String, ByRef iClientHandle As UInteger, ByRef sClientIdKey As String) As HardwareReturnCodeEnum Implements IHardwareServer.Register
        Dim sMethodName As String = ""
        ' A blank connection reference is rejected before logging starts, because the reference is
        ' what identifies a reconnecting client below.
        If String.IsNullOrWhiteSpace(YourConnectionReference) Then Return HardwareReturnCodeEnum.InvalidParameter
        ___BRDebug.EnterMethod()
        ' The key is compared with CompareMethod.Text, so letter case in the key text does not
        ' matter.
        If StrComp(RegistrationKey, "{ECECA602-9DAB-46F8-8E46-62B24AF38E18}", CompareMethod.Text) <> 0 Then
            Dim rc As HardwareReturnCodeEnum = HardwareReturnCodeEnum.InvalidRegistrationKey
            ___BRDebug.ExitMethod(rc.ToString())
            Return rc
        End If

        ' This check counts only _Clients and reads it outside the lock. The handle search below
        ' separately returns TooManyClients when no handle from 1 to MaxClients is free.
        If _Clients.Count >= HardwareShared.MaxClients Then
            Dim rc As HardwareReturnCodeEnum = HardwareReturnCodeEnum.TooManyClients
            ___BRDebug.ExitMethod(rc.ToString())
            Return rc
        End If

        Dim result As HardwareReturnCodeEnum
        Try
            Dim nextClientHandle As UInteger = HardwareShared.InvalidClientHandle
            Dim foundClientHandle As Boolean = False
            ' If there is no current OperationContext, this throws, and the Catch below turns it
            ' into CommunicationError.
            Dim remoteMessageProperty As RemoteEndpointMessageProperty = CType(OperationContext.Current.IncomingMessageProperties(RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty)
            Dim newIPEndpoint As New IPEndPoint(IPAddress.Parse(remoteMessageProperty.Address), remoteMessageProperty.Port)
            Dim aClient As ClientConnectionInfo

            SyncLock _SrClientsLock
                sMethodName = $"Register request from {newIPEndpoint.Address.ToString()}"
                ___BRDebug.Append(sMethodName, DebugMode.Verbose, DebugIndent.None)
                ' Any existing registration with the same IP address and the same connection
                ' reference is dropped first, whatever its port. That lets a reconnecting client
                ' replace its old entry. The loop runs backwards because UnRegister removes from
                ' _Clients during the loop. UnRegister takes the same lock again on this thread,
                ' which SyncLock allows.
                For i = _Clients.Count - 1 To 0 Step -1

                    If _Clients(i).IPEndpoint.Address.ToString() = newIPEndpoint.Address.ToString() AndAlso _Clients(i).TheirConnectionReference = YourConnectionReference Then
                        ' CheckIP is False because the match has already been made on address and
                        ' reference.
                        UnRegister(_Clients(i).ClientHandle, False)
                    End If

                Next

                'find an unused client handle
                Dim allClients = _Clients.ToList()
                ' allClients is a new list holding _Clients plus _SrClients, so handles held by
                ' either list count as used.
                allClients.AddRange(_SrClients)
                ' The query is deferred, so each Contains call below runs it again over
                ' allClients.
                Dim usedClientHandles = (From c As ClientConnectionInfo In allClients Select c.ClientHandle Order By ClientHandle)
                'the loop below looks for the smallest client handle that is greater than 0 and has no associated client object.

                For i = 1 To HardwareShared.MaxClients
                    ' Example: with handles 1, 2 and 4 in use, i = 1 and i = 2 are found, i = 3 is
                    ' not, so nextClientHandle becomes 3 and the loop exits.
                    foundClientHandle = False
                    If usedClientHandles.Contains(CUInt(i)) = True Then   'if we have a handle in our list of clients
                        foundClientHandle = True
                    End If
                    If foundClientHandle = False Then   'if we did not find the client handle in our list
                        nextClientHandle = CUInt(i)
                        Exit For
                    End If
                Next


                ' The value stays InvalidClientHandle only when every handle from 1 to 256 is taken.
                If nextClientHandle = HardwareShared.InvalidClientHandle Then
                    Dim rc As HardwareReturnCodeEnum = HardwareReturnCodeEnum.TooManyClients
                    sMethodName = "Too many clients"
                    ___BRDebug.ExitMethod(sMethodName)
                    Return rc
                End If

                sMethodName = "Client handle is " & nextClientHandle
                ___BRDebug.Append(sMethodName, DebugMode.Verbose, DebugIndent.None)

                ' The caller's callback channel is stored in the new client record.
                Dim callback As IHardwareCallback = OperationContext.Current.GetCallbackChannel(Of IHardwareCallback)()
                ' A client that brings no key of its own (Connection.ClientKey is "Auto assigned")
                ' is given one here; its events carry it back.
                If String.IsNullOrEmpty(sClientIdKey) Then sClientIdKey = Guid.NewGuid().ToString()
                sMethodName = "Registering new client with handle " & nextClientHandle & " and ClientKey of " & sClientIdKey
                ___BRDebug.Append(sMethodName, DebugMode.Verbose, DebugIndent.None)
                aClient = New ClientConnectionInfo(nextClientHandle, callback, sClientIdKey) With _
                    {
                        .IPEndpoint = newIPEndpoint,
                        .TheirConnectionReference = YourConnectionReference
                    }
                _Clients.Add(aClient)

                AddServerLogEntry(aClient, String.Format("{0}: Registered", aClient.TheirConnectionReference), HardwareServerLogEntry.StatusEnum.OK)
                aClient.ConnectTime = DateTime.UtcNow
                aClient.LastCommunicationTime = aClient.ConnectTime
                ' The handle reaches the caller only through this ByRef parameter. Every earlier
                ' return leaves it unchanged.
                iClientHandle = nextClientHandle

                sMethodName = "Client is registered with handle " & nextClientHandle
                ___BRDebug.Append(sMethodName, DebugMode.Verbose, DebugIndent.None)
            End SyncLock

            ' Raised after the lock is released, so handlers run without holding _SrClientsLock.
            RaiseEvent ClientRegistered(Me, New HardwareRequestEventArgs(aClient.IPEndpoint, nextClientHandle, ""))
            result = HardwareReturnCodeEnum.OK
        Catch ex As Exception
            ' Any exception inside the Try, such as an address that fails to parse, maps to
            ' CommunicationError.
            result = HardwareReturnCodeEnum.CommunicationError
            sMethodName = "Error registering client: " & ex.Message
            ___BRDebug.Append(sMethodName, DebugMode.Verbose, DebugIndent.None)
        End Try
        ___BRDebug.ExitMethod()
        Return result
    End Function

    ''' <summary>
    ''' Unregister the client with ClientHandle
    ''' </summary>
    ''' <remarks>Clears all subscriptions and the heartbeat line of the client before removing it</remarks>
    Public Function UnRegister(ByVal ClientHandle As UInteger, Optional CheckIP As Boolean = True) As HardwareReturnCodeEnum Implements IHardwareServer.UnRegister
#Region "Declarations"
        Dim sMethodName As String = ""
#End Region

        ' With CheckIP True, a record matches only when its handle equals ClientHandle and
        ' CompareTo also accepts its stored endpoint against the caller's. With CheckIP False, the
        ' handle alone decides.
        ___BRDebug.EnterMethod()
        Dim rc As HardwareReturnCodeEnum
        Try
            Dim found As Boolean = False
            Dim aClient As ClientConnectionInfo = Nothing
            Dim remoteMessageProperty As RemoteEndpointMessageProperty = CType(OperationContext.Current.IncomingMessageProperties(RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty)
            Dim newIPEndpoint As New IPEndPoint(IPAddress.Parse(remoteMessageProperty.Address), remoteMessageProperty.Port)

            sMethodName = "Connection from " & newIPEndpoint.ToString()
            ___BRDebug.Append(sMethodName, DebugMode.Verbose, DebugIndent.None)
            SyncLock _SrClientsLock
                For Each x In _Clients
                    If x.ClientHandle = ClientHandle Then
                        If CheckIP Then
                            If CompareTo(x.IPEndpoint, newIPEndpoint) Then
                                aClient = x
                                found = True
                                Exit For
                            End If
                        Else
                            aClient = x
                            found = True
                            Exit For
                        End If
                    End If
                Next

                If found Then
                    sMethodName = "Found client, unregistering"
                    ___BRDebug.Append(sMethodName, DebugMode.Verbose, DebugIndent.None)
                    ' Subscriptions are cleared, and any heartbeat line is unset by its device and
                    ' line indexes, before the record leaves _Clients.
                    aClient.ClearSubscriptions()
                    If aClient.HeartbeatLine IsNot Nothing Then
                        UnsetHeartbeatLine(aClient.ClientHandle, aClient.HeartbeatLine.ServerDeviceIndex, aClient.HeartbeatLine.DeviceLineIndex)
                    End If
                    _Clients.Remove(aClient)
                Else
                    sMethodName = "Not registered"
                    ___BRDebug.Append(sMethodName, DebugMode.Verbose, DebugIndent.None)
                    ___BRDebug.ExitMethod()
                    ' An unknown handle, or a known handle whose endpoint check fails, returns
                    ' NotRegistered without logging an entry or raising an event. Returning here
                    ' also releases the lock.
                    Return HardwareReturnCodeEnum.NotRegistered
                End If
                aClient.LastCommunicationTime = DateTime.UtcNow
            End SyncLock

            ' The log entry and the event come after the lock is released and use the record that
            ' was just removed.
            AddServerLogEntry(aClient, String.Format("{0}: Unregistered", aClient.TheirConnectionReference), HardwareServerLogEntry.StatusEnum.OK)
            RaiseEvent ClientUnregistered(Me, New HardwareRequestEventArgs(aClient.IPEndpoint, aClient.ClientHandle, ""))
            rc = HardwareReturnCodeEnum.OK
        Catch ex As Exception
            sMethodName = "Error unregistering: " & ex.Message
            ___BRDebug.Append(sMethodName, DebugMode.Verbose, DebugIndent.None)
            ' Any exception, including a missing OperationContext, maps to CommunicationError.
            rc = HardwareReturnCodeEnum.CommunicationError
        End Try
        ___BRDebug.ExitMethod()
        Return rc
    End Function

    ''' <summary>
    ''' Query hardware - implementation of IHardwareServer
    ''' </summary>
    ''' <returns></returns>
    Public Function QueryHardware() As HardwareConfiguration Implements IHardwareServer.QueryHardware
        Dim sMethodName As String = ""
        ___BRDebug.EnterMethod()
        ' The caller always receives this fresh configuration, never _Config itself. If anything
        ' below throws, whatever was filled in so far is returned, which may be only the empty new
        ' object.
        Dim HardwareCopy As New HardwareConfiguration
        Try
            Try
                'start basic logging
                OperationContext.Current.GetCallbackChannel(Of IHardwareCallback)()
                ' The caller's address and port come from the incoming message properties, the
                ' same way Register and UnRegister get them.
                Dim remoteMessageProperty As RemoteEndpointMessageProperty = CType(OperationContext.Current.IncomingMessageProperties(RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty)
                sMethodName = "Connection from " & remoteMessageProperty.Address

                ___BRDebug.Append(sMethodName, DebugMode.Verbose, DebugIndent.None)
                ' A query involves no client handle, so the event gets -1 in that position, with
                ' the caller's endpoint.
                RaiseEvent ClientQueryHardware(Me, New HardwareRequestEventArgs(New IPEndPoint(IPAddress.Parse(remoteMessageProperty.Address), remoteMessageProperty.Port), -1, ""))
                HardwareCopy.Status = _Config.Status

                'need to strip out all the device2/3 classes or Newtonsoft throws a fit
                HardwareCopy.Devices = _Config.Devices.Where(Function(d) TypeOf d IsNot DeviceBase2 AndAlso TryCast(d, DeviceBase3) Is Nothing).ToList()
            Catch ex As Exception
                sMethodName = "Error querying hardware: " & ex.Message
                ___BRDebug.Append(sMethodName, DebugMode.Verbose, DebugIndent.None)
            End Try
            Return HardwareCopy
        Finally
            ' Finally runs ExitMethod after the return value is chosen, whether or not the inner
            ' Try caught an error.
            ___BRDebug.ExitMethod()
        End Try
    End Function

End Class
