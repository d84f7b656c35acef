Imports System.Net
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports GaldeLio.Common6

''' <summary>
''' Callbacks from the server run on WCF threads rather than a captured UI context, so handlers of
''' the events below must marshal to the UI themselves. Reentrant mode lets a callback arrive while
''' this object is waiting on an outgoing call, and MaxItemsInObjectGraph lifts the count limit on
''' objects deserialized from callback messages.
''' </summary>
<System.ServiceModel.CallBackBehavior(UseSynchronizationContext:=False, AutomaticSessionShutdown:=True, _
                                      ConcurrencyMode:=ConcurrencyMode.Reentrant, MaxItemsInObjectGraph:=System.Int32.MaxValue)> _
Public NotInheritable Class Connection
    Implements IHardwareCallback
    Implements IDisposable

    ''' <summary>
    ''' Raised on the callback thread with the client key and the batch of events exactly as the
    ''' server delivered them.
    ''' </summary>
    Public Event OnHardwareEvents(sender As Object, e As HardwareEventArgs)
    Public Event OnServiceTerminating(sender As Object, e As HardwareServerEventArgs)
    Public Event Connected(sender As Object, e As EventArgs)
    Public Event Disconnected(sender As Object, e As EventArgs)
    Public Event Faulted(sender As Object, e As EventArgs)
    Public Event LineUnavailable(sender As Object, e As HardwareServerEventArgs)
    Public Event DeviceUnavailable(sender As Object, e As HardwareServerEventArgs)
    Public Event ConfigurationChanged(sender As Object, e As HardwareConfigEventArgs)

    ''' <summary>
    ''' Supplies the address and port used to build the endpoint in Connect, and is passed back in
    ''' server-related event arguments.
    ''' </summary>
    Public Property Server As New ServerInfo

    ''' <summary>
    ''' If true then the class automatically subscribes to all lines as
    ''' configured in the LineConnection collection
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AutoSubscribeToLines() As Boolean = True

    ''' <summary>
    ''' Format the key you use to identify YOUR connection
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ConnectionReference As String = ""

    ''' <summary>
    ''' Assigning the WithEvents collection here hooks _LineSubscriptions_CollectionChanged, so
    ''' adding or removing subscriptions later can subscribe or unsubscribe on the live channel.
    ''' </summary>
    Public Sub New(YourConnectionReference As String)
        ConnectionReference = YourConnectionReference
        _LineSubscriptions = New Collections.ObjectModel.ObservableCollection(Of ClientLineSubscription)
    End Sub

    ''' <summary>
    ''' Invoked by the server through the duplex channel, because Connect passes this instance to
    ''' the channel factory as the callback object.
    ''' </summary>
    Protected Friend Sub HardwareEvents(ClientKey As String, Events As List(Of HardwareEvent)) Implements IHardwareCallback.HardwareEvents
        RaiseEvent OnHardwareEvents(Me, New HardwareEventArgs(ClientKey, Events))
    End Sub

    Protected Friend Sub ServiceTerminating() Implements IHardwareCallback.ServiceTerminating
        RaiseEvent OnServiceTerminating(Me, New HardwareServerEventArgs(ClientKey, Server))
    End Sub

    ' Open up a connection to the server
    Public Function Connect() As HardwareReturnCodeEnum
        ' Builds a fresh duplex channel, registers with the server, optionally subscribes every
        ' configured line, then records the state and raises Connected. Results come back as
        ' return codes; exceptions are turned into codes and LastError.
        ___BRDebug.EnterMethod()

        ' Many checks
        If Me.Server Is Nothing OrElse String.IsNullOrEmpty(Me.Server.Address.Trim()) Then
            ' A blank or whitespace-only address is rejected before any channel work, returning
            ' InvalidParameter without touching the existing channel.
            ___BRDebug.ExitMethod("No Server")
            Return HardwareReturnCodeEnum.InvalidParameter
        End If

        'Create binding.
        Dim EndPointBind = New NetTcpBinding(SecurityMode.None, True)

        'Create the endpoint address.
        Dim EndPointAddr As EndpointAddress
        Try
            Dim ServerURINetTcp As Uri = New Uri("net.tcp://" & Me.Server.Address & ":" & Me.Server.Port & "/GaldeLio.HardwareService5")
            EndPointAddr = New EndpointAddress(ServerURINetTcp)
        Catch ex As Exception
            mLastError = ex.Message
            ___BRDebug.ExitMethod("Error : " & ex.Message)
            Return HardwareReturnCodeEnum.InvalidParameter
        End Try

        Try

            ___BRDebug.Append("Creating Channel", DebugMode.Verbose, DebugIndent.None)
            ' The binding's own reliable session is configured in place; Mono has none.
            If EndPointBind.ReliableSession IsNot Nothing Then
                EndPointBind.ReliableSession.Enabled = True
                EndPointBind.ReliableSession.InactivityTimeout = TimeSpan.MaxValue
            End If
            ' Sends and opens fail after 10 seconds, while the unlimited receive timeout keeps an
            ' idle duplex session open for callbacks that may come much later.
            EndPointBind.CloseTimeout = TimeSpan.FromSeconds(10)
            EndPointBind.OpenTimeout = TimeSpan.FromSeconds(10)
            EndPointBind.SendTimeout = TimeSpan.FromSeconds(10)
            EndPointBind.ReceiveTimeout = TimeSpan.MaxValue

            ' 1024 * 1024 * 1024 = 1,073,741,824 bytes (1 GiB), which still fits in Int32 and
            ' becomes the limit for message size, buffers and reader quotas alike.
            Dim p As Integer = 1024 * 1024 * 1024
            EndPointBind.MaxReceivedMessageSize = p
            EndPointBind.MaxBufferSize = p
            EndPointBind.MaxBufferPoolSize = p

            ' Limits XML nesting depth of incoming messages to 32 levels, independent of the size
            ' limits around it.
            EndPointBind.ReaderQuotas.MaxDepth = 32
            EndPointBind.ReaderQuotas.MaxArrayLength = p
            EndPointBind.ReaderQuotas.MaxStringContentLength = p

            'Create the channel.
            If mChannelFactory IsNot Nothing Then mChannelFactory.Abort()
            ' Any earlier factory is aborted first, which also tears down its channels, so
            ' reconnecting never leaves two sessions open. Passing Me makes this object the target
            ' of every server callback.
            mChannelFactory = New DuplexChannelFactory(Of IHardwareServer)(Me, EndPointBind, EndPointAddr)
            mServerChannel = mChannelFactory.CreateChannel()    'Create an instance of the channel interface and keep a reference to it so it can also be accessed directly.

            ' Keep a reference to the communication object. This allows the ConnectionState property to function.
            mCommObject = CType(mServerChannel, ICommunicationObject)
            ' Every later server call sends mClientHandle, so the value it holds after
            ' registration identifies this client on the server.
            Dim returnCode As HardwareReturnCodeEnum = mServerChannel.Register("{ECECA602-9DAB-46F8-8E46-62B24AF38E18}", ConnectionReference, mClientHandle, ClientKey)

            ___BRDebug.Append("Create Channel : " & returnCode.ToString(), DebugMode.Verbose, DebugIndent.None)

            If returnCode = HardwareReturnCodeEnum.OK = True Then
                ' At this point you CAN subscribe to events for the various line states.
                ' Invoke here. Assume the connection is OK, and start subscribing to the various client connections
                If AutoSubscribeToLines Then
                    ' Each line is subscribed in its own Try, so one failing line only logs and
                    ' the loop continues. DeviceNotAvailable and LineNotAvailable raise their
                    ' events but do not change the OK that Connect returns.
                    For Each c In LineConnections
                        ___BRDebug.Append("Subscribing to " & c.Parent.Server.Description & ", line: " & c.RemoteName & " (remote name), " & c.LocalName & " (local name)", DebugMode.Verbose, DebugIndent.None)
                        Try
                            returnCode = mServerChannel.Subscribe(mClientHandle, c.ServerDeviceIndex, c.DeviceLineIndex)
                            ___BRDebug.Append("Subscribe : " & returnCode.ToString(), DebugMode.Verbose, DebugIndent.None)
                            If returnCode = HardwareReturnCodeEnum.DeviceNotAvailable Then
                                RaiseEvent DeviceUnavailable(Me, New HardwareServerEventArgs(ClientKey, Server))
                            End If
                            If returnCode = HardwareReturnCodeEnum.LineNotAvailable Then
                                RaiseEvent LineUnavailable(Me, New HardwareServerEventArgs(ClientKey, Server))
                            End If
                        Catch ex As Exception
                            ___BRDebug.Append("Error subscribing: " & ex.Message, DebugMode.Verbose, DebugIndent.None)
                        End Try
                    Next
                End If
                Connect = HardwareReturnCodeEnum.OK
                ' Registration succeeded, so we are connected at this point
                mState = HardwareClientConnectionStateEnum.Connected
                RaiseEvent Connected(Me, EventArgs.Empty)
            Else
                ' A registration refusal passes the server's own code through and leaves the state
                ' Disconnected without raising Connected.
                Connect = returnCode
                mState = HardwareClientConnectionStateEnum.Disconnected
            End If
        Catch ex As Exception
            ' Any failure while configuring, creating the channel or calling the server ends as
            ' CommunicationError with state Invalid and the message kept in LastError.
            ___BRDebug.Append(ex.Message(), DebugMode.Verbose, DebugIndent.None)
            mLastError = ex.Message()
            Connect = HardwareReturnCodeEnum.CommunicationError
            mState = HardwareClientConnectionStateEnum.Invalid
        End Try

        ' End function
        ___BRDebug.ExitMethod()
    End Function

    ''' <summary>
    ''' Failures come back as text beginning "Error: ", so callers tell success from failure only by
    ''' reading the string.
    ''' </summary>
    Public Function AdminQueryState(ByRef Password As String) As String
        Try
            Return mServerChannel.AdminQueryState(Password)
        Catch ex As Exception
            Return "Error: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing on any exception, including calls made before Connect has created a channel.
    ''' </summary>
    Public Function AdminQueryStateObject(ByRef Password As String) As HardwareServerState
        Try
            Return mServerChannel.AdminQueryStateObject(Password)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function GetVersion() As Version
        Try
            Return mServerChannel.GetVersion()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A failed call returns an empty list, which looks the same as a server reporting no lines.
    ''' </summary>
    Public Function GetAllLineStates(ByRef Password As String) As List(Of CurrentLineState)
        ___BRDebug.EnterMethod()
        Try
            Return mServerChannel.GetAllLineStates(Password)
        Catch ex As Exception
            ___BRDebug.Append("Error: " & ex.Message, DebugMode.Verbose, DebugIndent.None)
            Return New List(Of CurrentLineState)
        End Try
    End Function

    ''' <summary>
    ''' Uses the ClientHandle property, which returns the same mClientHandle used by the other
    ''' calls.
    ''' </summary>
    Public Function SubscribeToMonitoring() As HardwareReturnCodeEnum
        ___BRDebug.EnterMethod()
        Try
            Return mServerChannel.SubscribeToMonitoring(ClientHandle)
        Catch ex As Exception
            Return HardwareReturnCodeEnum.CommunicationError
        End Try
    End Function

    Public Function UnsubscribeFromMonitoring() As HardwareReturnCodeEnum
        ___BRDebug.EnterMethod()
        Try
            Return mServerChannel.UnsubscribeFromMonitoring(ClientHandle)
        Catch ex As Exception
            Return HardwareReturnCodeEnum.CommunicationError
        End Try
    End Function


    ''' <summary>
    ''' Unsubscribes each configured line and unregisters only while the channel reports Opened;
    ''' afterwards it always aborts the factory. Per-line and unregister failures are logged and
    ''' skipped so teardown continues.
    ''' </summary>
    Public Function Disconnect() As HardwareReturnCodeEnum
        ___BRDebug.EnterMethod()
        If Me.ConnectionState = HardwareCommunicationState.Opened Then
            ' Need to gracefully unregister everything
            For Each c In LineConnections()
                ___BRDebug.Append("Unsubscribing to " & c.Parent.Server.Description & ", line: " & c.RemoteName & " (remote name), " & c.LocalName & " (local name)", DebugMode.Verbose, DebugIndent.None)
                Try
                    mServerChannel.Unsubscribe(mClientHandle, c.ServerDeviceIndex, c.DeviceLineIndex)
                Catch ex As Exception
                    ___BRDebug.Append("Error unsubscribing: " & ex.Message, DebugMode.Verbose, DebugIndent.None)
                End Try
            Next
            ' Unloads entirely
            ___BRDebug.Append("Unregistering...", DebugMode.Verbose, DebugIndent.None)
            Try
                mServerChannel.UnRegister(mClientHandle, True)
            Catch ex As Exception
                ___BRDebug.Append("Error unregistering: " & ex.Message, DebugMode.Verbose, DebugIndent.None)
            End Try
        End If

        ' Kill the channel(s)...
        Try
            ___BRDebug.Append("Aborting server channel", DebugMode.Verbose, DebugIndent.None)
            With mServerChannel
                Try
                    ___BRDebug.Append("Closing server channel factory", DebugMode.Verbose, DebugIndent.None)
                    ' Aborting the factory closes the channel it created. If Connect never made a
                    ' factory this throws, and the catch reports CommunicationError with state
                    ' Invalid.
                    mChannelFactory.Abort()
                    mState = HardwareClientConnectionStateEnum.Disconnected
                    Disconnect = HardwareReturnCodeEnum.OK
                    RaiseEvent Disconnected(Me, EventArgs.Empty)
                Catch ex As Exception
                    ___BRDebug.Append("Error (inner): " & ex.Message, DebugMode.Verbose, DebugIndent.None)
                    mState = HardwareClientConnectionStateEnum.Invalid
                    Disconnect = HardwareReturnCodeEnum.CommunicationError
                Finally
                    ' Clearing the reference in every case means a later Connect or Dispose finds
                    ' no factory to abort or close.
                    mChannelFactory = Nothing
                End Try
            End With
        Catch ex As Exception
            ___BRDebug.Append("Error (outer): " & ex.Message, DebugMode.Verbose, DebugIndent.None)
            mState = HardwareClientConnectionStateEnum.Invalid
            Disconnect = HardwareReturnCodeEnum.CommunicationError
        End Try
        ___BRDebug.ExitMethod()
    End Function

    ''' <summary>
    ''' All query wrappers below share one pattern: the server's result on success, or Nothing with
    ''' the message stored in LastError.
    ''' </summary>
    Public Function GetAvailableHardware() As HardwareConfiguration
        Try
            Return Me.mServerChannel.GetAvailableHardware
        Catch ex As Exception
            ___BRDebug.Append(ex.Message, DebugMode.Verbose, DebugIndent.None)
            mLastError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same failure contract as GetAvailableHardware; the server decides what this variant returns.
    ''' </summary>
    Public Function QueryHardware() As HardwareConfiguration
        Try
            Return Me.mServerChannel.QueryHardware
        Catch ex As Exception
            ___BRDebug.Append(ex.Message, DebugMode.Verbose, DebugIndent.None)
            mLastError = ex.Message
            Return Nothing
        End Try
    End Function

    Public Function QueryHardware2() As HardwareConfiguration
        Try
            Return Me.mServerChannel.QueryHardware2
        Catch ex As Exception
            ___BRDebug.Append(ex.Message, DebugMode.Verbose, DebugIndent.None)
            mLastError = ex.Message
            Return Nothing
        End Try
    End Function

    Public Function QueryHardware3() As HardwareConfiguration
        Try
            Return Me.mServerChannel.QueryHardware3
        Catch ex As Exception
            ___BRDebug.Append(ex.Message, DebugMode.Verbose, DebugIndent.None)
            mLastError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a list of device information rather than a full configuration; still Nothing on
    ''' failure.
    ''' </summary>
    Public Function QueryHardwareSlim() As List(Of HardwareDeviceInformation)
        Try
            Return Me.mServerChannel.QueryHardwareSlim
        Catch ex As Exception
            ___BRDebug.Append(ex.Message, DebugMode.Verbose, DebugIndent.None)
            mLastError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns Clear on failure, which cannot be told apart from a real Clear line. LastError is
    ''' only reset by Ping, so check it with that in mind.
    ''' </summary>
    Public Function GetLineState(ServiceDeviceNumber As Integer, LineNumber As Integer) As HardwareLineStateEnum
        Try
            Return Me.mServerChannel.GetLineState(mClientHandle, ServiceDeviceNumber, LineNumber)
        Catch ex As Exception
            ___BRDebug.Append(ex.Message, DebugMode.Verbose, DebugIndent.None)
            mLastError = ex.Message
            Return HardwareLineStateEnum.Clear
        End Try
    End Function

    ''' <summary>
    ''' A communication failure also reads as False, the same as a line that is off.
    ''' </summary>
    Public Function GetLineIsOn(ServiceDeviceNumber As Integer, LineNumber As Integer) As Boolean
        ' Returns TRUE if set ON regardless of the hardware setting LOW on or LOW off. 
        Try
            Return Me.mServerChannel.GetLineIsOn(mClientHandle, ServiceDeviceNumber, LineNumber)
        Catch ex As Exception
            ___BRDebug.Append(ex.Message, DebugMode.Verbose, DebugIndent.None)
            mLastError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Server return codes pass through unchanged; only exceptions become CommunicationError.
    ''' </summary>
    Public Function RegisterHeartbeatLine(ServiceDeviceNumber As Integer, LineNumber As Integer) As HardwareReturnCodeEnum
        Try
            Return Me.mServerChannel.RegisterHeartbeatLine(mClientHandle, ServiceDeviceNumber, LineNumber)
        Catch ex As Exception
            ___BRDebug.Append(ex.Message, DebugMode.Verbose, DebugIndent.None)
            mLastError = ex.Message
            Return HardwareReturnCodeEnum.CommunicationError
        End Try
    End Function

    Public Function UnregisterHeartbeatLine(ServiceDeviceNumber As Integer, LineNumber As Integer) As HardwareReturnCodeEnum
        Try
            Return Me.mServerChannel.UnregisterHeartbeatLine(mClientHandle, ServiceDeviceNumber, LineNumber)
        Catch ex As Exception
            ___BRDebug.Append(ex.Message, DebugMode.Verbose, DebugIndent.None)
            mLastError = ex.Message
            Return HardwareReturnCodeEnum.CommunicationError
        End Try
    End Function

    ''' <summary>
    ''' newState and PulseDuration are sent to the server unchanged together with this client's
    ''' handle.
    ''' </summary>
    Public Function SetHardwareLine(ServiceDeviceNumber As Integer, LineNumber As Integer, newState As _
                                    HardwareLineStateEnum, PulseDuration As Timespan) As HardwareReturnCodeEnum
        Try
            Return Me.mServerChannel.SetHardwareLine(mClientHandle, ServiceDeviceNumber, LineNumber, newState, PulseDuration)
        Catch ex As Exception
            ___BRDebug.Append(ex.Message, DebugMode.Verbose, DebugIndent.None)
            mLastError = ex.Message
            Return HardwareReturnCodeEnum.CommunicationError
        End Try
    End Function

    ''' <summary>
    ''' Subscribes on the server directly without adding to LineConnections. Disconnect therefore
    ''' won't unsubscribe it, and Connect won't subscribe it again.
    ''' </summary>
    Public Function Subscribe(ServiceDeviceNumber As Integer, LineNumber As Integer) As HardwareReturnCodeEnum
        Try
            Return Me.mServerChannel.Subscribe(mClientHandle, ServiceDeviceNumber, LineNumber)
        Catch ex As Exception
            ___BRDebug.Append(ex.Message, DebugMode.Verbose, DebugIndent.None)
            mLastError = ex.Message
            Return HardwareReturnCodeEnum.CommunicationError
        End Try
    End Function

    ''' <summary>
    ''' currentState is passed by reference into the service call, so the server's reply can set it
    ''' for the caller.
    ''' </summary>
    Public Function SubscribeWithStateReturn(ServiceDeviceNumber As Integer, LineNumber As Integer, ByRef currentState As Boolean) As _
                                        HardwareReturnCodeEnum
        Try
            Return Me.mServerChannel.SubscribeWithStateReturn(mClientHandle, ServiceDeviceNumber, LineNumber, currentState)
        Catch ex As Exception
            ___BRDebug.Append(ex.Message, DebugMode.Verbose, DebugIndent.None)
            mLastError = ex.Message
            Return HardwareReturnCodeEnum.CommunicationError
        End Try
    End Function

    ''' <summary>
    ''' Like Subscribe, this acts on the server only and leaves the LineConnections collection
    ''' untouched.
    ''' </summary>
    Public Function Unsubscribe(ServiceDeviceNumber As Integer, LineNumber As Integer) As HardwareReturnCodeEnum
        Try
            Return Me.mServerChannel.Unsubscribe(mClientHandle, ServiceDeviceNumber, LineNumber)
        Catch ex As Exception
            ___BRDebug.Append(ex.Message, DebugMode.Verbose, DebugIndent.None)
            mLastError = ex.Message
            Return HardwareReturnCodeEnum.CommunicationError
        End Try
    End Function

    ''' <summary>
    ''' Set in Connect to the channel, so the Closed and Faulted handlers at the end of the class
    ''' follow the current channel.
    ''' </summary>
    Private WithEvents mCommObject As ICommunicationObject
    Private mServerChannel As IHardwareServer
    Private mChannelFactory As DuplexChannelFactory(Of IHardwareServer)
    ''' <summary>
    ''' Starts as the shared invalid handle until Connect registers with the server.
    ''' </summary>
    Private mClientHandle As UInteger = HardwareShared.InvalidClientHandle
    Private mLastError As String = ""
    ''' <summary>
    ''' Set to Connected, Disconnected or Invalid by Connect and Disconnect to record the outcome of
    ''' the last attempt.
    ''' </summary>
    Private mState As HardwareClientConnectionStateEnum
    Private disposedValue As Boolean

    ''' <summary>
    ''' Auto assigned
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ClientKey As String = ""

    Friend ReadOnly Property ClientHandle
        Get
            Return mClientHandle
        End Get
    End Property

    ''' <summary>
    ''' Returns blank if no error or a few words naming the issue
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LastError As String
        Get
            Return mLastError
        End Get
    End Property

    ''' <summary>
    ''' Returns a snapshot array, so callers can loop over it while the underlying collection is
    ''' changed, as ClearSubscriptions does.
    ''' </summary>
    Public ReadOnly Property LineConnections As ClientLineSubscription()
        Get
            Return _LineSubscriptions.ToArray
        End Get
    End Property

    Dim WithEvents _LineSubscriptions As Collections.ObjectModel.ObservableCollection(Of ClientLineSubscription)

    ' Add a single line subscription to be used after/while connecting to the server
    Public Function AddLineSubscription(ByRef line As ClientLineSubscription) As Boolean
        ' Parent is filled in when missing because the subscribe logging reads
        ' Parent.Server.Description. Adding triggers CollectionChanged, which subscribes at once
        ' if the channel is open. The same line may be added more than once.
        ___BRDebug.EnterMethod()
        Try
            If line.Parent Is Nothing Then line.Parent = Me

            _LineSubscriptions.Add(line)
            AddLineSubscription = True
        Catch ex As Exception
            ___BRDebug.Append("Error: " & ex.Message, DebugMode.Verbose, DebugIndent.None)
            AddLineSubscription = False
        End Try
        ___BRDebug.ExitMethod()
    End Function

    ' Removes a single line subscription from the subscription collection
    Public Function RemoveLineSubscription(ByRef line As ClientLineSubscription) As Boolean
        ___BRDebug.EnterMethod()
        Try
            ' Removing a line that is not in the collection raises no change event, and the method
            ' still returns True.
            _LineSubscriptions.Remove(line)
            RemoveLineSubscription = True
        Catch ex As Exception
            ___BRDebug.Append("Error: " & ex.Message, DebugMode.Verbose, DebugIndent.None)
            RemoveLineSubscription = False
        End Try
        ___BRDebug.ExitMethod()
    End Function

    Public Function ClearSubscriptions() As Boolean
        ___BRDebug.EnterMethod()
        Try
            ' Removing lines one at a time raises a Remove notification with OldItems for each, so
            ' each one is unsubscribed. A bare Clear raises Reset with no OldItems, which the
            ' change handler ignores.
            For Each line In LineConnections
                _LineSubscriptions.Remove(line)
            Next
            _LineSubscriptions.Clear()
            ClearSubscriptions = True
        Catch ex As Exception
            ___BRDebug.Append("Error: " & ex.Message, DebugMode.Verbose, DebugIndent.None)
            ClearSubscriptions = False
        End Try
        ___BRDebug.ExitMethod()
    End Function

    Public ReadOnly Property ConnectionState As HardwareCommunicationState
        Get
            ' Preset to Closed so that a missing channel, or an exception while reading its state,
            ' both report Closed.
            ConnectionState = HardwareCommunicationState.Closed
            Try
                If mServerChannel Is Nothing Then
                    Return HardwareCommunicationState.Closed
                Else
                    Return CType(mServerChannel, ICommunicationObject).State
                End If
            Catch ex As Exception
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Keeps the server in step with the collection only while the channel is Opened; offline
    ''' changes wait for AutoSubscribeToLines on the next Connect. Exceptions here are not caught
    ''' and reach the Add or Remove method's catch after the collection has already changed, so that
    ''' method returns False.
    ''' </summary>
    Private Sub _LineSubscriptions_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles _LineSubscriptions.CollectionChanged
        ___BRDebug.EnterMethod()
        If Me.ConnectionState = HardwareCommunicationState.Opened Then
            If e.NewItems IsNot Nothing Then
                For Each newItem As ClientLineSubscription In e.NewItems
                    ___BRDebug.Append("Subscribing to " & newItem.Parent.Server.Description & ", line: " & newItem.RemoteName & " (remote name), " & newItem.LocalName & " (local name)", DebugMode.Verbose, DebugIndent.None)
                    mServerChannel.Subscribe(mClientHandle, newItem.ServerDeviceIndex, newItem.DeviceLineIndex)
                Next
            End If
            If e.OldItems IsNot Nothing Then
                For Each oldItem As ClientLineSubscription In e.OldItems
                    ___BRDebug.Append("Unsubscribing to " & oldItem.Parent.Server.Description & ", line: " & oldItem.RemoteName & " (remote name), " & oldItem.LocalName & " (local name)", DebugMode.Verbose, DebugIndent.None)
                    mServerChannel.Unsubscribe(mClientHandle, oldItem.ServerDeviceIndex, oldItem.DeviceLineIndex)
                Next
            End If
        End If
        ___BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Returns False without a channel. A call that completes clears LastError even when the
    ''' server's code is not OK; an exception returns False and leaves LastError as it was.
    ''' </summary>
    Public Function Ping() As Boolean
        If mServerChannel Is Nothing Then
            Return False
        End If
        ___BRDebug.EnterMethod()
        Try
            Ping = mServerChannel.Ping(mClientHandle) = HardwareReturnCodeEnum.OK
            mLastError = ""
        Catch ex As Exception
            ___BRDebug.Append("Error: " & ex.Message, DebugMode.Verbose, DebugIndent.None)
            Ping = False
        End Try
        ___BRDebug.ExitMethod()
    End Function

    ''' <summary>
    ''' Server callback passing a new configuration straight through to ConfigurationChanged
    ''' subscribers.
    ''' </summary>
    Public Sub HardwareConfigurationChanged(NewConfig As HardwareConfiguration) Implements IHardwareCallback.HardwareConfigurationChanged
        ' Does this ever happen?
        RaiseEvent ConfigurationChanged(Me, New HardwareConfigEventArgs(NewConfig))
    End Sub

    ''' <summary>
    ''' Tries a graceful Close first and falls back to Abort if Close throws. After Disconnect the
    ''' factory is Nothing and nothing is closed; the flag makes repeated calls do nothing.
    ''' </summary>
    Protected Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If mChannelFactory IsNot Nothing Then
                    Try
                        mChannelFactory.Close()
                    Catch ex As Exception
                        mChannelFactory.Abort()
                    End Try
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Fires when the current channel closes, independently of the Disconnected event that
    ''' Disconnect raises itself.
    ''' </summary>
    Private Sub mCommObject_Closed(sender As Object, e As EventArgs) Handles mCommObject.Closed
        RaiseEvent Disconnected(Me, e)
    End Sub

    Private Sub mCommObject_Closing(sender As Object, e As EventArgs) Handles mCommObject.Closing

    End Sub

    ''' <summary>
    ''' Forwards a faulted channel to subscribers. The channel is not reopened here, so a new
    ''' Connect is needed.
    ''' </summary>
    Private Sub mCommObject_Faulted(sender As Object, e As EventArgs) Handles mCommObject.Faulted
        RaiseEvent Faulted(Me, e)
    End Sub

    Private Sub mCommObject_Opened(sender As Object, e As EventArgs) Handles mCommObject.Opened

    End Sub

    Private Sub mCommObject_Opening(sender As Object, e As EventArgs) Handles mCommObject.Opening

    End Sub
End Class
