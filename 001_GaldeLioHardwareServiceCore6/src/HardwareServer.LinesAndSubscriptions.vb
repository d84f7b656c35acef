Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.IO
Imports System.Xml.Serialization
Imports Serilog
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web.Http
Imports Owin
Imports Microsoft.Owin.Hosting
Imports GaldeLio.Hardware.EndpointInterfaces
Imports System.Web.Http.Description

Partial Public NotInheritable Class HardwareServer
    Implements IHardwareServer
    Implements IDisposable

#Region "Properties"

#End Region

    ''' <summary>
    ''' Returns the current status and a filtered device list to a caller on the duplex channel,
    ''' announces the caller through ClientQueryHardware, and writes the caller's address to the
    ''' debug log. Any exception is logged, and the caller still gets a HardwareConfiguration,
    ''' possibly empty or partly filled.
    ''' </summary>
    Function QueryHardware2() As HardwareConfiguration Implements IHardwareServer.QueryHardware2

        EnterMethod()
        Dim returnData As New HardwareConfiguration
        Try
            ' The callback channel is fetched but not stored or used later in this method; it only
            ' exists during a duplex WCF call.
            Dim callback = OperationContext.Current.GetCallbackChannel(Of IHardwareCallback)
            ' RemoteEndpointMessageProperty carries the caller's IP address as a string and its
            ' port. Both are parsed into an IPEndPoint for the event below.
            Dim [property] As RemoteEndpointMessageProperty = OperationContext.Current.IncomingMessageProperties(RemoteEndpointMessageProperty.Name)
            Dim msg As String = $"Connection from {[property].Address}"
            Append(msg)

            ' Device number 0 is passed because a hardware query is not about any one device.
            RaiseEvent ClientQueryHardware(Me, New HardwareRequestEventArgs(New IPEndPoint(IPAddress.Parse([property].Address), [property].Port), 0))

            returnData.Status = _Config.Status
            ' TypeOf...IsNot drops DeviceBase3 instances and anything derived from them, so
            ' callers of this method never see those devices. QueryHardware3 returns them.
            returnData.Devices = (From d As DeviceBase In _Config.Devices Where TypeOf d IsNot DeviceBase3).ToList

        Catch ex As Exception
            Dim msg As String = $"Error querying hardware: {ex.Message}"
            Append(msg)
        Finally
            ExitMethod()
        End Try
        Return returnData
    End Function

    ''' <summary>
    ''' Performs the same logging and event raising as QueryHardware2, but returns the shared
    ''' _Config object itself, unfiltered, including DeviceBase3 devices.
    ''' </summary>
    Public Function QueryHardware3() As HardwareConfiguration Implements IHardwareServer.QueryHardware3
        EnterMethod()
        Try
            Dim callback = OperationContext.Current.GetCallbackChannel(Of IHardwareCallback)
            Dim [property] As RemoteEndpointMessageProperty = OperationContext.Current.IncomingMessageProperties(RemoteEndpointMessageProperty.Name)
            Dim msg As String = $"Connection from {[property].Address}"
            Append(msg)
            RaiseEvent ClientQueryHardware(Me, New HardwareRequestEventArgs(New IPEndPoint(IPAddress.Parse([property].Address), [property].Port), 0))
        Catch ex As Exception
            Dim msg As String = $"Error querying hardware: {ex.Message}"
            Append(msg)
        Finally
            ExitMethod()
        End Try
        ' _Config is returned even after an exception, because the Try block never replaces it.
        Return _Config
    End Function

    ''' <summary>
    ''' Builds a compact list with one HardwareDeviceInformation per enabled device, skipping null
    ''' entries. If GetDeviceInformation throws partway through, the error is logged and the entries
    ''' added so far are still returned.
    ''' </summary>
    Function QueryHardwareSlim() As List(Of HardwareDeviceInformation) Implements IHardwareServer.QueryHardwareSlim
        EnterMethod()
        Dim returnData As New List(Of HardwareDeviceInformation)
        Try
            For Each Device In (From d In _Config.Devices Where d IsNot Nothing AndAlso d.Availability = DeviceBase.AvailabilityEnum.Enabled)
                Dim tmp As HardwareDeviceInformation = Device.GetDeviceInformation()
                returnData.Add(tmp)
            Next
        Catch ex As Exception
            Dim msg As String = $"Error querying hardware: {ex.Message}"
            Append(msg)
        Finally
            ExitMethod()
        End Try
        Return returnData
    End Function

    ''' <summary>
    ''' Public entry point for changing a line. A registered client is identified by its handle,
    ''' while the admin web UI is recognised by a fixed stub handle. The actual work is delegated to
    ''' InternalSetHardwareLine, and a per-client log entry is added on success.
    ''' </summary>
    Function SetHardwareLine(ClientHandle As UInt32, ServiceDeviceNumber As Integer, LineNumber As Integer, newState As HardwareLineStateEnum, Duration As TimeSpan) As HardwareReturnCodeEnum Implements IHardwareServer.SetHardwareLine
        EnterMethod()
        Dim returnCode As HardwareReturnCodeEnum
        Try
            Dim clientFound As Boolean = False
            Dim client As ClientConnectionInfo = Nothing
            ' A handle equal to HTTPClientHandleStub marks an admin web UI call. Such calls skip
            ' the client lookup and are recorded with the source text "OpenAPI" instead of a
            ' client endpoint.
            Dim AdminWebUiCall As Boolean = (ClientHandle = HardwareShared.HTTPClientHandleStub)

            If AdminWebUiCall = False Then
                'Find this client
                For Each c In _Clients
                    ' The first client with a matching handle wins. Its LastCommunicationTime is
                    ' refreshed so the call counts as activity.
                    If c.ClientHandle = ClientHandle Then
                        clientFound = True
                        client = c
                        c.LastCommunicationTime = DateTime.UtcNow
                        Exit For
                    End If
                Next
                ' A non-admin handle with no registration is rejected before any line is touched.
                If clientFound = False Then
                    'Did not find a client registration
                    ExitMethod("Client handle not registered")
                    returnCode = HardwareReturnCodeEnum.NotRegistered
                    Return returnCode
                End If

                'Update state
                returnCode = InternalSetHardwareLine(ServiceDeviceNumber, LineNumber, newState, Duration, HWStateChange.LineStateChangeSourceEnum.ClientConnection, client.IPEndpoint.Address.ToString, client.IPEndpoint)
            Else
                'admin web ui call
                returnCode = InternalSetHardwareLine(ServiceDeviceNumber, LineNumber, newState, Duration, HWStateChange.LineStateChangeSourceEnum.ClientConnection, "OpenAPI")
            End If

            ' The device and line are looked up again only to get their descriptions for the log
            ' text. Admin calls produce no client log entry because there is no
            ' ClientConnectionInfo to attach it to.
            If returnCode = HardwareReturnCodeEnum.OK Then
                Dim dev = _Config.Devices.Where(Function(d) d.DeviceReference = ServiceDeviceNumber).FirstOrDefault
                If dev IsNot Nothing Then
                    Dim outLine = dev.Lines.Where(Function(l) l.LineIndex = LineNumber).FirstOrDefault
                    If outLine IsNot Nothing Then
                        'Log a client log entry
                        If AdminWebUiCall = False Then
                            AddClientLogEntry(client, $"Changed Line '{outLine.Description}' on device '{dev.Description}' to {newState}", HardwareServerLogEntry.StatusEnum.OK)
                        End If
                    End If
                End If

            End If
        Catch ex As Exception
            ' Any exception, including one from InternalSetHardwareLine, is reported to the caller
            ' as CommunicationError.
            returnCode = HardwareReturnCodeEnum.CommunicationError
        End Try
        ExitMethod()
        Return returnCode
    End Function

    ''' <summary>
    ''' Applies a requested state to one line. The request is validated in order: device exists,
    ''' device is enabled, line exists, with a distinct return code for each failure. A valid
    ''' request returns OK even when the line ends up unchanged.
    ''' </summary>
    Friend Function InternalSetHardwareLine(ServiceDeviceNumber As Integer, LineNumber As Integer, newState As HardwareLineStateEnum, pulseDuration As TimeSpan, source As HWStateChange.LineStateChangeSourceEnum, sourceData As String, Optional senderEndpoint As System.Net.EndPoint = Nothing) As HardwareReturnCodeEnum

        EnterMethod2(DebugMode.Remote, $"Request to set Device:{ServiceDeviceNumber} Line:{LineNumber} to: {newState}")

        ' Devices are matched by DeviceReference, which is the service device number clients use,
        ' not their list position.
        Dim device As DeviceBase = (From d As DeviceBase In _Config.Devices Where d.DeviceReference = ServiceDeviceNumber).FirstOrDefault
        If device Is Nothing Then
            ExitMethod2(DebugMode.Remote, "Device does not exist or is not configured")
            Return HardwareReturnCodeEnum.DeviceNotAvailable
        End If
        If device.Availability <> DeviceBase.AvailabilityEnum.Enabled Then
            ExitMethod2(DebugMode.Remote, HardwareReturnCodeEnum.DeviceNotAvailable.ToString)
            Return HardwareReturnCodeEnum.DeviceNotAvailable
        End If

        Dim line As Line = device.Lines.Where(Function(l) l.LineIndex = LineNumber).FirstOrDefault
        If line Is Nothing Then
            ExitMethod2(DebugMode.Remote, "Line is nothing")
            Return HardwareReturnCodeEnum.LineNotAvailable
        End If

        'Update state
        With line
            ' newIsOn starts False. Clear, Invalid, and a Pulse with a zero or negative duration
            ' therefore all request the line off.
            Dim newIsOn As Boolean
            Dim oldPulseEnd = line.PulseEnd
            Dim oldIsPulse = line.State = HardwareLineStateEnum.Pulse

            ' Pulse fields are reset before every request. This means any non-pulse state, or a
            ' pulse with no duration, cancels a pending pulse end.
            line.PulseDuration = TimeSpan.Zero
            line.PulseEnd = DateTime.MinValue
            Select Case newState
                Case HardwareLineStateEnum.Clear
                    newIsOn = False
                Case HardwareLineStateEnum.Set
                    newIsOn = True
                Case HardwareLineStateEnum.Flash
                    newIsOn = True

                Case HardwareLineStateEnum.Pulse
                    If pulseDuration > TimeSpan.Zero Then
                        newIsOn = True
                        line.PulseDuration = pulseDuration
                        ' Example: a 5 s pulse requested at time T gives PulseDuration 5 s and
                        ' PulseEnd T+5 s in UTC.
                        line.PulseEnd = DateTime.UtcNow.Add(pulseDuration)
                    End If


                Case HardwareLineStateEnum.Invalid
                    'Nothing

            End Select

            Dim changed As Boolean = False
            ' ChangeLineState is called only if on/off differs, the state differs, or the pulse
            ' end moved later. Example: a line already pulsing until T+2 s that gets a new 5 s
            ' pulse at T has PulseEnd T+5 s, which is later than T+2 s, so the pulse is extended.
            ' Repeating Set on a line that is already Set changes nothing.
            If newIsOn <> line.IsOn OrElse newState <> line.State OrElse line.PulseEnd > oldPulseEnd Then
                ' The final True argument is passed on every call from here. The return value of
                ' ChangeLineState decides whether metrics are sent below.
                changed = device.ChangeLineState(line, newIsOn, newState, source, sourceData, senderEndpoint, True)
                ' oldIsPulse was captured before the change. Patched lines are updated only when
                ' the line was pulsing before this request, and UpdatePatchedPulseEnds acts only
                ' if it is still pulsing now.
                If oldIsPulse Then
                    UpdatePatchedPulseEnds(New Tuple(Of DeviceBase, Line)(device, line))
                End If
            End If


            ' Only Set-to-Clear or Clear-to-Set transitions are counted. Any other change, such as
            ' to Pulse or Flash, sends the event with all three counts at 0.
            If changed Then
                'Report outputs changed metric
                Dim props As Dictionary(Of String, Double) = New Dictionary(Of String, Double)
                Dim setcount As Double = 0
                Dim clearcount As Double = 0

                If line.State = HardwareLineStateEnum.Set AndAlso line.PreviousState = HardwareLineStateEnum.Clear Then
                    setcount += 1
                ElseIf line.State = HardwareLineStateEnum.Clear AndAlso line.PreviousState = HardwareLineStateEnum.Set Then
                    clearcount += 1
                End If

                props.Add("setCount", setcount)
                props.Add("clearCount", clearcount)
                props.Add("totalCount", setcount + clearcount)
                MetricsWatcher.TrackEvent("OutputLinesChanged", Nothing, props)
            End If


        End With

        ExitMethod2(DebugMode.Remote, HardwareReturnCodeEnum.OK.ToString)
        Return HardwareReturnCodeEnum.OK
    End Function

    ''' <summary>
    ''' Copies a pulsing line's PulseEnd to every line linked to it through the patch bay. It
    ''' recurses through each patched line whose ChangePulseEnd reports a change, so chains of links
    ''' receive the same end time.
    ''' </summary>
    Private Sub UpdatePatchedPulseEnds(deviceAndLine As Tuple(Of DeviceBase, Line))
        Dim device = deviceAndLine.Item1

        Dim line = deviceAndLine.Item2

        If device IsNot Nothing AndAlso line IsNot Nothing Then
            ' Non-pulsing lines are ignored, so links are never touched for Set, Clear or Flash.
            If line.State = HardwareLineStateEnum.Pulse Then
                'Find any patched lines and set their pulse ends
                For Each link As PatchBayLink In _PatchBay.Links
                    Dim patchedLine As Line = Nothing
                    Dim patchedDevice As DeviceBase = Nothing

                    ' A one-way link only propagates from Device1/Line1 to Device2/Line2. A
                    ' two-way link below propagates from whichever end matches the current line.
                    If link.Direction = PatchBayLink.DirectionEnum.OneWay Then
                        If link.Device1Reference = device.DeviceReference AndAlso link.Line1Reference = line.LineIndex Then
                            ' Links pointing at a device or line that is not in _Config leave
                            ' patchedLine as Nothing, and the link is skipped.
                            patchedDevice = (From d As DeviceBase In _Config.Devices Where d.DeviceReference = link.Device2Reference).FirstOrDefault
                            If patchedDevice IsNot Nothing Then
                                patchedLine = (From l As Line In patchedDevice.Lines Where l.LineIndex = link.Line2Reference).FirstOrDefault
                            End If
                        End If
                    ElseIf link.Direction = PatchBayLink.DirectionEnum.TwoWay Then
                        If link.Device1Reference = device.DeviceReference AndAlso link.Line1Reference = line.LineIndex Then
                            patchedDevice = (From d As DeviceBase In _Config.Devices Where d.DeviceReference = link.Device2Reference).FirstOrDefault
                            If patchedDevice IsNot Nothing Then
                                patchedLine = (From l As Line In patchedDevice.Lines Where l.LineIndex = link.Line2Reference).FirstOrDefault
                            End If
                        ElseIf link.Device2Reference = device.DeviceReference AndAlso link.Line2Reference = line.LineIndex Then
                            patchedDevice = (From d As DeviceBase In _Config.Devices Where d.DeviceReference = link.Device1Reference).FirstOrDefault
                            If patchedDevice IsNot Nothing Then
                                patchedLine = (From l As Line In patchedDevice.Lines Where l.LineIndex = link.Line1Reference).FirstOrDefault
                            End If
                        End If
                    End If
                    If patchedLine IsNot Nothing Then
                        ' Recursion continues only through lines for which ChangePulseEnd returns
                        ' True. A patched line whose end is not reported as changed ends that
                        ' branch.
                        If patchedLine.ChangePulseEnd(line.PulseEnd) = True Then
                            'Pulse end was changed, recursively call to set these pulses' patches
                            UpdatePatchedPulseEnds(New Tuple(Of DeviceBase, Line)(patchedDevice, patchedLine))


                        End If
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shared body of Subscribe and SubscribeWithStateReturn. The checks run in order: device
    ''' exists and is enabled, the caller's endpoint is not already subscribed to this line, and the
    ''' handle is registered. The subscription is then added, and the line's current on/off state is
    ''' written to currentLineState.
    ''' </summary>
    Private Function SubscribeInternal(ClientHandle As UInt32, ServiceDeviceNumber As Integer, LineNumber As Integer, ByRef currentLineState As Boolean) As HardwareReturnCodeEnum

        EnterMethod()
        Dim returnCode As HardwareReturnCodeEnum
        Try
            Dim dev = (From d In _Config.Devices Where d.DeviceReference = ServiceDeviceNumber).FirstOrDefault()

            If dev Is Nothing Then
                ExitMethod(HardwareReturnCodeEnum.DeviceNotAvailable.ToString)
                Return HardwareReturnCodeEnum.DeviceNotAvailable
            End If

            If dev.Availability <> DeviceBase.AvailabilityEnum.Enabled Then
                ExitMethod(HardwareReturnCodeEnum.DeviceNotAvailable.ToString)
                Return HardwareReturnCodeEnum.DeviceNotAvailable
            End If


            ' OperationContext.Current is only available inside a WCF call, so this method must
            ' run on a service call thread. Outside one, the exception is caught and returned as
            ' CommunicationError.
            Dim [property] As RemoteEndpointMessageProperty = OperationContext.Current.IncomingMessageProperties(RemoteEndpointMessageProperty.Name)

            Dim endpoint As New IPEndPoint(IPAddress.Parse([property].Address), [property].Port)

            Dim msg As String = "Subscribe request from " & endpoint.Address.ToString


            Append(msg)

            'Check if this client is already subscribed
            For Each externalClient In _Clients
                ' Duplicates are detected by endpoint rather than by handle. Any registered client
                ' whose endpoint matches the caller, as decided by ModGeneral.CompareTo, and which
                ' already holds this subscription causes AlreadySubscribed.
                If ModGeneral.CompareTo(endpoint, externalClient.IPEndpoint) AndAlso externalClient.SubscribesToLine(ServiceDeviceNumber, LineNumber) = True Then
                    ExitMethod("Client already subscribed")
                    Return HardwareReturnCodeEnum.AlreadySubscribed
                End If
            Next

            ' HasSubscribers marks the device as having at least one subscriber. Unsubscribe
            ' clears it again when no client subscribes to any line of the device.
            dev.HasSubscribers = True

            'Find the client and subscribe it to the device and line
            Dim clientFound As Boolean = False
            Dim client As ClientConnectionInfo = Nothing
            For Each externalClient In _Clients
                ' The subscription is stored on the first client whose handle matches, and that
                ' client's activity time is refreshed.
                If externalClient.ClientHandle = ClientHandle Then
                    Dim msg2 As String = "Subscribing client to device " & ServiceDeviceNumber & " line " & LineNumber
                    Append(msg2)
                    externalClient.LastCommunicationTime = DateTime.UtcNow
                    externalClient.AddSubscription(ServiceDeviceNumber, LineNumber)
                    client = externalClient
                    clientFound = True

                    Exit For
                End If
            Next
            If clientFound = False Then
                Dim msg2 As String = "Client handle not found"
                Append(msg2)
                ' Returns NotRegistered without adding a subscription and without raising
                ' ClientSubscribe.
                Return HardwareReturnCodeEnum.NotRegistered
            End If

            'UPDATE - Add log entry for subscription
            Dim dvc As DeviceBase = (From d As DeviceBase In _Config.Devices Where d.DeviceReference = ServiceDeviceNumber).FirstOrDefault

            If dvc IsNot Nothing Then
                Dim outLine = dvc.Lines.Where(Function(l) l.LineIndex = LineNumber).FirstOrDefault
                If outLine IsNot Nothing Then
                    ' currentLineState is written only when the line exists on the device.
                    ' Otherwise it keeps whatever value the caller passed in.
                    currentLineState = outLine.IsOn
                    AddClientLogEntry(client, $"Subscribed to Line {outLine.Description} on device {dvc.Description}", HardwareServerLogEntry.StatusEnum.OK)
                End If
            End If

            ' ClientSubscribe reports the caller's endpoint together with the device, line and
            ' handle.
            RaiseEvent ClientSubscribe(Me, New HardwareRequestEventArgs(New IPEndPoint(IPAddress.Parse([property].Address), [property].Port), ServiceDeviceNumber, LineNumber, ClientHandle))
            returnCode = HardwareReturnCodeEnum.OK
        Catch ex As Exception
            returnCode = HardwareReturnCodeEnum.CommunicationError
            Dim msg As String = "Error in subscribe: " & ex.Message
            Append(msg)
        End Try
        ExitMethod()
        Return returnCode
    End Function

    ''' <summary>
    ''' Subscribes the client to receive notifications about the specified line
    ''' </summary>
    Public Function Subscribe(ClientHandle As UInt32, ServiceDeviceNumber As Integer, LineNumber As Integer) As HardwareReturnCodeEnum Implements IHardwareServer.Subscribe

        ' The literal False is passed ByRef, so Visual Basic copies it into a temporary and the
        ' returned line state is discarded.
        Return SubscribeInternal(ClientHandle, ServiceDeviceNumber, LineNumber, False)
    End Function


    ''' <summary>
    ''' Subscriber to line and return state of the line
    ''' </summary>
    Public Function SubscribeWithStateReturn(ClientHandle As UInt32, ServiceDeviceNumber As Integer, LineNumber As Integer, ByRef currentLineState As Boolean) As HardwareReturnCodeEnum Implements IHardwareServer.SubscribeWithStateReturn
        ' Passing the caller's ByRef variable through lets SubscribeInternal write the line's IsOn
        ' value back to the caller.
        Return SubscribeInternal(ClientHandle, ServiceDeviceNumber, LineNumber, currentLineState)
    End Function

    ''' <summary>
    ''' Removes one line subscription from a registered client. The handle is checked before the
    ''' device, the reverse of SubscribeInternal's order, so an unknown handle gets NotRegistered
    ''' even for a missing device.
    ''' </summary>
    Public Function Unsubscribe(ClientHandle As UInt32, ServiceDeviceNumber As Integer, LineNumber As Integer) As HardwareReturnCodeEnum Implements IHardwareServer.Unsubscribe
        EnterMethod()
        Dim returnCode As HardwareReturnCodeEnum
        Try

            'Find this client
            Dim clientFound As Boolean = False
            For Each c In _Clients
                If c.ClientHandle = ClientHandle Then
                    clientFound = True
                    Exit For
                End If
            Next
            If clientFound = False Then
                'Did not find a client registration
                ExitMethod(HardwareReturnCodeEnum.NotRegistered.ToString)
                Return HardwareReturnCodeEnum.NotRegistered
            End If

            'Find the device
            Dim dev = (From d In _Config.Devices Where d.DeviceReference = ServiceDeviceNumber).FirstOrDefault

            If dev Is Nothing Then
                ExitMethod(HardwareReturnCodeEnum.DeviceNotAvailable.ToString)
                Return HardwareReturnCodeEnum.DeviceNotAvailable
            End If

            If dev.Availability <> DeviceBase.AvailabilityEnum.Enabled Then
                ExitMethod(HardwareReturnCodeEnum.DeviceNotAvailable.ToString)
                Return HardwareReturnCodeEnum.DeviceNotAvailable
            End If


            'Remove subscription
            Dim client As ClientConnectionInfo = Nothing
            Dim subscriptionRemoved As Boolean = False
            For Each c In _Clients
                ' Only a client that matches the handle and actually holds this device and line
                ' subscription is changed. Otherwise NotSubscribed is returned.
                If c.ClientHandle = ClientHandle AndAlso c.SubscribesToLine(ServiceDeviceNumber, LineNumber) = True Then
                    c.RemoveSubscription(ServiceDeviceNumber, LineNumber)
                    c.LastCommunicationTime = DateTime.UtcNow
                    client = c
                    subscriptionRemoved = True
                    Exit For
                End If
            Next
            If subscriptionRemoved = False Then
                'Tell the client it wasn't subscribed
                ExitMethod("Client not subscribed")
                Return HardwareReturnCodeEnum.NotSubscribed
            End If

            ' This checks for any remaining subscription on any line of the device, not just this
            ' line. HasSubscribers is cleared only when no client subscribes to the device at all.
            Dim anyOtherSubscribers = (From c In _Clients Where c.SubscribesToDevice(ServiceDeviceNumber) = True).FirstOrDefault

            If anyOtherSubscribers Is Nothing Then
                If dev IsNot Nothing Then
                    'Mark the device is not having any subscribers
                    dev.HasSubscribers = False
                End If
            End If

            'UPDATE - Add log entry for subscription
            Dim prop As RemoteEndpointMessageProperty = OperationContext.Current.IncomingMessageProperties(RemoteEndpointMessageProperty.Name)
            ' The caller's address comes from the WCF message properties and is written to the
            ' debug log here.
            ExitMethod($"Unsubscribe request from {prop.Address}")

            If dev IsNot Nothing Then
                Dim outLine = dev.Lines.Where(Function(l) l.LineIndex = LineNumber).FirstOrDefault
                If outLine IsNot Nothing Then
                    AddClientLogEntry(client, $"Unsubscribed from Line {outLine.Description} on device {dev.Description}", HardwareServerLogEntry.StatusEnum.OK)
                End If
            End If

            ' ClientUnsubscribe carries the same endpoint, device, line and handle details as
            ' ClientSubscribe, so handlers can pair the two events.
            RaiseEvent ClientUnsubscribe(Me, New HardwareRequestEventArgs(New IPEndPoint(IPAddress.Parse(prop.Address), prop.Port), ServiceDeviceNumber, LineNumber, ClientHandle))
            returnCode = HardwareReturnCodeEnum.OK
        Catch ex As Exception
            Dim msg As String = "Error unsubscribing: " & ex.Message
            Append(msg)
            ' Any exception, including reading OperationContext outside a WCF call, is returned as
            ' CommunicationError after being logged.
            returnCode = HardwareReturnCodeEnum.CommunicationError
        End Try
        ExitMethod()
        Return returnCode
    End Function


End Class
