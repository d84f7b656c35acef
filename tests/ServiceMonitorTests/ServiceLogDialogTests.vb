Imports System.Reflection

''' <summary>The service log dialog frmConnections, opened against the started server.</summary>
Public Class ServiceLogDialogTests

    ''' <summary>
    ''' Device 301 with two lines, indices 1 and 2, named "In 1" and "In 2"; the event texts
    ''' asserted below are built from these descriptions and the device description VND.
    ''' </summary>
    Private Const Vnd As String = "<device><deviceType>4</deviceType><deviceHandle>-1</deviceHandle><deviceReference>301</deviceReference><description>VND</description><availability>1</availability><additionalParameters /><hardwareLines>" &
        "<hardwareLine><lineIndex>1</lineIndex><lineType>1</lineType><description>In 1</description></hardwareLine>" &
        "<hardwareLine><lineIndex>2</lineIndex><lineType>1</lineType><description>In 2</description></hardwareLine></hardwareLines></device>"

    ''' <summary>Shows the dialog for the connection and waits until it has filled its tree.</summary>
    Private Shared Function Open(c As Connection) As frmConnections
        Dim f As New frmConnections With {.HardwareConnection = c}
        f.Show()
        ' The caller indexes Nodes(0) straight away, so Open only returns once pumping messages
        ' has produced a root node.
        Pump(Function() Tree(f).Nodes.Count > 0)
        Return f
    End Function

    Private Shared Sub Pump(condition As Func(Of Boolean))
        ' Each poll runs DoEvents before checking the condition, so the form can handle its queued
        ' messages. A False from WaitFor fails the test rather than letting it carry on.
        Assert.True(TestServer.WaitFor(Function()
                                           Application.DoEvents()
                                           Return condition()
                                       End Function))
    End Sub

    Private Shared Function Find(Of T As Control)(f As Form, name As String) As T
        ' Searches nested controls too; Single throws unless exactly one control has that name.
        Return CType(f.Controls.Find(name, True).Single(), T)
    End Function

    Private Shared Function Tree(f As Form) As TreeView
        Return Find(Of TreeView)(f, "tvwMain")
    End Function

    ''' <summary>The client nodes below "Connections (n)".</summary>
    Private Shared Function Clients(f As Form) As TreeNode()
        ' Nodes(0) is the root and Nodes(1) its second child, after "Service", as the first test
        ' asserts.
        Return Tree(f).Nodes(0).Nodes(1).Nodes.Cast(Of TreeNode).ToArray()
    End Function

    ''' <summary>Clicks a node the way the tree raises NodeMouseClick; returns the listed event texts.</summary>
    Private Shared Function Click(f As Form, node As TreeNode) As String()
        Dim tvw = Tree(f)
        ' OnNodeMouseClick is protected, so reflection raises the tree's own NodeMouseClick
        ' handling without real mouse input.
        tvw.GetType().GetMethod("OnNodeMouseClick", BindingFlags.Instance Or BindingFlags.NonPublic).
            Invoke(tvw, {New TreeNodeMouseClickEventArgs(node, MouseButtons.Left, 1, 0, 0)})
        ' The event text is the third column, SubItems(2), of each row the click filled.
        Return Find(Of ListView)(f, "lvwEvents").Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(2).Text).ToArray()
    End Function

    ''' <summary>
    ''' F5 in the focused tree: its key message goes through the form's key preview, as the message
    ''' loop hands it on.
    ''' </summary>
    Private Shared Sub PressF5(f As Form)
        Dim tvw = Tree(f)
        ' A real F5 only reaches the tree while it has focus, so the test checks this before
        ' sending the message.
        Assert.True(tvw.Focused)
        ' A key-down message for F5, addressed to the tree's handle.
        Dim m = Message.Create(tvw.Handle, &H100, New IntPtr(Keys.F5), IntPtr.Zero)
        GetType(Control).GetMethod("ProcessKeyMessage", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(tvw, {m})
    End Sub

    <Fact>
    Public Sub ListsClientsShowsTheClickedClientsEventsAndRefreshesOnF5()
        Using ts As New TestServer(Vnd)
            Dim a = ts.Connect("Client A")
            Dim b = ts.Connect("Client B")
            Assert.Equal(HardwareReturnCodeEnum.OK, a.Subscribe(301, 1))
            Assert.Equal(HardwareReturnCodeEnum.OK, b.Subscribe(301, 2))
            Using f = Open(a)
                Assert.Equal({"Service", "Connections (2)"}, Tree(f).Nodes(0).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
                ' The client nodes are sorted first, so the test does not depend on their order in
                ' the tree.
                Assert.Equal({"Client A", "Client B"}, Clients(f).Select(Function(n) n.Text).OrderBy(Function(s) s))
                Assert.Equal(ts.Server.GetVersion().ToString, Find(Of Label)(f, "lblServerVersion").Text)

                Dim nodeB = Clients(f).Single(Function(n) n.Text = "Client B")
                Assert.Equal({"Subscribed to Line In 2 on device VND"}, Click(f, nodeB))
                Assert.Equal("Client B", Find(Of Label)(f, "lblClientReference").Text)

                ' Client C connects after the tree was filled, so it only appears after the F5
                ' refresh.
                ts.Connect("Client C")
                PressF5(f)
                ' Pumping waits until the refreshed tree shows all three clients.
                Pump(Function() Clients(f).Length = 3)
                Assert.Equal("Connections (3)", Tree(f).Nodes(0).Nodes(1).Text)
                ' The refresh keeps the clicked client selected and its events listed.
                Assert.Equal("Client B", Tree(f).SelectedNode.Text)
                Assert.Equal({"Subscribed to Line In 2 on device VND"}, Find(Of ListView)(f, "lvwEvents").Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(2).Text))

                ' When the clicked client has gone, the refresh falls back to the service node.
                b.Disconnect()
                PressF5(f)
                ' After B disconnects, clients A and C remain.
                Assert.Equal("Connections (2)", Tree(f).Nodes(0).Nodes(1).Text)
                Assert.Equal("Service", Tree(f).SelectedNode.Text)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ClientsThatShareAReferenceShowTheirOwnEvents()
        Using ts As New TestServer(Vnd)
            Dim a = ts.Connect("Shared")
            Assert.Equal(HardwareReturnCodeEnum.OK, a.Subscribe(301, 1))
            ' An HTTP client from another address with the same reference.
            Assert.Equal(HardwareReturnCodeEnum.OK, ts.Server.RegisterHttp("{ECECA602-9DAB-46F8-8E46-62B24AF38E18}", "Shared", "", "127.0.0.2").Result)
            Using f = Open(a)
                Dim nodes = Clients(f)
                ' Both connections use the reference "Shared", and the tree lists them as two
                ' separate nodes.
                Assert.Equal({"Shared", "Shared"}, nodes.Select(Function(n) n.Text))
                ' Clicks each node in turn and records its event list together with the location
                ' label shown for it.
                Dim events = nodes.Select(Function(n) (Click(f, n), Find(Of Label)(f, "lblClientLocation").Text)).ToList()
                Assert.Contains(events, Function(e) e.Item1.SequenceEqual({"Subscribed to Line In 1 on device VND"}) AndAlso e.Item2.StartsWith("127.0.0.1:"))
                Assert.Contains(events, Function(e) e.Item1.Length = 0 AndAlso e.Item2 = "127.0.0.2:0")
            End Using
        End Using
    End Sub

End Class
