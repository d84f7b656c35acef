''' <summary>The configuration dialog frmConfiguration against the started server.</summary>
Public Class ConfigurationDialogTests

    ''' <summary>
    ''' Builds one device element for the server's starting configuration. The reference number
    ''' fills both deviceHandle and deviceReference, and the device is written with availability 1
    ''' and no additional parameters.
    ''' </summary>
    Private Shared Function DeviceXml(type As Integer, reference As Integer, description As String) As String
        Return $"<device><deviceType>{type}</deviceType><deviceHandle>{reference}</deviceHandle><deviceReference>{reference}</deviceReference><description>{description}</description><availability>1</availability><additionalParameters /></device>"
    End Function

    ''' <summary>
    ''' This is the single seeded device most tests start the server with. Tests then pick it in the
    ''' tree by its description, "VND".
    ''' </summary>
    Private Shared ReadOnly Vnd As String = DeviceXml(4, 300, "VND")

    ''' <summary>
    ''' The profile must point at ts before the form is constructed, because the dialogs read the
    ''' server's port from that file. Show runs as Pump's first action, so it happens under the
    ''' timer that closes stray dialogs. The wait ends once the tree has a node and cmdRefresh is
    ''' enabled, which the tests take as the configuration having loaded.
    ''' </summary>
    Private Shared Function Open(ts As TestServer) As frmConfiguration
        PointDialogsAt(ts)
        Dim f As New frmConfiguration
        Pump(Function() Tree(f).Nodes.Count > 0 AndAlso Find(Of Button)(f, "cmdRefresh").Enabled, first:=AddressOf f.Show)
        Return f
    End Function

    Private Shared Function Tree(f As Form) As TreeView
        Return Find(Of TreeView)(f, "tvwHardware")
    End Function

    Private Shared Function Grid(f As Form) As DataGridView
        Return Find(Of DataGridView)(f, "grdMain")
    End Function

    ''' <summary>
    ''' Flattens exactly two levels under the first root node: each child of the root is treated as
    ''' a group, and the group's children are the device nodes. Nodes at any other depth are not
    ''' returned.
    ''' </summary>
    Private Shared Function DeviceNodes(f As Form) As List(Of TreeNode)
        Return Tree(f).Nodes(0).Nodes.Cast(Of TreeNode).SelectMany(Function(g) g.Nodes.Cast(Of TreeNode)).ToList()
    End Function

    ''' <summary>
    ''' Matching is by prefix, so "VND" would also match "VND B", and First takes whichever comes
    ''' earlier in tree order. If nothing matches, First throws and the test fails.
    ''' </summary>
    Private Shared Function SelectDevice(f As Form, description As String) As TreeNode
        Dim node = DeviceNodes(f).First(Function(n) n.Text.StartsWith(description))
        Tree(f).SelectedNode = node
        Return node
    End Function

    ''' <summary>Types a line's description into the grid, as the in-place editor does.</summary>
    Private Shared Sub RenameLine(f As frmConfiguration, row As Integer, text As String)
        ' Writing the cell directly skips the in-place editor's handlers, so the form's edited
        ' flag is raised here by hand, as the editor would raise it.
        Grid(f).Rows(row).Cells(4).Value = text
        f.BeenEdited = True
    End Sub

    ''' <summary>
    ''' Calls the tree's MouseDown handler by reflection with a right-button event two pixels inside
    ''' the node's bounds, so the point lands on that node. The context-menu item clicked next then
    ''' acts on this node.
    ''' </summary>
    Private Shared Sub RightClick(f As Form, node As TreeNode)
        Dim b = node.Bounds
        Run(f, "tvwHardware_MouseDown", Tree(f), New MouseEventArgs(MouseButtons.Right, 1, b.X + 2, b.Y + 2, 0))
    End Sub

    <Fact>
    Public Sub SavesAnAddedDeviceARenamedLineAndALineScriptForTheNextStart()
        Using ts As New TestServer(Vnd)
            Using f = Open(ts)
                SelectDevice(f, "VND")
                RenameLine(f, 0, "Renamed")
                ' Clicking cell (9, 0) opens the script editor for row 0. The answer fills its
                ' text box and presses OK; Single() fails if the editor ever shows more than one
                ' text box.
                Answering(Sub(editor)
                              All(Of TextBox)(editor).Single().Text = "Hardware.WriteLine(300, 17, HardwareLineStateEnum.Set);"
                              Press(editor, "OK")
                          End Sub, Sub() Run(f, "grdMain_CellContentClick", Grid(f), New DataGridViewCellEventArgs(9, 0)))

                ' The added device is expected to be named with the next number and to become the
                ' selected node. Its listen port comes from FreePort so the value does not clash
                ' with a port already in use.
                Member(Of ToolStripMenuItem)(f, "mnuAddNetworkDevice").PerformClick()
                Assert.Equal("Virtual Network Device 2", Tree(f).SelectedNode.Text)
                Find(Of TextBox)(f, "txtListenTCPPort").Text = TestServer.FreePort().ToString()
                Member(Of ToolStripMenuItem)(f, "mnuAddSendAEQGPODevice").PerformClick()
                Find(Of TextBox)(f, "txtAeqGpoIpAddress").Text = "127.0.0.1"
                ' Pressing OK raises a question box, which is answered Yes before the dialog
                ' result is checked.
                Answering(Sub(d) Press(d, "Yes"), Sub() Find(Of Button)(f, "cmdOK").PerformClick())
                Assert.Equal(DialogResult.OK, f.DialogResult)
            End Using

            ' The test server is stopped and a new HardwareServer is started, so the queries below
            ' read what was written to disk rather than what the running server held in memory.
            ts.Server.StopServer()
            Using restarted As New HardwareServer()
                Assert.True(restarted.StartServer("test"))
                Dim config = ts.Connect().QueryHardware3()
                ' The new network device is expected at reference 301, next after the seeded 300,
                ' and the GPO device at reference 900.
                Dim added = config.Devices.Single(Function(d) d.DeviceReference = 301)
                Assert.Equal(("Virtual Network Device 2", DeviceBase.AvailabilityEnum.Enabled), (added.Description, added.Availability))
                Assert.Equal("127.0.0.1", DirectCast(config.Devices.Single(Function(d) d.DeviceReference = 900), SendAEQVirtualGPI).IPAddress)
                Dim line1 = config.Devices.Single(Function(d) d.DeviceReference = 300).Lines(0)
                Assert.Equal(("Renamed", "Hardware.WriteLine(300, 17, HardwareLineStateEnum.Set);"), (line1.Description, line1.Script))
                restarted.StopServer()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Goes to the file's folder in the file dialog, types the file's name and presses the button.
    ''' The dialog opens in the folder it last used (or the desktop), and refuses any name while
    ''' that folder is gone; it reads a folder on a thread of its own, which ends before it closes.
    ''' </summary>
    Private Shared Sub ChooseFile(d As Form, file As String, button As String)
        Dim view = All(Of ListView)(d).Single()
        ' ChangeDirectory is a non-public method of the dialog's list view. It is called with a
        ' null first argument and the target folder.
        view.GetType().GetMethod("ChangeDirectory", {GetType(Object), GetType(String)}).Invoke(view, {Nothing, Path.GetDirectoryName(file)})
        Dim flags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
        Dim folders = view.GetType().GetField("vfs", flags).GetValue(view)
        ' The loop waits until the folder-reading worker thread has ended. A missing thread counts
        ' as ended, through If(..., False).
        Pump(Function() Not If(CType(folders.GetType().GetField("worker", flags).GetValue(folders), Threading.Thread)?.IsAlive, False))
        ' The file-name box is taken to be the second combo box in layout order.
        All(Of ComboBox)(d)(1).Text = Path.GetFileName(file)
        Press(d, button)
    End Sub

    <Fact>
    Public Sub PresetSavedFromADeviceLoadsBackIntoIt()
        ' A fresh GUID name keeps separate runs from sharing a preset file.
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".hwp")
        Using ts As New TestServer(Vnd), f = Open(ts)
            SelectDevice(f, "VND")
            RenameLine(f, 0, "Preset name")
            Answering(Sub(d) ChooseFile(d, file, "Save"), Sub() Find(Of Button)(f, "cmdSavePreset").PerformClick())
            Assert.True(IO.File.Exists(file))
            RenameLine(f, 0, "Other name")
            ' The expected names come from the saved preset, not from the "Other name" edit made
            ' after saving. Row 1 keeps its default name.
            Answering(Sub(d) ChooseFile(d, file, "Open"), Sub() Find(Of Button)(f, "cmdLoadPreset").PerformClick())
            Assert.Equal({"Preset name", "Input Line 2"}, {Grid(f).Rows(0).Cells(4).Value, Grid(f).Rows(1).Cells(4).Value})
        End Using
    End Sub

    <Fact>
    Public Sub SavesTheEditsOfADeviceAfterAPresetOfAnotherTypeIsRefused()
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".hwp")
        ' The preset declares deviceType XKeys, which differs from the selected device's type. The
        ' test then checks that edits made after the load attempt still reach the server.
        IO.File.WriteAllText(file, "<galdeLio.HardwareService6><devicePreset deviceType=""XKeys"" /></galdeLio.HardwareService6>")
        Using ts As New TestServer(Vnd), f = Open(ts)
            SelectDevice(f, "VND")
            Answering(Sub(d) ChooseFile(d, file, "Open"), Sub() Find(Of Button)(f, "cmdLoadPreset").PerformClick())
            Find(Of TextBox)(f, "txtDeviceDesc").Text = "After Refusal"
            RenameLine(f, 0, "Edited Line")
            Answering(Sub(d) Press(d, "Yes"), Sub() Find(Of Button)(f, "cmdOK").PerformClick())
            Dim saved = ts.Connect().QueryHardware3().Devices.Single(Function(d) d.DeviceReference = 300)
            Assert.Equal(("After Refusal", "Edited Line"), (saved.Description, saved.Lines(0).Description))
        End Using
    End Sub

    ''' <summary>Types into a line's description editor and ends it with the key.</summary>
    Private Shared Sub EditLine(f As frmConfiguration, row As Integer, text As String, key As Keys)
        ' The current cell is set first, so the click handler opens the editor on that row's
        ' description. DoEvents lets work posted by the KeyUp handler run before the caller reads
        ' the grid.
        Grid(f).CurrentCell = Grid(f).Rows(row).Cells(4)
        Run(f, "grdMain_CellMouseClick", Grid(f), New DataGridViewCellMouseEventArgs(4, row, 1, 1, New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0)))
        Find(Of TextBox)(f, "txtEdit").Text = text
        Run(f, "txtEdit_KeyUp", Find(Of TextBox)(f, "txtEdit"), New KeyEventArgs(key))
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub RenamesALineWithEnterAndKeepsItsNameWithEscape()
        Using ts As New TestServer(Vnd), f = Open(ts)
            SelectDevice(f, "VND")
            EditLine(f, 0, "Mic Live", Keys.Enter)
            EditLine(f, 1, "Not Wanted", Keys.Escape)
            Assert.Equal({"Mic Live", "Input Line 2"}, {Grid(f).Rows(0).Cells(4).Value, Grid(f).Rows(1).Cells(4).Value})
        End Using
    End Sub

    ''' <summary>Presses the Active Low column on one row and releases it on another.</summary>
    Private Shared Sub DragActiveLow(f As frmConfiguration, pressRow As Integer, releaseRow As Integer)
        ' Both events use column 3 with the same left-button mouse arguments; only the row differs
        ' between press and release.
        Dim mouse = New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0)
        Run(f, "grdMain_CellMouseDown", Grid(f), New DataGridViewCellMouseEventArgs(3, pressRow, 1, 1, mouse))
        Run(f, "grdMain_CellMouseUp", Grid(f), New DataGridViewCellMouseEventArgs(3, releaseRow, 1, 1, mouse))
    End Sub

    <Fact>
    Public Sub SetsActiveLowOnTheDraggedRowsAndIgnoresAPressOnTheHeader()
        Using ts As New TestServer(Vnd), f = Open(ts)
            SelectDevice(f, "VND")
            DragActiveLow(f, 0, 2)
            ' A press on row -1 (the header row) followed by a release on row 0 must change
            ' nothing. Rows 0 to 2 from the first drag read "Y", and row 3 stays blank; the & ""
            ' turns an empty cell's Nothing into "".
            DragActiveLow(f, -1, 0)
            Assert.Equal({"Y", "Y", "Y", ""}, Enumerable.Range(0, 4).Select(Function(i) Grid(f).Rows(i).Cells(3).Value & ""))
        End Using
    End Sub

    <Fact>
    Public Sub KeepsTheDevicesEditsAcrossTheTimesDialogAndTheEnableBox()
        Using ts As New TestServer(Vnd), f = Open(ts)
            SelectDevice(f, "VND")
            Find(Of TextBox)(f, "txtDeviceDesc").Text = "Studio VND"
            RenameLine(f, 0, "Mic Live")
            ' Appending indices with no description cell selected keeps the form marked edited.
            Grid(f).ClearSelection()
            ' With no description cell selected, appending indices must leave BeenEdited set.
            Member(Of ToolStripMenuItem)(f, "mnuAppendLineIndices").PerformClick()
            Assert.True(f.BeenEdited)
            Find(Of TextBox)(f, "txtLineOnExpression").Text = "GO {0}"
            ' Clicking cell (5, 0) opens a dialog, which is closed with OK.
            Answering(Sub(d) Press(d, "OK"), Sub() Run(f, "grdMain_CellContentClick", Grid(f), New DataGridViewCellEventArgs(5, 0)))
            ' Turning the enable box off and on again must not wipe the description, line name or
            ' expression typed earlier.
            Find(Of CheckBox)(f, "chkEnabled").Checked = False
            Find(Of CheckBox)(f, "chkEnabled").Checked = True
            Assert.Equal({"Studio VND", "Mic Live", "GO {0}"}, {Find(Of TextBox)(f, "txtDeviceDesc").Text, Grid(f).Rows(0).Cells(4).Value, Find(Of TextBox)(f, "txtLineOnExpression").Text})
        End Using
    End Sub

    <Fact>
    Public Sub SavesAKMTronicBoardSwitchedToUdpWithItsSourcePortLeftBlank()
        Using ts As New TestServer(DeviceXml(6, 500, "Relays")), f = Open(ts)
            SelectDevice(f, "Relays")
            Find(Of RadioButton)(f, "optKMUDP").PerformClick()
            Find(Of TextBox)(f, "txtKMUDPaddress").Text = "127.0.0.1"
            ' The source port is left empty. The assertion expects the board to be saved as LAN
            ' with source port 0.
            Find(Of TextBox)(f, "txtKMUDPSourcePort").Text = ""
            Answering(Sub(d) Press(d, "Yes"), Sub() Find(Of Button)(f, "cmdOK").PerformClick())
            Dim saved = DirectCast(ts.Connect().QueryHardware3().Devices.Single(Function(d) d.DeviceReference = 500), KMTronicDevice)
            Assert.Equal((KMTronicDevice.DeviceTypeEnum.LAN, 0), (saved.KMTronicDeviceType, saved.LanUdpSourcePort))
        End Using
    End Sub

    <Fact>
    Public Sub ShowsLiveLineStates()
        Using ts As New TestServer(Vnd), f = Open(ts)
            SelectDevice(f, "VND")
            Assert.Equal(HardwareReturnCodeEnum.OK, ts.Connect().SetHardwareLine(300, 17, HardwareLineStateEnum.Set, TimeSpan.Zero))
            Pump(Function() Grid(f).Rows(16).Cells(0).Style.BackColor = Drawing.Color.LimeGreen)
        End Using
    End Sub

    <Fact>
    Public Sub RemovesTheRightClickedDeviceAndAMissingDevicesConfiguration()
        ' No X-keys unit is attached while the server starts, so the saved one is missing.
        Dim units = PIEHidDotNet.PIEDevice.Attached.ToList()
        ' The attached-unit list is copied and then emptied, so the server starts with no unit
        ' present and the saved type-10 device is shown as missing.
        PIEHidDotNet.PIEDevice.Attached.Clear()
        Try
            Using ts As New TestServer(Vnd & DeviceXml(4, 301, "VND B") & DeviceXml(10, 1000, "Keys")), f = Open(ts)
                Assert.Contains(DeviceNodes(f), Function(n) n.Text = "Keys (Missing)")
                SelectDevice(f, "VND")
                RightClick(f, DeviceNodes(f).First(Function(n) n.Text = "VND B"))
                ' mnuRemoveDevice is used for a present device, while mnuDeleteDevice is used
                ' below for the missing device's saved configuration.
                Answering(Sub(d) Press(d, "Yes"), Sub() Member(Of ToolStripMenuItem)(f, "mnuRemoveDevice").PerformClick())
                RightClick(f, DeviceNodes(f).First(Function(n) n.Text = "Keys (Missing)"))
                Answering(Sub(d) Press(d, "Yes"), Sub() Member(Of ToolStripMenuItem)(f, "mnuDeleteDevice").PerformClick())
                ' Filtering to names starting with "VND" or "Keys" must leave only "VND". This
                ' shows both removals took effect and the selected device stayed.
                Assert.Equal({"VND"}, DeviceNodes(f).Select(Function(n) n.Text).Where(Function(t) t.StartsWith("VND") OrElse t.StartsWith("Keys")))
            End Using
        Finally
            ' The unit list is restored in Finally, so later tests see the original attached units
            ' even if this test fails.
            PIEHidDotNet.PIEDevice.Attached.AddRange(units)
        End Try
    End Sub

End Class
