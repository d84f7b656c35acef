' Lets the user edit the hardware configuration held in mCurrentConfig, one device at a time, and
' save it through the hardware service. Control values are copied into mCurrentDevice by
' ApplyChangesToCurrent, which validates them and returns False at the first problem. Tree
' reselection, the OK button and Save each call it and stop when it fails; Save then sends the
' whole configuration through mServer.SetHardwareConfig. BeenEdited holds the unsaved-changes
' state and mirrors it into the title asterisk, the device's Modified flag and cmdOK. Line grid
' cells are edited through the floating txtEdit box, and service callbacks recolour the line cells
' of mLocalDevice.
Imports System.Data.OleDb
Imports System.Net
Imports System.ServiceModel
Imports GaldeLio.HardwareServiceCore6
Imports GaldeLio.Common6.PathFinder
Imports GaldeLio.Common6

Namespace Hardware6.HardwareConfig
Partial Public Class frmConfiguration
    Inherits System.Windows.Forms.Form
    Implements HardwareServiceCore6.IHardwareCallback
    Implements IMessageFilter

    '=== Private Members ===
    Private Sub SetTreeNodeText(Node As TreeNode)
        ' Only nodes whose Tag holds a DeviceBase are relabelled; other nodes keep their text and
        ' colour. For example, an RS232 device described as "Relay board" on COM3 becomes "Relay
        ' board (COM3)".
        If TypeOf Node.Tag Is DeviceBase Then
            Dim nodeDevice As DeviceBase = CType(Node.Tag, DeviceBase)
            Dim Text As String = nodeDevice.Description
            ' The suffix depends on the device type, and types not listed here show only the
            ' description. Each cast relies on Type matching the object's actual class.
            Select Case nodeDevice.Type
                Case HardwareDeviceTypeEnum.RS232
                    Text &= " (" & CType(nodeDevice, RS232Device).PortName & ")"

                Case HardwareDeviceTypeEnum.KMTronic
                    Dim KMDevice = DirectCast(nodeDevice, KMTronicDevice)
                    ' A KMTronic device in LAN mode shows its UDP address; any other mode shows
                    ' its serial port name.
                    If KMDevice.KMTronicDeviceType = KMTronicDevice.DeviceTypeEnum.LAN Then
                        Text &= " (UDP: " & KMDevice.LanIPAddress & ")"
                    Else
                        Text &= " (USB: " & KMDevice.PortName & ")"
                    End If

                Case HardwareDeviceTypeEnum.BmcmUsbPio
                    Text &= " (ID: " & nodeDevice.DeviceHandle & ")"

                Case HardwareDeviceTypeEnum.AeqSendGpi
                    Text &= " (" & CType(nodeDevice, SendAEQVirtualGPI).IPAddress & ")"

            End Select

            ' The text is set before the availability check, so the Missing suffix follows the
            ' type suffix, as in "Relay board (COM3) (Missing)". An availability value not listed
            ' leaves ForeColor unchanged.
            Node.Text = Text
            Select Case nodeDevice.Availability
                Case DeviceBase.AvailabilityEnum.Disabled
                    Node.ForeColor = Color.Gray

                Case DeviceBase.AvailabilityEnum.Enabled
                    Node.ForeColor = Color.Black

                Case DeviceBase.AvailabilityEnum.Missing
                    Node.ForeColor = Color.Red
                    Node.Text &= " (Missing)"

            End Select
        End If
    End Sub

    ''' <summary>
    ''' Unsaved-changes flag, stored in mEdited. Setting it also updates the title, the current
    ''' device's Modified flag and the OK button.
    ''' </summary>
    Public Property BeenEdited() As Boolean
        Get
            Return mEdited
        End Get
        Set(ByVal Value As Boolean)
            ' Assignments that do not change the value are ignored, as is any assignment while
            ' _ChangingDevice is set. Setting it to False also clears mCurrentDevice.Modified.
            If Value <> mEdited AndAlso Not _ChangingDevice Then
                mEdited = Value
                ' The title is rebuilt from the application title each time, so the " *" marker is
                ' never added twice.
                Text = My.Application.Info.Title
                If mEdited Then Text &= " *"
                If mCurrentDevice IsNot Nothing Then mCurrentDevice.Modified = mEdited
                cmdOK.Enabled = mEdited
            End If
        End Set
    End Property

    ''' <summary>
    ''' Enter commits the inline edit and Escape discards it. Both hide the box, and other keys are
    ''' ignored.
    ''' </summary>
    Private Sub txtEdit_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles txtEdit.KeyUp
        Select Case e.KeyCode
            Case Keys.Enter
                Dim showControl = False
                Dim applyEdit = True
                ShowEditControl(showControl, applyEdit)
            Case Keys.Escape
                Dim showControl = False
                Dim applyEdit = False
                ShowEditControl(showControl, applyEdit)
        End Select
    End Sub

    ''' <summary>
    ''' With bShow True, the box is placed over the top-left selected cell and filled with that
    ''' cell's text. With bShow False, it is hidden, and the text is first written to the selection
    ''' when bApplyEdit is True. Neither ByRef argument is assigned here.
    ''' </summary>
    Private Sub ShowEditControl(ByRef bShow As Boolean, ByRef bApplyEdit As Boolean)
        '*** This routine will show/hide the inline
        '*** editing control based on the passed parameter
        ___BRDebug.EnterMethod()
        ' If no cell is selected, asking to show the box does nothing.
        If bShow Then
            '--- Find location of top-most/left-most SELECTED cell ---
            '--- (I only want one cell selected for editing ) ---
            Const NoCellSelected As Integer = Integer.MaxValue
            ' Integer.MaxValue acts as a sentinel that the first cell always replaces. Row and
            ' column minimums are taken separately: with cells at (row 2, col 5) and (row 4, col
            ' 1) selected, the box goes to row 2, column 1, even though that cell is not selected.
            Dim iRowIndex As Integer = NoCellSelected
            Dim iColumnIndex As Integer = NoCellSelected
            If grdMain.SelectedCells.Count > 0 Then
                For Each oCell As DataGridViewCell In grdMain.SelectedCells
                    If oCell.RowIndex < iRowIndex Then iRowIndex = oCell.RowIndex
                    If oCell.ColumnIndex < iColumnIndex Then iColumnIndex = oCell.ColumnIndex
                Next
                '--- Get a bounding rectangle for this which includes the 
                '--- cell found (which could be offscreen) and the 
                '--- column/row on screen ---
                Dim oColumnRect As Rectangle = grdMain.GetColumnDisplayRectangle(iColumnIndex, True)
                ' The row and column rectangles give an on-screen left and top even when the cell
                ' itself is partly scrolled away.
                Dim oRowRect As Rectangle = grdMain.GetRowDisplayRectangle(iRowIndex, True)
                Dim oCellRect As Rectangle = grdMain.GetCellDisplayRectangle(iColumnIndex, iRowIndex, True)
                '--- Note that oColumnRect.Left & oRowRect.Top will be within the bounds
                '--- of the DataGridView control, so we can combine them to get a 
                '--- reliable rectangle for this ---
                Dim oScreenRectangle As Rectangle = grdMain.RectangleToScreen(New Rectangle(oColumnRect.Left, oRowRect.Top, oCellRect.Width, oCellRect.Height))
                '--- Now move/size the txtEdit control to this ---
                With txtEdit
                    .Size = oCellRect.Size
                    ' Left and Top are relative to the form, so the screen point is converted back
                    ' through Me rather than the grid.
                    .Left = Me.PointToClient(New Point(oScreenRectangle.X, oScreenRectangle.Y)).X
                    .Top = Me.PointToClient(New Point(oScreenRectangle.X, oScreenRectangle.Y)).Y
                    ' Appending "" turns a Nothing cell value into an empty string.
                    .Text = grdMain.Rows(iRowIndex).Cells(iColumnIndex).Value & ""
                    .Visible = True
                    ' Tag keeps the starting text, so hiding can tell whether anything changed.
                    .Tag = .Text
                    .Focus()
                    ' SelectAll is deferred with BeginInvoke so it runs after the current focus
                    ' handling, which could otherwise reset the selection.
                    BeginInvoke(New Action(Sub()
                                               txtEdit.SelectAll()
                                           End Sub))
                End With
            End If
        Else
            ' Hiding the box moves the focus, and its late LostFocus finds the box hidden.
            If bApplyEdit AndAlso txtEdit.Visible Then
                '--- Apply value ---
                If String.Compare(CStr(txtEdit.Tag), txtEdit.Text, False) <> 0 Then
                    ' The comparison is case-sensitive, so a change of case alone counts as an
                    ' edit. The new text goes into every selected cell, not only the one under the
                    ' box, so one entry fills a multi-cell selection.
                    For Each oCell As DataGridViewCell In grdMain.SelectedCells
                        oCell.Value = txtEdit.Text
                    Next
                    ' The BeenEdited setter sets Modified only when the flag changes, so the next
                    ' line covers the case where it was already True.
                    BeenEdited = True
                    If mCurrentDevice IsNot Nothing Then mCurrentDevice.Modified = True
                End If
            End If
            ' Hiding always happens, even on Escape. The text is cleared so stale content cannot
            ' reappear, and focus goes back to the grid.
            txtEdit.Visible = False
            txtEdit.Text = ""
            grdMain.Focus()
        End If
        ___BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Opens a full colour dialog starting at currentColor, unless that is Color.Empty. Returns the
    ''' chosen colour, or Color.Empty when the dialog is not confirmed with OK. The ByRef argument
    ''' is only read.
    ''' </summary>
    Private Function GetColour(ByRef currentColor As Color) As Color

        Using colorDlg As New ColorDialog()
            colorDlg.FullOpen = True
            colorDlg.SolidColorOnly = True

            If Not currentColor.Equals(Color.Empty) Then
                colorDlg.Color = currentColor
            End If

            Dim result As DialogResult = colorDlg.ShowDialog(Me)
            If result = DialogResult.OK Then
                Return colorDlg.Color
            Else
                Return Color.Empty
            End If

        End Using

    End Function

    ''' <summary>
    ''' Losing focus commits the edit the same way Enter does, unless mGridScroll is set, in which
    ''' case the box stays as it is.
    ''' </summary>
    Private Sub txtEdit_LostFocus(sender As Object, e As System.EventArgs) Handles txtEdit.LostFocus
        If Not mGridScroll Then
            Dim showControl = False
            Dim applyEdit = True
            ShowEditControl(showControl, applyEdit)
        End If
    End Sub

    ''' <summary>
    ''' Only cells in the description column change, and the suffix is the 1-based row number: "Mic"
    ''' in row index 0 becomes "Mic 1". Running it again appends another number.
    ''' </summary>
    Private Sub mnuAppendLineIndices_Click(sender As System.Object, e As System.EventArgs) Handles mnuAppendLineIndices.Click
        '*** Append Line Indices to Air & Studio Names ***
        'This is only applied to the air name & studio names
        Dim bEdited As Boolean = False
        For Each oCell As DataGridViewCell In grdMain.SelectedCells
            If oCell.ColumnIndex = ColumnDescription Then
                oCell.Value &= " " & (oCell.RowIndex + 1)
                bEdited = True
            End If
        Next
        If bEdited Then BeenEdited = True
    End Sub

    ''' <summary>
    ''' A failed validation cancels the tree selection change, so the user stays on the device that
    ''' shows the error.
    ''' </summary>
    Private Sub tvwHardware_BeforeSelect(sender As Object, e As System.Windows.Forms.TreeViewCancelEventArgs) Handles tvwHardware.BeforeSelect
        If BeenEdited Then
            e.Cancel = Not ApplyChangesToCurrent()
        End If
    End Sub

    ''' <summary>
    ''' Returns True when mCurrentDevice is Nothing or every check passes. On failure it shows the
    ''' message and returns False. The description and line values are written before the
    ''' type-specific checks, so they stay applied even if a later check fails.
    ''' </summary>
    Private Function ApplyChangesToCurrent() As Boolean
        Dim Result As Boolean = True
        If mCurrentDevice Is Nothing Then
            lblError.Visible = False
        Else
            ' The message is stored in both Text and Tag of lblError. The focus target may be
            ' Nothing.
            Dim ShowError As New Action(Of String, Control)(
            Sub(message As String, controlToFocus As Control)
                lblError.Text = message
                lblError.Tag = message
                lblError.Visible = True
                If controlToFocus IsNot Nothing Then
                    controlToFocus.Focus()
                End If
            End Sub)

            ' A blank or whitespace-only description is rejected before anything is written to the
            ' device.
            If String.IsNullOrWhiteSpace(txtDeviceDesc.Text) Then
                ShowError("You must enter a description for this device.", txtDeviceDesc)
                Return False
            End If

            Dim desc As String = txtDeviceDesc.Text
            mCurrentDevice.Description = desc

            '--- Apply line changes ---
            For i As Integer = 0 To grdMain.Rows.Count - 1
                Dim li As Line = mCurrentDevice.Lines(i)
                li.ActiveLow = (CStr(grdMain.Rows(i).Cells(ColumnActiveLow).Value & "") = "Y")
                li.Color = grdMain.Rows(i).Cells(ColumnColor).Style.BackColor.ToArgb()
                li.Description = CStr(grdMain.Rows(i).Cells(ColumnDescription).Value & "")
            Next

            '--- Check that we have actually made changes ---
            If mCurrentDevice.Availability <> DeviceBase.AvailabilityEnum.Enabled Then Return True

            '--- Save virtual network device changes ---
            If mCurrentDevice.Type = HardwareDeviceTypeEnum.VirtualNetwork Then
                ' Disabled and missing devices have already returned True, so these checks run
                ' only for enabled virtual network devices. Val reads a leading number, so blank
                ' or non-numeric port text counts as 0 and passes the range check.
                Dim dev As VirtualNetworkDevice = DirectCast(mCurrentDevice, VirtualNetworkDevice)

                Dim tcpIPAddress As IPAddress = Nothing
                Dim udpIPAddress As IPAddress = Nothing

                '--- Validation ---
                If chkListenTCPEnabled.Checked Then
                    If (Val(txtListenTCPPort.Text) < 0 Or Val(txtListenTCPPort.Text) > 65535) Then
                        ShowError(String.Format("The value entered for TCP listen port is not within the allowed range of {0}-{1}.", 0, 65535), txtListenTCPPort)
                        Return False
                    End If
                    Try
                        ' Port availability is reported by an exception, whose message is shown to
                        ' the user.
                        CheckTcpPortIsAvailable(mCurrentDevice.DeviceReference, CInt(Val(txtListenTCPPort.Text)))
                    Catch ex As Exception
                        ShowError(ex.Message, txtListenTCPPort)
                        Return False
                    End Try
                End If
                If chkListenUDPEnabled.Checked Then
                    If (Val(txtListenUDPPort.Text) < 0 Or Val(txtListenUDPPort.Text) > 65535) Then
                        ShowError(String.Format("The value entered for UDP listen port is not within the allowed range of {0}-{1}.", 0, 65535), txtListenUDPPort)
                        Return False
                    End If
                    Try
                        CheckUdpPortIsAvailable(mCurrentDevice.DeviceReference, CInt(Val(txtListenUDPPort.Text)))
                    Catch ex As Exception
                        ShowError(ex.Message, txtListenUDPPort)
                        Return False
                    End Try
                End If

                If chkConnectTCP.Checked Then
                    ' The parsed address is used only for validation; the text itself is stored
                    ' later. Addresses are checked only when their option is ticked.
                    If Not IPAddress.TryParse(txtConnectTCPIPAddress.Text, tcpIPAddress) Then
                        ShowError("The Connect TCP IP address entered could not be parsed.", Nothing)
                        txtConnectTCPIPAddress.Focus()
                        Return False
                    End If
                End If

                If chkSendUDP.Checked Then
                    If Not IPAddress.TryParse(txtConnectUDPIPAddress.Text, udpIPAddress) Then
                        ShowError("The Send UDP IP address entered could not be parsed.", Nothing)
                        txtConnectUDPIPAddress.Focus()
                        Return False
                    End If
                End If

                If chkListenTCPEnabled.Checked AndAlso chkListenUDPEnabled.Checked Then
                    ' TCP and UDP listen ports are compared only when both listeners are ticked.
                    If (Val(txtListenTCPPort.Text) = Val(txtListenUDPPort.Text)) Then
                        ShowError("The TCP listen port and the UDP listen port cannot be the same.", Nothing)
                        Return False
                    End If
                End If

                ' Looks for clashes with other virtual network devices in the configuration. Each
                ' listening device is compared with this form's port boxes, whether or not this
                ' device's own listeners are ticked.
                Dim otherVnds = From f In mCurrentConfig.Devices
                                Where f.DeviceReference <> dev.DeviceReference AndAlso f.Type = HardwareDeviceTypeEnum.VirtualNetwork
                If otherVnds.Count <> 0 Then
                    For Each vdevice As VirtualNetworkDevice In otherVnds
                        If vdevice.TcpListenEnabled AndAlso vdevice.TcpListenPort = Val(txtListenTCPPort.Text) Then
                            ShowError(String.Format("TCP port {0} is already in use by device '{1}'.", Val(txtListenTCPPort.Text), vdevice.Description), Nothing)
                            Return False
                        End If
                        If vdevice.UdpListenEnabled AndAlso vdevice.UdpListenPort = Val(txtListenUDPPort.Text) Then
                            ShowError(String.Format("UDP port {0} is already in use by device '{1}'.", Val(txtListenUDPPort.Text), vdevice.Description), Nothing)
                            Return False
                        End If
                    Next
                End If

                If chkVNDUseComPort.Checked Then
                    ' Any non-Nothing result counts as the COM port being taken.
                    Dim usingDevice = GetDeviceUsingComPort(CStr(cboVNDComPort.SelectedItem))
                    If usingDevice IsNot Nothing Then
                        ShowError(String.Format("The COM Port {0} is already in use by '{1}'.", cboVNDComPort.SelectedItem, usingDevice.Description), cboVNDComPort)
                        Return False
                    End If
                End If
                ' Blank COM settings get a default before saving, even when the COM port is not
                ' used.
                If String.IsNullOrWhiteSpace(txtVNDComPortSettings.Text) Then
                    txtVNDComPortSettings.Text = "9600,8,0,1"
                End If

                ' Only Single requires the {0} line-number placeholder. Other match modes are
                ' not checked.
                If dev.StringMatchMode = VirtualNetworkDevice.StringMatchEnum.Single Then
                    If Not txtLineOnExpression.Text.Contains("{0}") Then
                        ShowError("The Line on expression must contain the text {0} as the placeholder for the line number.", txtLineOnExpression)
                        Return False
                    End If

                    If Not txtLineOffExpression.Text.Contains("{0}") Then
                        ShowError("The Line off expression must contain the text {0} as the placeholder for the line number.", txtLineOffExpression)
                        Return False
                    End If
                End If

                ' The device's network fields are written only after every check above has passed.
                dev.TcpListenEnabled = chkListenTCPEnabled.Checked
                dev.TcpListenPort = CInt(Val(txtListenTCPPort.Text))
                dev.UdpListenEnabled = chkListenUDPEnabled.Checked
                dev.UdpListenPort = CInt(Val(txtListenUDPPort.Text))

                dev.TcpConnectEnabled = chkConnectTCP.Checked
                dev.TcpConnectAddress = txtConnectTCPIPAddress.Text
                dev.TcpConnectPort = CInt(Val(txtConnectTCPPort.Text))
                dev.TcpConnectKeepConnected = chkKeepConnected.Checked

                dev.UdpSendEnabled = chkSendUDP.Checked
                dev.UdpSendAddress = txtConnectUDPIPAddress.Text
                dev.UdpSendPort = CInt(Val(txtConnectUDPPort.Text))

                dev.OnExpression = txtLineOnExpression.Text
                dev.OffExpression = txtLineOffExpression.Text

                dev.Terminator = txtVNDTerminator.Text
                dev.SendCommandOnConnect = chkVNDSendOnConnect.Checked
                dev.OnConnectCommand = txtVNDSendOnConnect.Text

                dev.UseComPort = chkVNDUseComPort.Checked
                dev.ComPort = CStr(cboVNDComPort.SelectedItem)
                dev.ComPortSettings = txtVNDComPortSettings.Text

            ElseIf mCurrentDevice.Type = HardwareDeviceTypeEnum.RS232 Then
                ' An exception here returns False without setting lblError.
                Try
                    Dim usingDevice = GetDeviceUsingComPort(CStr(cboRS232SerialPort.SelectedItem))
                    If usingDevice IsNot Nothing Then
                        ShowError(String.Format("The COM Port {0} is already in use by '{1}'.", cboRS232SerialPort.SelectedItem, usingDevice.Description), cboRS232SerialPort)
                        Return False
                    End If
                    '*** RS232
                    CType(mCurrentDevice, RS232Device).PortName = CStr(cboRS232SerialPort.SelectedItem)
                Catch ex As Exception
                    Return False
                End Try

                '*** Save BMCM Device Changes ***
            ElseIf mCurrentDevice.Type = HardwareDeviceTypeEnum.BmcmUsbPio Then
                Dim ThisDevice As BmcmUsbPioDevice = TryCast(mCurrentDevice, BmcmUsbPioDevice)
                ' The ID or serial is stored as typed, with no validation.
                ThisDevice.DeviceIdOrSerial = txtBMCMDeviceIdOrSerial.Text

                '*** Save AEQ GPIO
            ElseIf mCurrentDevice.Type = HardwareDeviceTypeEnum.AeqSendGpi Then
                Dim ThisDevice As SendAEQVirtualGPI = TryCast(mCurrentDevice, SendAEQVirtualGPI)
                Dim PropertyIPAddress As IPAddress = Nothing
                ' The address is parsed only to validate it; the text is what gets stored.
                If Not IPAddress.TryParse(txtAeqGpoIpAddress.Text, PropertyIPAddress) Then
                    ShowError(String.Format("The IP Address for AEQ GPO device '{0}' could not be parsed.", ThisDevice.Description), txtAeqGpoIpAddress)
                    Return False
                End If
                ThisDevice.IPAddress = txtAeqGpoIpAddress.Text

                '*** Save KMTronic Device ***
            ElseIf mCurrentDevice.Type = HardwareDeviceTypeEnum.KMTronic Then
                Dim ThisDevice As KMTronicDevice = CType(mCurrentDevice, KMTronicDevice)
                ' The checks follow the mode already stored on the device. The option button's
                ' choice is written only at the end, so a mode switched in the form is validated
                ' under the previous mode.
                If ThisDevice.KMTronicDeviceType = KMTronicDevice.DeviceTypeEnum.USB Then
                    '---Validate Properties if USB---
                    If String.IsNullOrWhiteSpace(CStr(cboKMTronicSerialPort.SelectedItem)) Then
                        ShowError("The COM Port is not valid.", cboKMTronicSerialPort)
                        Return False
                    End If

                    Dim device = GetDeviceUsingComPort(CStr(cboKMTronicSerialPort.SelectedItem))
                    If device IsNot Nothing Then
                        ShowError(String.Format("The COM Port {0} is already in use by '{1}'.", cboKMTronicSerialPort.SelectedItem, device.Description), cboKMTronicSerialPort)
                        Return False
                    End If

                    ' PortName is assigned again below from the combo box Text.
                    ThisDevice.PortName = CStr(cboKMTronicSerialPort.SelectedItem)
                Else

                    '---Validate Properties if UDP---
                    Dim KMTronicIP As IPAddress = Nothing
                    If Not IPAddress.TryParse(txtKMUDPaddress.Text, KMTronicIP) Then
                        ShowError(String.Format("'{0}' is not a valid IP Address for the KMTronic device.", txtKMUDPaddress.Text), txtKMUDPaddress)
                        Return False
                    End If

                    ' Val gives 0 for blank text, which is inside the allowed range.
                    If Val(txtKMUDPSourcePort.Text) < 0 OrElse Val(txtKMUDPSourcePort.Text) > 65535 Then
                        ShowError(String.Format("KMTronic Source Port is outside the valid range of {0} and {1}.", 0, 65535), txtKMUDPSourcePort)
                        Return False
                    End If

                    If Val(txtKMUDPDestinationPort.Text) < 0 OrElse Val(txtKMUDPDestinationPort.Text) > 65535 Then
                        ShowError(String.Format("KMTronic Destination Port is outside the valid range of {0} and {1}.", 0, 65535), txtKMUDPDestinationPort)
                        Return False
                    End If
                End If

                ' Serial and UDP fields are both written whatever the mode, so the settings for
                ' the unused mode are kept too. The ports are read with Val, as checked above, so
                ' a blank box gives 0.
                ThisDevice.PortName = cboKMTronicSerialPort.Text
                ThisDevice.LanIPAddress = txtKMUDPaddress.Text
                ThisDevice.LanUdpDestinationPort = CInt(Val(txtKMUDPDestinationPort.Text))
                ThisDevice.LanUdpSourcePort = CInt(Val(txtKMUDPSourcePort.Text))
                ' LAN when optKMUDP is checked; USB otherwise.
                ThisDevice.KMTronicDeviceType = If(optKMUDP.Checked, KMTronicDevice.DeviceTypeEnum.LAN, KMTronicDevice.DeviceTypeEnum.USB)
            End If

            ' Reached only for enabled devices. Disabled or missing ones returned True earlier,
            ' without this tree refresh or the Modified flag.
            If tvwHardware.SelectedNode IsNot Nothing Then SetTreeNodeText(tvwHardware.SelectedNode)

            '--- Set modified so it's saved ---
            mCurrentDevice.Modified = True
            ' After a successful apply, any earlier error message is hidden.
            lblError.Visible = False
        End If
        ' Result stays True here, because every failure path returns False directly.
        Return Result
    End Function

    ''' <summary>
    ''' Applies and validates the current device, locks the buttons, and sends the whole
    ''' configuration to the service. A return code other than OK becomes an exception, so both
    ''' failure kinds share one path.
    ''' </summary>
    Private Function Save() As Boolean
        ___BRDebug.EnterMethod()
        Dim result As Boolean = False

        If Not ApplyChangesToCurrent() Then Return False

        cmdOK.Enabled = False
        cmdRefresh.Enabled = False
        cmdClose.Enabled = False
        lblSaving.Visible = True
        lblSaving.Invalidate()
        Me.Cursor = Cursors.WaitCursor

        Try
            '*** Update Hardware Config ***
            Dim rc As HardwareReturnCodeEnum = mServer.SetHardwareConfig(mCurrentConfig)
            ' rc.ToString supplies the enum name, which becomes the logged error message.
            If rc <> HardwareReturnCodeEnum.OK Then Throw New Exception(rc.ToString)
            Text = "Hardware Configuration"
            result = True
            lblSaving.Visible = False
        Catch ex As Exception
            result = False
            lblSaving.Visible = False
            ___BRDebug.ReportError(" updating the hardware configuration ", ex, False)
            ___BRDebug.Append(ex.Message, DebugMode.ErrorText, DebugIndent.None)
        End Try

        '*** Reset Edit Flag ***
        ' Only a save clears the edit flag (and so cmdOK); after a failure OK stays on to retry.
        If result Then BeenEdited = False Else cmdOK.Enabled = True
        ' Refresh and Close are enabled again whatever the outcome.
        cmdRefresh.Enabled = True
        cmdClose.Enabled = True
        Me.Cursor = Cursors.Default

        ___BRDebug.ExitMethod()
        Return result
    End Function

    ''' <summary>
    ''' Validation runs here before the prompt and again inside Save. The prompt defaults to No.
    ''' Setting DialogResult closes the form when it is shown modally.
    ''' </summary>
    Private Sub cmdOK_Click(sender As System.Object, e As System.EventArgs) Handles cmdOK.Click

        If ApplyChangesToCurrent() Then
            Dim iResult As MsgBoxResult = MsgBox("Overwrite existing hardware configuration with these changes ?",
                                                MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2,
                                                My.Application.Info.Title)
            If iResult <> MsgBoxResult.Yes Then Exit Sub

            If Save() Then
                DialogResult = DialogResult.OK
            End If

        End If

    End Sub

    ''' <summary>
    ''' Selecting is deferred so it takes effect after focus handling, for example after a mouse
    ''' click places the caret.
    ''' </summary>
    Private Sub txtDeviceDesc_GotFocus(sender As Object, e As System.EventArgs) Handles txtDeviceDesc.GotFocus
        BeginInvoke(New Action(Sub()
                                   txtDeviceDesc.SelectAll()
                               End Sub))
    End Sub

    ''' <summary>
    ''' Enter copies the description straight into the node label and the enable checkbox caption,
    ''' without validation. SetTreeNodeText rebuilds the label with its suffix when changes are
    ''' applied.
    ''' </summary>
    Private Sub txtDeviceDesc_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles txtDeviceDesc.KeyUp
        If e.KeyCode = Keys.Return Then
            tvwHardware.SelectedNode.Text = txtDeviceDesc.Text
            chkEnabled.Text = "Enable this device (" & txtDeviceDesc.Text & ")"
        End If
    End Sub

    ''' <summary>
    ''' Ignored while mbLoading is set, so filling the box from a device does not count as an edit.
    ''' </summary>
    Private Sub txtDeviceDesc_TextChanged(sender As System.Object, e As EventArgs) Handles txtDeviceDesc.TextChanged
        If Not mbLoading Then
            BeenEdited = True
            If mCurrentDevice IsNot Nothing Then mCurrentDevice.Modified = True
        End If
    End Sub

    ''' <summary>
    ''' Closes without checking BeenEdited, so unsaved edits are not prompted for here.
    ''' </summary>
    Private Sub cmdCancel_Click(sender As System.Object, e As System.EventArgs) Handles cmdClose.Click
        Close()
    End Sub

    ''' <summary>
    ''' Handles hardware service callbacks. Only events whose ServiceDeviceIndex matches
    ''' mLocalDevice's DeviceReference are used, and DeviceLineIndex is used directly as the grid
    ''' row index. ClientKey is not used.
    ''' </summary>
    Public Sub HardwareEvents(ClientKey As String, Events As List(Of HardwareEvent)) Implements IHardwareCallback.HardwareEvents
        '*** Can't test these within a designer ***
        If mLocalDevice Is Nothing Then Exit Sub

        For Each oEvent As HardwareEvent In Events
            If oEvent.ServiceDeviceIndex = mLocalDevice.DeviceReference Then
                '--- Our device changed, show this ---
                Dim newCellColor As Color = Color.Empty
                ' Only Set and Clear change the colour. Other states leave the cell as it was.
                Select Case oEvent.NewState
                    Case HardwareLineStateEnum.Set
                        newCellColor = Color.Green
                    Case HardwareLineStateEnum.Clear
                        newCellColor = Color.LightGray
                End Select
                ' Color.Empty means "no change". Both the normal and selection back colours are
                ' set, so a selected cell still shows the line state.
                If Not newCellColor.Equals(Color.Empty) Then
                    grdMain.Rows(oEvent.DeviceLineIndex).Cells(ColumnLine).Style.BackColor = newCellColor
                    grdMain.Rows(oEvent.DeviceLineIndex).Cells(ColumnLine).Style.SelectionBackColor = newCellColor
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Service termination is not acted on.
    ''' </summary>
    Public Sub ServiceTerminating() Implements IHardwareCallback.ServiceTerminating

    End Sub

End Class
End Namespace
