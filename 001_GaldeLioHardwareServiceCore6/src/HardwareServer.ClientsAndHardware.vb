' Tracks client liveness, replaces the hardware configuration at run time and discovers the
' devices that could be configured. Ping refreshes a client's LastCommunicationTime, and
' CheckClientsAlive drops clients whose last contact is older than ClientExpiryTimeoutMins.
' SetHardwareConfig saves the new configuration and notifies callback and hub clients. Under the
' mutex it then closes the old devices, swaps _Config, reloads scripts and DAQ devices and reopens
' through OpenDevices. GetAllHardware merges the separate discovery methods, and the BMC USB probe
' result is cached in _BMCMUSBPIODevices.
Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Runtime.CompilerServices
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Xml.Serialization
Imports GaldeLio.Common6
Imports Microsoft.AspNet.SignalR
Imports Microsoft.Win32.SafeHandles
Imports Namotion.Reflection
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports PIEHidDotNet
Imports Serilog

Partial Public NotInheritable Class HardwareServer
    Implements IHardwareServer
    Implements IDisposable

#Region "Member Variables"

#End Region

#Region "Lifetime Management"

    ''' <summary>
    ''' Blocks the calling thread for StartupWaitSeconds, but only when at least one configured
    ''' device is Enabled; with none enabled it returns at once. No device state is checked during
    ''' the wait, so it is a fixed delay, e.g. a setting of 5 logs "Waiting for startup (5s)" and
    ''' sleeps five seconds.
    ''' </summary>
    Private Sub WaitForStartup()

        Dim enabledDevices = _Config.Devices.Where(Function(d) d.Availability = DeviceBase.AvailabilityEnum.Enabled)

        If enabledDevices.Count <> 0 Then
            Dim waitingTime As TimeSpan = TimeSpan.FromSeconds(_Config.StartupWaitSeconds)
            Dim waitingMessage = $"Waiting for startup ({waitingTime.TotalSeconds}s)"
            AddServerLogEntry(Nothing, waitingMessage, HardwareServerLogEntry.StatusEnum.OK)
            Console.WriteLine(waitingMessage)
            Dim deviceCount = enabledDevices.Count

            ' Task.Run plus Task.WaitAll turns the asynchronous delay into a synchronous wait, so
            ' startup code after this call does not run until the delay has elapsed.
            Dim waitTask As Task = Task.Run(
                Async Function()
                    Await Task.Delay(waitingTime)

                End Function)

            Task.WaitAll(waitTask)
        End If

    End Sub

#End Region

#Region "Clients"

    ''' <summary>
    ''' A client expires when LastCommunicationTime plus ClientExpiryTimeoutMins is earlier than
    ''' UtcNow, e.g. with a 2 minute timeout a client last heard at 10:00:00 is removed by a check
    ''' at 10:02:01. Expired clients are first copied into _BadClients so that _Clients is not
    ''' modified while the query over it is being enumerated.
    ''' </summary>
    Private Sub CheckClientsAlive()

        _BadClients.AddRange(
            _Clients.Where(Function(c) c IsNot Nothing AndAlso c.LastCommunicationTime.AddMinutes(ClientExpiryTimeoutMins) < Date.UtcNow))

        For Each b In _BadClients
            Dim msg = "Client timeout: " & b.IPEndpoint.Address.ToString
            BRDebug.Append(msg, DebugMode.Error)

            ' Close is tried first for an orderly shutdown and Abort only if Close throws; an
            ' Abort failure is swallowed so the client is still removed below.
            Try
                msg = "Aborting client callback"
                BRDebug.Append(msg, DebugMode.Error)
                Dim cbObj As ICommunicationObject = b.Callback()
                If cbObj IsNot Nothing Then
                    Try
                        cbObj.Close()
                    Catch ex As Exception
                        Try
                            cbObj.Abort()
                        Catch axe As Exception
                        End Try
                    End Try
                End If
                msg = "Client callback aborted"
                BRDebug.Append(msg, DebugMode.Error)
            Catch ex As Exception
                msg = "Error aborting client callback: " & ex.Message
                BRDebug.Append(msg, DebugMode.Error)
            End Try

            ' The heartbeat line is released using the client's own handle before the client
            ' leaves _Clients.
            If b.HeartbeatLine IsNot Nothing Then
                msg = "Unsetting client heartbeat line"
                BRDebug.Append(msg, DebugMode.Error)
                UnsetHeartbeatLine(b.ClientHandle, b.HeartbeatLine.ServerDeviceIndex, b.HeartbeatLine.DeviceLineIndex)
            End If

            _Clients.Remove(b)
            RaiseEvent ClientTimedOut(Me, New HardwareRequestEventArgs(b.IPEndpoint, b.ClientHandle, ""))
        Next
        ' Clearing the shared list stops the next check from processing the same clients again.
        _BadClients.Clear()

        ' Http clients are filtered into a separate list under _SrClientsLock, and that snapshot
        ' is iterated so _SrClients can be changed inside the loop.
        SyncLock _SrClientsLock
            Dim srClientsRemove As List(Of ClientConnectionInfo) =
                       (From client As ClientConnectionInfo In _SrClients
                        Where client.LastCommunicationTime.AddMinutes(ClientExpiryTimeoutMins) < Date.UtcNow).ToList

            For Each srClient In srClientsRemove
                Dim msg = $"removing dead http client {srClient.ClientHandle} '{srClient.TheirConnectionReference}'"
                BRDebug.Append(msg)
                _SrClients.Remove(srClient)
            Next
        End SyncLock

    End Sub

