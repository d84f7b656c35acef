' A Windows Forms dialog that edits the patch bay links held by the hardware service, talking to
' it over a duplex net.tcp channel that is open only while a call is made. After the form is
' shown, QueryHardware reads the port from the profile's XML file, opens a channel, fetches the
' device configuration and the patch bay, fills the list and closes the channel. Add, Edit, Delete
' and Clear change both mPatchBay.Links and the list rows, which are tied together through each
' row's Tag, and they enable OK. OK opens a fresh channel and sends the whole patch bay back,
' closing the dialog only when the service answers OK.
Imports System.ServiceModel
Imports GaldeLio.HardwareServiceCore6
Imports GaldeLio.Common6.___BRDebug

Namespace Hardware6.HardwareConfig
''' <summary>
''' Callbacks are dispatched without the UI synchronization context, so a callback that arrives
''' while the UI thread is blocked in a service call does not queue behind it. Reentrant lets the
''' service call back during an outgoing call, and the object graph limit is lifted to
''' Integer.MaxValue.
''' </summary>
<CallbackBehavior( _
  UseSynchronizationContext:=False, _
  ConcurrencyMode:=ConcurrencyMode.Reentrant, _
  AutomaticSessionShutdown:=True, _
  MaxItemsInObjectGraph:=2147483647)> _
