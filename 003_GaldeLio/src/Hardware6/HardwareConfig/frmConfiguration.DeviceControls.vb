' Event handlers for the device-editing controls of the hardware configuration form. They work on
' shared state: mCurrentConfig holds the configuration being edited, mCurrentDevice is the device
' shown in the panels, and BeenEdited records unsaved changes. Most text, check and option
' handlers only set BeenEdited or copy a choice straight onto mCurrentDevice. Removing or deleting
' a device takes it out of both mCurrentConfig.Devices and the tree, then moves the selection to
' another node. Clicks in grid cells open modal dialogs that edit a copy of a line's timed
' commands or its script, then write the result back and recolour the rows.
Imports System.IO
Imports System.ServiceProcess
Imports Newtonsoft.Json
Imports GaldeLio.Common6.ErrorReporting
Imports GaldeLio.Common6.StaticUtilities
Imports GaldeLio.Hardware6.Common
Imports GaldeLio.HardwareServiceCore6
Imports GaldeLio.HardwareServiceCore6.HardwareConstants
Imports GaldeLio.HardwareServiceCore6.Enums
Imports GaldeLio.CoreInheritance

Namespace Hardware6.HardwareConfig
Partial Public Class frmConfiguration
    Inherits System.Windows.Forms.Form
    Implements IHardwareCallback
    Implements IMessageFilter

    Public Sub HardwareConfigurationChanged(ByVal NewConfig As HardwareConfiguration) Implements IHardwareCallback.HardwareConfigurationChanged

    End Sub

