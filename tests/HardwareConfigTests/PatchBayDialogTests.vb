''' <summary>The patch bay dialog frmPatchBay, its link dialog and the script viewer, against the started server.</summary>
Public Class PatchBayDialogTests

    ''' <summary>
    ''' One device, handle and reference 300, that both ends of every link in these tests point at;
    ''' the link dialog finds it by the text VND.
    ''' </summary>
    Private Const Vnd As String = "<device><deviceType>4</deviceType><deviceHandle>300</deviceHandle><deviceReference>300</deviceReference><description>VND</description><availability>1</availability><additionalParameters /></device>"

    ''' <summary>
    ''' Builds one link from line1 to line2 of device 300, with direction written into the XML as
    ''' the raw number; the second test's 1, 5 and 3 come back as the three direction labels checked
    ''' there.
    ''' </summary>
    Private Shared Function Link(line1 As Integer, line2 As Integer, direction As Integer) As String
        Return $"<link><device1>300</device1><line1>{line1}</line1><device2>300</device2><line2>{line2}</line2><direction>{direction}</direction></link>"
    End Function

    ''' <summary>
    ''' Shows the dialog and returns only once its private mConfig field is filled and lblQuerying
    ''' is hidden, so each test starts from the loaded link list rather than an empty one.
    ''' </summary>
    Private Shared Function Open(ts As TestServer) As frmPatchBay
        PointDialogsAt(ts)
        Dim f As New frmPatchBay
        ' The links are read once the dialog is shown: then its configuration is there.
        Pump(Function() GetType(frmPatchBay).GetField("mConfig", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(f) IsNot Nothing AndAlso
                 Not Find(Of Label)(f, "lblQuerying").Visible, first:=AddressOf f.Show)
        Return f
    End Function

    Private Shared Function Rows(f As Form) As String()()
        Return Find(Of ListView)(f, "lvwLinks").Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems.Cast(Of ListViewItem.ListViewSubItem).Skip(1).Select(Function(s) s.Text).ToArray()).ToArray()
    End Function

    ''' <summary>Picks the item that starts with text in the link dialog's n-th list.</summary>
    Private Shared Sub Choose(d As Form, n As Integer, text As String)
        ' n counts the ComboBoxes in the order All returns them; FillLink uses 0, 1, 3 and 4 and
        ' leaves 2 as it is.
        Dim combo = All(Of ComboBox)(d)(n)
        ' First throws when no item matches, so a missing line fails the test here; the closing
        ' parenthesis that FillLink passes keeps "(1)" from matching "(17) ...".
        combo.SelectedItem = combo.Items.Cast(Of Object).First(Function(i) i.ToString().StartsWith(text))
    End Sub

    ''' <summary>Fills the link dialog: VND line1 to VND line2, one way.</summary>
    Private Shared Sub FillLink(d As Form, line1 As Integer, line2 As Integer)
        Choose(d, 0, "VND")
        Choose(d, 1, $"({line1})")
        Choose(d, 3, "VND")
        Choose(d, 4, $"({line2})")
    End Sub

    ''' <summary>
    ''' With an answer, the click runs under Answering so that the dialog the click opens is handed
    ''' to answer; without one, as for cmdOK, it is a plain click.
    ''' </summary>
    Private Shared Sub Click(f As Form, button As String, Optional answer As Action(Of Form) = Nothing)
        If answer Is Nothing Then
            Find(Of Button)(f, button).PerformClick()
        Else
            Answering(answer, Sub() Find(Of Button)(f, button).PerformClick())
        End If
    End Sub

    <Fact>
    Public Sub AddsEditsViewsDeletesAndSavesLinks()
        Using ts As New TestServer(Vnd)
            Using f = Open(ts)
                ' Two one-way links, 1 to 17 and 2 to 18, are added through the link dialog and
                ' each is confirmed with OK.
                Click(f, "cmdAdd", Sub(d)
                                       FillLink(d, 1, 17)
                                       Press(d, "OK")
                                   End Sub)
                Click(f, "cmdAdd", Sub(d)
                                       FillLink(d, 2, 18)
                                       Press(d, "OK")
                                   End Sub)
                Assert.Equal(2, Rows(f).Length)

                ' cmdEdit edits the selected row, here the first, moving its second end from 17 to
                ' 19.
                Find(Of ListView)(f, "lvwLinks").Items(0).Selected = True
                Dim script As String = Nothing
                Click(f, "cmdEdit", Sub(d)
                                        Choose(d, 4, "(19)")
                                        ' The script viewer is answered from inside the edit
                                        ' dialog: btnCopy puts the script on the clipboard, which
                                        ' is read before the viewer closes.
                                        Answering(Sub(viewer)
                                                      Find(Of Button)(viewer, "btnCopy").PerformClick()
                                                      script = Clipboard.GetText()
                                                      viewer.Close()
                                                  End Sub, Sub() Press(d, "View Script..."))
                                        Press(d, "OK")
                                    End Sub)
                Assert.Contains("Hardware.WriteLine(300, 19, Context.State);", script)
                Assert.Equal({"VND", "(1) Input Line 1", "One Way", "Always", "VND", "(19) Output Line 19"}, Rows(f)(0))

                Find(Of ListView)(f, "lvwLinks").Items(1).Selected = True
                ' Deleting the second row (2 to 18) leaves only the edited link; the confirmation
                ' is answered Yes.
                Click(f, "cmdDelete", Sub(d) Press(d, "Yes"))
                Click(f, "cmdOK")
                Assert.Equal(DialogResult.OK, f.DialogResult)
            End Using
            ' Read back from the server after the dialog is disposed, the configuration holds only
            ' (1, 19), so cmdOK is what saved it.
            Dim saved As PatchBay = Nothing
            Assert.Equal(HardwareReturnCodeEnum.OK, ts.Server.GetPatchBayConfiguration(saved))
            Assert.Equal({(1, 19)}, saved.Links.Select(Function(l) (l.Line1Reference, l.Line2Reference)))
        End Using
    End Sub

    <Fact>
    Public Sub ListsEveryDirectionAndClearsAllLinks()
        Using ts As New TestServer(Vnd, "<patchBay><links>" & Link(1, 17, 1) & Link(2, 18, 5) & Link(3, 19, 3) & "</links></patchBay>")
            Using f = Open(ts)
                ' The directions 1, 5 and 3 of the configured links are listed as these labels, in
                ' link order.
                Assert.Equal({"One Way", "One Way With Inversion", "One Way Pulse"}, Rows(f).Select(Function(r) r(2)))
                Click(f, "cmdClear", Sub(d) Press(d, "Yes"))
                Assert.Empty(Rows(f))
                Click(f, "cmdOK")
            End Using
            Dim saved As PatchBay = Nothing
            ts.Server.GetPatchBayConfiguration(saved)
            Assert.Empty(saved.Links)
        End Using
    End Sub

End Class
