' Lets the hardware configuration form talk to the local hardware service and show what that
' service reports. OpenServerConnection reads the service port from the profile's XML file into
' mServicePort and opens a WCF net.tcp duplex channel (mServer), with this form as the callback
' object. QueryHardware then fetches the configuration into mCurrentConfig, rebuilds the tree with
' one folder per device type, and opens a separate subscription Connection (mClient) on the same
' port. Selecting a tree node runs tvwHardware_AfterSelect, which fills the grid and type panel
' through ShowDeviceDetails and sets visibility through ShowDeviceFrame. The flags
' _ChangingDevice, mbLoading and BeenEdited are shared across these steps, and QueryHardware needs
' mServer to be opened first.
#Region " Imports "

Imports Prism.Helpers
Imports Prism.Properties
Imports GaldeLio.Common6.EngineeringDebug.___BRDebug
Imports GaldeLio.Common6.EngineeringDebug
Imports GaldeLio.HardwareServiceCore6

Imports System.ServiceModel
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports Microsoft.Win32
Imports System.Runtime.InteropServices

#End Region

Namespace Hardware6.HardwareConfig

    Partial Public Class frmConfiguration : Inherits System.Windows.Forms.Form : Implements IHardwareCallback : Implements IMessageFilter

        ''' <summary>
        ''' Fills the line grid from device.Lines, which holds inputs, extra inputs, outputs and
        ''' extra outputs in that order, so a row index equals a line index. Example: 8 inputs, 0
        ''' extra inputs, 4 outputs and 2 extra outputs give 14 rows: inputs in rows 0-7, no
        ''' extra-input rows (the loop from 8 to 7 never runs), outputs in rows 8-11 and extra
        ''' outputs in rows 12-13, labelled 1 to 14. It then moves the type-specific panel into
        ''' fraConfig and lays out the grid below it.
        ''' </summary>
        Private Sub ShowDeviceDetails(ByRef device As DeviceBase)

            ' With no device nothing is touched here; the grid keeps its old rows, but the caller
            ' passes a False enable state, so ShowDeviceFrame hides them.
            If device Is Nothing Then
                ' no selected device…
            Else
                ' The loops below write rows by line position up to Lines.Count - 1, so
                ' Lines.Count is expected to equal this four-part total.
                grdMain.RowCount = device.InputLineCount + device.ExtraInputLineCount + device.OutputLineCount + device.ExtraOutputLineCount

                With grdMain

                    ' INPUT lines...
                    For i As Integer = 0 To device.InputLineCount - 1
                        .Rows(i).Cells(ColumnLine).Value = (i + 1).ToString
                        .Rows(i).Cells(ColumnType).Value = GetLineTypeDescription(device.Lines(i).LineType)
                        .Rows(i).Cells(ColumnScript).Value = "Edit..."
                        ' A grey Script cell marks a line whose script is Nothing, empty or
                        ' whitespace; a white cell marks a line that has a script.
                        .Rows(i).Cells(ColumnScript).Style.BackColor = If(String.IsNullOrWhiteSpace(device.Lines(i).Script), Color.LightGray, Color.White)
                    Next i
                    ' ...extra INPUT lines
                    For i As Integer = device.InputLineCount To device.InputLineCount + device.ExtraInputLineCount - 1
                        .Rows(i).Cells(ColumnLine).Value = (i + 1).ToString
                        .Rows(i).Cells(ColumnType).Value = GetLineTypeDescription(device.Lines(i).LineType)
                        .Rows(i).Cells(ColumnScript).Value = "Edit..."
                        .Rows(i).Cells(ColumnScript).Style.BackColor = If(String.IsNullOrWhiteSpace(device.Lines(i).Script), Color.LightGray, Color.White)
                    Next i

                    ' OUTPUT lines...
                    For i As Integer = device.InputLineCount + device.ExtraInputLineCount To device.InputLineCount + device.ExtraInputLineCount + device.OutputLineCount - 1
                        .Rows(i).Cells(ColumnLine).Value = (i + 1).ToString
                        .Rows(i).Cells(ColumnType).Value = GetLineTypeDescription(device.Lines(i).LineType)
                        .Rows(i).Cells(ColumnScript).Value = "Edit..."
                        .Rows(i).Cells(ColumnScript).Style.BackColor = If(String.IsNullOrWhiteSpace(device.Lines(i).Script), Color.LightGray, Color.White)
                    Next i
                    ' ...extra OUTPUT lines
                    For i As Integer = device.InputLineCount + device.ExtraInputLineCount + device.OutputLineCount To device.Lines.Count - 1
                        ' This last section runs to Lines.Count - 1 rather than to the summed
                        ' counts, so it also covers any lines past the four counted sections.
                        With .Rows(i)
                            .Cells(ColumnLine).Value = (i + 1).ToString
                            .Cells(ColumnType).Value = GetLineTypeDescription(device.Lines(i).LineType)
                            .Cells(ColumnScript).Value = "Edit..."
                            .Cells(ColumnScript).Style.BackColor = If(String.IsNullOrWhiteSpace(device.Lines(i).Script), Color.LightGray, Color.White)
                        End With
                    Next i

                    ' A second pass sets the columns that are filled the same way for every line,
                    ' whatever its section.
                    For i As Integer = 0 To device.Lines.Count - 1
                        With .Rows(i)
                            ' If with two arguments turns a Nothing description into an empty
                            ' cell.
                            .Cells(ColumnDescription).Value = If(device.Lines(i).Description, "")
                            ' The colour is stored as an ARGB integer; forcing alpha to 255 keeps
                            ' a stored alpha of 0 from showing as transparent.
                            .Cells(ColumnColor).Style.BackColor = Color.FromArgb(255, Color.FromArgb(device.Lines(i).Color))
                            ' The selection colour matches the swatch, so selecting the row does
                            ' not hide the line's colour.
                            .Cells(ColumnColor).Style.SelectionBackColor = Color.FromArgb(255, Color.FromArgb(device.Lines(i).Color))
                            ' An active-low line shows "Y" and any other line shows an empty cell.
                            .Cells(ColumnActiveLow).Value = IIf(device.Lines(i).ActiveLow, "Y", "")
                        End With

                        ' This runs once per line, after that line's own cells are set.
                        SetAdvancedMatchLineColours()

                    Next i

                    ShowAdvancedVNDLineConfig(device)

                End With

                ' Active-low settings do not apply to virtual network devices, so both the column
                ' and its explanation label are hidden for that type.
                grdMain.Columns(ColumnActiveLow).Visible = (device.Type) <> HardwareDeviceTypeEnum.VirtualNetwork
                lblActiveLowDesc.Visible = (device.Type) <> HardwareDeviceTypeEnum.VirtualNetwork

                Dim iTopBase As Integer
                ' Stays True only while the text boxes and panels below are filled from the
                ' device, and is lowered at the end of this branch.
                mbLoading = True
                txtDeviceDesc.Text = device.Description
                txtDeviceReference.Text = device.DeviceReference
                ' Panels start 8 pixels below the description box, and the line label goes 12
                ' pixels below the panel. Example: Top 20 and Height 22 give iTopBase 50, and a
                ' 100-pixel panel puts lblLineConfig at 162.
                iTopBase = txtDeviceDesc.Top + txtDeviceDesc.Height + 8

                ' Each type with settings moves its panel from the hidden tab host into fraConfig,
                ' places it at iTopBase with Left 18 and Width fraConfig.Width - 50, then fills
                ' its controls from the matching device class.
                Select Case device.Type

                    Case HardwareDeviceTypeEnum.VirtualNetwork
                        Dim VND As VirtualNetworkDevice

                        ' Bring the frame onto screen and show it...
                        tabConfigHidden.Controls.Remove(pnlNetworkDevice)
                        fraConfig.Controls.Add(pnlNetworkDevice)
                        pnlNetworkDevice.Top = iTopBase
                        pnlNetworkDevice.Left = 18
                        pnlNetworkDevice.Width = fraConfig.Width - 50
                        lblLineConfig.Top = pnlNetworkDevice.Top + pnlNetworkDevice.Height + 12
                        pnlNetworkDevice.Visible = True

                        ' It's specific to a Virtual Network device...
                        VND = TryCast(device, VirtualNetworkDevice)
                        chkListenTCPEnabled.Checked = VND.TcpListenEnabled
                        txtListenTCPPort.Text = VND.TcpListenPort.ToString
                        ' The handler is called directly because setting Checked to its current
                        ' value raises no event, and the dependent controls must still follow the
                        ' loaded value.
                        chkListenTCPEnabled_CheckedChanged(chkListenTCPEnabled, EventArgs.Empty)

                        chkListenUDPEnabled.Checked = VND.UdpListenEnabled
                        txtListenUDPPort.Text = VND.UdpListenPort.ToString
                        chkListenUDPEnabled_CheckedChanged(chkListenUDPEnabled, EventArgs.Empty)

                        chkConnectTCP.Checked = VND.TcpConnectEnabled
                        txtConnectTCPIPAddress.Text = VND.TcpConnectAddress
                        txtConnectTCPPort.Text = VND.TcpConnectPort.ToString
                        chkKeepConnected.Checked = VND.TcpConnectKeepConnected
                        chkConnectTCP_CheckedChanged(chkConnectTCP, EventArgs.Empty)

                        chkSendUDP.Checked = VND.UdpSendEnabled
                        txtConnectUDPIPAddress.Text = VND.UdpSendAddress
                        txtConnectUDPPort.Text = VND.UdpSendPort.ToString
                        chkSendUDP_CheckedChanged(chkSendUDP, EventArgs.Empty)

                        txtLineOnExpression.Text = VND.OnExpression
                        txtLineOffExpression.Text = VND.OffExpression
                        ' Both options are set from one enum value; a mode that is neither Single
                        ' nor Advanced leaves both unchecked.
                        optTextMatchSingle.Checked = VND.StringMatchMode = VirtualNetworkDevice.StringMatchEnum.Single
                        optTextMatchAdvanced.Checked = VND.StringMatchMode = VirtualNetworkDevice.StringMatchEnum.Advanced
                        ' One handler call covers both option buttons.
                        optTextMatchSingle_CheckedChanged(optTextMatchSingle, EventArgs.Empty)

                        txtVNDTerminator.Text = VND.Terminator

                        chkVNDSendOnConnect.Checked = VND.SendCommandOnConnect
                        txtVNDSendOnConnect.Text = VND.OnConnectCommand
                        chkVNDSendOnConnect_CheckedChanged(chkVNDSendOnConnect, EventArgs.Empty)

                        chkVNDUseComPort.Checked = VND.UseComPort
                        cboVNDComPort.SelectedItem = VND.ComPort
                        txtVNDComPortSettings.Text = VND.ComPortSettings
                        chkVNDUseComPort_CheckedChanged(chkVNDUseComPort, EventArgs.Empty)

                        '-------------------------------------------------------------------------------------------------


                    Case HardwareDeviceTypeEnum.RS232
                        Dim rs232 As RS232Device

                        ' Bring the frame onto screen and show it...
                        tabConfigHidden.Controls.Remove(pnlRS232)
                        fraConfig.Controls.Add(pnlRS232)
                        pnlRS232.Top = iTopBase
                        pnlRS232.Left = 18
                        pnlRS232.Width = fraConfig.Width - 50
                        lblLineConfig.Top = pnlRS232.Top + pnlRS232.Height + 12
                        pnlRS232.Visible = True

                        ' It's specific to a RS232 device...
                        rs232 = TryCast(device, RS232Device)
                        cboRS232SerialPort.SelectedItem = rs232.PortName
                        ShowTextMatchModeColumns(False)

                    Case HardwareDeviceTypeEnum.BmcmUsbPio
                        Dim bmcm As BmcmUsbPioDevice

                        ' Bring the frame onto screen and show it...
                        tabConfigHidden.Controls.Remove(pnlBMCMUSBPIODevice)
                        fraConfig.Controls.Add(pnlBMCMUSBPIODevice)
                        pnlBMCMUSBPIODevice.Top = iTopBase
                        pnlBMCMUSBPIODevice.Left = 18
                        pnlBMCMUSBPIODevice.Width = fraConfig.Width - 50
                        lblLineConfig.Top = pnlBMCMUSBPIODevice.Top + pnlBMCMUSBPIODevice.Height + 12
                        pnlBMCMUSBPIODevice.Visible = True

                        ' It's specific to a BMCM USB device...
                        bmcm = TryCast(device, BmcmUsbPioDevice)

                        txtBMCMDeviceIdOrSerial.Text = bmcm.DeviceIdOrSerial
                        ShowTextMatchModeColumns(False)

                    Case HardwareDeviceTypeEnum.KMTronic
                        Dim km As KMTronicDevice

                        ' Bring the frame onto screen and show it...
                        tabConfigHidden.Controls.Remove(pnlKMTronicDevice)
                        fraConfig.Controls.Add(pnlKMTronicDevice)
                        pnlKMTronicDevice.Top = iTopBase
                        pnlKMTronicDevice.Left = 18
                        pnlKMTronicDevice.Width = fraConfig.Width - 50
                        lblLineConfig.Top = pnlKMTronicDevice.Top + pnlKMTronicDevice.Height + 12
                        pnlKMTronicDevice.Visible = True

                        km = TryCast(device, KMTronicDevice)
                        ' Only the LAN type selects the UDP option and panel; every other KMTronic
                        ' type shows the USB panel.
                        If km.KMTronicDeviceType = KMTronicDevice.DeviceTypeEnum.LAN Then
                            optKMUDP.Checked = True
                            pnlKMUDP.Visible = True
                            pnlKMUSB.Visible = False
                        Else
                            optKMUSB.Checked = True
                            pnlKMUDP.Visible = False
                            pnlKMUSB.Visible = True
                        End If

                        cboKMTronicSerialPort.SelectedItem = km.PortName

                        txtKMUDPaddress.Text = km.LanIPAddress
                        txtKMUDPSourcePort.Text = km.LanUdpSourcePort
                        txtKMUDPDestinationPort.Text = km.LanUdpDestinationPort

                        ShowTextMatchModeColumns(False)

                    Case HardwareDeviceTypeEnum.AeqSendGpi
                        Dim aeqSend As SendAEQVirtualGPI

                        tabConfigHidden.Controls.Remove(pnlAeqGpo)
                        fraConfig.Controls.Add(pnlAeqGpo)
                        pnlAeqGpo.Top = iTopBase
                        pnlAeqGpo.Left = 18
                        pnlAeqGpo.Width = fraConfig.Width - 50
                        lblLineConfig.Top = pnlAeqGpo.Top + pnlAeqGpo.Height + 12
                        pnlAeqGpo.Visible = True

                        aeqSend = TryCast(device, SendAEQVirtualGPI)
                        txtAeqGpoIpAddress.Text = aeqSend.IPAddress
                        ShowTextMatchModeColumns(False)

                    ' Types without a settings panel (for example DAQNavi, Joystick, XKeys and
                    ' AeqReceiveGpo) put the line label straight at iTopBase and send every panel
                    ' back to the form, hidden. pnlBrSwitcher is only hidden, not moved.
                    Case Else
                        ' No device details for this one...
                        lblLineConfig.Top = iTopBase

                        ' We remove the frames for each config panels here so we can easily hide them
                        ' once we know there is no device details for this type... Necessary because 
                        ' these frames actually parent the otherwise hidden frames in the 
                        ' ConfigurationTabs control array.  The wat we have set-up the production
                        ' configruation design is a bit bullet-proof against us accidentally 
                        ' shaping up the hidden frames.
                        fraConfig.Controls.Remove(pnlNetworkDevice)
                        Me.Controls.Add(pnlNetworkDevice)
                        pnlNetworkDevice.Visible = False

                        fraConfig.Controls.Remove(pnlBMCMUSBPIODevice)
                        Me.Controls.Add(pnlBMCMUSBPIODevice)
                        pnlBMCMUSBPIODevice.Visible = False

                        fraConfig.Controls.Remove(pnlRS232)
                        Me.Controls.Add(pnlRS232)
                        pnlRS232.Visible = False

                        fraConfig.Controls.Remove(pnlKMTronicDevice)
                        Me.Controls.Add(pnlKMTronicDevice)
                        pnlKMTronicDevice.Visible = False

                        pnlBrSwitcher.Visible = False

                        fraConfig.Controls.Remove(pnlAeqGpo)
                        Me.Controls.Add(pnlAeqGpo)
                        pnlAeqGpo.Visible = False
                        ShowTextMatchModeColumns(False)

                End Select

                ' The grid starts at the label's top and fills fraConfig down to 8 pixels above
                ' the bottom, also leaving room for the active-low label when it shows. Example:
                ' fraConfig.Height 500, Top 162 and label height 13 give a height of 317.
                grdMain.Top = lblLineConfig.Top
                If lblActiveLowDesc.Visible Then
                    grdMain.Height = fraConfig.Height - grdMain.Top - lblActiveLowDesc.Height - 8
                Else
                    grdMain.Height = fraConfig.Height - grdMain.Top - 8
                End If
                ' Anchoring on all four sides after the layout lets the grid grow and shrink with
                ' the frame.
                grdMain.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Bottom Or AnchorStyles.Right

                ' Set the changed status (so far anyway...)
                If Not _ChangingDevice Then
                    ' tvwHardware_AfterSelect sets _ChangingDevice, so moving between devices
                    ' keeps any pending edit flag; other callers reset it.
                    BeenEdited = False
                End If


                ' Status monitoring is requested only for a device marked Enabled.
                If device.Availability = DeviceBase.AvailabilityEnum.Enabled Then
                    ' Subscribe to device status
                    mClient.SubscribeToMonitoring()
                End If

                ' mClient is created at the end of QueryHardware, after the root node is shown;
                ' the root carries no device, so that first call never reaches
                ' SubscribeToMonitoring.
                mbLoading = False

            End If

        End Sub

        ''' <summary>
        ''' The timer is stopped first so it fires once. QueryHardware needs mServer, which
        ''' OpenServerConnection sets up.
        ''' </summary>
        Private Sub tmrQueryHardware_Tick(sender As Object, e As EventArgs) Handles tmrQueryHardware.Tick
            tmrQueryHardware.Stop()
            QueryHardware()
        End Sub

        ''' <summary>
        ''' Drops any open channel, then builds an unsecured net.tcp duplex channel to the service
        ''' on this machine. The longest timeouts mean neither idle periods nor long calls ever
        ''' time out. A reply larger than 512000 bytes, such as a large hardware configuration,
        ''' fails to arrive.
        ''' </summary>
        Private Sub OpenServerConnection()

            ___BRDebug.EnterMethod()

            Dim netOptions As NetTcpBinding
            Dim preAddress As Channels.AddressHeader()
            Dim addr As EndpointAddress

            ' Aborts the previous channel and factory and disconnects the subscription client
            ' before anything new is built.
            CloseServerConnection()

            ' Sets mServicePort. Its Boolean result is not checked here, so after a failure the
            ' port keeps its earlier value, or 0 after an out-of-range read.
            ReadTCPPortFromConfigFile()

            ' Create TCP binding options...
            netOptions = New NetTcpBinding(SecurityMode.None, True)
            With netOptions
                ' The longest send timeout a socket takes (Mono refuses TimeSpan.MaxValue): 24 days.
                .SendTimeout = TimeSpan.FromMilliseconds(Integer.MaxValue)
                .ReceiveTimeout = TimeSpan.MaxValue
                .CloseTimeout = TimeSpan.MaxValue
                .OpenTimeout = TimeSpan.MaxValue
                .MaxReceivedMessageSize = 512000

            End With

            ' The binding's own reliable session is configured in place; Mono has none.
            If netOptions.ReliableSession IsNot Nothing Then
                netOptions.ReliableSession.Enabled = True
                netOptions.ReliableSession.InactivityTimeout = TimeSpan.MaxValue
            End If

            ' Create the end point address...
            preAddress = {}
            addr = New EndpointAddress(New Uri("net.tcp://localhost:" & mServicePort & "/GaldeLio.HardwareService5"), preAddress)

            ' Let's go for a nice duplexed connection...
            ' Mono connects here, so with no server running this fails: the error is shown and
            ' the query that follows finds no server.
            Try
                ' Me is the callback instance because the form implements IHardwareCallback, so
                ' server callbacks arrive on this form. If either call throws, mServer keeps
                ' whatever it held before, and the error is shown without being rethrown.
                mFactory = New DuplexChannelFactory(Of IHardwareServer)(Me, netOptions, addr)
                mServer = mFactory.CreateChannel
            Catch ex As Exception
                ReportError(" connecting to the hardware server ", ex, False)
                MsgBox("The GaldeLio Hardware Service v6 could not be reached: " & ex.Message, vbExclamation, My.Application.Info.Title)
            End Try

            ___BRDebug.ExitMethod()

        End Sub

        ''' <summary>
        ''' Returns False, with a message, if the file is missing, cannot be parsed, has a
        ''' non-numeric port or has a port outside 0-65535. It returns True when a valid port is
        ''' read and also when no port element exists, in which case mServicePort is left unchanged.
        ''' Example:
        ''' &lt;galdeLio.HardwareService6&gt;&lt;tcpPort&gt;8123&lt;/tcpPort&gt;&lt;/galdeLio.HardwareService6&gt;
        ''' sets 8123.
        ''' </summary>
        Public Function ReadTCPPortFromConfigFile() As Boolean

            ___BRDebug.EnterMethod()

            Dim configFile As String
            Dim configFileXml As XmlDocument
            Dim configFileTcpNode As XmlNode

            ' The file sits in a "Hardware Service v6" folder under the current profile's path.
            configFile = Path.Combine(HardwareShared.ProfilePath(My.Application.ProfileName), "Hardware Service v6", "HardwareService6.xml")

            If Not My.Computer.FileSystem.FileExists(configFile) Then
                MsgBox("The TCP port number with which to connect to the GaldeLio Hardware Service v6 could not be read as a configuration file does not exist for profile '" & My.Application.ProfileName & "'." & StrDup(2, Environment.NewLine) & "The service may have failed to create a configuration file for this profile.", vbExclamation, My.Application.Info.Title)
                ___BRDebug.ExitMethod()
                Return False
            End If

            ' Read the file into an xml doc so that we can the nice clean bits...
            configFileXml = New XmlDocument
            Try
                configFileXml.Load(configFile)
            Catch ex As Exception
                MsgBox("The TCP port number with which to connect to the GaldeLio Hardware Service v6 could not be read as the configuration file does not appear to be in the correct format.", vbExclamation, My.Application.Info.Title)
                Return False
            End Try

            ' Get the TCP port to connect on...
            configFileTcpNode = configFileXml.SelectSingleNode("galdeLio.HardwareService6/tcpPort")
            ' XPath is case-sensitive, so the lower-case element names are tried first and then
            ' the capitalised spelling.
            If configFileTcpNode Is Nothing Then configFileTcpNode = configFileXml.SelectSingleNode("GaldeLio.HardwareService6/TCPPort")
            If Not configFileTcpNode Is Nothing Then

                ' IsNumeric also accepts values such as " 8080 " or "8080.6". Val then parses the
                ' number and CInt rounds it, so "8080.6" becomes 8081.
                If IsNumeric(configFileTcpNode.InnerText) Then

                    mServicePort = CInt(Val(configFileTcpNode.InnerText))

                Else

                    MsgBox("The TCP port number with which to connect to the GaldeLio Hardware Service v6 could not be used as it is an invalid value.", vbExclamation, My.Application.Info.Title)
                    Return False

                End If

                ' The range is inclusive at both ends, so port 0 passes. An out-of-range value is
                ' reset to 0 before returning False.
                If (mServicePort < 0) Or (mServicePort > 65535) Then

                    MsgBox("The TCP port number with which to connect to the GaldeLio Hardware Service v6 could not be used as it is outside the valid range of " & 0 & " to " & 65535 & ".", vbExclamation, My.Application.Info.Title)
                    mServicePort = 0
                    Return False

                End If

            End If

            ___BRDebug.ExitMethod()

            Return True

        End Function

        ''' <summary>
        ''' Uses Abort rather than Close, so pending calls are dropped without waiting. Any
        ''' exception from aborting the factory is swallowed. The mServer and mFactory references
        ''' themselves are left in place.
        ''' </summary>
        Private Sub CloseServerConnection()


            ___BRDebug.EnterMethod()

            Dim chan As IClientChannel

            chan = Nothing

            Try
                ' cast the server proxy...
                chan = TryCast(mServer, IClientChannel)
                If Not chan Is Nothing Then
                    chan.Abort()
                End If

            Catch ex As Exception
                If Not chan Is Nothing Then
                    chan.Abort()
                End If

            End Try

            Try
                If Not mFactory Is Nothing Then
                    mFactory.Abort()
                End If
            Catch ex As Exception

            End Try

            If Not mClient Is Nothing Then
                mClient.Disconnect()
            End If

            ___BRDebug.ExitMethod()

        End Sub

        ''' <summary>
        ''' Replaces the tree with the service's current configuration, grouped into one folder per
        ''' known device type, then selects the root and opens the subscription connection. The
        ''' config and tree are cleared before the call, so after a failed query both are empty and
        ''' mCurrentConfig is Nothing.
        ''' </summary>
        Private Sub QueryHardware()

            ___BRDebug.EnterMethod()

            Dim rootNode As TreeNode
            Dim iconBMCM As TreeNode
            Dim iconKMTronic As TreeNode
            Dim iconJoystick As TreeNode
            Dim iconNetwork As TreeNode
            Dim iconAeqGpo As TreeNode
            Dim iconAeqGpi As TreeNode
            Dim iconDaqNavi As TreeNode
            Dim iconSerial As TreeNode
            Dim newDeviceNode As TreeNode

            Dim iconXKeys As TreeNode

            cmdRefresh.Enabled = False

            lblQuerying.Visible = True
            ' Forces the label to paint now, because the service call below blocks the UI thread
            ' until it returns.
            lblQuerying.Update()
            Me.Cursor = Cursors.WaitCursor

            mCurrentConfig = Nothing
            tvwHardware.Nodes.Clear()

            Try
                mCurrentConfig = mServer.QueryHardware3()

            Catch ex As Exception
                ' On failure the controls are restored and the method returns early, so the tree
                ' stays empty and no new mClient is created.
                ReportError(" querying the hardware server ", ex, False)
                cmdRefresh.Enabled = True
                lblQuerying.Visible = False
                Me.Cursor = Cursors.Default
                Exit Sub

            End Try

            ' Add root hardware device list item...
            rootNode = tvwHardware.Nodes.Add("Root", "Hardware Devices", Icon_Folder, Icon_Folder)

            ' sort by type...
            With rootNode.Nodes

                ' Each folder is created on every query, in this fixed order, whether or not any
                ' device of that type exists.
                iconDaqNavi = .Add("DAQRoot", "Advantech DAQNavi Devices", Icon_Folder, Icon_Folder)
                iconBMCM = .Add("BMCMRoot", "BMCM USB-PIO Devices", Icon_Folder, Icon_Folder)
                iconJoystick = .Add("JoyRoot", "Joystick Devices", Icon_Folder, Icon_Folder)
                iconKMTronic = .Add("KMTronicRoot", "KMTronic Relay Devices", Icon_Folder, Icon_Folder)
                iconSerial = .Add("SerialRoot", "Serial Port Devices", Icon_Folder, Icon_Folder)

                iconNetwork = .Add("NetworkRoot", "Virtual Network Devices", Icon_Folder, Icon_Folder)

                iconAeqGpo = .Add("AeqGpoRoot", "Receive From AEQ Virtual GPO", Icon_Folder, Icon_Folder)
                iconAeqGpi = .Add("AeqGpiRoot", "Send To AEQ Virtual GPI", Icon_Folder, Icon_Folder)
                iconXKeys = .Add("XKeysRoot", "X-Keys Devices", Icon_Folder, Icon_Folder)

            End With

            ' load current devices...
            For Each dev In mCurrentConfig.Devices

                Dim devTree As TreeNode = Nothing

                ' -1 marks "no icon". A type not listed below leaves devTree Nothing, so that
                ' device is not added to the tree.
                Dim deviceIconKey As Integer = -1

                Select Case dev.Type

                    Case HardwareDeviceTypeEnum.AdvantechDAQNavi
                        deviceIconKey = Icon_HardwareCard
                        devTree = iconDaqNavi

                    Case HardwareDeviceTypeEnum.Joystick
                        deviceIconKey = Icon_Joystick
                        devTree = iconJoystick

                    Case HardwareDeviceTypeEnum.VirtualNetwork
                        deviceIconKey = Icon_Network
                        devTree = iconNetwork

                    Case HardwareDeviceTypeEnum.RS232
                        deviceIconKey = Icon_RS232
                        devTree = iconSerial

                    Case HardwareDeviceTypeEnum.BmcmUsbPio
                        deviceIconKey = Icon_BMCMUSBPIO
                        devTree = iconBMCM

                    Case HardwareDeviceTypeEnum.KMTronic
                        deviceIconKey = Icon_KMTronic
                        devTree = iconKMTronic

                    Case HardwareDeviceTypeEnum.AeqSendGpi
                        deviceIconKey = Icon_AeqGpi
                        devTree = iconAeqGpi

                    Case HardwareDeviceTypeEnum.AeqReceiveGpo
                        deviceIconKey = Icon_AeqGpo
                        devTree = iconAeqGpo

                    Case HardwareDeviceTypeEnum.XKeys
                        deviceIconKey = Icon_XKeys
                        devTree = iconXKeys

                End Select

                If devTree IsNot Nothing Then

                    ' add the device...
                    If deviceIconKey > -1 Then
                        ' The node is added with empty key and text; SetTreeNodeText builds the
                        ' text afterwards from the device in Tag.
                        newDeviceNode = devTree.Nodes.Add("", "", deviceIconKey, deviceIconKey)
                    Else
                        newDeviceNode = devTree.Nodes.Add("", "")
                    End If

                    ' tvwHardware_AfterSelect and chkEnabled_CheckedChanged read the device back
                    ' from Tag with TryCast.
                    newDeviceNode.Tag = dev

                    ' build the treenode text...
                    SetTreeNodeText(newDeviceNode)

                End If

            Next dev

            If rootNode.Nodes.Count = 0 Then
                ' No devices...
                rootNode.Nodes.Add("NoDevices", "No compatible devices found.", Icon_Exclamation, Icon_Exclamation).ForeColor = Color.Gray
            End If

            rootNode.ExpandAll()
            tvwHardware.SelectedNode = rootNode
            tvwHardware.Focus()
            ' Called directly so the root-node view, with the global script groups and no device
            ' frame, is shown right after the reload.
            tvwHardware_AfterSelect(Me, New TreeViewEventArgs(rootNode, TreeViewAction.ByMouse))

            cmdRefresh.Enabled = True
            lblQuerying.Visible = False

            ' Connect to the server for subscriptions...
            mClient = New Connection("HWConfig")
            mClient.Server.Address = "localhost"
            mClient.Server.Port = mServicePort
            mClient.Connect()

            Me.Cursor = Cursors.Default

            ___BRDebug.ExitMethod()

        End Sub

        ''' <summary>
        ''' With unsaved edits the user chooses: Yes refreshes only if Save returns True, No
        ''' discards the edits and refreshes, and Cancel (including closing the box) leaves
        ''' everything as it is. Without edits the refresh happens straight away.
        ''' </summary>
        Private Sub cmdRefresh_Click(sender As Object, e As EventArgs) Handles cmdRefresh.Click

            ' When this button is clicked we can assume the user is trash or cancel or 
            ' save changes...???
            Dim DoRefresh As Boolean

            DoRefresh = True

            If BeenEdited Then

                Select Case MsgBox("The configuration has been modified.  Do you want " &
                         "to save your changes before re-querying the server's hardware?",
                         vbQuestion + vbYesNoCancel, My.Application.Info.Title)

                    Case vbYes
                        If Save() Then
                            DoRefresh = True
                        Else
                            DoRefresh = False
                        End If

                    Case vbNo
                        DoRefresh = True

                    Case vbCancel
                        Exit Sub ' If they still want to stay in in the config screen...

                End Select
            End If

            If DoRefresh Then

                ' And then refresh (requery) the current hardware configuration from the server.
                QueryHardware()
                ' Cleared here because the AfterSelect run inside QueryHardware sets
                ' _ChangingDevice, which keeps ShowDeviceDetails from resetting the flag.
                BeenEdited = False

            End If

        End Sub

        ''' <summary>
        ''' _ChangingDevice is held True for the whole handler, so ShowDeviceDetails keeps
        ''' BeenEdited as it is. A node without a device, such as the root or a type folder, hides
        ''' the device frame and shows the global and startup script groups.
        ''' </summary>
        Private Sub tvwHardware_AfterSelect(sender As Object, e As TreeViewEventArgs) Handles tvwHardware.AfterSelect

            _ChangingDevice = True

            Dim currentDevice As DeviceBase = TryCast(e.Node.Tag, DeviceBase)
            Dim enableState As Boolean

            enableState = False

            If currentDevice IsNot Nothing Then

                ' Has this device been changed? If so, use the new copy...
                Dim proposedDevice As DeviceBase = GetConfigDevice()
                If proposedDevice IsNot Nothing Then
                    currentDevice = proposedDevice
                End If

                ' mCurrentDevice is the device ShowDeviceFrame reads to decide which type panel to
                ' show.
                mCurrentDevice = currentDevice

                ' Only Enabled shows as checked, so Disabled and Missing both show
                ' unchecked. The box cannot be changed for a Missing device. Setting Checked
                ' raises chkEnabled_CheckedChanged whenever the value changes.
                enableState = mCurrentDevice.Availability = DeviceBase.AvailabilityEnum.Enabled
                chkEnabled.Visible = True
                chkEnabled.Enabled = (mCurrentDevice.Availability <> DeviceBase.AvailabilityEnum.Missing)
                chkEnabled.Checked = enableState

            Else
                chkEnabled.Visible = False

            End If

            ' Re-read from mCurrentConfig on every selection; each edit button and the "always
            ' run" box are enabled only while their check box is ticked.
            chkRunGlobalScript.Checked = mCurrentConfig.EnableGlobalLineChangeScript
            btnEditGlobalScript.Enabled = chkRunGlobalScript.Checked
            chkAlwaysRunGlobalScript.Enabled = chkRunGlobalScript.Checked
            chkAlwaysRunGlobalScript.Checked = mCurrentConfig.AlwaysRunGlobalLineChangeScript

            chkRunStartupScript.Checked = mCurrentConfig.EnableStartupCompleteScript
            btnEditStartupScript.Enabled = chkRunStartupScript.Checked

            ShowDeviceDetails(currentDevice)
            ' A device that is not Enabled gets the same hidden frame as no device at all, so its
            ' lines and settings are not shown.
            ShowDeviceFrame(enableState)

            grpGlobalScript.Visible = (currentDevice Is Nothing)
            grpStartupScript.Visible = (currentDevice Is Nothing)

            _ChangingDevice = False

        End Sub

        ''' <summary>
        ''' Inside the With block, .Equals(True) is just bEnabled, and .Equals(condition) is True
        ''' only when the condition matches bEnabled. So with bEnabled True exactly the panel for
        ''' mCurrentDevice.Type shows (for example only pnlRS232 for RS232), and with False every
        ''' panel hides. Because AndAlso short-circuits, mCurrentDevice is read only when bEnabled
        ''' is True.
        ''' </summary>
        Private Sub ShowDeviceFrame(ByRef bEnabled As Boolean)

            With bEnabled
                lblDeviceName.Visible = .Equals(True)
                txtDeviceDesc.Visible = .Equals(True)
                lblDeviceReference.Visible = .Equals(True)
                txtDeviceReference.Visible = .Equals(True)
                cmdCopyDeviceRef.Visible = .Equals(True)
                ' The line label stays hidden whether or not the frame is enabled.
                lblLineConfig.Visible = False

                ' VB6 was a bit tethered when it came to the datagrid.  The trick
                ' to disable is to set it's fore colour to the background colour,
                ' but just hiding the field names as there could be lines in the
                ' grid which leave netting on the screen.

                grdMain.Visible = .Equals(True)

                With grdMain
                    If grdMain.Visible Then
                        ' Straight forward then...
                        .BackgroundColor = Color.FromKnownColor(KnownColor.AppWorkspace)
                        .ColumnHeadersDefaultCellStyle.ForeColor = Color.Black
                        .ForeColor = Color.Black
                        .ColumnHeadersVisible = True
                    Else
                        ' Trick the control...
                        .BackgroundColor = Color.FromKnownColor(KnownColor.ButtonFace)
                        .ColumnHeadersDefaultCellStyle.ForeColor = Color.FromKnownColor(KnownColor.ButtonFace)
                        .ForeColor = Color.FromKnownColor(KnownColor.ButtonFace)
                        .ColumnHeadersVisible = False
                    End If

                End With

                lblActiveLowDesc.Visible = .Equals(True) AndAlso .Equals((mCurrentDevice.Type) <> HardwareDeviceTypeEnum.VirtualNetwork)
                lblNoDeviceSelected.Visible = False

                pnlNetworkDevice.Visible = .Equals(True) AndAlso .Equals(mCurrentDevice.Type = HardwareDeviceTypeEnum.VirtualNetwork)

                pnlBMCMUSBPIODevice.Visible = .Equals(True) AndAlso .Equals(mCurrentDevice.Type = HardwareDeviceTypeEnum.BmcmUsbPio)

                pnlKMTronicDevice.Visible = .Equals(True) AndAlso .Equals(mCurrentDevice.Type = HardwareDeviceTypeEnum.KMTronic)

                pnlRS232.Visible = .Equals(True) AndAlso .Equals(mCurrentDevice.Type = HardwareDeviceTypeEnum.RS232)

                ' pnlAeqGpo is the panel for the AeqSendGpi type, matching ShowDeviceDetails.
                pnlAeqGpo.Visible = .Equals(True) AndAlso .Equals(mCurrentDevice.Type = HardwareDeviceTypeEnum.AeqSendGpi)

                ' The DAQ info button applies only to Advantech DAQNavi devices.
                cmdDAQInfo.Visible = .Equals(True) AndAlso .Equals(mCurrentDevice.Type = HardwareDeviceTypeEnum.AdvantechDAQNavi)
                cmdLoadPreset.Enabled = .Equals(True)
                cmdSavePreset.Enabled = .Equals(True)

            End With

        End Sub

        ''' <summary>
        ''' Availability moves only between Enabled and Disabled, and a Missing device keeps
        ''' its state. The tree text is rebuilt so it shows the new state.
        ''' </summary>
        Private Sub chkEnabled_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnabled.CheckedChanged

            ' The change is written to the device object held in the selected node's Tag.
            Dim currentDevice As DeviceBase = TryCast(tvwHardware.SelectedNode.Tag, DeviceBase)

            If currentDevice IsNot Nothing Then

                ' Missing device cannot be enabled / disabled...
                If Not currentDevice.Availability = DeviceBase.AvailabilityEnum.Missing Then
                    currentDevice.Availability = If(chkEnabled.Checked, DeviceBase.AvailabilityEnum.Enabled, DeviceBase.AvailabilityEnum.Disabled)
                End If

                SetTreeNodeText(tvwHardware.SelectedNode)

            End If

            ' The frame follows the device's actual availability rather than the box, so a Missing
            ' device keeps its frame hidden.
            Dim enableState As Boolean = currentDevice.Availability = DeviceBase.AvailabilityEnum.Enabled
            ShowDeviceFrame(enableState)

            ' Any toggle marks the configuration as edited, which makes cmdRefresh_Click ask about
            ' saving.
            Me.BeenEdited = True

        End Sub

    End Class

End Namespace