#Region "Network Control Handlers"

    ''' <summary>
    ''' Removes the selected device from the configuration after the user confirms. The tree node's
    ''' Tag must hold a DeviceBase; any other node, or no selection, does nothing.
    ''' </summary>
    Private Sub mnuRemoveDevice_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRemoveDevice.Click
        Dim lTreeNode As TreeNode
        Dim lCurrentDev As DeviceBase
        Dim lsMessage As String

        lTreeNode = tvwHardware.SelectedNode
        If lTreeNode Is Nothing Then Exit Sub
        lCurrentDev = TryCast(lTreeNode.Tag, DeviceBase)
        If lCurrentDev Is Nothing Then Exit Sub

        lsMessage = String.Format("Are you sure you want to remove the device '{0}' ?", lCurrentDev.Description)
        ' DefaultButton2 makes No the default, so pressing Enter at the prompt keeps the device.
        If MsgBox(lsMessage, MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, My.Application.Info.Title) = MsgBoxResult.No Then
            Exit Sub
        End If

        'Get parent of node to be removed.
        Dim lParentNode = lTreeNode.Parent
        ' The device leaves the configuration list and the tree together, so the two stay matched.
        ' mCurrentDevice is cleared because the panels must no longer write into a device that has
        ' been removed.
        mCurrentConfig.Devices.Remove(lCurrentDev)
        lTreeNode.Remove()
        mCurrentDevice = Nothing
        BeenEdited = True

        'Get back to a sane place.
        tvwHardware.SelectedNode = lParentNode
        ' Runs the selection handler directly for the parent node, passing the action as a mouse
        ' click, so the panels show the parent instead of the removed device. For a top-level
        ' device the parent is Nothing.
        tvwHardware_AfterSelect(tvwHardware, New TreeViewEventArgs(lParentNode, TreeViewAction.ByMouse))
        lblError.Visible = False

        'Don't pass focus onto the new selected node because that shows the properties SelectedIndex box
        '... we want to give focus to the tree view.
        tvwHardware.Focus()
    End Sub

    Private Sub txtTCPPort_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtListenTCPPort.TextChanged
        BeenEdited = True
    End Sub

    Private Sub txtUDPPort_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtListenUDPPort.TextChanged
        BeenEdited = True
    End Sub

    Private Sub txtIPAddress_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtConnectTCPIPAddress.GotFocus
        ' The select-all is posted with BeginInvoke so it runs after the focus change has
        ' finished. A mouse click that places the caret would otherwise clear the selection
        ' straight away. The other GotFocus handlers here follow the same pattern.
        Dim lsSelectAllsAction As Action = Sub()
                                               txtConnectTCPIPAddress.SelectAll()
                                           End Sub
        BeginInvoke(lsSelectAllsAction)
    End Sub

    Private Sub txtIPAddress_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtConnectTCPIPAddress.TextChanged
        BeenEdited = True
    End Sub

    Private Sub txtLineOnExpression_GotFocus(sender As Object, e As EventArgs) Handles txtLineOnExpression.GotFocus
        Dim lsSelectAllsAction As Action = Sub()
                                               txtLineOnExpression.SelectAll()
                                           End Sub
        BeginInvoke(lsSelectAllsAction)
    End Sub

    Private Sub txtLineOnExpression_TextChanged(sender As Object, e As EventArgs) Handles txtLineOnExpression.TextChanged
        BeenEdited = True
    End Sub

    Private Sub txtLineOffExpression_GotFocus(sender As Object, e As EventArgs) Handles txtLineOffExpression.GotFocus
        Dim lsSelectAllsAction As Action = Sub()
                                               txtLineOffExpression.SelectAll()
                                           End Sub
        BeginInvoke(lsSelectAllsAction)
    End Sub

    Private Sub txtLineOffExpression_TextChanged(sender As Object, e As EventArgs) Handles txtLineOffExpression.TextChanged
        BeenEdited = True
    End Sub

    Private Sub chkListenTCPEnabled_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkListenTCPEnabled.CheckedChanged
        ' Each of the four network check boxes first re-applies the enabled state of the network
        ' controls, then marks the form as edited.
        EnableNetworkDeviceControls()
        BeenEdited = True
    End Sub

    Private Sub chkListenUDPEnabled_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkListenUDPEnabled.CheckedChanged
        EnableNetworkDeviceControls()
        BeenEdited = True
    End Sub

    Private Sub chkConnectTCP_CheckedChanged(sender As Object, e As EventArgs) Handles chkConnectTCP.CheckedChanged
        EnableNetworkDeviceControls()
        BeenEdited = True
    End Sub

    Private Sub chkSendUDP_CheckedChanged(sender As Object, e As EventArgs) Handles chkSendUDP.CheckedChanged
        EnableNetworkDeviceControls()
        BeenEdited = True
    End Sub

    Private Sub txtConnectUDPIPAddress_TextChanged(sender As Object, e As EventArgs) Handles txtConnectUDPIPAddress.TextChanged
        BeenEdited = True
    End Sub

    Private Sub txtConnectUDPIPAddress_GotFocus(sender As Object, e As EventArgs) Handles txtConnectUDPIPAddress.GotFocus
        Dim lsSelectAllsAction As Action = Sub()
                                               txtConnectUDPIPAddress.SelectAll()
                                           End Sub
        BeginInvoke(lsSelectAllsAction)
    End Sub

    Private Sub txtConnectTCPPort_TextChanged(sender As Object, e As EventArgs) Handles txtConnectTCPPort.TextChanged
        BeenEdited = True
    End Sub

    Private Sub txtConnectTCPPort_GotFocus(sender As Object, e As EventArgs) Handles txtConnectTCPPort.GotFocus
        Dim lsSelectAllsAction As Action = Sub()
                                               txtConnectTCPPort.SelectAll()
                                           End Sub
        BeginInvoke(lsSelectAllsAction)
    End Sub

    Private Sub txtConnectUDPPort_TextChanged(sender As Object, e As EventArgs) Handles txtConnectUDPPort.TextChanged
        BeenEdited = True
    End Sub

    Private Sub txtConnectUDPPort_GotFocus(sender As Object, e As EventArgs) Handles txtConnectUDPPort.GotFocus
        Dim lsSelectAllsAction As Action = Sub()
                                               txtConnectUDPPort.SelectAll()
                                           End Sub
        BeginInvoke(lsSelectAllsAction)
    End Sub

    Private Sub chkKeepConnected_CheckedChanged(sender As Object, e As EventArgs) Handles chkKeepConnected.CheckedChanged
        BeenEdited = True
    End Sub