#End Region

#Region "IHardwareServer"

    ''' <summary>
    ''' Looks the handle up in _Clients first and only searches _SrClients when no match was found
    ''' there; only the first match has its time refreshed. An unknown handle still returns OK, and
    ''' only an exception gives CommunicationError.
    ''' </summary>
    Public Function Ping(ClientHandle As UInteger) As HardwareReturnCodeEnum Implements IHardwareServer.Ping
        Try
            SyncLock _SrClientsLock
                Dim clients = From client As ClientConnectionInfo In _Clients
                              Where client.ClientHandle = ClientHandle
                Dim found As Boolean = False
                For Each client In clients
                    client.LastCommunicationTime = DateTime.UtcNow
                    found = True
                    Exit For
                Next

                If Not found Then
                    Dim srClients = From client As ClientConnectionInfo In _SrClients
                                    Where client.ClientHandle = ClientHandle
                    For Each client In srClients
                        client.LastCommunicationTime = DateTime.UtcNow
                        Exit For
                    Next
                End If
            End SyncLock
            Return HardwareReturnCodeEnum.OK
        Catch ex As Exception
            BRDebug.Append($"Error in incoming Ping request: {ex.Message}", DebugMode.Error)
            Return HardwareReturnCodeEnum.CommunicationError
        End Try

    End Function

#Region "Configuration"

    ''' <summary>
    ''' A Nothing configuration returns OK and changes nothing. The local-caller check runs only
    ''' when there is a service OperationContext, so in-process calls skip it; an unparseable remote
    ''' address gives InternalError and a non-local one PermissionDenied.
    ''' </summary>
    Public Function SetHardwareConfig(ByVal newConfig As HardwareConfiguration) As HardwareReturnCodeEnum Implements IHardwareServer.SetHardwareConfig
        BRDebug.EnterMethod()

        If newConfig Is Nothing Then
            Return HardwareReturnCodeEnum.OK
        End If

        If OperationContext.Current IsNot Nothing Then
            Dim remoteProp As RemoteEndpointMessageProperty = CType(OperationContext.Current.IncomingMessageProperties(RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty)
            Dim address As IPAddress = Nothing
            If Not IPAddress.TryParse(remoteProp.Address, address) Then
                BRDebug.ExitMethod("Could not parse client address of '" & remoteProp.Address & "'")
                Return HardwareReturnCodeEnum.InternalError
            End If
            Dim remoteIpEndpoint = New IPEndPoint(address, remoteProp.Port)

            ' Find IP endpoint of 'this' client
            Dim localHostInfo As IPHostEntry = Dns.GetHostEntry(My.Computer.Name)
            Dim isLocalAddress As Boolean = IPAddress.IsLoopback(remoteIpEndpoint.Address)
            For Each localAddress In localHostInfo.AddressList
                ' The caller counts as local when it is a loopback address or its text matches any
                ' address resolved for this machine's name, compared without regard to case.
                If localAddress.ToString.ToLower() = remoteIpEndpoint.Address.ToString.ToLower() Then
                    isLocalAddress = True
                    Exit For
                End If
            Next

            If Not isLocalAddress Then
                BRDebug.ExitMethod("Client address is not local, exiting")
                Return HardwareReturnCodeEnum.PermissionDenied
            End If
        End If

        ' Save new configuration
        Dim filename = Path.Combine(GetLocalFilesDirectory(_ProfileName), "Hardware Service v6", "HardwareService6.xml")
        ' The file is written before any device is touched, so the saved configuration is kept
        ' even if reopening the devices fails later.
        WriteConfiguration(newConfig, filename)

        ' Tell our clients that the hardware config has changed
        For CIdx = _Clients.Count - 1 To 0 Step -1
            BRDebug.Append("Telling " & _Clients(CIdx).IPEndpoint.Address.ToString & " H/W has changed.")
            Try
                _Clients(CIdx).Callback.HardwareConfigurationChanged(newConfig)
            Catch ex As Exception
                BRDebug.Append("Error telling client of the new configuration: " & ex.Message)
            End Try
        Next

        ' Hub clients receive a flattened description of only the enabled, non-null devices, each
        ' with its lines' description, colour, type and index.
        Dim hardcoreHubContext = GlobalHost.ConnectionManager.GetHubContext(Of HardcoreManager, IHardwareCallbackHttp)()
        Dim deviceInformation As New List(Of HardwareDeviceInformation)
        For Each dev In (From d In newConfig.Devices Where d IsNot Nothing AndAlso d.Availability = DeviceBase.AvailabilityEnum.Enabled)
            Dim d As New HardwareDeviceInformation
            d.Reference = dev.DeviceReference
            d.Description = dev.Description
            d.Handle = dev.DeviceHandle
            d.Type = dev.Type
            For Each l In dev.Lines
                Dim li As New HardwareLineInformation
                li.Description = l.Description
                li.Colour = l.Color
                li.Type = l.LineType
                li.Index = l.LineIndex
                d.Lines.Add(li)
            Next
            deviceInformation.Add(d)
        Next

        hardcoreHubContext.Clients.All.HardwareConfigurationChanged(deviceInformation)

        ' Everything from here to ReleaseMutex runs under the mutex: old devices are closed and
        ' the DAQ devices terminated while _Config still holds the old configuration, and only
        ' then is the new one swapped in.
        WaitForMutex()
        Console.WriteLine("Closing devices...")

        For Each dev In _Config.Devices
            Try
                dev.Logger?.Information("Closing device as HW Configuration changed")
                dev.Close()
            Catch ex As Exception
                Dim msg As String = "Error closing device " & dev.Description & " : " & ex.Message
                BRDebug.Append(msg)
            End Try
            dev = Nothing
        Next

        TerminateDAQDevices()

        _Config = newConfig

        ' The global line-change script is used only when its text is not empty or whitespace.
        _UseGlobalLineChangeScript = Not String.IsNullOrWhiteSpace(_Config.GlobalLineChangeScript)

        ' Scripts and DAQ devices are loaded after the swap so they read the new configuration,
        ' and devices are reopened last.
        GetScripts()
        InitialiseDAQDevices()

        AddServerLogEntry(Nothing, "Configuration updated", HardwareServerLogEntry.StatusEnum.OK)
        OpenDevices()

        BRDebug.ExitMethod()
        ReleaseMutex()

        Return HardwareReturnCodeEnum.OK

    End Function

    ''' <summary>
    ''' Opens the enabled devices of _Config and resets the patch bay state that depends on them.
    ''' </summary>
    Private Sub OpenDevices()
        Console.WriteLine("Opening devices...")

        ' ServerInfo is assigned before Open, and a failed Open is logged and skipped so the
        ' remaining devices still open. Modified is reset whether or not the open succeeded.
        _ActiveDevices = (From dev In _Config.Devices
                          Where dev IsNot Nothing AndAlso
                              dev.Availability = DeviceBase.AvailabilityEnum.Enabled).ToList
        For Each dev In _ActiveDevices
            dev.ServerInfo = _ServerInfo
            Try
                dev.Open(_LogDir)
                Console.WriteLine($"Opened Device '{dev.Description}'")
                dev.Logger?.Information("Re-opened device as HW Configuration changed")
            Catch ex As Exception
                Dim msg As String = "Error opening device " & dev.Description & " : " & ex.Message & vbLf & ex.StackTrace
                BRDebug.Append(msg)
                Console.WriteLine($"Failed to open Device '{dev.Description}': {ex.Message}")
            End Try
            dev.Modified = False
        Next
        Console.WriteLine("Opened devices")

        ' The two-way link cache and the changed-device dictionary are rebuilt after every reopen;
        ' the dictionary is sized to the new number of active devices.
        _patchBayTwoWayLinks = (From p As PatchBayLink In _PatchBay.Links Where p.Direction = PatchBayLink.DirectionEnum.TwoWay).ToList
        _changedDevices = New Dictionary(Of Integer, DeviceBase)(_ActiveDevices.Count)
    End Sub

#Region "Available Hardware"

    ''' <summary>
    ''' Returns an empty list when DAQ support is disabled; otherwise DaqNaviDevices queries the
    ''' devices present.
    ''' </summary>
    Public Function GetAvailableDaqDevices() As System.Collections.Generic.List(Of DeviceBase) Implements IHardwareServer.GetAvailableDaqDevices

        Dim hList As New List(Of DeviceBase)
        If _DaqEnabled Then
            Dim pnp = New DaqNaviDevices()
            hList = pnp.QueryDevices()
        End If
        Return hList

    End Function

    ''' <summary>
    ''' Each joystick slot counts only when its capabilities call returns 0 and wCaps is non-zero.
    ''' DeviceHandle is the slot index, while DeviceReference rises from DeviceBaseIndexJoystick by
    ''' one per controller found, so the two can differ when slots are skipped. Any exception ends
    ''' enumeration and the controllers found so far are returned.
    ''' </summary>
    Public Function GetAvailableJoystickDevices() As System.Collections.Generic.List(Of DeviceBase) Implements IHardwareServer.GetAvailableJoystickDevices

        Dim hList As New List(Of DeviceBase)

        Try
            Dim msg = "Enumerating joysticks/controllers..."
            BRDebug.Append(msg, DebugMode.Info)

            Dim deviceReference As Integer = DeviceBase.DeviceBaseIndexJoystick
            Dim joystickCount As Integer = modJoystick.NativeMethods.joyGetNumDevs()
            Dim caps As New modJoystick.JOYCAPSW
            Dim sizeOfCaps = System.Runtime.InteropServices.Marshal.SizeOf(caps)
            For i As Integer = 0 To joystickCount - 1
                If modJoystick.NativeMethods.joyGetDevCapsW(i, caps, sizeOfCaps) = 0 AndAlso caps.wCaps > 0 Then
                    Dim j As New JoystickDevice With {
                        .Description = caps.szPname,
                        .DeviceHandle = i,
                        .DeviceReference = deviceReference,
                        .Availability = DeviceBase.AvailabilityEnum.Disabled
                    }
                    msg = "Found controller " & j.Description
                    BRDebug.Append(msg, DebugMode.Info)
                    j.InputLineCount = caps.wNumButtons
                    ' Four extra lines are always added, then more per wCaps bit: with bits 16 and
                    ' 2 set, 4 + 4 + 2 = 10 extra lines are added on top of the starting count.
                    j.ExtraInputLineCount += 2 ' X & Y
                    j.ExtraInputLineCount += 2 ' Z & R
                    If (caps.wCaps And 16) <> 0 Then
                        j.ExtraInputLineCount += 4
                    End If
                    If (caps.wCaps And 2) <> 0 Then j.ExtraInputLineCount += 2
                    If (caps.wCaps And 4) <> 0 Then j.ExtraInputLineCount += 2
                    If (caps.wCaps And 8) <> 0 Then j.ExtraInputLineCount += 2

                    For lineIdx As Integer = 1 To j.InputLineCount + j.ExtraInputLineCount
                        Dim l As New Line With {
                            .LineType = HardwareLineTypeEnum.Input,
                            .LineIndex = lineIdx,
                            .Description = "Input Line " & lineIdx,
                            .Color = Color.Green.ToArgb
                        }
                        j.Lines.Add(l)
                    Next

                    hList.Add(j)
                    deviceReference += 1
                End If
            Next
        Catch ex As Exception
            Dim msg = "Error enumerating joystick controllers: " & ex.Message
            BRDebug.Append(msg, DebugMode.Info)
        End Try

        Return hList

    End Function

    Public Function GetAvailableSerialDevices() As List(Of DeviceBase)

        Dim hList As New List(Of DeviceBase)

        Dim d As Integer = DeviceBase.DeviceBaseIndexRS232
        For Each p In IO.Ports.SerialPort.GetPortNames()
            ' The reference is the RS232 base plus the numeric part of the port name, e.g. "COM3"
            ' gives base + 3; Val returns 0 for a name with no leading digits after "COM" is
            ' removed, giving the base itself.
            Dim h As New RS232Device With {
                .DeviceReference = DeviceBase.DeviceBaseIndexRS232 + Val(Replace(p.ToUpper, "COM", "")),
                .PortName = p,
                .Availability = DeviceBase.AvailabilityEnum.Disabled
            }
            hList.Add(h)
            d += 1
        Next

        Return hList

    End Function

    Public Function GetAvailableKMTronicDevices() As System.Collections.Generic.List(Of DeviceBase) Implements IHardwareServer.GetAvailableKMTronicDevices

        Dim hList As New List(Of DeviceBase)

        Dim d As Integer = DeviceBase.DeviceBaseIndexKMTronic
        For Each p In IO.Ports.SerialPort.GetPortNames()
            ' Same port-number mapping as the serial list but offset from the KMTronic base, so
            ' both lists can describe the same COM port with different references.
            Dim h As New KMTronicDevice With {
                .DeviceReference = DeviceBase.DeviceBaseIndexKMTronic + Val(Replace(p.ToUpper, "COM", "")),
                .PortName = p,
                .Availability = DeviceBase.AvailabilityEnum.Disabled
            }
            hList.Add(h)
            d += 1
        Next

        Return hList

    End Function

    ''' <summary>
    ''' After the first call the cached list is returned without probing again. The probe tries ids
    ''' 0 to 9; a handle above -1 means the device exists, and it is closed at once so discovery
    ''' does not hold it open.
    ''' </summary>
    Public Function GetAvailableBmcUsbDevices() As List(Of DeviceBase)

        BRDebug.EnterMethod()
        If _BMCMUSBPIODevices IsNot Nothing Then
            BRDebug.ExitMethod()
            Return _BMCMUSBPIODevices
        End If
        Dim hList As New List(Of DeviceBase)

        For devId = 0 To 9
            Try
                Dim testHandle As Integer = LIBAD4.LIBAD.ad_open($"USB-PIO:{devId}")
                If testHandle > -1 Then
                    LIBAD4.LIBAD.ad_close(testHandle)
                    Dim h As New BmcmUsbPioDevice With {
                        .Description = "USB-PIO Device " & devId,
                        .DeviceIdOrSerial = devId,
                        .DeviceReference = DeviceBase.DeviceBaseIndexBmcmUsbPio + devId,
                        .Availability = DeviceBase.AvailabilityEnum.Disabled
                    }
                    hList.Add(h)
                End If
            Catch ex As Exception
                Dim msg = ex.Message
                BRDebug.Append(msg, DebugMode.Info)
            End Try
        Next
        _BMCMUSBPIODevices = hList
        BRDebug.ExitMethod()
        Return hList

    End Function

    ''' <summary>
    ''' EnumerateDevices refreshes XKeysApi.Devices, which is then copied into a new list.
    ''' </summary>
    Public Function GetAvailableXKeysDevices() As List(Of DeviceBase)

        BRDebug.EnterMethod()
        Dim hList As New List(Of DeviceBase)

        XKeysApi.EnumerateDevices()
        hList.AddRange(XKeysApi.Devices)

        BRDebug.ExitMethod()

        Return hList

    End Function

    ''' <summary>
    ''' Reports only the enabled, non-null devices of the current configuration, not newly detected
    ''' hardware.
    ''' </summary>
    Public Function GetAvailableHardware() As HardwareConfiguration Implements IHardwareServer.GetAvailableHardware

        Dim C As New HardwareConfiguration

        C.Devices.AddRange(From d In _Config.Devices Where d IsNot Nothing AndAlso d.Availability = DeviceBase.AvailabilityEnum.Enabled)
        Return C

    End Function

    ''' <summary>
    ''' Combines DAQ, joystick, BMC USB and XKeys discovery; the serial and KMTronic lists are not
    ''' included.
    ''' </summary>
    Public Function GetAllHardware() As HardwareConfiguration Implements IHardwareServer.GetAllHardware
        BRDebug.EnterMethod()
        Dim C As New HardwareConfiguration
        With C.Devices
            .AddRange(GetAvailableDaqDevices())
            .AddRange(GetAvailableJoystickDevices())
            .AddRange(GetAvailableBmcUsbDevices())
            .AddRange(GetAvailableXKeysDevices())
        End With
        BRDebug.ExitMethod()
        Return C

    End Function

#End Region

#End Region

#End Region

#Region "Member Variables"

    ' Profile-specific config
    Private _ProfileName As String ' Name of the current profile's directory (undefined if default)

    ''' <summary>
    ''' Nothing until GetAvailableBmcUsbDevices first runs, then holds its probe result.
    ''' </summary>
    Private _BMCMUSBPIODevices As List(Of DeviceBase)

    ''' <summary>
    ''' Passed to each device's Open in OpenDevices.
    ''' </summary>
    Private _LogDir As String   ' Name of the current profile's log directory

#End Region

End Class
