' Lets the configuration form save and load device presets as XML .hwp files, edit a virtual
' network device's command strings, and turn the global and startup scripts on, off and open them
' for editing. It also forwards mouse-wheel input to the line grid, finds other devices already
' using a COM port, and colours grid rows from live hardware events. All of this works on the
' shared mCurrentDevice and mCurrentConfig objects, and nearly every change sets BeenEdited.
' Loading a preset takes a JSON copy of the device before it is reset. If anything fails, that
' copy is rebuilt and put back in the configuration and the tree.
Imports System.Security.Cryptography.X509Certificates
Imports System.ServiceModel
Imports System.ServiceModel.Security
Imports System.Xml
Imports GaldeLio.HardwareServiceCore6
Imports GaldeLio.Common6.ModGeneral
Imports System.Xml.Linq
Imports Newtonsoft.Json
Imports WebView2.DevTools.Dom
Imports GaldeLio.Common6
Namespace Hardware6.HardwareConfig
Partial Public Class frmConfiguration
    Inherits System.Windows.Forms.Form
    Implements GaldeLio.HardwareServiceCore6.IHardwareCallback, IMessageFilter

    ''' <summary>
    ''' Windows message number for a mouse-wheel turn, matched in PreFilterMessage and resent to the
    ''' grid.
    ''' </summary>
    Private Const WM_MOUSEWHEEL As Integer = &H20A

    ''' <summary>
    ''' Preset load: pick a file, back up the device, check the root and the device type, reset,
    ''' apply each line's settings and the additional parameters, then redisplay; any exception
    ''' along the way leads to the restore branch.
    ''' </summary>
    Private Sub cmdLoadPreset_Click(sender As Object, e As EventArgs) Handles cmdLoadPreset.Click
        Dim strFilePath As String = ""
        Using loadDialog As New OpenFileDialog
            With loadDialog
                .Filter = "Hardware Device Preset Files (*.hwp)|*.hwp|All Files (*.*)|*.*"
                .FilterIndex = 1
                .FileName = "*.hwp"
                .Title = "Select Preset File"
                .CheckFileExists = True
                .CheckPathExists = True
                .Multiselect = False
                .AddExtension = True
                .DefaultExt = ".hwp"
                ' Cancelling returns before the backup is taken, so the device is never touched.
                If .ShowDialog(Me) <> Windows.Forms.DialogResult.OK Then Exit Sub
                strFilePath = .FileName
            End With
        End Using

        'Backup the current Device's setting, in case something goes a doozy
        Dim strCurrentDevice As String = JsonConvert.SerializeObject(mCurrentDevice)
        Dim objType As Type = mCurrentDevice.GetType
        Try
            ' A missing or malformed XML file throws here and goes to the restore branch, even
            ' though nothing has been changed yet.
            Dim xDoc As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Load(strFilePath)

            ' The HardwareService6 root is tried first, then HardwareService5, so files with
            ' either root load; the null-conditional makes a wrong root give Nothing instead of
            ' throwing.
            Dim xDevicePreset As XElement = xDoc.Element("galdeLio.HardwareService6")?.Element("devicePreset")
            If xDevicePreset Is Nothing Then xDevicePreset = xDoc.Element("galdeLio.HardwareService5")?.Element("devicePreset")
            If xDevicePreset Is Nothing Then Throw New InvalidOperationException("The preset file is malformed.")

            Dim intDeviceType As HardwareDeviceTypeEnum
            ' A missing deviceType attribute throws a NullReferenceException on .Value, which the
            ' Catch reports like any other failure; TryParse accepts either the member name or its
            ' number.
            If Not System.Enum.TryParse(xDevicePreset.Attribute("deviceType").Value, intDeviceType) Then
                Throw New InvalidOperationException("The Device Type of the preset was not recognised.")
            End If
            ' The type must match, because line indexes and additional parameters are only
            ' meaningful for the same kind of device.
            If intDeviceType <> mCurrentDevice.Type Then
                Throw New InvalidOperationException("The Device Type of the preset is different to the current device.")
            End If

            ' Reset runs only after both checks pass, so a preset that is rejected for its type
            ' leaves the device as it was.
            mCurrentDevice.Reset()

            ' If hardwareLines is absent, xLines is Nothing and the first loop pass throws, which
            ' leads to the restore.
            Dim xLines As XElement = xDevicePreset.Element("hardwareLines")
            For Each objLine As Line In mCurrentDevice.Lines
                ' The first hardwareLine with a matching lineIndex wins, so duplicates after it
                ' are ignored; a device line with no match keeps whatever Reset left.
                Dim xLine As XElement = (From elemX In xLines.Elements("hardwareLine") Where elemX.Element("lineIndex").Value = objLine.LineIndex).FirstOrDefault
                If xLine IsNot Nothing Then
                    ' lineIndex and lineType are required: if either element is missing, .Value
                    ' throws, unlike the optional elements below.
                    System.Enum.TryParse(xLine.Element("lineType").Value, objLine.LineType)
                    ' Val of a missing element gives 0, so an absent colour becomes 0 and an
                    ' absent activeLow becomes False; any non-zero number, such as 1 or -1, reads
                    ' as True.
                    objLine.Color = Val(xLine.Element("colour")?.Value)
                    objLine.ActiveLow = Val(xLine.Element("activeLow")?.Value) <> 0
                    ' Only a missing description keeps the current text; an empty CDATA written by
                    ' the save gives "" and blanks it, whereas a missing script sets Script to
                    ' Nothing.
                    objLine.Description = If(xLine.Element("description")?.Value, objLine.Description)
                    objLine.Script = xLine.Element("script")?.Value
                End If
            Next

            mCurrentDevice.SetAdditionalParametersXml(xDevicePreset.Element("additionalParameters"))

            ' The form is refreshed from the changed device and the edit flag is set, so the
            ' loaded preset counts as an unsaved change.
            ShowDeviceDetails(mCurrentDevice)
            Me.BeenEdited = True

        Catch ex As Exception
            ' The failed instance is kept so the restored copy can be swapped in wherever that
            ' reference is held.
            Dim objFailedDevice As DeviceBase = mCurrentDevice
            Try
                'Restore the current device
                Select Case mCurrentDevice.Type
                    ' The JSON is deserialised into the concrete class for each listed type; a
                    ' type not listed here falls through, so mCurrentDevice stays the partly
                    ' changed instance and the swap below replaces it with itself.
                    Case HardwareDeviceTypeEnum.AdvantechDAQNavi
                        mCurrentDevice = JsonConvert.DeserializeObject(Of DAQNaviDevice)(strCurrentDevice)
                    Case HardwareDeviceTypeEnum.AeqReceiveGpo
                        mCurrentDevice = JsonConvert.DeserializeObject(Of ReceiveAEQVirtualGPO)(strCurrentDevice)
                    Case HardwareDeviceTypeEnum.AeqSendGpi
                        mCurrentDevice = JsonConvert.DeserializeObject(Of SendAEQVirtualGPI)(strCurrentDevice)
                    Case HardwareDeviceTypeEnum.BmcmUsbPio
                        mCurrentDevice = JsonConvert.DeserializeObject(Of BmcmUsbPioDevice)(strCurrentDevice)
                    Case HardwareDeviceTypeEnum.Joystick
                        mCurrentDevice = JsonConvert.DeserializeObject(Of JoystickDevice)(strCurrentDevice)
                    Case HardwareDeviceTypeEnum.KMTronic
                        mCurrentDevice = JsonConvert.DeserializeObject(Of KMTronicDevice)(strCurrentDevice)
                    Case HardwareDeviceTypeEnum.RS232
                        mCurrentDevice = JsonConvert.DeserializeObject(Of RS232Device)(strCurrentDevice)
                    Case HardwareDeviceTypeEnum.VirtualNetwork
                        mCurrentDevice = JsonConvert.DeserializeObject(Of VirtualNetworkDevice)(strCurrentDevice)
                    Case HardwareDeviceTypeEnum.XKeys
                        mCurrentDevice = JsonConvert.DeserializeObject(Of XKeysDevice)(strCurrentDevice)
                End Select
                ' The restored device takes the old one's place in the configuration and on the
                ' selected node, where later edits, the save and GetConfigDevice look for it.
                Dim intIndex As Integer = mCurrentConfig.Devices.IndexOf(objFailedDevice)
                ' IndexOf gives -1 when the failed instance is not in the list, and then the list
                ' is left alone.
                If intIndex >= 0 Then mCurrentConfig.Devices(intIndex) = mCurrentDevice
                If tvwHardware.SelectedNode?.Tag Is objFailedDevice Then tvwHardware.SelectedNode.Tag = mCurrentDevice
            Catch ex2 As Exception
                'Just ignore this error
            End Try

            'Report the inital error.
            ReportError("loading the Preset", ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Preset save: pending edits are applied first, and if ApplyChangesToCurrent returns False the
    ''' save stops before any dialog opens.
    ''' </summary>
    Private Sub cmdSavePreset_Click(sender As Object, e As EventArgs) Handles cmdSavePreset.Click
        If mCurrentDevice.Modified Then
            If Not ApplyChangesToCurrent() Then
                MessageBox.Show("Cannot save a preset for this Device if the Device settings are invalid.", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
        End If

        Dim strFilePath As String = ""
        Using saveDialog As New SaveFileDialog
            With saveDialog
                .Filter = "Hardware Device Preset Files (*.hwp)|*.hwp|All Files (*.*)|*.*"
                .FilterIndex = 1
                ' The suggested file name is built from the device description.
                .FileName = SanitiseFilename(mCurrentDevice.Description, "_") & ".hwp"
                .Title = "Save Preset File"
                .CheckPathExists = True
                .AddExtension = True
                .DefaultExt = ".hwp"
                If .ShowDialog(Me) <> Windows.Forms.DialogResult.OK Then Exit Sub
                strFilePath = .FileName
            End With
        End Using

        Try
            ' The declaration is written by hand because XElement.ToString leaves it out;
            ' File.WriteAllText writes UTF-8 without a byte-order mark, which agrees with it.
            Dim strHeader As String = "<?xml version=""1.0"" encoding=""UTF-8"" ?>"
            ' The root uses the HardwareService6 name, which the load checks first.
            Dim xRoot As New XElement("galdeLio.HardwareService6")
            ' Adding an empty string gives the element text content, so it is written with start
            ' and end tags rather than as a self-closing tag; the same is done for each element
            ' below.
            xRoot.Add("")
            Dim xDevicePreset As New XElement("devicePreset")
            xDevicePreset.Add("")
            xDevicePreset.Add(New XAttribute("deviceType", mCurrentDevice.Type))
            xRoot.Add(xDevicePreset)
            Dim xLines As New XElement("hardwareLines")
            xLines.Add("")
            xDevicePreset.Add(xLines)
            For Each objLine As Line In mCurrentDevice.Lines
                ' Comparing with Nothing compares with the enum's zero value, so lines of that
                ' type are not written and, on load, keep their post-Reset state.
                If objLine.LineType <> Nothing Then
                    Dim xLine As New XElement("hardwareLine")
                    xLine.Add("")
                    With xLine
                        ' The index is written as a plain number for the load's lineIndex match.
                        .Add(New XElement("lineIndex", objLine.LineIndex))
                        .Add(New XElement("lineType", objLine.LineType))
                        .Add(New XElement("colour", objLine.Color))
                        .Add(New XElement("activeLow", Val(objLine.ActiveLow)))
                        ' Description and script go in CDATA, so characters such as < and & in
                        ' script text are kept as typed; Nothing is written as an empty section,
                        ' which the load reads back as "".
                        .Add(New XElement("description", "", New XCData(If(objLine.Description, ""))))
                        .Add(New XElement("script", "", New XCData(If(objLine.Script, ""))))
                    End With
                    xLines.Add(xLine)
                End If
            Next
            ' The load finds additionalParameters by name, so it does not matter that this element
            ' comes after hardwareLines.
            xDevicePreset.Add(mCurrentDevice.GetAdditionalParametersXml)

            IO.File.WriteAllText(strFilePath, strHeader & xRoot.ToString)
        Catch ex As Exception
            ReportError("saving the Preset", ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' The terminator is edited in the encoded form; only OK writes back, and that assignment fires
    ''' TextChanged, which sets the edit flag.
    ''' </summary>
    Private Sub cmdEditTerminator_Click(sender As Object, e As EventArgs) Handles cmdEditTerminator.Click
        Using frmTemp As New frmVNDLineCommand
            frmTemp.Text = "Edit Command Terminator"
            frmTemp.AllowInsertEncoded = True
            frmTemp.EncodedText = txtVNDTerminator.Text
            If frmTemp.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then txtVNDTerminator.Text = frmTemp.EncodedText
        End Using
    End Sub

    ''' <summary>
    ''' Same round trip as the terminator, for the text sent when the connection opens.
    ''' </summary>
    Private Sub cmdVNDEditSendOnConnect_Click(sender As Object, e As EventArgs) Handles cmdVNDEditSendOnConnect.Click
        Using frmTemp As New frmVNDLineCommand
            frmTemp.Text = "Edit Send On Connect Command"
            frmTemp.AllowInsertEncoded = True
            frmTemp.EncodedText = txtVNDSendOnConnect.Text
            If frmTemp.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then txtVNDSendOnConnect.Text = frmTemp.EncodedText
        End Using
    End Sub

    ''' <summary>
    ''' The command text and its edit button can only be used while sending on connect is ticked.
    ''' </summary>
    Private Sub chkVNDSendOnConnect_CheckedChanged(sender As Object, e As EventArgs) Handles chkVNDSendOnConnect.CheckedChanged
        txtVNDSendOnConnect.Enabled = chkVNDSendOnConnect.Checked
        cmdVNDEditSendOnConnect.Enabled = chkVNDSendOnConnect.Checked
        Me.BeenEdited = True
    End Sub

    Private Sub txtVNDTerminator_TextChanged(sender As Object, e As EventArgs) Handles txtVNDTerminator.TextChanged
        Me.BeenEdited = True
    End Sub

    Private Sub txtVNDSendOnConnect_TextChanged(sender As Object, e As EventArgs) Handles txtVNDSendOnConnect.TextChanged
        Me.BeenEdited = True
    End Sub

    ''' <summary>
    ''' BeginInvoke delays SelectAll until the focus and mouse handling have finished, so the click
    ''' that gave focus does not reduce the selection to a caret.
    ''' </summary>
    Private Sub txtVNDTerminator_GotFocus(sender As Object, e As EventArgs) Handles txtVNDTerminator.GotFocus
        Me.BeginInvoke(Sub()
                           Me.txtVNDTerminator.SelectAll()
                       End Sub)
    End Sub

    Private Sub txtVNDSendOnConnect_GotFocus(sender As Object, e As EventArgs) Handles txtVNDSendOnConnect.GotFocus
        Me.BeginInvoke(Sub()
                           Me.txtVNDSendOnConnect.SelectAll()
                       End Sub)
    End Sub

    ''' <summary>
    ''' Shows the %XX escape rule, a percent sign followed by the character's two hex digits, with a
    ''' few examples.
    ''' </summary>
    Private Sub cmdTerminatorInfo_Click(sender As Object, e As EventArgs) Handles cmdTerminatorInfo.Click
        MessageBox.Show(String.Format("To encode Line-Feed or other characters use the Insert Encoded Text button.  To add non-typable characters, use the percent symbol and the ASCII value of the character expressed in hexadecimal.{0}{1}Some examples:{2}{3}", vbLf, vbLf, vbLf, vbLf) _
                        & String.Format("Carriage Return (\r){0}%0D", vbTab) & Environment.NewLine _
                        & String.Format("Line-Feed (\n){0}{1}%0A", vbTab, vbTab) & Environment.NewLine _
                        & String.Format("Double Quote{0}{1}%22", vbTab, vbTab) & Environment.NewLine, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
    End Sub

    ''' <summary>
    ''' Read by PreFilterMessage to decide whether wheel messages go to the grid.
    ''' </summary>
    Private Sub grdMain_MouseEnter(sender As Object, e As EventArgs) Handles grdMain.MouseEnter
        mMouseOverGrid = True
    End Sub

    Private Sub grdMain_MouseLeave(sender As Object, e As EventArgs) Handles grdMain.MouseLeave
        mMouseOverGrid = False
    End Sub

    ''' <summary>
    ''' While the pointer is over the grid, a wheel message meant for any control is resent to the
    ''' grid and dropped by returning True; in every other case the function ends without a Return
    ''' and gives False, so the message is handled as usual.
    ''' </summary>
    Public Function PreFilterMessage(ByRef m As System.Windows.Forms.Message) As Boolean Implements System.Windows.Forms.IMessageFilter.PreFilterMessage
        If mMouseOverGrid AndAlso (m.Msg = WM_MOUSEWHEEL) Then
            NativeMethods.SendMessage(grdMain.Handle, WM_MOUSEWHEEL, m.WParam.ToInt32, m.LParam.ToInt32)
            Return True
        End If
    End Function

    ''' <summary>
    ''' The port choice and its settings can only be used while the COM port option is ticked.
    ''' </summary>
    Private Sub chkVNDUseComPort_CheckedChanged(sender As Object, e As EventArgs) Handles chkVNDUseComPort.CheckedChanged
        Dim boolNewValue As Boolean = chkVNDUseComPort.Checked
        cboVNDComPort.Enabled = boolNewValue
        lblVNDComPortSettings.Enabled = boolNewValue
        txtVNDComPortSettings.Enabled = boolNewValue
        Me.BeenEdited = True
    End Sub

    ''' <summary>
    ''' Returns the first other device in the configuration that holds portName, or Nothing if there
    ''' is none. KMTronic devices count only in USB mode, RS232 devices always count, and virtual
    ''' network devices count only when UseComPort is set. The current device is skipped by
    ''' reference so it does not clash with itself.
    ''' </summary>
    Private Function GetDeviceUsingComPort(portName As String) As DeviceBase
        Dim objOutput As DeviceBase = Nothing
        For Each objDevice As DeviceBase In mCurrentConfig.Devices
            Select Case objDevice.Type
                Case HardwareDeviceTypeEnum.KMTronic
                    If Not Object.ReferenceEquals(objDevice, mCurrentDevice) Then
                        Dim objTemp As KMTronicDevice = TryCast(objDevice, KMTronicDevice)
                        If objTemp IsNot Nothing Then
                            If objTemp.KMTronicDeviceType = KMTronicDevice.DeviceTypeEnum.USB Then
                                If objTemp.PortName = portName Then
                                    objOutput = objTemp
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                Case HardwareDeviceTypeEnum.RS232
                    If Not Object.ReferenceEquals(objDevice, mCurrentDevice) Then
                        Dim objTemp As RS232Device = TryCast(objDevice, RS232Device)
                        If objTemp IsNot Nothing Then
                            If objTemp.PortName = portName Then
                                objOutput = objTemp
                                Exit For
                            End If
                        End If
                    End If
                Case HardwareDeviceTypeEnum.VirtualNetwork
                    If Not Object.ReferenceEquals(objDevice, mCurrentDevice) Then
                        Dim objTemp As VirtualNetworkDevice = TryCast(objDevice, VirtualNetworkDevice)
                        If objTemp IsNot Nothing Then
                            If objTemp.UseComPort AndAlso objTemp.ComPort = portName Then
                                objOutput = objTemp
                                Exit For
                            End If
                        End If
                    End If
            End Select
        Next

        Return objOutput
    End Function

    Private Sub cboVNDComPort_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboVNDComPort.SelectedIndexChanged
        Me.BeenEdited = True
    End Sub

    Private Sub txtVNDComPortSettings_TextChanged(sender As Object, e As EventArgs) Handles txtVNDComPortSettings.TextChanged
        Me.BeenEdited = True
    End Sub

    Private Sub cboRS232SerialPort_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboRS232SerialPort.SelectedIndexChanged
        Me.BeenEdited = True
    End Sub

    Private Sub mClient_OnHardwareEvents(sender As Object, e As HardwareEventArgs) Handles mClient.OnHardwareEvents
        ' Callbacks arrive on a WCF thread: the grid is painted on the UI thread.
        If InvokeRequired Then
            BeginInvoke(Sub() mClient_OnHardwareEvents(sender, e))
            Exit Sub
        End If
        ' When no device is selected, the events are dropped.
        If mCurrentDevice Is Nothing Then Exit Sub
        For Each objEvent As HardwareEvent In e.Events
            ' Only events for the device shown in the grid are painted.
            If objEvent.ServiceDeviceIndex <> mCurrentDevice.DeviceReference Then Continue For
            Dim clrNew As Color
            If objEvent.IsOn Then
                clrNew = Color.LimeGreen
            Else
                clrNew = SystemColors.Control
            End If
            grdMain.Rows(objEvent.DeviceLineIndex - 1).Cells(ColumnLine).Style.BackColor = clrNew
            grdMain.Rows(objEvent.DeviceLineIndex - 1).Cells(ColumnLine).Style.SelectionBackColor = clrNew
        Next
    End Sub

    Private Sub frmConfiguration_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        ' Centres both script groups across fraConfig; for example, a width of 800 with a 300-wide
        ' group gives Left 250.
        grpGlobalScript.Left = (fraConfig.Width / 2) - (grpGlobalScript.Width / 2)
        grpStartupScript.Left = (fraConfig.Width / 2) - (grpStartupScript.Width / 2)
    End Sub

    ''' <summary>
    ''' The editor starts with the configuration's global script and an empty default; only OK
    ''' stores the result and marks the form edited.
    ''' </summary>
    Private Sub btnDeviceChangedScript_Click(sender As Object, e As EventArgs) Handles btnEditGlobalScript.Click
        Using frmTemp As New frmMonacoEditor(frmMonacoEditor.ScriptTypeEnum.GlobalDeviceLineChanged, Nothing, Nothing)
            frmTemp.DefaultScript = ""
            frmTemp.Script = mCurrentConfig.GlobalLineChangeScript
            If frmTemp.ShowDialog(Me) <> Windows.Forms.DialogResult.OK Then Exit Sub
            mCurrentConfig.GlobalLineChangeScript = frmTemp.Script
            Me.BeenEdited = True
        End Using
    End Sub

    ''' <summary>
    ''' Same flow for the startup script, with a sample script offered as the default.
    ''' </summary>
    Private Sub btnStartupScript_Click(sender As Object, e As EventArgs) Handles btnEditStartupScript.Click
        Using frmTemp As New frmMonacoEditor(frmMonacoEditor.ScriptTypeEnum.ServiceStartup, Nothing, Nothing)
            frmTemp.DefaultScript =
                "//Example startup script." & vbCrLf &
                "// This just sets the initial state that we want on 5 lines of the first Virtual Network Device." & vbCrLf &
                vbCrLf &
                "Hardware.WriteLine(300, 21, HardwareLineStateEnum.Set);" & vbCrLf &
                "Hardware.WriteLine(300, 22, HardwareLineStateEnum.Set);" & vbCrLf &
                "Hardware.WriteLine(300, 23, HardwareLineStateEnum.Set);" & vbCrLf &
                "Hardware.WriteLine(300, 24, HardwareLineStateEnum.Set);" & vbCrLf &
                "Hardware.WriteLine(300, 25, HardwareLineStateEnum.Set);" & vbCrLf
            frmTemp.Script = mCurrentConfig.StartupCompleteScript
            If frmTemp.ShowDialog(Me) <> Windows.Forms.DialogResult.OK Then Exit Sub
            mCurrentConfig.StartupCompleteScript = frmTemp.Script
            Me.BeenEdited = True
        End Using
    End Sub

    ''' <summary>
    ''' Copies the reference exactly as it appears in the text box.
    ''' </summary>
    Private Sub cmdCopyDeviceRef_Click(sender As Object, e As EventArgs) Handles cmdCopyDeviceRef.Click
        Clipboard.SetText(txtDeviceReference.Text)
    End Sub

    ''' <summary>
    ''' These checkboxes write straight into mCurrentConfig as they change and enable or disable the
    ''' controls that depend on them.
    ''' </summary>
    Private Sub chkAlwaysRunGlobalScript_CheckedChanged(sender As Object, e As EventArgs) Handles chkAlwaysRunGlobalScript.CheckedChanged
        mCurrentConfig.AlwaysRunGlobalLineChangeScript = chkAlwaysRunGlobalScript.Checked
        Me.BeenEdited = True
    End Sub

    Private Sub chkRunGlobalScript_CheckedChanged(sender As Object, e As EventArgs) Handles chkRunGlobalScript.CheckedChanged
        mCurrentConfig.EnableGlobalLineChangeScript = chkRunGlobalScript.Checked
        btnEditGlobalScript.Enabled = chkRunGlobalScript.Checked
        chkAlwaysRunGlobalScript.Enabled = chkRunGlobalScript.Checked
        Me.BeenEdited = True
    End Sub

    Private Sub chkRunStartupScript_CheckedChanged(sender As Object, e As EventArgs) Handles chkRunStartupScript.CheckedChanged
        mCurrentConfig.EnableStartupCompleteScript = chkRunStartupScript.Checked
        btnEditStartupScript.Enabled = chkRunStartupScript.Checked
        Me.BeenEdited = True
    End Sub

    ''' <summary>
    ''' The Finally makes sure the base Dispose runs even if closing mFactory throws.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
            If disposing AndAlso mFactory IsNot Nothing Then mFactory.Close()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
End Namespace
