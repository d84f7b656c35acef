' Loads the hardware server's XML configuration for a profile and runs its JavaScript scripts.
' ReadConfiguration has three outcomes: it upgrades a v5 file, builds and saves a default
' configuration, or merges the saved device settings with the hardware detected at startup. It
' sets _Config, the server fields and the patch bay. GetScripts then collects the line scripts of
' enabled devices from _Config into _Scripts. RunScripts uses that list and the global script
' settings for each batch of line events, starting every script on its own background thread in a
' fresh engine. Line scripts reflect _Config only as of the last GetScripts call.
Imports System.Net
Imports System.Threading
Imports System.Xml.XPath
Imports GaldeLio.Common6
Imports System.ServiceModel
Imports System.Xml.Linq
Imports System.Threading.Tasks

Partial Public NotInheritable Class HardwareServer
    Implements IHardwareServer, IDisposable

#Region "Set by configuration"
    ''' <summary>
    ''' Set at the end of a successful file read only when the global script text is not blank.
    ''' RunScriptsInternal needs both this and EnableGlobalLineChangeScript before it runs the
    ''' global script.
    ''' </summary>
    Private _UseGlobalLineChangeScript As Boolean

#End Region

#Region "Read the configuration"

    Private Function ReadConfiguration(profileName As String) As Boolean
        ___BRDebug.EnterMethod()
        ' The v6 file lives under the profile's local files directory. Its presence decides
        ' between the normal read below and the upgrade or default path.
        Dim FileName = IO.Path.Combine(___BRGeneral.GetLocalFilesDirectory(profileName), "Hardware Service v6", "HardwareService6.xml")
        If My.Computer.FileSystem.FileExists(FileName) = False Then
            'Check if there's a version 5 config we can use
            Dim v5FileName = IO.Path.Combine(___BRGeneral.GetLocalFilesDirectory(profileName), "Hardware Service v5", "HardwareService5.xml")
            ' A v5 file is only tried when no v6 file exists, so once a v6 file has been written
            ' the v5 file is never read again.
            If IO.File.Exists(v5FileName) Then
                'Yes, we can read the v5 configuration, convert it to v6 and save it
                If ReadConfigurationv5(profileName) Then
                    AddServerLogEntry(Nothing, "Upgraded from v5 configuration", HardwareServerLogEntry.StatusEnum.OK)
                    If Not WriteConfiguration(_Config, FileName) Then
                        AddServerLogEntry(Nothing, "Failed to save upgraded v5 configuration", HardwareServerLogEntry.StatusEnum.Error)
                    End If
                    ___BRDebug.ExitMethod(DebugMode.Server, "")
                    ' The upgrade counts as success even if saving failed, which is recorded only
                    ' in the log. This return also skips the merge with detected hardware and the
                    ' patch bay load done further down.
                    Return True
                Else
                    AddServerLogEntry(Nothing, "Failed to read v5 configuration", HardwareServerLogEntry.StatusEnum.Error)
                    'fall through to default config
                End If
            End If
            'We don't have a configuration file, create a default one
            AddServerLogEntry(Nothing, "Creating default configuration", HardwareServerLogEntry.StatusEnum.Error)
            ' Default configuration: the default port plus whatever GetAllHardware detects right
            ' now.
            _TcpPort = HardwareShared.DefaultPort
            _Config = GetAllHardware()
            'Make the Daq Navi devices available by default
            For Each d In _Config.Devices
                If d.Type = DeviceBase.HardwareDeviceTypeEnum.AdvantechDAQNavi Then
                    d.Availability = DeviceBase.AvailabilityEnum.Enabled
                End If
            Next
            ' Adds one virtual network device listening on TCP port 10000, enabled, so a fresh
            ' install has a network input without further setup.
            Dim dev As New VirtualNetworkDevice
            dev.TcpListenPort = 10000
            dev.TcpListenEnabled = True
            dev.StringMatchMode = VirtualNetworkDevice.StringMatchEnum.Single
            dev.Availability = DeviceBase.AvailabilityEnum.Enabled
            dev.DeviceReference = DeviceBase.DeviceBaseIndexVirtualNetwork
            dev.Description = "Virtual Network Device 1"
            _Config.Devices.Add(dev)

            Dim Result = WriteConfiguration(_Config, FileName)
            If Not Result Then AddServerLogEntry(Nothing, "Error writing default hardware config", HardwareServerLogEntry.StatusEnum.Error)
            ' The default path returns the write result directly. It does not load the patch bay,
            ' and _UseGlobalLineChangeScript keeps whatever value it had before.
            Return Result
        End If

        'We have a configuration file
        'We start with the hardware we actually have, then apply settings from the config file
        Dim hwConfig = GetAllHardware()

        Dim configDocument As XDocument
        ' A file that is not valid XML returns False before anything is assigned, so _Config and
        ' the server fields keep their previous values.
        Try
            configDocument = XDocument.Load(FileName)
        Catch ex As Exception
            Dim msg = "Failed to load XML document : " & ex.Message
            ___BRDebug.ExitMethod(msg)
            Return False
        End Try

        Dim retConfig As New HardwareConfiguration

        ' The root element name must match exactly. A different root returns False, again without
        ' touching the current configuration.
        Dim xRoot = configDocument.XPathSelectElement("galdeLio.HardwareService6")
        If xRoot Is Nothing Then
            Dim msg = "Failed to read root node"
            ___BRDebug.ExitMethod(msg)
            Return False
        End If
        ' Get server configuration
        Dim node = xRoot.XPathSelectElement("tcpPort")
        If node IsNot Nothing Then
            ' Each server setting is optional, and an absent element leaves the field as it was.
            ' Val reads the leading number, so "8080x" gives 8080 and "abc" gives 0 before
            ' TCPPortRange sees it.
            _TcpPort = HardwareShared.TCPPortRange(Val(node.Value))
        End If
        node = xRoot.XPathSelectElement("latency")
        ' Passed through ToRange with the bounds 25 and 1000.
        If node IsNot Nothing Then _Latency = ToRange(Val(node.Value), 25, 1000)
        node = xRoot.XPathSelectElement("udpBindAddress")
        If node IsNot Nothing Then _UdpBindAddress = node.Value
        node = xRoot.XPathSelectElement("enableStartupScript")
        ' When parsing fails, Boolean.TryParse writes False back, so present but unreadable text
        ' such as "yes" disables the option rather than leaving it unchanged.
        If node IsNot Nothing Then Boolean.TryParse(node.Value, retConfig.EnableStartupCompleteScript)
        node = xRoot.XPathSelectElement("startupScript")
        If node IsNot Nothing Then retConfig.StartupCompleteScript = node.Value
        node = xRoot.XPathSelectElement("enableGlobalLineChangeScript")
        If node IsNot Nothing Then Boolean.TryParse(node.Value, retConfig.EnableGlobalLineChangeScript)
        node = xRoot.XPathSelectElement("globalLineChangeScript")
        If node IsNot Nothing Then retConfig.GlobalLineChangeScript = node.Value
        node = xRoot.XPathSelectElement("alwaysRunGlobalLineChangeScript")
        If node IsNot Nothing Then Boolean.TryParse(node.Value, retConfig.AlwaysRunGlobalLineChangeScript)
        node = xRoot.XPathSelectElement("useStartupWait")
        If node IsNot Nothing Then Boolean.TryParse(node.Value, retConfig.UseStartupWait)
        node = xRoot.XPathSelectElement("startupWait")
        If node IsNot Nothing Then
            Dim t As Integer
            ' An unreadable startupWait value sets the wait to 0 seconds; only a missing element
            ' leaves it untouched.
            If Integer.TryParse(node.Value, t) Then
                retConfig.StartupWaitSeconds = t
            Else
                retConfig.StartupWaitSeconds = 0
            End If
        End If

        ' One ServerInfo object, built with id -1 and HardwareShared.DefaultPort, is assigned to
        ' every device read from the file below.
        Dim ipHostInfo = Dns.GetHostEntry(My.Computer.Name)
        _ServerInfo = New ServerInfo(-1, ipHostInfo.HostName, My.Computer.Name, HardwareShared.DefaultPort)

        Try

            'Read all devices
            Dim nodeCount As Integer
            ' A device entry is kept only when deviceType, deviceReference and deviceHandle are
            ' all present and parse. Any entry failing one of these is skipped without a log
            ' entry.
            For Each node In xRoot.XPathSelectElements("devices/device")
                Dim deviceType As HardwareDeviceTypeEnum
                Dim device As DeviceBase = Nothing
                Dim deviceHandle As Integer = -1
                Dim deviceReference As Integer = -1
                Dim availability As DeviceBase.AvailabilityEnum = DeviceBase.AvailabilityEnum.Missing
                Dim description As String = ""

                Dim n = node.XPathSelectElement("./deviceType")
                If n IsNot Nothing Then

                    ' Val turns the text into a number, which is then parsed as the enum's numeric
                    ' value, so "3" and "3 " both map to value 3.
                    If [Enum].TryParse(Val(n.Value), deviceType) Then
                        n = node.XPathSelectElement("./deviceReference")
                        If n IsNot Nothing Then
                            If Long.TryParse(n.Value, deviceReference) Then
                                n = node.XPathSelectElement("./availability")
                                ' A missing or unreadable availability falls back to Disabled
                                ' rather than Missing, so such a device loads but is not used.
                                If n IsNot Nothing AndAlso [Enum].TryParse(Val(n.Value), availability) Then
                                Else
                                    availability = DeviceBase.AvailabilityEnum.Disabled
                                End If
                                n = node.XPathSelectElement("./deviceHandle")
                                If n IsNot Nothing AndAlso Long.TryParse(n.Value, deviceHandle) Then
                                    n = node.XPathSelectElement("./description")
                                    If n IsNot Nothing Then description = n.Value
                                    Dim deviceAdditionalParameters = node.XPathSelectElement("./additionalParameters")

                                    'Create the device appropriate to the type
                                    Select Case deviceType
                                        ' A Disabled device type creates no object, so the entry
                                        ' is dropped along with its lines.
                                        Case HardwareDeviceTypeEnum.Disabled
                                        Case HardwareDeviceTypeEnum.VirtualNetwork
                                            device = New VirtualNetworkDevice            'can't access handle as we need additional info returned from the device
                                        Case HardwareDeviceTypeEnum.Joystick
                                            device = New JoystickDevice
                                        Case HardwareDeviceTypeEnum.RS232
                                            device = New RS232Device
                                        Case HardwareDeviceTypeEnum.AdvantechDAQNavi
                                            device = New DAQNaviDevice
                                        Case HardwareDeviceTypeEnum.BmcmUsbPio
                                            device = New BmcmUsbPioDevice
                                        Case HardwareDeviceTypeEnum.KMTronic
                                            device = New KMTronicDevice
                                        Case HardwareDeviceTypeEnum.AeqSendGpi
                                            device = New SendAEQVirtualGPI
                                        Case HardwareDeviceTypeEnum.AeqReceiveGpo
                                            device = New ReceiveAEQVirtualGPO
                                        Case HardwareDeviceTypeEnum.XKeys
                                            device = New XKeysDevice
                                        Case HardwareDeviceTypeEnum.BrSwitcher
                                            device = New BRSwitcherDevice
                                    End Select
                                    ' The handle is applied after construction. The virtual
                                    ' network device's own comment notes it needs information from
                                    ' the device before the handle is usable.
                                    If device IsNot Nothing Then
                                        device.Availability = availability
                                        device.DeviceReference = deviceReference
                                        device.DeviceHandle = deviceHandle
                                        ' Passes the raw additionalParameters element, or Nothing
                                        ' when it is absent, so each device type reads its own
                                        ' settings.
                                        device.SetAdditionalParametersXml(deviceAdditionalParameters)
                                        device.Description = description
                                        device.ServerInfo = _ServerInfo
                                        'Add the device to the list
                                        retConfig.Devices.Add(device)
                                        Dim lines = node.XPathSelectElements("./hardwareLines/hardwareLine")
                                        For Each line In lines
                                            Dim lineNumber = 0
                                            Dim newLine As Boolean = False
                                            n = line.XPathSelectElement("./lineIndex")
                                            ' The string converts implicitly to Integer.
                                            ' Non-numeric text throws, and the outer Catch then
                                            ' makes the whole read return False.
                                            If n IsNot Nothing Then lineNumber = n.Value
                                            ' A missing lineIndex or an index of 0 is skipped, so
                                            ' valid line indexes start at 1 or are negative.
                                            If lineNumber Then
                                                ' A line the device already has, or one listed
                                                ' earlier in the same file, is updated in place. A
                                                ' duplicate lineIndex therefore overwrites the first
                                                ' entry's settings without adding a line or bumping
                                                ' the counts.
                                                Dim l = device.Lines.FirstOrDefault(Function(x) x.LineIndex = lineNumber)
                                                If l Is Nothing Then
                                                    l = New Line
                                                    l.LineIndex = lineNumber
                                                    newLine = True
                                                End If
                                                Dim lineType As HardwareLineTypeEnum
                                                n = line.XPathSelectElement("./lineType")
                                                ' If lineType is missing or unreadable, the rest of
                                                ' the entry is ignored. A new line is then never
                                                ' added, and an existing line keeps its current
                                                ' settings.
                                                If n IsNot Nothing AndAlso [Enum].TryParse(Val(n.Value), lineType) Then
                                                    l.LineType = lineType
                                                    n = line.XPathSelectElement("./activeLow")
                                                    ' Val makes "1" or "2" active-low but "true"
                                                    ' inactive, because Val("true") is 0. A missing
                                                    ' element resets ActiveLow to False even on an
                                                    ' existing line.
                                                    If n IsNot Nothing Then l.ActiveLow = (Val(n.Value) <> 0) Else l.ActiveLow = False
                                                    n = line.XPathSelectElement("./description")
                                                    If n IsNot Nothing Then l.Description = n.Value
                                                    n = line.XPathSelectElement("./colour")   'Must be same as desktop
                                                    ' The colour is stored as a number read with Val, so
                                                    ' non-numeric text gives colour 0.
                                                    If n IsNot Nothing Then l.Color = Val(n.Value)
                                                    n = line.XPathSelectElement("./runScript")
                                                    If n IsNot Nothing Then Boolean.TryParse(n.Value, l.RunScript)
                                                    n = line.XPathSelectElement("./script")
                                                    If n IsNot Nothing Then l.Script = n.Value
                                                    ' Only newly added lines raise the input or output
                                                    ' counts, and line types other than Input and Output
                                                    ' leave both counts unchanged.
                                                    If newLine Then
                                                        device.Lines.Add(l)
                                                        'Bump input/output line counts
                                                        Select Case l.LineType
                                                            Case HardwareLineTypeEnum.Input
                                                                device.InputLineCount += 1
                                                            Case HardwareLineTypeEnum.Output
                                                                device.OutputLineCount += 1
                                                        End Select
                                                    End If
                                                End If
                                            End If
                                        Next
                                        ' nodeCount counts only devices actually added, not
                                        ' skipped entries.
                                        nodeCount += 1
                                        ' After 1000 added devices the loop stops, and any further
                                        ' device elements are ignored.
                                        If nodeCount = 1000 Then Exit For   'Safety
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next


            ' First reconciliation pass, covering only DAQNavi, BmcmUsbPio, Joystick and XKeys.
            ' Matching is by type alone: if any device of that type was detected, every configured
            ' device of that type counts as present, and one previously Missing becomes Disabled.
            ' With none detected, all of them become Missing.
            For Each d In retConfig.Devices
                Select Case d.Type
                    Case DeviceBase.HardwareDeviceTypeEnum.AdvantechDAQNavi
                        Dim devs = hwConfig.Devices.Where(Function(x) x.Type = DeviceBase.HardwareDeviceTypeEnum.AdvantechDAQNavi)
                        Dim dev = devs.FirstOrDefault()

                        If dev Is Nothing Then
                            d.Availability = DeviceBase.AvailabilityEnum.Missing
                        Else
                            If d.Availability = DeviceBase.AvailabilityEnum.Missing Then d.Availability = DeviceBase.AvailabilityEnum.Disabled
                        End If
                    Case DeviceBase.HardwareDeviceTypeEnum.BmcmUsbPio
                        Dim devs = hwConfig.Devices.Where(Function(x) x.Type = DeviceBase.HardwareDeviceTypeEnum.BmcmUsbPio)
                        Dim dev = devs.FirstOrDefault()
                        If dev Is Nothing Then
                            d.Availability = DeviceBase.AvailabilityEnum.Missing
                        Else
                            If d.Availability = DeviceBase.AvailabilityEnum.Missing Then d.Availability = DeviceBase.AvailabilityEnum.Disabled
                        End If
                    Case DeviceBase.HardwareDeviceTypeEnum.Joystick
                        Dim devs = hwConfig.Devices.Where(Function(x) x.Type = DeviceBase.HardwareDeviceTypeEnum.Joystick)
                        Dim dev = devs.FirstOrDefault()
                        If dev Is Nothing Then
                            d.Availability = DeviceBase.AvailabilityEnum.Missing
                        Else
                            If d.Availability = DeviceBase.AvailabilityEnum.Missing Then d.Availability = DeviceBase.AvailabilityEnum.Disabled
                        End If
                    Case DeviceBase.HardwareDeviceTypeEnum.XKeys
                        Dim devs = hwConfig.Devices.Where(Function(x) x.Type = DeviceBase.HardwareDeviceTypeEnum.XKeys)
                        Dim dev = devs.FirstOrDefault()
                        If dev Is Nothing Then
                            d.Availability = DeviceBase.AvailabilityEnum.Missing
                        Else
                            If d.Availability = DeviceBase.AvailabilityEnum.Missing Then d.Availability = DeviceBase.AvailabilityEnum.Disabled
                        End If
                End Select
            Next

            ' Second pass, for six detected types: a detected device is added only when the file
            ' has no device of that type at all. For example, a file with one joystick and two
            ' detected joysticks keeps just the file's joystick. VirtualNetwork and other types
            ' are never added here.
            For Each d In hwConfig.Devices
                Select Case d.Type
                    Case DeviceBase.HardwareDeviceTypeEnum.AdvantechDAQNavi
                        Dim devs = retConfig.Devices.Where(Function(x) x.Type = DeviceBase.HardwareDeviceTypeEnum.AdvantechDAQNavi)
                        Dim dev = devs.FirstOrDefault()
                        If dev Is Nothing Then
                            retConfig.Devices.Add(d)
                        End If
                    Case DeviceBase.HardwareDeviceTypeEnum.BmcmUsbPio
                        Dim devs = retConfig.Devices.Where(Function(x) x.Type = DeviceBase.HardwareDeviceTypeEnum.BmcmUsbPio)
                        Dim dev = devs.FirstOrDefault()
                        If dev Is Nothing Then
                            retConfig.Devices.Add(d)
                        End If
                    Case DeviceBase.HardwareDeviceTypeEnum.Joystick
                        Dim devs = retConfig.Devices.Where(Function(x) x.Type = DeviceBase.HardwareDeviceTypeEnum.Joystick)
                        Dim dev = devs.FirstOrDefault()
                        If dev Is Nothing Then
                            retConfig.Devices.Add(d)
                        End If
                    Case DeviceBase.HardwareDeviceTypeEnum.KMTronic
                        Dim devs = retConfig.Devices.Where(Function(x) x.Type = DeviceBase.HardwareDeviceTypeEnum.KMTronic)
                        Dim dev = devs.FirstOrDefault()
                        If dev Is Nothing Then
                            retConfig.Devices.Add(d)
                        End If
                    Case DeviceBase.HardwareDeviceTypeEnum.RS232
                        Dim devs = retConfig.Devices.Where(Function(x) x.Type = DeviceBase.HardwareDeviceTypeEnum.RS232)
                        Dim dev = devs.FirstOrDefault()
                        If dev Is Nothing Then
                            retConfig.Devices.Add(d)
                        End If
                    Case DeviceBase.HardwareDeviceTypeEnum.XKeys
                        Dim devs = retConfig.Devices.Where(Function(x) x.Type = DeviceBase.HardwareDeviceTypeEnum.XKeys)
                        Dim dev = devs.FirstOrDefault()
                        If dev Is Nothing Then
                            retConfig.Devices.Add(d)
                        End If
                End Select
            Next

            ' _Config is replaced only here, after both passes. An exception after this point
            ' still returns False but leaves the new configuration in place.
            _Config = retConfig

            ' The patch bay is loaded after _Config is set and is given the merged device list,
            ' including any detected devices added above.
            _PatchBay.LoadFromXElement(configDocument.XPathSelectElement("galdeLio.HardwareService6/patchBay"), _Config.Devices)

            _UseGlobalLineChangeScript = Not String.IsNullOrWhiteSpace(_Config.GlobalLineChangeScript)

            ReadConfiguration = True

        Catch ex As Exception
            ' Any exception from the device loop onward, including a bad lineIndex or a patch bay
            ' failure, is logged to debug only and turns the result into False.
            Dim msg = "Error reading configuration: " & ex.Message
            ___BRDebug.Append(msg, DebugMode.Server, DebugIndent.None)
            ReadConfiguration = False
        End Try
        ___BRDebug.ExitMethod()

    End Function

#End Region

#Region "Internal configuration"

    ''' <summary>
    ''' Returns _Config itself, with no conversion or filtering.
    ''' </summary>
    Private Function ToClientConfiguration() As HardwareConfiguration
        Return _Config
    End Function