Public Class frmPatchBay
    Implements IHardwareCallback

    ''' <summary>
    ''' Sub-item indexes of a list row, in the order AddPatchBayLink builds them; index 0 is the
    ''' item's own text, beside the icon.
    ''' </summary>
    Private Const ColumnIcon As Integer = 0
    Private Const ColumnDevice1 As Integer = 1
    Private Const ColumnLine1 As Integer = 2
    Private Const ColumnDirection As Integer = 3
    Private Const ColumnActivation As Integer = 4
    Private Const ColumnDevice2 As Integer = 5
    Private Const ColumnLine2 As Integer = 6

    ''' <summary>
    ''' The working copy that the dialog edits and OK sends whole; its Links stay in step with the
    ''' rows of lvwLinks.
    ''' </summary>
    Private mPatchBay As New PatchBay
    ''' <summary>
    ''' Stays Nothing until QueryHardware3 succeeds; cmdAdd_Click uses that to refuse adding links.
    ''' </summary>
    Private mConfig As HardwareConfiguration

    Private mServer As IHardwareServer
    Private mFactory As DuplexChannelFactory(Of IHardwareServer)

    ' Store the value from the config file here
    Private mServicePort As Integer

    ''' <summary>
    ''' Shows a message and returns False when the file is missing, unreadable or holds a bad port;
    ''' when it is fine it leaves the port in mServicePort.
    ''' </summary>
    Public Function ReadTCPPortFromConfigFile() As Boolean


        EnterMethod()

        ' Resolves to <profile path>\Hardware Service v6\HardwareService6.xml for the running
        ' profile.
        Dim ConfigFile As String = _
          System.IO.Path.Combine( _
            HardwareShared.ProfilePath(My.Application.ProfileName), _
            "Hardware Service v6", "HardwareService6.xml")

        If Not My.Computer.FileSystem.FileExists(ConfigFile) Then
            MsgBox("The TCP port number with which to connect to the GaldeLio Hardware Service v6 could not be read as a configuration file does not exist for profile '" & My.Application.ProfileName & "'." & StrDup(2, Environment.NewLine) & _
              "The service may have failed to create a configuration file for this profile.", MsgBoxStyle.Exclamation, My.Application.Info.Title)
            ExitMethod()
            Return False
        End If
        Dim x As New Xml.XmlDocument
        Dim n As Xml.XmlNode
        Try
            x.Load(ConfigFile)
        Catch ex As Exception
            MsgBox("The TCP port number with which to connect to the GaldeLio Hardware Service v6 could not be read as the configuration file does not appear to be in the correct format.", MsgBoxStyle.Exclamation, My.Application.Info.Title)
            Return False
        End Try

        n = x.SelectSingleNode("galdeLio.HardwareService6/tcpPort")
        ' Falls back to a second spelling of the element names, because XPath matching is
        ' case-sensitive.
        If n Is Nothing Then n = x.SelectSingleNode("GaldeLio.HardwareService6/TCPPort")
        ' If neither node exists, the method still returns True and mServicePort keeps its
        ' previous value, which is 0 on first use.
        If n IsNot Nothing Then
            If IsNumeric(n.InnerText) Then
                mServicePort = Val(n.InnerText)
                ' Val gives a Double, which is converted here; for example "70000" passes
                ' IsNumeric but is above 65535, so it is rejected and the port is reset to 0.
                If mServicePort < 0 Or mServicePort > UInt16.MaxValue Then
                    MsgBox("The TCP port number with which to connect to the GaldeLio Hardware Service v6 could not be used as it is outside the valid range of 0 to " & UInt16.MaxValue & ".", MsgBoxStyle.Exclamation, My.Application.Info.Title)
                    mServicePort = 0
                    Return False
                End If
            Else
                MsgBox("The TCP port number with which to connect to the GaldeLio Hardware Service v6 could not be used as it is an invalid value.", MsgBoxStyle.Exclamation, My.Application.Info.Title)
                Return False
            End If
        End If

        ExitMethod()
        Return True

    End Function

    ''' <summary>
    ''' Any earlier channel and factory are aborted first, so at most one pair exists at a time.
    ''' </summary>
    Private Sub OpenServerConnection()

        EnterMethod()

        CloseServerConnection()

        ReadTCPPortFromConfigFile()

        Dim bindAs As New NetTcpBinding( _
          SecurityMode.None, True)


        ' Timeouts are as long as they go so that long service operations and idle sessions never time out
        ' on the client side.
        ' The longest send timeout a socket takes (Mono refuses TimeSpan.MaxValue): 24 days.
        bindAs.SendTimeout = TimeSpan.FromMilliseconds(Integer.MaxValue)
        bindAs.ReceiveTimeout = TimeSpan.MaxValue
        bindAs.CloseTimeout = TimeSpan.MaxValue
        bindAs.OpenTimeout = TimeSpan.MaxValue

        ' Replies larger than 512000 bytes are rejected by the binding.
        bindAs.MaxReceivedMessageSize = 512000

        ' With no inactivity limit, the reliable session stays up however long the dialog waits
        ' between calls. It is configured in place; Mono has none.
        If bindAs.ReliableSession IsNot Nothing Then
            bindAs.ReliableSession.Enabled = True
            bindAs.ReliableSession.InactivityTimeout = TimeSpan.MaxValue
        End If

        Dim address As New EndpointAddress( _
          New Uri("net.tcp://localhost:" & mServicePort & "/GaldeLio.HardwareService5") _
         )

        ' The form itself is the callback instance the duplex factory needs; its callback methods
        ' are empty.
        mFactory = _
          New DuplexChannelFactory(Of IHardwareServer)( _
            Me, bindAs, address _
          )
        mServer = mFactory.CreateChannel
        ExitMethod()

    End Sub
    ''' <summary>
    ''' Abort is used rather than Close, so tearing down returns at once instead of waiting on the
    ''' very long close timeout set in OpenServerConnection. Errors are swallowed because this also
    ''' runs from Finally blocks and before every open.
    ''' </summary>
    Private Sub CloseServerConnection()

        EnterMethod()

        Dim client As ICommunicationObject = Nothing

        Try
            client = TryCast(mServer, IClientChannel)
            If client IsNot Nothing Then client.Abort()
        Catch ex As Exception
            If client IsNot Nothing Then client.Abort()
        End Try

        Try
            If mFactory IsNot Nothing Then mFactory.Abort()
        Catch ex As Exception

        End Try

        ExitMethod()

    End Sub

    Private Sub QueryHardware()

        EnterMethod()

        ' Update paints the label straight away, since the service calls below block the UI
        ' thread.
        lblQuerying.Visible = True
        lblQuerying.Update()
        Me.Cursor = Cursors.WaitCursor
        OpenServerConnection()
        ' Cleared first so that a failed query leaves mConfig as Nothing and Add stays blocked.
        mConfig = Nothing

        Try
            mConfig = mServer.QueryHardware3
            ' If this fails after QueryHardware3 succeeded, mConfig is still set, so the list can
            ' be empty while Add is allowed.
            If mServer.GetPatchBayConfiguration(mPatchBay) <> HardwareReturnCodeEnum.OK Then
                BRDebug.ReportError(" querying the hardware server for the Patch Bay configuration", CType(Nothing, Exception), False)
                ' Exit Sub inside Try still runs the Finally block, so the channel is closed and
                ' the cursor restored.
                Exit Sub
            End If
            For Each pbl As PatchBayLink In mPatchBay.Links
                AddPatchBayLink(pbl)
            Next
        Catch ex As Exception
            BRDebug.ReportError(" querying the hardware server ", ex, False)
        Finally
            CloseServerConnection()
            lblQuerying.Visible = False
            Me.Cursor = Cursors.Default
            ExitMethod()
        End Try

    End Sub

    Private Sub cmdAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAdd.Click

        If mConfig Is Nothing Then
            MsgBox("You cannot add a Patch Bay link as there are no available Devices.", MsgBoxStyle.Exclamation, My.Application.Info.Title)
            Exit Sub
        End If

        Dim availableDevices = (From d As DeviceBase In mConfig.Devices _
                                Where d IsNot Nothing AndAlso d.Availability = DeviceBase.AvailabilityEnum.Enabled)

        ' Both checks give the same message: no configuration at all, or no device whose
        ' Availability is Enabled.
        If availableDevices Is Nothing OrElse availableDevices.Count = 0 Then
            MsgBox("You cannot add a Patch Bay link as there are no available Devices.", MsgBoxStyle.Exclamation, My.Application.Info.Title)
            Exit Sub
        End If

        Using addPblg As New frmPatchBayLink
            addPblg.HardwareConfiguration = mConfig
            addPblg.PatchBay = mPatchBay
            addPblg.PatchBayLink = New PatchBayLink
            addPblg.IsNew = True
            ' The row and the model entry are added only on OK; on Cancel the new PatchBayLink is
            ' simply dropped.
            If addPblg.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
                AddPatchBayLink(addPblg.PatchBayLink)
                mPatchBay.Links.Add(addPblg.PatchBayLink)
                cmdOK.Enabled = True
            End If
        End Using

    End Sub

    Private Sub AddPatchBayLink(ByVal link As PatchBayLink)

        ' Add some items to the list view for this Patch Bay link
        Dim lvi As New ListViewItem
        lvi.SubItems.Add("")
        lvi.SubItems.Add("")
        lvi.SubItems.Add("")
        lvi.SubItems.Add("")
        lvi.SubItems.Add("")
        lvi.SubItems.Add("")
        UpdatePatchBayLink(link, lvi)
        lvwLinks.Items.Add(lvi)
        lvi.Selected = True
        lvwLinks.Focus()

    End Sub
    ''' <summary>
    ''' Fills a row from a link and is used both for new rows and for redrawing an edited one.
    ''' ImageIndex is 0 for the one-way kinds and 1 for two-way, and 2 is added when a found device
    ''' is not enabled, giving the dimmed icons 2 and 3. Both device lookups need mConfig to be set.
    ''' </summary>
    Private Sub UpdatePatchBayLink(ByVal link As PatchBayLink, ByVal it As ListViewItem)

        Dim device1 As DeviceBase = Nothing
        Dim line1 As Line = Nothing
        Dim device1Desc As String = "<Unknown Device>"
        Dim line1Desc As String = "<Unknown Line>"
        Select Case link.Direction
            Case PatchBayLink.DirectionEnum.OneWay, PatchBayLink.DirectionEnum.OneWayPulse, PatchBayLink.DirectionEnum.OneWayToggle, PatchBayLink.DirectionEnum.OneWayInverted
                it.ImageIndex = 0
            Case PatchBayLink.DirectionEnum.TwoWay
                it.ImageIndex = 1
        End Select
        ' Find the device
        device1 = (From d As DeviceBase In mConfig.Devices _
                   Where d IsNot Nothing AndAlso d.DeviceReference = link.Device1Reference).FirstOrDefault
        If device1 IsNot Nothing Then
            device1Desc = device1.Description
            Select Case device1.Type
                Case HardwareDeviceTypeEnum.BrSwitcher
                    ' A distinguishing detail is appended to the description: the serial number,
                    ' or for a KMTronic device its LAN address or port name.
                    device1Desc &= String.Format(" {0}", DirectCast(device1, BRSwitcherDevice).SerialNumber)
                Case HardwareDeviceTypeEnum.KMTronic
                    Dim kmTronicDevice = DirectCast(device1, KMTronicDevice)
                    If kmTronicDevice.KMTronicDeviceType = KMTronicDevice.DeviceTypeEnum.LAN Then
                        device1Desc &= String.Format(" {0}", kmTronicDevice.LanIPAddress)
                    Else
                        device1Desc &= String.Format(" {0}", kmTronicDevice.PortName)
                    End If
            End Select
            ' A device that is not found leaves the status and icon untouched and shows "<Unknown
            ' Device>".
            If device1.Availability = DeviceBase.AvailabilityEnum.Enabled Then
                link.Status = PatchBayLink.StatusEnum.OK
            Else
                device1Desc &= " (disabled)"
                link.Status = PatchBayLink.StatusEnum.Invalid
                it.ImageIndex += 2
            End If
            line1 = (From l As Line In device1.Lines _
                     Where l.LineIndex = link.Line1Reference).FirstOrDefault
            If line1 IsNot Nothing Then
                ' A found line shows as, for example, "(3) Door relay"; a missing one keeps
                ' "<Unknown Line>".
                line1Desc = String.Format("({0}) {1}", line1.LineIndex, line1.Description)
            End If
        End If
        it.SubItems(ColumnDevice1).Text = device1Desc
        it.SubItems(ColumnLine1).Text = line1Desc
        ' Choose is 1-based and returns Nothing outside 1..5. This mapping therefore relies on the
        ' Direction values being 1 to 5 in this order.
        it.SubItems(ColumnDirection).Text = _
          Choose(link.Direction, "One Way", "Two Way", "One Way Pulse", "One Way Toggle", "One Way With Inversion")
        ' Every activation type other than Always is shown as Constrained.
        it.SubItems(ColumnActivation).Text = If(link.ActivationType = PatchBayLink.ActivationTypeEnum.Always, "Always", "Constrained")

        Dim device2 As DeviceBase = Nothing
        Dim line2 As Line = Nothing
        Dim device2Desc As String = "<Unknown Device>"
        Dim line2Desc As String = "<Unknown Line>"
        ' Find the device
        device2 = (From d As DeviceBase In mConfig.Devices _
                   Where d IsNot Nothing AndAlso d.DeviceReference = link.Device2Reference).FirstOrDefault
        If device2 IsNot Nothing Then
            device2Desc = device2.Description
            Select Case device2.Type
                Case HardwareDeviceTypeEnum.BrSwitcher
                    device2Desc &= String.Format(" {0}", DirectCast(device2, BRSwitcherDevice).SerialNumber)
                Case HardwareDeviceTypeEnum.KMTronic
                    Dim kmTronicDevice = DirectCast(device2, KMTronicDevice)
                    If kmTronicDevice.KMTronicDeviceType = KMTronicDevice.DeviceTypeEnum.LAN Then
                        device2Desc &= String.Format(" {0}", kmTronicDevice.LanIPAddress)
                    Else
                        device2Desc &= String.Format(" {0}", kmTronicDevice.PortName)
                    End If
            End Select
            ' When both devices are found, the status set here replaces the one set for device 1.
            If device2.Availability = DeviceBase.AvailabilityEnum.Enabled Then
                link.Status = PatchBayLink.StatusEnum.OK
            Else
                device2Desc &= " (disabled)"
                link.Status = PatchBayLink.StatusEnum.Invalid
                ' The guard keeps the offset from being added twice: two-way with both devices
                ' disabled goes 1 to 3 for device 1, and stays 3 here.
                If it.ImageIndex < 2 Then it.ImageIndex += 2
            End If
            line2 = (From l As Line In device2.Lines _
                     Where l.LineIndex = link.Line2Reference).FirstOrDefault
            If line2 IsNot Nothing Then
                line2Desc = String.Format("({0}) {1}", line2.LineIndex, line2.Description)
            End If
        End If
        it.SubItems(ColumnDevice2).Text = device2Desc
        it.SubItems(ColumnLine2).Text = line2Desc
        If it.ImageIndex >= 2 Then
            ' This link is disabled
            it.ForeColor = Color.FromArgb(128, 128, 128)
        End If
        ' Edit, Delete and Clear find the model object through this Tag.
        it.Tag = link

    End Sub
    ''' <summary>
    ''' The service callbacks are not acted on; the dialog reads the state when it opens and writes
    ''' it on OK.
    ''' </summary>
    Public Sub HardwareEvents(ByVal ClientKey As String, ByVal Events As List(Of GaldeLio.HardwareServiceCore6.HardwareEvent)) Implements GaldeLio.HardwareServiceCore6.IHardwareCallback.HardwareEvents
    End Sub

    Public Sub ServiceTerminating() Implements GaldeLio.HardwareServiceCore6.IHardwareCallback.ServiceTerminating
    End Sub

    Public Sub HardwareConfigurationChanged(ByVal NewConfig As HardwareConfiguration) Implements GaldeLio.HardwareServiceCore6.IHardwareCallback.HardwareConfigurationChanged
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        EnterMethod()
        Try
            OpenServerConnection()
            ' The whole patch bay is sent, not only the changed links.
            Dim rc As HardwareReturnCodeEnum = mServer.SetPatchBayConfiguration(mPatchBay)
            If rc <> HardwareReturnCodeEnum.OK Then
                BRDebug.ReportError("updating the Patch Bay configuration", New Exception(rc.ToString), False)
            Else
                ' Setting DialogResult closes a form shown as a dialog; on failure it stays open
                ' so the user can try again.
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
            End If
        Catch ex As Exception
            BRDebug.ReportError("updating the Patch Bay configuration", ex, False)
        Finally
            CloseServerConnection()
            ExitMethod()
        End Try

    End Sub

    Private Sub frmPatchBay_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Errors in the width settings are skipped rather than raised, since the column indexes
        ' are hard-coded.
        On Error Resume Next
        lvwLinks.Columns(0).Width = 20
        lvwLinks.Columns(3).Width = 100
        lvwLinks.Columns(4).Width = 80
        Const OddTotal As Integer = 18
        ' The fixed columns take 20+100+80 = 200, plus an allowance of 18; the rest is split
        ' evenly, so a client width of 818 gives four columns of 150.
        Dim colAdjust As Integer = lvwLinks.ClientSize.Width - 200 - OddTotal
        lvwLinks.Columns(1).Width = colAdjust * 0.25
        lvwLinks.Columns(2).Width = colAdjust * 0.25
        lvwLinks.Columns(5).Width = colAdjust * 0.25
        lvwLinks.Columns(6).Width = colAdjust * 0.25
    End Sub

    Private Sub lvwLinks_HandleCreated(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvwLinks.HandleCreated
        EnableDoubleBuffering(lvwLinks, True)
    End Sub

    Private Sub cmdEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEdit.Click

        ' Edit works on the first selected row only.
        If lvwLinks.SelectedItems Is Nothing OrElse lvwLinks.SelectedItems.Count = 0 Then Exit Sub
        Dim lvi = lvwLinks.SelectedItems(0)
        Dim pbl = TryCast(lvi.Tag, PatchBayLink)
        If pbl Is Nothing Then Exit Sub
        ' The link object itself is handed to the dialog, and nothing here copies it, so after OK
        ' the row is redrawn from that same object.
        Using editPblg As New frmPatchBayLink
            editPblg.HardwareConfiguration = mConfig
            editPblg.PatchBay = mPatchBay
            editPblg.PatchBayLink = pbl
            If editPblg.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
                UpdatePatchBayLink(pbl, lvi)
                cmdOK.Enabled = True
            End If
        End Using

    End Sub

    Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelete.Click

        If lvwLinks.SelectedItems Is Nothing OrElse lvwLinks.SelectedItems.Count = 0 Then Exit Sub
        Dim lvi = lvwLinks.SelectedItems(0)
        Dim pbl = TryCast(lvi.Tag, PatchBayLink)
        If pbl Is Nothing Then Exit Sub
        Dim Confirm As String = Environment.NewLine
        Dim dir As String = ""
        Select Case pbl.Direction
            Case PatchBayLink.DirectionEnum.OneWay
                dir = "one-way"
            Case PatchBayLink.DirectionEnum.OneWayPulse
                dir = "one-way pulse"
            Case PatchBayLink.DirectionEnum.OneWayToggle
                dir = "one-way toggle"
            Case PatchBayLink.DirectionEnum.TwoWay
                dir = "two-way"
            Case PatchBayLink.DirectionEnum.OneWayInverted
                dir = "one-way inverted"
        End Select
        ' The message lays out as the direction, then each "device::line" on its own line, with a
        ' blank line around each and "and" between them. dir stays empty for a direction not
        ' listed above.
        If MsgBox(String.Format("Delete {0} link between{1}{2}""{3}::{4}""{5}{6}and{7}{8}""{9}::{10}"" ?", _
                                dir, _
                                Confirm, _
                                Confirm, _
                                lvi.SubItems(ColumnDevice1).Text, _
                                lvi.SubItems(ColumnLine1).Text, _
                                Confirm, _
                                Confirm, _
                                Confirm, _
                                Confirm, _
                                lvi.SubItems(ColumnDevice2).Text, _
                                lvi.SubItems(ColumnLine2).Text), _
                  MsgBoxStyle.YesNo Or MsgBoxStyle.Question, _
                  My.Application.Info.Title) = MsgBoxResult.Yes Then

            ' The index is taken before removal, since lvi.Index no longer applies once the row is
            ' gone.
            Dim idx As Integer = lvi.Index
            mPatchBay.Links.Remove(pbl)
            lvwLinks.Items.Remove(lvi)
            ' This selects the row that moved into the deleted position, or the new last row. With
            ' 3 rows, deleting row 0 selects the old row 1, now at index 0; deleting row 2 selects
            ' index 1. Deleting the only row selects nothing, because a count of 0 is False.
            If idx + 1 >= lvwLinks.Items.Count Then
                If lvwLinks.Items.Count Then lvwLinks.Items(lvwLinks.Items.Count - 1).Selected = True
            Else
                lvwLinks.Items(idx).Selected = True
            End If
            cmdOK.Enabled = True
            lvwLinks.Focus()
        End If

    End Sub

    Private Sub lvwLinks_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lvwLinks.MouseDoubleClick
        ' HitTest keeps a double-click on empty space from opening Edit for a row that is only
        ' selected.
        If lvwLinks.HitTest(e.Location).Item IsNot Nothing Then
            cmdEdit_Click(cmdEdit, System.EventArgs.Empty)
        End If
    End Sub

    Private Sub cmdClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClear.Click
        If lvwLinks.Items.Count = 0 Then Exit Sub
        If MsgBox("Delete all links from the Patch Bay ?", _
                  MsgBoxStyle.YesNo Or MsgBoxStyle.Question, _
                  My.Application.Info.Title) = MsgBoxResult.Yes Then
            ' BeginUpdate and EndUpdate hold off repainting until every row has been removed.
            lvwLinks.BeginUpdate()
            ' A copy of the list is walked, so removing items doesn't skip any.
            For Each lvi In lvwLinks.Items.Cast(Of ListViewItem).ToList()
                Dim pbl = TryCast(lvi.Tag, PatchBayLink)
                ' Rows without a PatchBayLink in their Tag are left in place.
                If pbl Is Nothing Then Continue For
                mPatchBay.Links.Remove(pbl)
                lvwLinks.Items.Remove(lvi)
            Next
            lvwLinks.EndUpdate()
            cmdOK.Enabled = True
        End If
    End Sub

    Private Sub frmPatchBay_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' OK stays disabled until Add, Edit, Delete or Clear changes something.
        cmdOK.Enabled = False
    End Sub

    Private Async Sub frmPatchBay_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' The await lets the form finish painting before QueryHardware blocks the UI thread; in
        ' Windows Forms the code after it resumes on the UI thread.
        Await Task.Delay(250)
        QueryHardware()
    End Sub

End Class
End Namespace