#End Region

    Private Sub cboCOMPort_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' mbLoading is set while the panels are being filled from a device, so values set by code
        ' are not counted as user edits.
        If mbLoading Then Exit Sub
        BeenEdited = True
    End Sub

    Private Sub txtBMCMDeviceIdOrSerial_GotFocus(sender As Object, e As EventArgs) Handles txtBMCMDeviceIdOrSerial.GotFocus
        Dim lsSelectAllsAction As Action = Sub()
                                               txtBMCMDeviceIdOrSerial.SelectAll()
                                           End Sub
        BeginInvoke(lsSelectAllsAction)
    End Sub

    Private Sub txtBMCMDeviceIdOrSerial_TextChanged(sender As Object, e As EventArgs) Handles txtBMCMDeviceIdOrSerial.TextChanged
        ' Skipped while loading, so showing a device does not mark the configuration as changed.
        If mbLoading Then Exit Sub

        BeenEdited = True
    End Sub

    ''' <summary>
    ''' Delete device from the 'config' file.
    ''' </summary>
    Private Sub mnuDeleteDevice_Click(sender As Object, e As EventArgs) Handles mnuDeleteDevice.Click
        Dim lTreeNode As TreeNode
        Dim lVirtualDevice As DeviceBase

        ' The context menu's Tag carries the tree node it was opened on; it is not read from the
        ' tree's current selection.
        lTreeNode = TryCast(cmsDeleteDevice.Tag, TreeNode)
        If lTreeNode Is Nothing Then Exit Sub
        lVirtualDevice = TryCast(lTreeNode.Tag, DeviceBase)
        If lVirtualDevice Is Nothing Then Exit Sub

        'Only delete orphaned devices.
        If lVirtualDevice.Availability <> DeviceBase.AvailabilityEnum.Missing Then Exit Sub

        ' Only reached for devices whose Availability is Missing. The default button is No.
        If MsgBox("Are you sure you want to permanently delete this device configuration ?",
                  MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, My.Application.Info.Title) <> MsgBoxResult.Yes Then
            Exit Sub
        End If

        ' Selecting Nodes.Item(0) afterwards needs the tree to keep at least one top-level node
        ' once this one is removed.
        mCurrentConfig.Devices.Remove(lVirtualDevice)
        lTreeNode.Remove()
        tvwHardware.SelectedNode = tvwHardware.Nodes.Item(0)

        mCurrentDevice = Nothing
        BeenEdited = True
    End Sub

    Private Sub txtKMUDPaddress_GotFocus(sender As Object, e As EventArgs) Handles txtKMUDPaddress.GotFocus
        Dim lsSelectAllsAction As Action = Sub()
                                               txtKMUDPaddress.SelectAll()
                                           End Sub
        BeginInvoke(lsSelectAllsAction)
    End Sub

    Private Sub txtKMUDPDestinationPort_GotFocus(sender As Object, e As EventArgs) Handles txtKMUDPDestinationPort.GotFocus
        Dim lsSelectAllsAction As Action = Sub()
                                               txtKMUDPDestinationPort.SelectAll()
                                           End Sub
        BeginInvoke(lsSelectAllsAction)
    End Sub

    Private Sub txtKMUDPSourcePort_GotFocus(sender As Object, e As EventArgs) Handles txtKMUDPSourcePort.GotFocus
        Dim lsSelectAllsAction As Action = Sub()
                                               txtKMUDPSourcePort.SelectAll()
                                           End Sub
        BeginInvoke(lsSelectAllsAction)
    End Sub

    Private Sub optKMUDP_Click(sender As Object, e As EventArgs) Handles optKMUDP.Click
        SetKMType()
        BeenEdited = True
    End Sub

    Private Sub optKMUSB_Click(sender As Object, e As EventArgs) Handles optKMUSB.Click
        SetKMType()
        BeenEdited = True
    End Sub

    Private Sub SetKMType()
        ' CType does not check the type the way TryCast does, so this is only meant to run while a
        ' KMTronic device is on screen.
        Dim laKMTronicDevice As KMTronicDevice = CType(mCurrentDevice, KMTronicDevice)
        If laKMTronicDevice IsNot Nothing Then
            ' The LAN type shows the UDP panel; any other choice sets USB and shows the USB panel.
            ' The two panels are never visible together.
            If optKMUDP.Checked Then
                laKMTronicDevice.KMTronicDeviceType = KMTronicDevice.DeviceTypeEnum.LAN
                pnlKMUDP.Visible = True
                pnlKMUSB.Visible = False
            Else
                laKMTronicDevice.KMTronicDeviceType = KMTronicDevice.DeviceTypeEnum.USB
                pnlKMUDP.Visible = False
                pnlKMUSB.Visible = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Throws, with a message fit for the user, if the port is taken. The device being edited is
    ''' excluded by DeviceReference, so keeping its own port is not a clash. Only devices with TCP
    ''' listening enabled count. For example, device 3 asks for 5000 and device 7 listens on TCP
    ''' 5000: this throws. If device 7 has TCP listening off, it does not.
    ''' </summary>
    Private Sub CheckTcpPortIsAvailable(deviceReference As Integer, port As Integer)
        '1) Make sure TCP port is not used by the HWS.
        '2) Make sure TCP port is not used by another device in the config.

        If port = mServicePort Then
            ' mServicePort is checked before any device, so a clash with the Hardware Service is
            ' reported even when a device also uses the port.
            Throw New Exception($"TCP Port {port} is already in use by the Hardware Service.")
        End If

        '3) Make sure the config TCP port is not already assigned to another device.
        For Each lVirtualDevice As VirtualNetworkDevice In mCurrentConfig.Devices.OfType(Of VirtualNetworkDevice).Where(Function(pDevice) pDevice.DeviceReference <> deviceReference)
            If lVirtualDevice.TcpListenEnabled Then
                If lVirtualDevice.TcpListenPort = port Then
                    Throw New Exception($"TCP Port {port} is already in use by device '{lVirtualDevice.Description}'.")
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Works like CheckTcpPortIsAvailable but for UDP listen ports. Only other devices with UDP
    ''' listening enabled count. For example, device 3 asking for 6000 while device 7 listens on UDP
    ''' 6000 throws, naming device 7.
    ''' </summary>
    Private Sub CheckUdpPortIsAvailable(deviceReference As Integer, port As Integer)
        '3) Make sure the config UDP port is not already assigned to another device.
        For Each lVirtualDevice As VirtualNetworkDevice In mCurrentConfig.Devices.OfType(Of VirtualNetworkDevice).Where(Function(pDevice) pDevice.DeviceReference <> deviceReference)
            If lVirtualDevice.UdpListenEnabled Then
                If lVirtualDevice.UdpListenPort = port Then
                    Throw New Exception($"UDP Port {port} is already in use by device '{lVirtualDevice.Description}'.")
                End If
            End If
        Next
    End Sub

    Private Sub cboKMUSBPort_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboKMTronicSerialPort.SelectedIndexChanged
        BeenEdited = True

    End Sub

    Private Sub txtKMUDPaddress_TextChanged(sender As Object, e As EventArgs) Handles txtKMUDPaddress.TextChanged
        BeenEdited = True

    End Sub

    Private Sub txtKMUDPDestinationPort_TextChanged(sender As Object, e As EventArgs) Handles txtKMUDPDestinationPort.TextChanged
        BeenEdited = True

    End Sub

    Private Sub txtKMUDPSourcePort_TextChanged(sender As Object, e As EventArgs) Handles txtKMUDPSourcePort.TextChanged
        BeenEdited = True

    End Sub

    Private Sub grdMain_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles grdMain.CellContentClick
        ' RowIndex -1 is the header row, so the check for zero or more limits this to data rows.
        ' Row 0 maps to line number 1.
        If e.ColumnIndex = ColumnVNDTime AndAlso e.RowIndex >= 0 Then
            Dim vnd As VirtualNetworkDevice = TryCast(mCurrentDevice, VirtualNetworkDevice)
            If vnd Is Nothing Then Exit Sub

            Using dlg = New frmVNDLineTime()
                dlg.Text = $"Line Command Times [Line {e.RowIndex + 1}]"

                Dim lineCmd As VNDLineCommand = New VNDLineCommand()
                dlg.LineCommand = lineCmd
                lineCmd.LineNumber = e.RowIndex + 1

                Dim storedCommand As VNDLineCommand = vnd.LineCommands.Where(Function(line) line.LineNumber = e.RowIndex + 1).FirstOrDefault

                If storedCommand IsNot Nothing Then
                    lineCmd.TimeType = storedCommand.TimeType
                    lineCmd.OffCommand = storedCommand.OffCommand
                    lineCmd.OnCommand = storedCommand.OnCommand
                    ' Each time entry is copied into a new VNDLineTime, so edits in the dialog
                    ' cannot reach the stored entries until OK is pressed.
                    For Each li In storedCommand.Times
                        lineCmd.Times.Add(New VNDLineTime With
                            {
                                .DayOfWeek = li.DayOfWeek,
                                .StartTime = li.StartTime,
                                .EndTime = li.EndTime
                            })
                    Next
                End If

                ' On OK an existing command gets the edited fields, including the new Times list.
                ' A line with no stored command gets the edited one appended.
                If dlg.ShowDialog(Me) = DialogResult.OK Then
                    If storedCommand IsNot Nothing Then
                        storedCommand.TimeType = lineCmd.TimeType
                        storedCommand.OffCommand = lineCmd.OffCommand
                        storedCommand.OnCommand = lineCmd.OnCommand
                        storedCommand.Times = lineCmd.Times
                    Else
                        vnd.LineCommands.Add(lineCmd) ' no original exists.
                    End If

                    ' Redraws the line commands' cells and colours only, so the screen's other
                    ' edits, not yet on the device, stay.
                    ShowAdvancedVNDLineConfig(mCurrentDevice)
                    BeenEdited = True
                End If
            End Using
        ElseIf e.ColumnIndex = ColumnScript AndAlso e.RowIndex >= 0 Then   ' Line Script
            ' The script column works on any device type, not only virtual network devices. Grid
            ' row N edits mCurrentDevice.Lines(N).
            If mCurrentDevice Is Nothing Then Exit Sub

            Dim lLine As Line = mCurrentDevice.Lines(e.RowIndex)
            Dim scString As String = lLine.Script
            ' A line with no script, or only whitespace, opens with the sample script already in
            ' the editor. The same sample is also given to the dialog as its DefaultScript.
            If String.IsNullOrWhiteSpace(scString) Then    ' write a default sample data
                scString =
        "//Example Line script.
