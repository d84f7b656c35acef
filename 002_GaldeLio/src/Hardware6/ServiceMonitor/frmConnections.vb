' Shows a hardware server's state as a tree, with a service node and one node per connected
' client, and lists the log events of the clicked node newest first beside a details panel.
' ShowConnectionInfo asks HardwareConnection for the state object using the admin password,
' rebuilds the tree and restores the earlier selection. It then calls the click handler directly
' so the event list and panels match that selection. The click handler saves the node's tag in
' _selectedNodeKey, which the next refresh uses; refreshes run when the form is shown, on F5 and
' on the Refresh button.
Imports GaldeLio.HardwareServiceCore6

Namespace Hardware6.ServiceMonitor
Public Class frmConnections

    'The connection to the hardware server
    Public Property HardwareConnection As Connection

    'The state object for the current connection
    Dim _state As HardwareServerState

    Private Sub cmdOK_Click(sender As System.Object, e As System.EventArgs) Handles cmdOK.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' F5 reloads the state from the server, the same as the Refresh button.
    ''' </summary>
    Private Sub frmConnections_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        'Permit manual refresh
        If e.KeyCode = Keys.F5 Then
            ShowConnectionInfo()
        End If

    End Sub

    Private Sub frmConnections_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ShowConnectionInfo()
    End Sub

    Private Sub ShowConnectionInfo()

        ' Declared outside the With blocks so that the service node is still in reach as the
        ' fallback selection once the tree is built.
        Dim nodeService As TreeNode = Nothing

        ' If no connection is set or the query returns Nothing, the tree, labels and lists keep
        ' their previous contents.
        If Me.HardwareConnection IsNot Nothing Then
            'Request state information and save it
            _state = Me.HardwareConnection.AdminQueryStateObject(HardwareShared.AdminPassword)

            'Verify we got something
            If _state IsNot Nothing Then

                'Clear the tree
                Me.tvwMain.Nodes.Clear()
                ' Mono's TreeView keeps a cleared node as SelectedNode; the fallback below needs Nothing.
                Me.tvwMain.SelectedNode = Nothing

                'Add top node
                With Me.tvwMain.Nodes.Add("", "Service Log", 2, 2)
                    'Add server node
                    nodeService = .Nodes.Add("", "Service", 4, 4)
                    ' The "SVC" tag marks the service node, while client nodes carry the client
                    ' handle text; the click handler tells the two apart by this tag.
                    nodeService.Tag = "SVC"

                    'Add connected clients
                    With .Nodes.Add("", String.Format("Connections ({0})", _state.Clients.Count), 2, 2)
                        For Each clientState In _state.Clients
                            'Add each connected client below connections folder
                            Dim client As TreeNode = .Nodes.Add("", clientState.TheirConnectionReference, 3, 3)
                            ' The handle text is compared with _selectedNodeKey here and is later
                            ' used to find this client again in _state.Clients.
                            client.Tag = clientState.ClientHandle.ToString
                            ' Restores the previous selection across a refresh by matching the
                            ' client handle.
                            If client.Tag = _selectedNodeKey Then
                                Me.tvwMain.SelectedNode = client
                            End If
                        Next

                    End With


                End With

                'Update status information
                Me.lblServerVersion.Text = _state.ServerVersion.ToString
                Me.lblServerStartTime.Text = _state.StartTime.ToLocalTime.ToString

                'Expand and focus
                Me.tvwMain.ExpandAll()
                ' Falls back to the service node when it was the previous selection or when no
                ' client handle matched. On first show _selectedNodeKey is "", so no client
                ' matches and the service node is chosen.
                If _selectedNodeKey = "SVC" OrElse Me.tvwMain.SelectedNode Is Nothing Then
                    Me.tvwMain.SelectedNode = nodeService
                End If
                Me.tvwMain.Focus()
                ' Assigning SelectedNode raises no NodeMouseClick, so the handler is called
                ' directly to refill the events and panels for the restored node.
                If Me.tvwMain.SelectedNode IsNot Nothing Then
                    'Simulate a click on the selected node
                    Me.tvwMain_NodeMouseClick(Me.tvwMain, New TreeNodeMouseClickEventArgs(Me.tvwMain.SelectedNode, MouseButtons.Left, 0, 0, 0))
                End If

            End If
        End If
    End Sub

    Private Sub cmdRefresh_Click(sender As System.Object, e As System.EventArgs) Handles cmdRefresh.Click
        Me.ShowConnectionInfo()
    End Sub

    Private Sub tvwMain_NodeMouseClick(sender As System.Object, e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvwMain.NodeMouseClick

        If _state IsNot Nothing Then

            'Select objects for either server or client
            Dim pnlActive As Panel = Me.pnlServerInfo
            ' The server panel is the default active panel, and the branches below overwrite this
            ' choice when the node has a tag.
            Dim pnlInactive As Panel = Me.pnlClientInfo

            'Save selection
            _selectedNodeKey = e.Node.Tag

            'Clear info
            Me.lvwEvents.Items.Clear()
            Me.txtItemInfo.Text = ""

            'Fill info from tag
            Dim evList As IEnumerable(Of HardwareServerLogEntry) = Nothing

            ' The "Service Log" and "Connections" folder nodes have no tag, so evList stays
            ' Nothing and the list remains empty.
            If e.Node.Tag IsNot Nothing Then
                If e.Node.Tag = "SVC" Then
                    evList = _state.ServerEvents
                    pnlActive = Me.pnlServerInfo
                    pnlInactive = Me.pnlClientInfo
                Else
                    Dim theConnection = (From nn As ClientConnectionInfo In _state.Clients Where nn.ClientHandle.ToString = e.Node.Tag).FirstOrDefault
                    evList = theConnection.LogEvents
                    pnlActive = Me.pnlClientInfo
                    pnlInactive = Me.pnlServerInfo
                    Me.lblClientReference.Text = theConnection.TheirConnectionReference
                    Me.lblClientConnectTime.Text = theConnection.ConnectTime.ToLocalTime.ToString
                    Me.lblClientLocation.Text = theConnection.IPEndpoint.ToString
                End If
            End If

            If evList IsNot Nothing Then

                'Add each event
                For Each ev In evList.OrderByDescending(Function(c) c.Timestamp)
                    ' The item's own text is left blank. The timestamp and event text go into
                    ' subitems 1 and 2, where the selection handler reads them.
                    Dim lvi As New ListViewItem
                    lvi.SubItems.Add(ev.Timestamp.ToString)
                    lvi.SubItems.Add(ev.EventText)
                    ' The numeric value of the status picks the row's icon from the list view's
                    ' image list.
                    lvi.ImageIndex = Int(ev.Status)
                    Me.lvwEvents.Items.Add(lvi)
                Next

            End If

            'Show selection
            pnlInactive.Visible = False
            pnlActive.Visible = True
            ' The labels on the active panel are shown only when an event list was found, which
            ' hides them for folder nodes.
            Dim hasEvents As Boolean = evList IsNot Nothing
            For Each lbl As Label In pnlActive.Controls.OfType(Of Label)
                lbl.Visible = hasEvents
            Next

        End If
    End Sub

    Private Sub frmConnections_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        Me.pnlServerInfo.Left = Me.lvwEvents.Left
        Me.pnlServerInfo.Width = Me.lvwEvents.Width
        Me.pnlServerInfo.Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top
        Me.pnlClientInfo.Left = Me.lvwEvents.Left
        Me.pnlClientInfo.Width = Me.lvwEvents.Width
        Me.pnlClientInfo.Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top
        ' The last column fills the width left over by the first two columns, less a fixed 21
        ' pixels.
        Me.lvwEvents.Columns(2).Width = Me.lvwEvents.ClientRectangle.Width - Me.lvwEvents.Columns(0).Width - Me.lvwEvents.Columns(1).Width - 21
    End Sub

    Private Sub lvwEvents_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles lvwEvents.SelectedIndexChanged
        If Me.lvwEvents.SelectedItems Is Nothing OrElse Me.lvwEvents.SelectedItems.Count = 0 Then
            Me.txtItemInfo.Text = ""
        Else
            ' Subitem 2 holds the event text written in the fill loop, and its full text is copied
            ' into the info box.
            Me.txtItemInfo.Text = Me.lvwEvents.SelectedItems(0).SubItems(2).Text
        End If
    End Sub

    'Selected node key
    Private _selectedNodeKey As String = ""
End Class
End Namespace
