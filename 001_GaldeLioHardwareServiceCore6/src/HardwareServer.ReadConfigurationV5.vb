' Reads the version 5 hardware service XML for a profile into a fresh HardwareConfiguration and
' swaps it into the server only when the whole read succeeds. The method loads the file and root
' node, applies the TCP port and latency settings, and builds one shared ServerInfo. It then turns
' each device node into a DeviceBase subclass with its hardware lines. Afterwards it reconciles
' the configured devices against those returned by GetAllHardware, adds detected devices whose
' type is not configured, hands the list to the patch bay, and only then replaces _Config.
Imports System.Xml.XPath
Imports GaldeLio.Common6

Partial Public NotInheritable Class HardwareServer
    Implements IHardwareServer

    ''' <summary>
    ''' Built fresh on every read from the local computer's DNS host name and machine name. The same
    ''' instance is assigned to every device created from the XML, but not to detected devices added
    ''' from GetAllHardware.
    ''' </summary>
    Private _ServerInfo As ServerInfo

#Region "Configuration"

    ''' <summary>
    ''' Returns True only when the file loads, the root node exists, and the device and patch bay
    ''' sections are read without an exception; on False, _Config keeps its previous value. Port,
    ''' latency and _ServerInfo are set before the guarded section, so they keep their new values
    ''' even when the device read fails.
    ''' </summary>
    Private Function ReadConfigurationv5(profileName As String) As Boolean
        Const Mode5 As DebugMode = DebugMode.Mode5
        ___BRDebug.EnterMethod2(Mode5, "")
        ' Detected hardware is fetched before parsing so it can be compared against the configured
        ' devices after the loop.
        Dim AllHardware As HardwareConfiguration = GetAllHardware()
        ' The file is always the profile's local files directory plus "Hardware Service
        ' v5\HardwareService5.xml".
        Dim fileName As String = IO.Path.Combine(___BRGeneral.GetLocalFilesDirectory(profileName), "Hardware Service v5", "HardwareService5.xml")
        Dim doc As XDocument
        Try
            ' Any load failure, such as a missing file or malformed XML, is logged and turns into
            ' a False result without touching existing state.
            doc = XDocument.Load(fileName)
        Catch ex As Exception
            Dim str1 As String = "Failed to load XML document : " & ex.Message
            ___BRDebug.ExitMethod(str1)
            Return False
        End Try

        ' Built separately from _Config so a partially read configuration never becomes visible.
        Dim config As New HardwareConfiguration()
        Dim root As XElement = doc.XPathSelectElement("galdeLio.HardwareService5")
        If root Is Nothing Then
            Dim str2 As String = "Failed to read root node"
            ___BRDebug.ExitMethod(str2)
            Return False
        End If
        ' Val reads the leading number of the text, so "8080x" gives 8080 and an empty value gives
        ' 0 before the range helper sees it. A missing element keeps the current port.
        Dim el1 As XElement = root.XPathSelectElement("tcpPort")
        If el1 IsNot Nothing Then
            _TcpPort = HardwareShared.TCPPortRange(Val(el1.Value))
        End If

        el1 = root.XPathSelectElement("latency")
        If el1 IsNot Nothing Then
            ' ModGeneral.ToRange receives the bounds 25 and 1000; a missing element keeps the
            ' current latency.
            _Latency = ModGeneral.ToRange(Val(el1.Value), 25, 1000)
        End If

        ' The DNS lookup sits outside the Try, so a resolution failure propagates to the caller
        ' instead of producing False.
        Dim hostEntry As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(My.Computer.Name)
        _ServerInfo = New ServerInfo(-1, hostEntry.HostName, My.Computer.Name, HardwareShared.DefaultPort)
        Try
            Dim deviceNodes As IEnumerable(Of XElement) = root.XPathSelectElements("devices/device")
            ' Counts only devices actually added; nodes skipped by Continue For do not count
            ' toward the 1000 limit.
            Dim cnt As Integer = 0
            For Each deviceNode As XElement In deviceNodes
                'Get all info
                Dim device As DeviceBase = Nothing
                Dim deviceHandle As Integer = -1
                Dim deviceReference As Integer = -1
                Dim avail As DeviceBase.AvailabilityEnum = DeviceBase.AvailabilityEnum.Missing
                Dim description As String = ""
                Dim deviceType As HardwareDeviceTypeEnum
                Dim a As XElement
                a = deviceNode.XPathSelectElement("./deviceType")
                ' Val turns the text into a number that is converted back to a string for
                ' Enum.TryParse, which accepts numeric values even when the enum does not define
                ' them. Such values match no Case below, and the node is dropped at the Nothing
                ' check.
                If a Is Nothing OrElse Not [Enum].TryParse(Val(a.Value), deviceType) Then
                    Continue For
                End If

                a = deviceNode.XPathSelectElement("./deviceReference")
                ' A node without a parseable deviceReference or deviceHandle is skipped entirely.
                If a Is Nothing OrElse Not Long.TryParse(a.Value, deviceReference) Then
                    Continue For
                End If
                a = deviceNode.XPathSelectElement("./availability")
                ' A missing or unparseable availability falls back to Disabled, not to the initial
                ' Missing value.
                If a IsNot Nothing AndAlso [Enum].TryParse(Val(a.Value), avail) Then
                Else
                    avail = DeviceBase.AvailabilityEnum.Disabled
                End If
                a = deviceNode.XPathSelectElement("./deviceHandle")
                If a Is Nothing OrElse Not Long.TryParse(a.Value, deviceHandle) Then
                    Continue For
                End If
                a = deviceNode.XPathSelectElement("./description")
                If a IsNot Nothing Then
                    description = a.Value
                End If
                ' May be Nothing when the node has no additionalParameters element; it is passed
                ' on as is.
                Dim xeParameters As XElement = deviceNode.XPathSelectElement("./additionalParameters")
                Select Case deviceType
                    Case HardwareDeviceTypeEnum.Disabled
                        Continue For

                    Case HardwareDeviceTypeEnum.VirtualNetwork
                        device = New VirtualNetworkDevice()

                    Case HardwareDeviceTypeEnum.Joystick
                        device = New JoystickDevice()

                    Case HardwareDeviceTypeEnum.RS232
                        device = New RS232Device()

                    Case HardwareDeviceTypeEnum.AdvantechDAQNavi
                        device = New DAQNaviDevice()

                    Case HardwareDeviceTypeEnum.BmcmUsbPio
                        device = New BmcmUsbPioDevice()

                    Case HardwareDeviceTypeEnum.KMTronic
                        device = New KMTronicDevice()

                    Case HardwareDeviceTypeEnum.AeqSendGpi
                        device = New SendAEQVirtualGPI()

                    Case HardwareDeviceTypeEnum.AeqReceiveGpo
                        ' Only the first AeqReceiveGpo node in document order is kept; later ones
                        ' are logged and skipped.
                        If config.Devices.FirstOrDefault(Function(dev) dev.Type = DeviceBase.HardwareDeviceTypeEnum.AeqReceiveGpo) IsNot Nothing Then
                            ___BRDebug.Append2(Mode5, "Only 1 AEQ Receive device is allowed.")
                            Continue For
                        End If
                        device = New ReceiveAEQVirtualGPO()

                    Case HardwareDeviceTypeEnum.XKeys
                        device = New XKeysDevice()

                    Case HardwareDeviceTypeEnum.BrSwitcher
                        device = New BRSwitcherDevice()
                End Select

                ' Reached with Nothing when the parsed type has no Case above.
                If device Is Nothing Then Continue For

                device.Availability = avail
                device.DeviceReference = deviceReference
                device.DeviceHandle = deviceHandle
                device.SetAdditionalParametersXml(xeParameters)
                device.Description = description
                device.ServerInfo = _ServerInfo
                ' The device is added before its lines are read, so the AeqReceiveGpo check above
                ' already sees it when later nodes are processed.
                config.Devices.Add(device)

                For Each hardwareLineNode As XElement In deviceNode.XPathSelectElements("./hardwareLines/hardwareLine")
                    Dim lineIndex As Integer = 0

                    a = hardwareLineNode.XPathSelectElement("./lineIndex")
                    If a Is Nothing Then
                        Continue For
                    End If
                    ' The text is converted implicitly to Integer; a non-numeric value throws,
                    ' which the outer Catch turns into a False result.
                    lineIndex = a.Value
                    Dim deviceLine As Line = Nothing
                    Dim addLine As Boolean = False
                    ' Indexes of zero or below are ignored. A repeated index updates the line
                    ' already created for it instead of adding a second one.
                    If lineIndex > 0 Then
                        deviceLine = device.Lines.FirstOrDefault(Function(l) l.LineIndex = lineIndex)
                        If deviceLine Is Nothing Then
                            addLine = True
                            deviceLine = New Line()
                            device.Lines.Add(deviceLine)
                        End If

                        a = hardwareLineNode.XPathSelectElement("./lineType")
                        If a IsNot Nothing Then
                            Dim lineType As HardwareLineTypeEnum
                            ' When lineType is missing or does not parse, none of the line's other
                            ' fields are read.
                            If [Enum].TryParse(Val(a.Value), lineType) Then
                                deviceLine.LineType = lineType
                                a = hardwareLineNode.XPathSelectElement("./activeLow")
                                ' Any nonzero number counts as active low, so "1" and "2" both
                                ' give True; a missing element resets it to False.
                                If a IsNot Nothing Then deviceLine.ActiveLow = Val(a.Value) <> 0 Else deviceLine.ActiveLow = False
                                a = hardwareLineNode.XPathSelectElement("./description")
                                If a IsNot Nothing Then deviceLine.Description = a.Value
                                a = hardwareLineNode.XPathSelectElement("./colour")
                                If a IsNot Nothing Then deviceLine.Color = Val(a.Value)
                                a = hardwareLineNode.XPathSelectElement("./lineIndex")
                                If a IsNot Nothing Then deviceLine.LineIndex = a.Value
                                a = hardwareLineNode.XPathSelectElement("./runScript")
                                ' The property is passed ByRef, so an unparseable value such as
                                ' "yes" writes False back to RunScript.
                                If a IsNot Nothing Then Boolean.TryParse(a.Value, deviceLine.RunScript)
                                a = hardwareLineNode.XPathSelectElement("./script")
                                If a IsNot Nothing Then deviceLine.Script = a.Value

                                ' Only newly created lines are counted, and only when their type
                                ' is Input or Output, so re-reading an existing index never
                                ' inflates the counts.
                                If addLine Then
                                    Select Case deviceLine.LineType
                                        Case HardwareLineTypeEnum.Input
                                            device.InputLineCount += 1
                                        Case HardwareLineTypeEnum.Output
                                            device.OutputLineCount += 1
                                        Case Else
                                    End Select
                                End If
                            End If
                        End If
                    End If
                Next
                cnt += 1
                ' Stops reading device nodes once 1000 devices have been added.
                If cnt = 1000 Then Exit For
            Next
            ' For these four types, a configured device with no detected device of the same type
            ' becomes Missing, and a device marked Missing that is now detected becomes Disabled.
            ' Other availabilities and other device types are left alone.
            For Each aConfigDevice In config.Devices
                Select Case aConfigDevice.Type
                    Case DeviceBase.HardwareDeviceTypeEnum.AdvantechDAQNavi
                        If AllHardware.Devices.FirstOrDefault(Function(d) d.Type = aConfigDevice.Type) Is Nothing Then
                            aConfigDevice.Availability = DeviceBase.AvailabilityEnum.Missing
                        ElseIf aConfigDevice.Availability = DeviceBase.AvailabilityEnum.Missing Then
                            aConfigDevice.Availability = DeviceBase.AvailabilityEnum.Disabled
                        End If
                    Case DeviceBase.HardwareDeviceTypeEnum.BmcmUsbPio
                        If AllHardware.Devices.FirstOrDefault(Function(d) d.Type = aConfigDevice.Type) Is Nothing Then
                            aConfigDevice.Availability = DeviceBase.AvailabilityEnum.Missing
                        ElseIf aConfigDevice.Availability = DeviceBase.AvailabilityEnum.Missing Then
                            aConfigDevice.Availability = DeviceBase.AvailabilityEnum.Disabled
                        End If
                    Case DeviceBase.HardwareDeviceTypeEnum.Joystick
                        If AllHardware.Devices.FirstOrDefault(Function(d) d.Type = aConfigDevice.Type) Is Nothing Then
                            aConfigDevice.Availability = DeviceBase.AvailabilityEnum.Missing
                        ElseIf aConfigDevice.Availability = DeviceBase.AvailabilityEnum.Missing Then
                            aConfigDevice.Availability = DeviceBase.AvailabilityEnum.Disabled
                        End If
                    Case DeviceBase.HardwareDeviceTypeEnum.XKeys
                        If AllHardware.Devices.FirstOrDefault(Function(d) d.Type = aConfigDevice.Type) Is Nothing Then
                            aConfigDevice.Availability = DeviceBase.AvailabilityEnum.Missing
                        ElseIf aConfigDevice.Availability = DeviceBase.AvailabilityEnum.Missing Then
                            aConfigDevice.Availability = DeviceBase.AvailabilityEnum.Disabled
                        End If
                End Select
            Next
            ' A detected device is added only when no configured device has its type. For example,
            ' with two detected joysticks and none configured, the first is added, and the second
            ' then finds it and is skipped.
            For Each hardwareDevice In AllHardware.Devices
                Select Case hardwareDevice.Type
                    Case DeviceBase.HardwareDeviceTypeEnum.AdvantechDAQNavi
                        If config.Devices.FirstOrDefault(Function(d) d.Type = hardwareDevice.Type) Is Nothing Then
                            config.Devices.Add(hardwareDevice)
                        End If
                    Case DeviceBase.HardwareDeviceTypeEnum.BmcmUsbPio
                        If config.Devices.FirstOrDefault(Function(d) d.Type = hardwareDevice.Type) Is Nothing Then
                            config.Devices.Add(hardwareDevice)
                        End If
                    Case DeviceBase.HardwareDeviceTypeEnum.Joystick
                        If config.Devices.FirstOrDefault(Function(d) d.Type = hardwareDevice.Type) Is Nothing Then
                            config.Devices.Add(hardwareDevice)
                        End If
                    Case DeviceBase.HardwareDeviceTypeEnum.KMTronic
                        If config.Devices.FirstOrDefault(Function(d) d.Type = hardwareDevice.Type) Is Nothing Then
                            config.Devices.Add(hardwareDevice)
                        End If
                    Case DeviceBase.HardwareDeviceTypeEnum.RS232
                        If config.Devices.FirstOrDefault(Function(d) d.Type = hardwareDevice.Type) Is Nothing Then
                            config.Devices.Add(hardwareDevice)
                        End If
                    Case DeviceBase.HardwareDeviceTypeEnum.XKeys
                        If config.Devices.FirstOrDefault(Function(d) d.Type = hardwareDevice.Type) Is Nothing Then
                            config.Devices.Add(hardwareDevice)
                        End If
                End Select
            Next

            ' Assigned after the patch bay loads, so if the patch bay throws, _Config keeps the
            ' previous device list. The patch bay sees the detected devices added
            ' above.
            _PatchBay.LoadFromXElement(root.XPathSelectElement("patchBay"), config.Devices)
            ' Replaced only after every step above has succeeded.
            _Config = config
            ReadConfigurationv5 = True

        Catch ex As Exception
            ' On any exception here, including one from the patch bay, the method returns False
            ' and the previous _Config stays in place.
            ___BRDebug.Append("Error reading configuration: " & ex.Message, Mode5)
            ReadConfigurationv5 = False
        End Try
        ___BRDebug.ExitMethod2(Mode5, "")
    End Function

#End Region

End Class