//This sets a three-way, one-on state between Lines 1, 2 and 3.
//The script would need to be assigned to Lines 1, 2 and 3.

if (Context.State == HardwareLineStateEnum.Set)
{
    switch(Context.LineNumber)
    {
        case 1:
            Hardware.WriteLine(Context.DeviceReference, 2, HardwareLineStateEnum.Clear);
            Hardware.WriteLine(Context.DeviceReference, 3, HardwareLineStateEnum.Clear);
            break;

        case 2:
            Hardware.WriteLine(Context.DeviceReference, 1, HardwareLineStateEnum.Clear);
            Hardware.WriteLine(Context.DeviceReference, 3, HardwareLineStateEnum.Clear);
            break;

        case 3:
            Hardware.WriteLine(Context.DeviceReference, 1, HardwareLineStateEnum.Clear);
            Hardware.WriteLine(Context.DeviceReference, 2, HardwareLineStateEnum.Clear);
            break;

        default:
            break;
    }
}
"
            End If
            Using dlg As frmMonacoEditor = New frmMonacoEditor(frmMonacoEditor.ScriptTypeEnum.SpecificLineChanged, mCurrentDevice.Description, lLine.Description)
                dlg.DefaultScript =
        "//Example Line script.
//This sets a three-way, one-on state between Lines 1, 2 and 3.
//The script would need to be assigned to Lines 1, 2 and 3.