#End Region

#Region "Server scripts"
    ''' <summary>
    ''' Get a list of all scripts assigned to devices and lines
    ''' </summary>
    ''' <remarks>
    ''' We could execute scripts when the script text is changed which would mean few scripts being changed ON-AIR
    ''' But it's probably safer this way to avoid any blocking that occurs when changing event handlers
    ''' </remarks>
    Private Sub GetScripts()

        ' _Scripts only has a value once a script has been added. The old list is cleared and the
        ' Lazy replaced, so a later IsValueCreated check is false until this call finds at least
        ' one script.
        If _Scripts.IsValueCreated Then
            'Clear out any existing scripts
            _Scripts.Value.Clear()
            _Scripts = New Lazy(Of List(Of ServerScriptInfo))
        End If

        'Get all devices that are enabled
        Dim enabledDevs = _Config.Devices.Where(
            Function(d)
                Return d IsNot Nothing AndAlso d.Availability = DeviceBase.AvailabilityEnum.Enabled AndAlso d.Type <> DeviceBase.HardwareDeviceTypeEnum.Disabled
            End Function).ToList

        ' Only devices that are Enabled and not of the Disabled type contribute scripts. Missing
        ' devices and lines with blank script text are ignored.
        For Each device In enabledDevs
            For Each l In device.Lines
                'If there is script for this line then _Scripts will be created
                If Not String.IsNullOrWhiteSpace(l.Script) Then
                    ' The script text is captured now, so later edits to a line's Script take
                    ' effect only after GetScripts is called again.
                    Dim info As New ServerScriptInfo(l.Script, device, l, ServerScriptInfo.ScriptTypeEnum.Line)
                    _Scripts.Value.Add(info)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Run scripts assigned to line state change
    ''' </summary>
    Private Sub RunScripts(newEvents As List(Of HardwareEvent))
        Try
            ' One exception ends the whole batch, so later events in newEvents are not processed.
            ' Scripts already started on their own threads are unaffected.
            RunScriptsInternal(newEvents)
        Catch ex As Exception
            AddServerLogEntry(Nothing, $"Error running one or more scripts: {ex.Message}", HardwareServerLogEntry.StatusEnum.Error)
            ___BRDebug.AppendException(ex)
        End Try
    End Sub

    Private Sub RunScriptsInternal(newEvents As List(Of HardwareEvent))
        'Handle all the newly changed events
        For Each evnt In newEvents
            ' Events are handled in list order. The global script is started before any line
            ' scripts for the same event.
            Dim msg = $"RunScriptsInternal: event Dev {evnt.ServiceDeviceIndex} Line {evnt.DeviceLineIndex} State {evnt.NewState}"
            ___BRDebug.Append(DebugMode.Scripts, msg)
            If Me._UseGlobalLineChangeScript AndAlso Me._Config.EnableGlobalLineChangeScript Then
                'Run the global line change script
                Dim dev = Me._Config.Devices.FirstOrDefault(Function(d) d.DeviceReference = evnt.ServiceDeviceIndex)
                ' The event is matched to a device by DeviceReference and to a line by LineIndex.
                ' If either is not found in _Config, the global script is silently not run for
                ' that event.
                If dev IsNot Nothing Then
                    Dim line = dev.Lines.FirstOrDefault(Function(l) l.LineIndex = evnt.DeviceLineIndex)
                    If line IsNot Nothing Then
                        ' By default, a change whose recorded source is Script does not start the
                        ' global script, so a script that sets a line does not retrigger it.
                        ' AlwaysRunGlobalLineChangeScript removes this check.
                        If line.ChangeInfo.Source = HWStateChange.LineStateChangeSourceEnum.Script AndAlso Not Me._Config.AlwaysRunGlobalLineChangeScript Then
                            msg = $"Not running script for Dev {dev.DeviceReference} Line {line.LineIndex} State {evnt.NewState} as line was changed by a script and this is disabled"
                            ___BRDebug.Append(DebugMode.Scripts, msg)
                        Else
                            Dim lineChange As New HWStateChange
                            lineChange.State = evnt.NewState
                            lineChange.PreviousState = evnt.PreviousState
                            lineChange.DeviceReference = evnt.ServiceDeviceIndex
                            lineChange.LineNumber = evnt.DeviceLineIndex
                            ' The global script receives the line's recorded change source,
                            ' whereas line scripts below are always told the source is Script.
                            lineChange.Source = line.ChangeInfo.Source
                            RunScript(Me._Config.GlobalLineChangeScript, lineChange)
                        End If
                    End If
                End If
            End If
            'Run any device specific scripts
            If Me._Scripts.IsValueCreated Then
                ' Every stored script whose device and line match the event is started, so two
                ' scripts on the same line both run, each on its own thread.
                For Each srvInfo In Me._Scripts.Value
                    Select Case srvInfo.ScriptType
                        Case ServerScriptInfo.ScriptTypeEnum.Line
                            ' Comparison uses the device object captured by GetScripts, so a
                            ' device's DeviceReference must stay the same between GetScripts calls
                            ' for its scripts to match.
                            If evnt.ServiceDeviceIndex = srvInfo.Device.DeviceReference AndAlso evnt.DeviceLineIndex = srvInfo.Line.LineIndex Then
                                'We've found a device/line for this script - it must be a line script as we've added no other type
                                Dim lineChange As New HWStateChange
                                lineChange.State = evnt.NewState
                                lineChange.PreviousState = evnt.PreviousState
                                lineChange.DeviceReference = evnt.ServiceDeviceIndex
                                lineChange.LineNumber = evnt.DeviceLineIndex
                                ' The source is fixed to Script rather than copied from the line,
                                ' unlike the global script.
                                lineChange.Source = HWStateChange.LineStateChangeSourceEnum.Script
                                'Since 4.82.32 we run each script on a separate thread, this will also accept parallel change events coming from the one hw event
                                RunScript(srvInfo.Script, lineChange)
                            End If
                    End Select
                Next
            End If
        Next
    End Sub

    Private Sub RunStartupScript()
        Dim str = $"Running startup script"
        ___BRDebug.EnterMethod(DebugMode.Server, str)
        Dim scriptToRun = _Config.StartupCompleteScript
        'Run the script in a thread, holding up startup until it's finished shouldn't be an issue but why run the risk ?
        Dim t As New Threading.Thread(Sub() DoRunStartupScript(scriptToRun)) With {
            .IsBackground = True
            }
        ' The script text was read from _Config before the thread starts. The background thread
        ' does not keep the process alive, and RunStartupScript returns without waiting for the
        ' script.
        t.Start()
        ___BRDebug.ExitMethod(DebugMode.Server, "")
    End Sub

    Private Sub RunScript(script As String, change As HWStateChange)
        ' A fresh id per run ties together the start, exit and any failure messages in the debug
        ' log, because runs overlap on separate threads.
        Dim scriptId = Guid.NewGuid()
        Dim str = $"{scriptId}: Running script for change: Dev {change.DeviceReference} Line {change.LineNumber} State {change.State} source {change.Source}"
        ___BRDebug.EnterMethod(DebugMode.Scripts, str)
        ' Each script gets its own background thread. No order is kept between scripts started for
        ' the same or successive events.
        Dim t As New Threading.Thread(Sub() DoRunScript(script, change, scriptId)) With {
            .IsBackground = True
            }
        ' The thread starts here, so the exit message below usually appears before the script has
        ' finished.
        t.Start()
        ___BRDebug.ExitMethod(DebugMode.Scripts, $"{scriptId}")
    End Sub

    ''' <summary>Runs the startup script in an engine of its own.</summary>
    Private Sub DoRunStartupScript(script As String)
        ' Nothing as the change means no Context object is added, so a startup script must not
        ' rely on Context.
        DoRunScript(script, Nothing, Guid.NewGuid())
    End Sub

    ''' <summary>
    ''' Runs a script in a new V8 engine that holds the host objects and, for a line change,
    ''' Context. A script that declares main (as PatchBayLink.ToScript writes them) then has main
    ''' called. A failing script is logged and stops nothing else.
    ''' </summary>
    Private Sub DoRunScript(script As String, change As HWStateChange, scriptId As Guid)
        Try
            ' The engine is disposed at the end of Using, so variables defined by one run are
            ' never visible to another.
            Using engine As New Microsoft.ClearScript.V8.V8ScriptEngine()
                HWScriptingHelper2.AddScriptObjectsToEngine(engine)
                ' Host objects are added before Execute, so top-level script code can already use
                ' Context.
                If change IsNot Nothing Then engine.AddHostObject("Context", change)
                engine.Execute(script)
                ' The typeof check means a script without a main function is not an error; only
                ' its top-level code runs.
                If engine.Evaluate("typeof main") = "function" Then engine.Invoke("main")
            End Using
        Catch ex As Exception
            ___BRDebug.Append(DebugMode.Scripts, $"{scriptId}: script failed: {ex.Message}")
            AddServerLogEntry(Nothing, $"Script error: {ex.Message}", HardwareServerLogEntry.StatusEnum.Error)
        End Try
    End Sub

#End Region

#Region "HardwareServer Locking via Mutex"
    Friend Sub WaitForMutex()
        ' WaitOne with no timeout blocks until the mutex is obtained. Every WaitForMutex must be
        ' paired with a ReleaseMutex, or other callers wait indefinitely.
        Call _Mutex.WaitOne()
    End Sub

    Friend Sub ReleaseMutex()
        ' Releases the hold taken by WaitForMutex. It should be called once per successful wait,
        ' by the same caller that waited.
        Call _Mutex.ReleaseMutex()
    End Sub
#End Region
End Class
