' Edits a hardware configuration through a tree view whose device nodes carry DeviceBase objects
' in their Tag, kept alongside the device collection in mCurrentConfig.Devices. A right-click
' first selects the clicked node and then shows the add/remove context menu for the category root
' or child device that was hit. Each add handler builds a new device and derives its handle,
' reference and default ports from devices already in the collection. It then appends the device
' to mCurrentConfig.Devices, adds a tagged child under the matching root node, selects it, calls
' tvwHardware_AfterSelect directly and sets BeenEdited. GetConfigDevice maps the selected node
' back to its entry in mCurrentConfig.Devices, and the network option handlers keep the network
' input controls enabled in step with their checkboxes.
Imports GaldeLio.Common6.ServiceContracts
Imports GaldeLio.HardwareServiceCore6
Imports System.ServiceModel
Imports GaldeLio.Common6
Imports System.IO.Ports
Namespace Hardware6.HardwareConfig
Partial Public Class frmConfiguration
    Inherits System.Windows.Forms.Form
    Implements IHardwareCallback, IMessageFilter


    ''' <summary>
    ''' Returns the entry in mCurrentConfig.Devices that matches the device tagged on the selected
    ''' node, or Nothing when no node is selected or nothing matches. Candidates are narrowed by
    ''' Type first, then compared on DeviceHandle for most types, on PortName for RS232 and on
    ''' IPAddress for AeqSendGpi. A type not listed in the Select Case never matches, so it returns
    ''' Nothing.
    ''' </summary>
    Private Function GetConfigDevice() As DeviceBase
        Dim configDevice As DeviceBase = Nothing
        If tvwHardware.SelectedNode IsNot Nothing Then
            Dim realDevice = TryCast(tvwHardware.SelectedNode.Tag, DeviceBase)
            ' The query is deferred and only runs when the For Each below enumerates it, so it
            ' reads the collection as it stands at that moment.
            Dim queryResult = From aDevice In mCurrentConfig.Devices Where aDevice.Type = realDevice.Type

            For Each aResult In queryResult

                Select Case realDevice.Type
                    Case HardwareDeviceTypeEnum.Joystick
                        Dim ajDev As JoystickDevice = CType(aResult, JoystickDevice)
                        If ajDev.DeviceHandle = realDevice.DeviceHandle Then
                            configDevice = ajDev
                            ' Exit For leaves the For Each loop, not just the Select, so the first
                            ' match in collection order wins when several entries share a handle.
                            Exit For
                        End If
                    Case HardwareDeviceTypeEnum.AdvantechDAQNavi
                        Dim adnDev As DAQNaviDevice = CType(aResult, DAQNaviDevice)
                        If adnDev.DeviceHandle = realDevice.DeviceHandle Then
                            configDevice = adnDev
                            Exit For
                        End If
                    Case HardwareDeviceTypeEnum.BmcmUsbPio
                        Dim abcmDev As BmcmUsbPioDevice = CType(aResult, BmcmUsbPioDevice)
                        If abcmDev.DeviceHandle = realDevice.DeviceHandle Then
                            configDevice = abcmDev
                            Exit For
                        End If
                    Case HardwareDeviceTypeEnum.RS232
                        ' Serial devices are matched by port name rather than handle. For example,
                        ' a node tagged with a device on COM3 returns the first configured RS232
                        ' entry whose PortName is also COM3, whatever its handle.
                        Dim wantedPortName As String
                        wantedPortName = CType(realDevice, RS232Device).PortName
                        Dim aserialDev As RS232Device = CType(aResult, RS232Device)
                        If aserialDev.PortName = wantedPortName Then
                            configDevice = aserialDev
                            Exit For
                        End If
                    Case HardwareDeviceTypeEnum.VirtualNetwork
                        Dim anetDev As VirtualNetworkDevice = CType(aResult, VirtualNetworkDevice)
                        If anetDev.DeviceHandle = realDevice.DeviceHandle Then
                            configDevice = anetDev
                            Exit For
                        End If
                    Case HardwareDeviceTypeEnum.KMTronic
                        Dim aKmDev As KMTronicDevice = CType(aResult, KMTronicDevice)
                        If aKmDev.DeviceHandle = realDevice.DeviceHandle Then
                            configDevice = aKmDev
                            Exit For
                        End If
                    Case HardwareDeviceTypeEnum.AeqSendGpi
                        Dim aAeqSendDev As SendAEQVirtualGPI = CType(aResult, SendAEQVirtualGPI)
                        Dim realSendVirtualGPIDevice As SendAEQVirtualGPI = CType(realDevice, SendAEQVirtualGPI)
                        ' Send devices are matched by IP address. Two entries with the same
                        ' address therefore resolve to whichever comes first in the collection.
                        If aAeqSendDev.IPAddress = realSendVirtualGPIDevice.IPAddress Then
                            configDevice = aAeqSendDev
                            Exit For
                        End If
                    Case HardwareDeviceTypeEnum.XKeys
                        Dim aXKeysDev As XKeysDevice = CType(aResult, XKeysDevice)
                        If aXKeysDev.DeviceHandle = realDevice.DeviceHandle Then
                            configDevice = aXKeysDev
                            Exit For
                        End If
                End Select
            Next aResult
        End If
        Return configDevice
    End Function


    Private Sub fraLines_Resize(sender As Object, e As EventArgs) Handles fraConfig.Resize
        ' Centres the label vertically in the frame. For example, a frame height of 300 and a
        ' label height of 20 give Top = 140. The `/` operator yields a Double, which is rounded
        ' when it is stored in the Integer Top.
        lblNoDeviceSelected.Top = ((Me.fraConfig.Height - lblNoDeviceSelected.Height) / 2)

    End Sub


    Private Sub tvwHardware_HandleCreated(sender As Object, e As EventArgs) Handles tvwHardware.HandleCreated
        ' Runs on every HandleCreated because settings sent as window messages belong to the
        ' native window and would be lost if the control's handle were re-created.
        NativeMethods.SendMessage(tvwHardware.Handle, &H112C, 4, 4)
    End Sub

    Private Sub txtUDPPort_GotFocus(sender As Object, e As EventArgs) Handles txtListenUDPPort.GotFocus
        ' SelectAll is deferred with BeginInvoke so it runs after focus handling has finished. A
        ' mouse click that gives focus would otherwise place the caret and undo the selection.
        BeginInvoke(New Action(Sub() txtListenUDPPort.SelectAll()))
    End Sub

    Private Sub txtTCPPort_GotFocus(sender As Object, e As EventArgs) Handles txtListenTCPPort.GotFocus
        BeginInvoke(New Action(Sub() txtListenTCPPort.SelectAll()))
    End Sub

    ''' <summary>
    ''' Each network input is enabled only while its governing checkbox is checked. TCP and UDP
    ''' listening are independent of each other. The connect-TCP checkbox governs the address, port,
    ''' port label and keep-connected box together, and the send-UDP checkbox governs its address,
    ''' port and label.
    ''' </summary>
    Private Sub EnableNetworkDeviceControls()
        txtListenTCPPort.Enabled = chkListenTCPEnabled.Checked
        txtListenUDPPort.Enabled = chkListenUDPEnabled.Checked
        txtConnectTCPIPAddress.Enabled = chkConnectTCP.Checked
        txtConnectTCPPort.Enabled = chkConnectTCP.Checked
        lblConnectTcpPort.Enabled = chkConnectTCP.Checked
        chkKeepConnected.Enabled = chkConnectTCP.Checked
        txtConnectUDPIPAddress.Enabled = chkSendUDP.Checked
        lblSendUdpPort.Enabled = chkSendUDP.Checked
        txtConnectUDPPort.Enabled = chkSendUDP.Checked
    End Sub

    ''' <summary>
    ''' Refreshes the enabled state of the network controls and marks the configuration as edited.
    ''' optConnect_CheckedChanged does exactly the same work.
    ''' </summary>
    Private Sub optListen_CheckedChanged(sender As Object, e As EventArgs)
        EnableNetworkDeviceControls()
        BeenEdited = True
    End Sub

    Private Sub optConnect_CheckedChanged(sender As Object, e As EventArgs)
        EnableNetworkDeviceControls()
        BeenEdited = True
    End Sub

    Private Sub tvwHardware_MouseDown(sender As Object, e As MouseEventArgs) Handles tvwHardware.MouseDown
        If e.Button = Windows.Forms.MouseButtons.Right Then
            ' The category roots are looked up by key under the first top-level node. A missing
            ' key gives Nothing, and that root's branches then never match a clicked node.
            Dim netNode As TreeNode = tvwHardware.Nodes(0).Nodes("NetworkRoot")
            Dim serialNode As TreeNode = tvwHardware.Nodes(0).Nodes("SerialRoot")
            Dim kmtronicNode As TreeNode = tvwHardware.Nodes(0).Nodes("KMTronicRoot")
            Dim AeqGPONode As TreeNode = tvwHardware.Nodes(0).Nodes("AeqGpoRoot")
            Dim AeqGPINode As TreeNode = tvwHardware.Nodes(0).Nodes("AeqGpiRoot")
            Dim hitInfo As TreeViewHitTestInfo = tvwHardware.HitTest(e.Location)
            If hitInfo.Node Is Nothing Then
                Exit Sub
            End If
            ' The menus act on the selected node, so the clicked one is selected first; a refused
            ' selection (invalid edits on the current device) shows no menu.
            tvwHardware.SelectedNode = hitInfo.Node
            If tvwHardware.SelectedNode IsNot hitInfo.Node Then Exit Sub
            ' The branch order matters: each root is tested before its children. Roots show one
            ' add item plus the separator with Remove disabled, while child devices hide every add
            ' item and the separator and enable Remove.
            If hitInfo.Node Is netNode Then
                mnuAddNetworkDevice.Visible = True
                mnuAddNetworkDevice.Enabled = True
                mnuAddRS232Device.Visible = False
                mnuAddKMTronicDevice.Visible = False
                mnuAddSendAEQGPODevice.Visible = False
                mnuAddReceiveAEQGPIDevice.Visible = False
                ' Remove stays disabled on a category root because the root itself is not a
                ' device.
                mnuRemoveDevice.Enabled = False
                cmsSeparator.Visible = True
                cmsDevice.Show(tvwHardware.PointToScreen(e.Location))
            ElseIf hitInfo.Node.Parent Is netNode Then
                'The root node has already been covered.
                'Is the parent the root network node.
                mnuAddNetworkDevice.Visible = False
                ' No add item is visible for a child device, so the separator is hidden too and
                ' only Remove shows.
                mnuAddRS232Device.Visible = False
                mnuAddKMTronicDevice.Visible = False
                mnuAddSendAEQGPODevice.Visible = False
                mnuAddReceiveAEQGPIDevice.Visible = False
                mnuRemoveDevice.Enabled = True
                cmsSeparator.Visible = False
                cmsDevice.Show(tvwHardware.PointToScreen(e.Location))
            ElseIf hitInfo.Node Is serialNode Then
                mnuAddNetworkDevice.Visible = False
                mnuAddRS232Device.Visible = True
                mnuAddKMTronicDevice.Visible = False
                mnuAddSendAEQGPODevice.Visible = False
                mnuAddReceiveAEQGPIDevice.Visible = False
                mnuRemoveDevice.Enabled = False
                cmsSeparator.Visible = True
                cmsDevice.Show(tvwHardware.PointToScreen(e.Location))
            ElseIf hitInfo.Node.Parent Is serialNode Then
                mnuAddNetworkDevice.Visible = False
                mnuAddRS232Device.Visible = False
                mnuAddKMTronicDevice.Visible = False
                mnuAddSendAEQGPODevice.Visible = False
                mnuAddReceiveAEQGPIDevice.Visible = False
                mnuRemoveDevice.Enabled = True
                cmsSeparator.Visible = False
                cmsDevice.Show(tvwHardware.PointToScreen(e.Location))
            ElseIf hitInfo.Node Is kmtronicNode Then
                mnuAddNetworkDevice.Visible = False
                mnuAddRS232Device.Visible = False
                mnuAddKMTronicDevice.Visible = True
                mnuAddSendAEQGPODevice.Visible = False
                mnuAddReceiveAEQGPIDevice.Visible = False
                mnuRemoveDevice.Enabled = False
                cmsSeparator.Visible = True
                cmsDevice.Show(tvwHardware.PointToScreen(e.Location))
            ElseIf hitInfo.Node.Parent Is kmtronicNode Then
                mnuAddNetworkDevice.Visible = False
                mnuAddRS232Device.Visible = False
                mnuAddKMTronicDevice.Visible = False
                mnuAddSendAEQGPODevice.Visible = False
                mnuAddReceiveAEQGPIDevice.Visible = False
                mnuRemoveDevice.Enabled = True
                cmsSeparator.Visible = False
                cmsDevice.Show(tvwHardware.PointToScreen(e.Location))
            ElseIf hitInfo.Node Is AeqGPONode Then
                mnuAddNetworkDevice.Visible = False
                mnuAddRS232Device.Visible = False
                mnuAddKMTronicDevice.Visible = False
                mnuAddSendAEQGPODevice.Visible = False
                mnuAddReceiveAEQGPIDevice.Visible = True
                mnuRemoveDevice.Enabled = False
                cmsSeparator.Visible = True
                cmsDevice.Show(tvwHardware.PointToScreen(e.Location))
            ElseIf hitInfo.Node Is AeqGPINode Then
                mnuAddNetworkDevice.Visible = False
                mnuAddRS232Device.Visible = False
                mnuAddKMTronicDevice.Visible = False
                mnuAddSendAEQGPODevice.Visible = True
                mnuAddReceiveAEQGPIDevice.Visible = False
                mnuRemoveDevice.Enabled = False
                cmsSeparator.Visible = True
                cmsDevice.Show(tvwHardware.PointToScreen(e.Location))
            ElseIf hitInfo.Node.Parent Is AeqGPONode Then
                mnuAddNetworkDevice.Visible = False
                mnuAddRS232Device.Visible = False
                mnuAddKMTronicDevice.Visible = False
                mnuAddSendAEQGPODevice.Visible = False
                mnuAddReceiveAEQGPIDevice.Visible = False
                mnuRemoveDevice.Enabled = True
                cmsSeparator.Visible = False
                cmsDevice.Show(tvwHardware.PointToScreen(e.Location))
            ElseIf hitInfo.Node.Parent Is AeqGPINode Then
                mnuAddNetworkDevice.Visible = False
                mnuAddRS232Device.Visible = False
                mnuAddKMTronicDevice.Visible = False
                mnuAddSendAEQGPODevice.Visible = False
                mnuAddReceiveAEQGPIDevice.Visible = False
                mnuRemoveDevice.Enabled = True
                cmsSeparator.Visible = False
                cmsDevice.Show(tvwHardware.PointToScreen(e.Location))
            Else
                ' Nodes outside the category roots offer only the delete menu, and only for
                ' devices whose Availability is Missing.
                Dim oldDevice As DeviceBase = TryCast(hitInfo.Node.Tag, DeviceBase)
                ' A node whose Tag is not a DeviceBase, such as the top-level node, shows no menu
                ' at all.
                If oldDevice IsNot Nothing Then
                    ' AndAlso means ApplyChangesToCurrent runs only for Missing entries, and the
                    ' menu appears only if it returns True.
                    If oldDevice.Availability = DeviceBase.AvailabilityEnum.Missing AndAlso ApplyChangesToCurrent() Then
                        ' The clicked node is recorded on the delete menu's Tag so that the node
                        ' to remove can be read back from the menu itself.
                        cmsDeleteDevice.Tag = hitInfo.Node
                        tvwHardware.SelectedNode = hitInfo.Node
                        cmsDeleteDevice.Show(tvwHardware.PointToScreen(e.Location))
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds the single permitted receive device, a ReceiveAEQVirtualGPO of type AeqReceiveGpo,
    ''' under AeqGpoRoot. A second one is refused with a message, and the instance already created
    ''' for it is simply dropped.
    ''' </summary>
    Private Sub mnuAddAEQGPIDevice_Click(sender As Object, e As EventArgs) Handles mnuAddReceiveAEQGPIDevice.Click
        Dim newDevice As DeviceBase
        Dim addedNode As TreeNode
        Dim anodeDev As TreeNode
        'Find an AEQ GPO root restart config at 800.
        newDevice = New ReceiveAEQVirtualGPO
        newDevice.Availability = DeviceBase.AvailabilityEnum.Enabled
        Dim currDevices = From dev As DeviceBase In mCurrentConfig.Devices Where (dev IsNot Nothing) AndAlso dev.Type = HardwareDeviceTypeEnum.AeqReceiveGpo
        ' The LINQ query is never Nothing, so Count is what actually decides; it enumerates the
        ' query and ignores Nothing entries.
        If currDevices IsNot Nothing AndAlso currDevices.Count > 0 Then
            MsgBox("You can only have one Receive From AEQ Virtual GPI Device.", MsgBoxStyle.Exclamation, My.Application.Info.Title)
            Exit Sub
        End If
        'Default gpo start at 800
        newDevice.DeviceReference = DeviceBase.DeviceBaseIndexAeqGpo
        ' Modified marks the new device as changed, so it is distinguishable from devices already
        ' in the configuration.
        newDevice.Modified = True
        mCurrentConfig.Devices.Add(newDevice)
        anodeDev = tvwHardware.Nodes(0).Nodes("AeqGpoRoot")
        addedNode = anodeDev.Nodes.Add("", newDevice.Description, Icon_AeqGpo, Icon_AeqGpo)
        addedNode.Tag = newDevice
        anodeDev.Expand()
        tvwHardware.SelectedNode = addedNode
        ' The AfterSelect handler is invoked explicitly with the new node right after the node is
        ' selected.
        tvwHardware_AfterSelect(tvwHardware, New TreeViewEventArgs(addedNode))
        BeenEdited = True
    End Sub

    ''' <summary>
    ''' Adds a SendAEQVirtualGPI under AeqGpiRoot. Any number of these may exist, unlike the receive
    ''' device.
    ''' </summary>
    Private Sub mnuAddAEQGPODevice_Click(sender As Object, e As EventArgs) Handles mnuAddSendAEQGPODevice.Click
        Dim newDevice As DeviceBase
        Dim addedNode As TreeNode
        Dim anodeDev As TreeNode

        'Find an AEQ GPI root restart config at 900
        newDevice = New SendAEQVirtualGPI
        newDevice.Availability = DeviceBase.AvailabilityEnum.Enabled
        Dim currDevices = From dev As DeviceBase In mCurrentConfig.Devices Where (dev IsNot Nothing) AndAlso dev.Type = HardwareDeviceTypeEnum.AeqSendGpi
        ' References start at 900 and follow the count of existing send devices, e.g. two existing
        ' give 902.
        Dim reference As Integer = DeviceBase.DeviceBaseIndexAeqGpi + currDevices.Count
        newDevice.DeviceReference = reference
        newDevice.Modified = True
        mCurrentConfig.Devices.Add(newDevice)
        anodeDev = tvwHardware.Nodes(0).Nodes("AeqGpiRoot")
        addedNode = anodeDev.Nodes.Add("", newDevice.Description, Icon_AeqGpi, Icon_AeqGpi)
        addedNode.Tag = newDevice
        anodeDev.Expand()
        tvwHardware.SelectedNode = addedNode
        tvwHardware_AfterSelect(tvwHardware, New TreeViewEventArgs(addedNode))
        BeenEdited = True
    End Sub

    ''' <summary>
    ''' Adds a virtual network device with listening enabled on TCP. Its handle, reference and TCP
    ''' port each come from the maximum of the existing network devices plus one.
    ''' </summary>
    Private Sub mnuAddNetworkDevice_Click(sender As Object, e As EventArgs) Handles mnuAddNetworkDevice.Click
        Dim newDevice As DeviceBase
        Dim aVnd As VirtualNetworkDevice
        Dim descrip As String = "Virtual Network Device "

        Dim addedNode As TreeNode
        Dim anodeDev As TreeNode

        newDevice = New VirtualNetworkDevice
        newDevice.Availability = DeviceBase.AvailabilityEnum.Enabled
        Dim currDevices = From dev As DeviceBase In mCurrentConfig.Devices Where (dev IsNot Nothing) AndAlso dev.Type = HardwareDeviceTypeEnum.VirtualNetwork
        ' Handles start from 0, so the first network device gets handle 1. Existing handles of 1
        ' and 4 give the new device handle 5.
        Dim lastDeviceHandle As Int64 = 0
        ' Find a unique device handle

        For Each aVNDev In (From adev As DeviceBase In mCurrentConfig.Devices Where adev.Type = HardwareDeviceTypeEnum.VirtualNetwork)
            If aVNDev.DeviceHandle > lastDeviceHandle Then
                lastDeviceHandle = aVNDev.DeviceHandle
            End If
        Next
        newDevice.DeviceHandle = lastDeviceHandle + 1
        ' These floors set the minimum defaults. With no network device listening on TCP, the new
        ' device gets TCP port 10000, and existing enabled ports of 10000 and 10005 give it 10006.
        Dim lastTcpPort As Integer = 9999
        Dim lastUdpPort As Integer = 19999
        ' Starting one below the base index makes the first network device's reference equal the
        ' base index itself.
        Dim lastDeviceReference As Integer = DeviceBase.DeviceBaseIndexVirtualNetwork - 1
        For Each aDevBase As DeviceBase In mCurrentConfig.Devices
            If aDevBase.Type = HardwareDeviceTypeEnum.VirtualNetwork Then
                If aDevBase.DeviceReference > lastDeviceReference Then
                    lastDeviceReference = aDevBase.DeviceReference
                End If
                aVnd = CType(aDevBase, VirtualNetworkDevice)
                ' Only devices with TCP listening enabled count, so a port stored on a device with
                ' TCP listening switched off does not raise the new default.
                If aVnd.TcpListenEnabled Then
                    If aVnd.TcpListenPort > lastTcpPort Then
                        lastTcpPort = aVnd.TcpListenPort
                    End If
                End If
                ' The UDP maximum is collected here, but the new device is given only a TCP listen
                ' port below.
                If aVnd.UdpListenEnabled Then
                    If aVnd.UdpListenPort > lastUdpPort Then
                        lastUdpPort = aVnd.UdpListenPort
                    End If
                End If
            End If
        Next aDevBase

        aVnd = CType(newDevice, VirtualNetworkDevice)
        aVnd.TcpListenEnabled = True
        aVnd.TcpListenPort = lastTcpPort + 1
        newDevice.DeviceReference = lastDeviceReference + 1

        ' The description number is the reference relative to the base index, plus one. For
        ' example, existing references of base and base+1 give a new reference of base+2 and the
        ' name "Virtual Network Device 3".
        descrip = descrip & (newDevice.DeviceReference - DeviceBase.DeviceBaseIndexVirtualNetwork + 1)
        newDevice.Description = descrip

        newDevice.Modified = True
        mCurrentConfig.Devices.Add(newDevice)
        ' The node is added under NetworkRoot, the root that tvwHardware_MouseDown checks when it
        ' decides whether a node is a network device.
        anodeDev = tvwHardware.Nodes(0).Nodes("NetworkRoot")
        addedNode = anodeDev.Nodes.Add("", newDevice.Description, Icon_Network, Icon_Network)
        addedNode.Tag = newDevice
        anodeDev.Expand()
        tvwHardware.SelectedNode = addedNode
        tvwHardware_AfterSelect(tvwHardware, New TreeViewEventArgs(addedNode))
        BeenEdited = True
    End Sub

    ''' <summary>
    ''' Adds a serial port device under SerialRoot, following the same pattern: its handle and
    ''' reference are each the largest existing value plus one.
    ''' </summary>
    Private Sub mnuAddRS232Device_Click(sender As Object, e As EventArgs) Handles mnuAddRS232Device.Click
        Dim newDevice As DeviceBase
        Dim descrip As String = "Serial Port Device "

        Dim addedNode As TreeNode
        Dim anodeDev As TreeNode

        newDevice = New RS232Device
        newDevice.Availability = DeviceBase.AvailabilityEnum.Enabled
        Dim currDevices = From dev As DeviceBase In mCurrentConfig.Devices Where (dev IsNot Nothing) AndAlso dev.Type = HardwareDeviceTypeEnum.RS232
        Dim lastDeviceHandle As Int64 = 0
        ' Find a unique device handle

        For Each aRS232Dev In (From adev As DeviceBase In mCurrentConfig.Devices Where adev.Type = HardwareDeviceTypeEnum.RS232)
            If aRS232Dev.DeviceHandle > lastDeviceHandle Then
                lastDeviceHandle = aRS232Dev.DeviceHandle
            End If
        Next
        newDevice.DeviceHandle = lastDeviceHandle + 1

        ' The reference starts one below DeviceBaseIndexRS232, so the first serial device gets the
        ' base index and is named "Serial Port Device 1".
        Dim lastDeviceReference As Integer = DeviceBase.DeviceBaseIndexRS232 - 1
        For Each aDevBase As DeviceBase In (From device As DeviceBase In mCurrentConfig.Devices Where (device IsNot Nothing) AndAlso device.Type = HardwareDeviceTypeEnum.RS232)
            If aDevBase.DeviceReference > lastDeviceReference Then
                lastDeviceReference = aDevBase.DeviceReference
            End If
        Next aDevBase
        newDevice.DeviceReference = lastDeviceReference + 1
        ' The number follows the highest reference, not the count of devices. With references base
        ' and base+2 present, the new device is base+3 and is named "Serial Port Device 4".
        descrip = descrip & (newDevice.DeviceReference - DeviceBase.DeviceBaseIndexRS232 + 1)
        newDevice.Description = descrip
        newDevice.Modified = True
        mCurrentConfig.Devices.Add(newDevice)
        anodeDev = tvwHardware.Nodes(0).Nodes("SerialRoot")
        ' Image index 4 is used directly here, where the network and AEQ handlers pass named icon
        ' values instead.
        addedNode = anodeDev.Nodes.Add("", newDevice.Description, 4, 4)
        addedNode.Tag = newDevice
        anodeDev.Expand()
        tvwHardware.SelectedNode = addedNode
        tvwHardware_AfterSelect(tvwHardware, New TreeViewEventArgs(addedNode))
        BeenEdited = True

    End Sub
    ''' <summary>
    ''' Adds a KMTronic relay device under KMTronicRoot, using the same handle and reference
    ''' derivation as the serial handler.
    ''' </summary>
    Private Sub mnuAddKMTronicDevice_Click(sender As Object, e As EventArgs) Handles mnuAddKMTronicDevice.Click
        Dim newDevice As DeviceBase
        Dim descrip As String = "KMTronic Relay Device "

        Dim addedNode As TreeNode
        Dim anodeDev As TreeNode

        newDevice = New KMTronicDevice
        newDevice.Availability = DeviceBase.AvailabilityEnum.Enabled
        Dim currDevices = From dev As DeviceBase In mCurrentConfig.Devices Where (dev IsNot Nothing) AndAlso dev.Type = HardwareDeviceTypeEnum.KMTronic
        Dim lastDeviceHandle As Int64 = 0
        ' Find a unique device handle

        For Each aKmtronicDev In (From adev As DeviceBase In mCurrentConfig.Devices Where adev.Type = HardwareDeviceTypeEnum.KMTronic)
            If aKmtronicDev.DeviceHandle > lastDeviceHandle Then
                lastDeviceHandle = aKmtronicDev.DeviceHandle
            End If
        Next
        ' A KMTronic handle is unique only among KMTronic devices, because other types are ignored
        ' when the maximum is taken.
        newDevice.DeviceHandle = lastDeviceHandle + 1

        Dim lastDeviceReference As Integer = DeviceBase.DeviceBaseIndexKMTronic - 1
        For Each aDevBase As DeviceBase In (From device As DeviceBase In mCurrentConfig.Devices Where (device IsNot Nothing) AndAlso device.Type = HardwareDeviceTypeEnum.KMTronic)
            If aDevBase.DeviceReference > lastDeviceReference Then
                lastDeviceReference = aDevBase.DeviceReference
            End If
        Next aDevBase
        ' The first KMTronic device gets reference DeviceBaseIndexKMTronic and the name "KMTronic
        ' Relay Device 1", and each later one takes the highest existing reference plus one.
        newDevice.DeviceReference = lastDeviceReference + 1
        descrip = descrip & (newDevice.DeviceReference - DeviceBase.DeviceBaseIndexKMTronic + 1)
        newDevice.Description = descrip
        newDevice.Modified = True
        mCurrentConfig.Devices.Add(newDevice)
        anodeDev = tvwHardware.Nodes(0).Nodes("KMTronicRoot")
        addedNode = anodeDev.Nodes.Add("", newDevice.Description, 4, 4)
        addedNode.Tag = newDevice
        anodeDev.Expand()
        tvwHardware.SelectedNode = addedNode
        ' As with the other add handlers, the new node is selected and the AfterSelect handler is
        ' called with it before BeenEdited is set.
        tvwHardware_AfterSelect(tvwHardware, New TreeViewEventArgs(addedNode))
        BeenEdited = True

    End Sub

End Class
End Namespace