if (Context.State == HardwareLineStateEnum.Set)
{
    switch(Context.LineNumber)
    {
        case 1:
            Hardware.WriteLine(Context.DeviceReference, 2, HardwareLineStateEnum.Clear);
            Hardware.WriteLine(Context.DeviceReference, 3, HardwareLineStateEnum.Clear);
            break;

        case 2:
            Hardware.WriteLine(Context.DeviceReference, 1, HardwareLineStateEnum.Clear);
            Hardware.WriteLine(Context.DeviceReference, 3, HardwareLineStateEnum.Clear);
            break;

        case 3:
            Hardware.WriteLine(Context.DeviceReference, 1, HardwareLineStateEnum.Clear);
            Hardware.WriteLine(Context.DeviceReference, 2, HardwareLineStateEnum.Clear);
            break;

        default:
            break;
    }
}
"
                dlg.Script = scString
                If dlg.ShowDialog(Me) = DialogResult.OK Then
                    ' The dialog's script is stored even when it is blank. The cell then turns
                    ' light grey for an empty script and white for a script that has content.
                    lLine.Script = dlg.Script
                    ' mark this line on the grid with signal of enabled/disattention
                    grdMain.Rows(e.RowIndex).Cells(ColumnScript).Style.BackColor = If(String.IsNullOrWhiteSpace(lLine.Script), Color.LightGray, Color.White)
                    BeenEdited = True
                End If
            End Using
        End If
    End Sub


    Private Sub txtAeqGpoIpAddress_TextChanged(sender As Object, e As EventArgs) Handles txtAeqGpoIpAddress.TextChanged
        BeenEdited = True
    End Sub

    Private Sub txtAeqGpiIpAddress_TextChanged(sender As Object, e As EventArgs)
        BeenEdited = True
    End Sub

    Private Sub CmdDAQInfo_Click(sender As Object, e As EventArgs) Handles cmdDAQInfo.Click
        Try
            ' GetDeviceInfo receives mCurrentDevice cast to DAQNaviDevice. Any exception,
            ' including a failed cast, goes to ReportError instead of escaping the click handler.
            MsgBox(DaqNaviDevices.GetDeviceInfo(CType(mCurrentDevice, DAQNaviDevice)), MsgBoxStyle.Information, My.Application.Info.Title)
        Catch ex As Exception
            ReportError("reading DAQNavi device information", ex, False)
        End Try
    End Sub

    Private Sub optTextMatchSingle_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optTextMatchSingle.CheckedChanged
        Dim lVirtualDev As VirtualNetworkDevice

        ' Both option handlers read optTextMatchSingle.Checked, not their own sender. Whichever of
        ' the pair fires, the same mode is written. Devices other than virtual network ones are
        ' left as they are.
        If mCurrentDevice.Type = HardwareDeviceTypeEnum.VirtualNetwork Then
            lVirtualDev = CType(mCurrentDevice, VirtualNetworkDevice)
            lVirtualDev.StringMatchMode = If(optTextMatchSingle.Checked, VirtualNetworkDevice.StringMatchEnum.Single, VirtualNetworkDevice.StringMatchEnum.Advanced)
            ' Shows or hides the advanced columns and recolours the rows to match the mode that
            ' was just stored.
            ShowTextMatchModeColumns(lVirtualDev.StringMatchMode = VirtualNetworkDevice.StringMatchEnum.Advanced)
            BeenEdited = True
        End If
    End Sub

    Private Sub optTextMatchAdvanced_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optTextMatchAdvanced.CheckedChanged
        Dim lVirtualDev As VirtualNetworkDevice

        If mCurrentDevice.Type = HardwareDeviceTypeEnum.VirtualNetwork Then
            lVirtualDev = CType(mCurrentDevice, VirtualNetworkDevice)
            lVirtualDev.StringMatchMode = If(optTextMatchSingle.Checked, VirtualNetworkDevice.StringMatchEnum.Single, VirtualNetworkDevice.StringMatchEnum.Advanced)
            ShowTextMatchModeColumns(lVirtualDev.StringMatchMode = VirtualNetworkDevice.StringMatchEnum.Advanced)
            BeenEdited = True
        End If
    End Sub

    ''' <summary>
    ''' The four time and command columns are visible only in Advanced mode. The single On and Off
    ''' text expression boxes are enabled only in Single mode, so just one way of matching can be
    ''' edited at a time.
    ''' </summary>
    Private Sub ShowTextMatchModeColumns(ByVal isAdvanced As Boolean)
        grdMain.Columns(ColumnVNDOn).Visible = isAdvanced 'On Cue Time Expression
        grdMain.Columns(ColumnVNDOff).Visible = isAdvanced 'Off Cue Time Expression
        grdMain.Columns(ColumnVNDTimeInfo).Visible = isAdvanced 'String Match
        grdMain.Columns(ColumnVNDTime).Visible = isAdvanced 'Line Control

        SetAdvancedMatchLineColours()

        ' Calls the resize handler directly so the grid layout is worked out again for the new set
        ' of visible columns.
        grdMain_Resize(grdMain, EventArgs.Empty)

        'On Cue Text Expression
        lblLineOnExpression.Enabled = Not isAdvanced
        txtLineOnExpression.Enabled = Not isAdvanced

        'Off Cue Text Expression
        lblLineOffExpression.Enabled = Not isAdvanced
        txtLineOffExpression.Enabled = Not isAdvanced
    End Sub

    Private Sub SetAdvancedMatchLineColours()
        Dim vnd As VirtualNetworkDevice = TryCast(mCurrentDevice, VirtualNetworkDevice)
        ' For a device that is not a virtual network device, or one in Single mode, four columns
        ' are reset to white, but not the Type column. One grid row per line is needed, from row 0
        ' to Lines.Count - 1.
        If vnd Is Nothing OrElse vnd.StringMatchMode = VirtualNetworkDevice.StringMatchEnum.Single Then
            For r = 0 To mCurrentDevice.Lines.Count - 1
                grdMain.Rows(r).Cells(ColumnVNDOn).Style.BackColor = Color.FromArgb(255, Color.White)
                grdMain.Rows(r).Cells(ColumnVNDOff).Style.BackColor = Color.FromArgb(255, Color.White)
                grdMain.Rows(r).Cells(ColumnVNDTimeInfo).Style.BackColor = Color.FromArgb(255, Color.White)
                grdMain.Rows(r).Cells(ColumnDescription).Style.BackColor = Color.FromArgb(255, Color.White)
            Next
            Exit Sub
        End If

        For row = 0 To mCurrentDevice.Lines.Count - 1
            Dim lineId As Integer = row + 1
            Dim vndCmd As VNDLineCommand = vnd.LineCommands.Where(Function(cmd) cmd.LineNumber = lineId).FirstOrDefault()
            If vndCmd Is Nothing OrElse vndCmd.TimeType = VNDLineCommand.LineTimeEnum.Never Then
                grdMain.Rows(row).Cells(ColumnType).Style.BackColor = Color.FromArgb(255, Color.FromArgb(255, 224, 224, 224))
                grdMain.Rows(row).Cells(ColumnVNDOn).Style.BackColor = Color.FromArgb(255, Color.FromArgb(255, 224, 224, 224))
                grdMain.Rows(row).Cells(ColumnVNDOff).Style.BackColor = Color.FromArgb(255, Color.FromArgb(255, 224, 224, 224))
                grdMain.Rows(row).Cells(ColumnVNDTimeInfo).Style.BackColor = Color.FromArgb(255, Color.FromArgb(255, 224, 224, 224))
                grdMain.Rows(row).Cells(ColumnDescription).Style.BackColor = Color.FromArgb(255, Color.FromArgb(255, 224, 224, 224))
            Else
                grdMain.Rows(row).Cells(ColumnType).Style.BackColor = Color.FromArgb(255, Color.White)
                grdMain.Rows(row).Cells(ColumnVNDOn).Style.BackColor = Color.FromArgb(255, Color.White)
                grdMain.Rows(row).Cells(ColumnVNDOff).Style.BackColor = Color.FromArgb(255, Color.White)
                grdMain.Rows(row).Cells(ColumnVNDTimeInfo).Style.BackColor = Color.FromArgb(255, Color.White)
                grdMain.Rows(row).Cells(ColumnDescription).Style.BackColor = Color.FromArgb(255, Color.White)
            End If
        Next
    End Sub

    Private Sub grdMain_Scroll(sender As Object, e As ScrollEventArgs) Handles grdMain.Scroll
        ' Scrolling moves the cells under the floating txtEdit box, so the editor is closed first.
        ' The second argument is True only when exactly one cell is selected.
        If txtEdit.Visible Then
            ' mGridScroll is True only for the length of this ShowEditControl call, so that code
            ' can tell a close caused by scrolling from other closes.
            mGridScroll = True
            ShowEditControl(False, grdMain.SelectedCells.Count = 1)
            mGridScroll = False
        End If
    End Sub

End Class
End Namespace
