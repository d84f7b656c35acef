''' <summary>
''' HTTP Support for Hardware Service.
''' </summary>
<System.ServiceModel.ServiceBehavior(InstanceContextMode:=System.ServiceModel.InstanceContextMode.Single, AutomaticSessionShutdown:=True, ConcurrencyMode:=System.ServiceModel.ConcurrencyMode.Reentrant, IncludeExceptionDetailInFaults:=True, MaxItemsInObjectGraph:=2147483647)>
Partial Public NotInheritable Class HardwareServer
    Implements IHardwareServer, System.IDisposable

    Public Const ClientExpiryTimeoutMins As Single = 2.5F

    Private _UpdateTimer As System.Timers.Timer

    ''' <summary>
    ''' Returns a <see cref="ClientRegistrationResult"/> to the client who called this method
    ''' </summary>
    ''' <param name="RegistrationKey">Indicates the version you have been coded for.  The server will either give you a compatible interface, or will throw an exception back at you.</param>
    ''' <param name="YourConnectionReference">Some text to identify your connection.  This can be anything at all, so long as it is consistent each time you restart your program - it is used by Hardware Server to logging transactions to the correct instance of your program</param>
    ''' <returns></returns>
    ''' <remarks>This differs from the other WebAPI method, in that it cannot use a callback method for the Hardware Server to call back over.  It therefore assumes that the Client COULD BE behind NAT.</remarks>
    Public Function RegisterHttp(
            ByVal RegistrationKey As String,
            ByVal YourConnectionReference As String,
            ByVal sClientIdKey As String,
            ByVal ipAddress As String) _
            As ClientRegistrationResult _
            Implements IHardwareServer.RegisterHttp

        Call ___BRDebug.EnterMethod2(DebugMode.Trace,
                                     String.Format("ClientReference: '{0}', sClientIDKey: {1}, address: {2}",
                                                   YourConnectionReference, sClientIdKey, ipAddress))

        Dim result As New ClientRegistrationResult

        If String.IsNullOrWhiteSpace(YourConnectionReference) Then
            result.Result = HardwareReturnCodeEnum.InvalidParameter
            ___BRDebug.ExitMethod2(DebugMode.Trace, "No connection ref specified")
            Return result
        End If
        If StrComp(RegistrationKey, "{ECECA602-9DAB-46F8-8E46-62B24AF38E18}", CompareMethod.Text) <> 0 Then
            result.Result = HardwareReturnCodeEnum.InvalidRegistrationKey
            ___BRDebug.ExitMethod2(DebugMode.Trace, result.Result.ToString)
            Return result
        End If
        Try

            Dim clientConnectionTemp As ClientConnectionInfo
            Dim newClientId As UInt32 = HardwareShared.InvalidClientHandle
            Dim valueExists As Boolean = False
            SyncLock _SrClientsLock

                ___BRDebug.Append2(DebugMode.Trace, "Register request from HTTP " & ipAddress)

                For i As Integer = _SrClients.Count - 1 To 0 Step -1
                    If _SrClients(i).TheirConnectionReference = YourConnectionReference Then
                        result.Result = HardwareReturnCodeEnum.OK
                        result.ClientHandle = CInt(_SrClients(i).ClientHandle)
                        ___BRDebug.ExitMethod2(DebugMode.Trace, result.Result.ToString)
                        Return result
                    End If
                Next

                If _SrClients.Count >= HardwareShared.MaxClients Then
                    result.Result = HardwareReturnCodeEnum.TooManyClients
                    ___BRDebug.ExitMethod2(DebugMode.Trace, result.Result.ToString)
                    Return result
                End If

                Dim lAllClients = _Clients.ToList()
                lAllClients.AddRange(_SrClients)
                Dim lClientIDs = (From c In lAllClients Select c.ClientHandle).OrderBy(Function(xx) xx).ToList
                For clientId As Integer = 1 To HardwareShared.MaxClients
                    valueExists = False
                    If lClientIDs.Contains(CUInt(clientId)) Then
                        valueExists = True
                    End If
                    If valueExists = False Then
                        newClientId = CUInt(clientId)
                        Exit For
                    End If
                Next
                If newClientId = HardwareShared.InvalidClientHandle Then
                    result.Result = HardwareReturnCodeEnum.TooManyClients
                    ___BRDebug.ExitMethod2(DebugMode.Trace, "Too many clients")
                    Return result
                End If

                ___BRDebug.Append("HTTP Client handle is " & newClientId, DebugMode.Trace, DebugIndent.None)

                ___BRDebug.Append("Registering new HTTP client with handle " & newClientId & " and ConnectionReference of " & YourConnectionReference, DebugMode.Trace, DebugIndent.None)
                clientConnectionTemp = New ClientConnectionInfo(newClientId, Nothing, sClientIdKey) With {
                    .IPEndpoint = New System.Net.IPEndPoint(System.Net.IPAddress.Parse(ipAddress), 0),
                    .TheirConnectionReference = YourConnectionReference
                }
                clientConnectionTemp.ConnectTime = DateTime.UtcNow
                clientConnectionTemp.LastCommunicationTime = clientConnectionTemp.ConnectTime

                'THIS client handle is the one to use
                'NOT m_IncomingClientHandle or m_OutgoingClientHandle!
                'These are only to establish comms - not to maintain them
                ___BRDebug.Append("HTTP Client is registered with handle " & newClientId, DebugMode.Trace, DebugIndent.None)

                'Add this info to our list of HTTP clients
                _SrClients.Add(clientConnectionTemp)

            End SyncLock

            Call AddServerLogEntry(clientConnectionTemp,
                                   String.Format("{0}: Registered via HTTP", clientConnectionTemp.TheirConnectionReference),
                                   HardwareServerLogEntry.StatusEnum.OK)

            RaiseEvent ClientRegistered(Me, New HardwareRequestEventArgs(clientConnectionTemp.IPEndpoint, CInt(newClientId), ""))

            result.ClientHandle = CInt(newClientId)
            result.Result = HardwareReturnCodeEnum.OK
        Catch ex As Exception
            result.Result = HardwareReturnCodeEnum.CommunicationError
            ___BRDebug.ReportError("registering http client", ex, True)
        End Try
        ___BRDebug.ExitMethod2(DebugMode.Trace, "")
        Return result
    End Function

    ''' <summary>
    ''' Asks the server to remove this client's onnection information from its structures.  All connections and subscriptions will be removed.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' The client may call this when closing down, and that should be all... 
    ''' However if everything is not cleared up properly, then memory may become an issue over time.</remarks>
    Public Function UnregisterHttp(ByVal connectionReference As String) As HardwareReturnCodeEnum Implements IHardwareServer.UnregisterHttp

        Call ___BRDebug.EnterMethod2(DebugMode.Trace, String.Format("connectionReference:{0}", connectionReference))

        Try
            Dim target As ClientConnectionInfo

            SyncLock _SrClientsLock

                target = GetSrClientByConnectionReference(connectionReference)

                If target IsNot Nothing Then
                    ___BRDebug.Append("Found HTTP client, unregistering", DebugMode.Trace, DebugIndent.None)
                    'in case we still have a device open and believe it or not, I HAVE seen that happen.
                    target.ClearSubscriptions()
                    '...or the heartbeat line
                    If target.HeartbeatLine IsNot Nothing Then
                        UnsetHeartbeatLine(target.ClientHandle, target.HeartbeatLine.ServerDeviceIndex, target.HeartbeatLine.DeviceLineIndex)
                    End If
                    _SrClients.Remove(target)
                Else
                    ___BRDebug.Append("Not registered", DebugMode.Trace, DebugIndent.None)
                    Return HardwareReturnCodeEnum.NotRegistered
                End If

                target.LastCommunicationTime = Date.UtcNow

                Call AddServerLogEntry(target,
                                       String.Format("{0}: Unregistered", target.TheirConnectionReference),
                                       HardwareServerLogEntry.StatusEnum.OK)

            End SyncLock

            RaiseEvent ClientUnregistered(Me, New HardwareRequestEventArgs(target.IPEndpoint, CInt(target.ClientHandle), ""))

            Return HardwareReturnCodeEnum.OK
        Catch ex As Exception
            ___BRDebug.ReportError("unregistering http client", ex, True)
            Return HardwareReturnCodeEnum.CommunicationError
        Finally
            ___BRDebug.ExitMethod2(DebugMode.Trace, "")
        End Try

    End Function

    Friend Function SetHardwareLineHttp(
        ByVal clientReference As String,
        ByVal deviceReference As Integer,
        ByVal lineIndex As Integer,
        ByVal newState As HardwareLineStateEnum,
        ByVal pulseDuration As System.TimeSpan) _
        As HardwareReturnCodeEnum Implements IHardwareServer.SetHardwareLineHttp

        Call ___BRDebug.EnterMethod2(DebugMode.Trace,
                                     String.Format("ClientReference: '{0}', deviceRef: {1}, line: {2}, newState: {3}, pulseDuration: {4}",
                                                   clientReference, deviceReference, lineIndex, newState, pulseDuration))

        Dim client = GetSrClientByConnectionReference(clientReference)
        If client Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Trace, "Client not registered")
            Return HardwareReturnCodeEnum.NotRegistered
        End If

        'Check we are connected to this device
        Dim subscription = (From s In client.Subscriptions
                            Where s.Item1 = deviceReference).FirstOrDefault
        If subscription Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Trace, "Client not subscribed")
            Return HardwareReturnCodeEnum.NotSubscribed
        End If

        Dim device = (From d In _Config.Devices
                      Where d.DeviceReference = deviceReference).FirstOrDefault
        If device Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Trace, String.Format("Device {0} not present", deviceReference))
            Return HardwareReturnCodeEnum.DeviceNotAvailable
        End If
        If device.Availability <> DeviceBase.AvailabilityEnum.Enabled Then
            ___BRDebug.ExitMethod2(DebugMode.Trace, String.Format("Device {0} not available", deviceReference))
            Return HardwareReturnCodeEnum.DeviceNotAvailable
        End If

        Dim line = (From l In device.Lines
                    Where l.LineIndex = lineIndex).FirstOrDefault
        If line Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Trace, String.Format("Line {0} not available", lineIndex))
            Return HardwareReturnCodeEnum.LineNotAvailable
        End If

        Call AddClientLogEntry(client,
                               String.Format("Changed Line '{0}' on device '{1}' to {2}", line.Description, device.Description, newState),
                               HardwareServerLogEntry.StatusEnum.OK)

        Dim finalResult = InternalSetHardwareLine(deviceReference,
                                                  lineIndex,
                                                  newState,
                                                  pulseDuration,
                                                  HWStateChange.LineStateChangeSourceEnum.ClientHttpConnection,
                                                  client.IPEndpoint.Address.ToString,
                                                  client.IPEndpoint)

        ___BRDebug.ExitMethod2(DebugMode.Trace, "")
        Return finalResult

    End Function

    Private Function GetSrClientByConnectionReference(ByVal connectionReference As String) As ClientConnectionInfo
        SyncLock _SrClientsLock
            Return (From c In _SrClients
                    Where c.TheirConnectionReference = connectionReference).FirstOrDefault
        End SyncLock
    End Function

    ''' <summary>
    ''' Establishes a connection to the specified hardware device, ready for reading/setting lines.
    ''' </summary>
    ''' <param name="deviceReference">Indicates the Device to Connect to.</param>
    ''' <returns>Returns a HardwareReturnCode, indicating the result of the connetion.</returns>
    ''' <remarks>Any client who calls this will be sent events whenever all or part of the device changes state.
    ''' It complements the functionality of the RegisterHardware pattern, which simply reports device arrival/removal</remarks>
    Friend Function SubscribeHttp(ByVal clientReference As String, ByVal deviceReference As Integer) As HardwareReturnCodeEnum Implements IHardwareServer.SubscribeHttp

        Call ___BRDebug.EnterMethod2(DebugMode.Trace, String.Format("ClientReference: '{0}', deviceRef: {1}", clientReference, deviceReference))

        Dim device = (From d In _Config.Devices
                      Where d.DeviceReference = deviceReference).FirstOrDefault
        If device Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Trace, String.Format("Device {0} not present", deviceReference))
            Return HardwareReturnCodeEnum.DeviceNotAvailable
        End If
        If device.Availability <> DeviceBase.AvailabilityEnum.Enabled Then
            ___BRDebug.ExitMethod2(DebugMode.Trace, String.Format("Device {0} not available", deviceReference))
            Return HardwareReturnCodeEnum.DeviceNotAvailable
        End If

        Dim client = GetSrClientByConnectionReference(clientReference)
        If client Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Trace, "Client not registered")
            Return HardwareReturnCodeEnum.NotRegistered
        End If

        Dim subscription As System.Tuple(Of Integer, Integer) = Nothing
        If client.Subscriptions IsNot Nothing Then
            subscription = (From s In client.Subscriptions
                            Where s.Item1 = deviceReference).FirstOrDefault
            If subscription IsNot Nothing Then
                ___BRDebug.ExitMethod2(DebugMode.Trace, "Client already subscribed")
                Return HardwareReturnCodeEnum.AlreadySubscribed
            End If
        End If

        client.Subscriptions.Add(New System.Tuple(Of Integer, Integer)(deviceReference, 0))  'Subscribe to ALL events

        ___BRDebug.ExitMethod2(DebugMode.Trace, "")
        Return HardwareReturnCodeEnum.OK

    End Function

    ''' <summary>
    ''' Closes a current connection to the specified hardware device.
    ''' </summary>
    ''' <param name="deviceReference">Indicates the Device to Connect to.</param>
    ''' <returns>Returns a HardwareReturnCode, indicating the result of the connetion.</returns>
    ''' <remarks>Don't forget to close after Subscribing, otherwise you will gradually clog up all your resources....</remarks>
    Friend Function UnsubscribeHttp(ByVal clientReference As String, ByVal deviceReference As Integer) As HardwareReturnCodeEnum Implements IHardwareServer.UnsubscribeHttp

        Call ___BRDebug.EnterMethod2(DebugMode.Trace, String.Format("ClientReference: '{0}', deviceRef: {1}", clientReference, deviceReference))

        'Check we are connected to this device
        Dim client = GetSrClientByConnectionReference(clientReference)

        If client Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Trace, "Client not registered")
            Return HardwareReturnCodeEnum.NotRegistered
        End If

        Dim subscription = (From s In client.Subscriptions
                           Where s.Item1 = deviceReference).FirstOrDefault
        If subscription Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Trace, "Client not subscribed")
            Return HardwareReturnCodeEnum.NotSubscribed
        End If

        client.Subscriptions.Remove(subscription)

        ___BRDebug.ExitMethod2(DebugMode.Trace, "")
        Return HardwareReturnCodeEnum.OK

    End Function

    ''' <summary>
    ''' Reads the current state of the specified line.
    ''' If the <paramref name="deviceReference"/> or <paramref name="lineIndex"/> is invalid then <see cref="HardwareLineStateEnum.Invalid"/> will be returned
    ''' </summary>
    Friend Function GetLineStateHttp(ByVal clientReference As String, ByVal deviceReference As Integer, ByVal lineIndex As Integer) As HardwareLineStateEnum Implements IHardwareServer.GetLineStateHttp

        Call ___BRDebug.EnterMethod2(DebugMode.Trace,
                                     String.Format("ClientReference: '{0}', deviceRef: {1}, line: {2}",
                                                   clientReference, deviceReference, lineIndex))

        'Check we are connected to this device
        Dim client = GetSrClientByConnectionReference(clientReference)

        If client Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Trace, "Client not registered")
            Return HardwareLineStateEnum.Invalid
        End If

        Dim subscription = (From s In client.Subscriptions
                            Where s.Item1 = deviceReference).FirstOrDefault
        If subscription Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Trace, String.Format("Device {0} not present", deviceReference))
            Return HardwareLineStateEnum.Invalid
        End If

        Dim device = (From d In _Config.Devices
                      Where d.DeviceReference = deviceReference).FirstOrDefault
        If device Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Trace, String.Format("Device {0} not found", deviceReference))
            Return HardwareLineStateEnum.Invalid
        End If

        Dim line = (From l In device.Lines
                    Where l.LineIndex = lineIndex).FirstOrDefault
        If line Is Nothing Then
            ___BRDebug.ExitMethod2(DebugMode.Trace, String.Format("Line {0} not found", lineIndex))
            Return HardwareLineStateEnum.Invalid
        End If

        ___BRDebug.ExitMethod2(DebugMode.Trace, String.Format("Device {0} Line {1} is {2}", deviceReference, lineIndex, line.State))
        Return line.State

    End Function


End Class
