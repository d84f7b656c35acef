Namespace Hardware6.HardwareConfig
    ''' <summary>
    ''' Adds or edits one patch bay link: both ends (device and line), the direction, and activation
    ''' always or constrained by a device's line. OK checks the link and writes it into PatchBayLink;
    ''' View Script shows the script the link makes.
    ''' </summary>
    Public Class frmPatchBayLink
        Inherits Form

        ''' <summary>
        ''' HardwareConfiguration and PatchBayLink must be set before the dialog is shown, because
        ''' OnLoad reads both without checking for Nothing.
        ''' </summary>
        Public Property HardwareConfiguration As HardwareConfiguration
        Public Property PatchBay As PatchBay
        ''' <summary>
        ''' OK writes the chosen values into this object in place. IsNew only chooses the window
        ''' title.
        ''' </summary>
        Public Property PatchBayLink As PatchBayLink
        Public Property IsNew As Boolean

        ''' <summary>
        ''' The three device combos are WithEvents, so selecting a device refills the matching line
        ''' combo through ShowLines.
        ''' </summary>
        Private WithEvents cboDevice1 As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 260}
        Private ReadOnly cboLine1 As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 260}
        Private ReadOnly cboDirection As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 260}
        Private WithEvents cboDevice2 As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 260}
        Private ReadOnly cboLine2 As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 260}
        Private WithEvents chkConstrained As New CheckBox With {.Text = "Only when this line is set:", .AutoSize = True}
        Private WithEvents cboActivationDevice As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 260}
        Private ReadOnly cboActivationLine As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 260}
        Private WithEvents cmdViewScript As New Button With {.Text = "View Script...", .AutoSize = True}
        ''' <summary>
        ''' Unlike Cancel, OK has no DialogResult. The dialog therefore stays open when ReadLink
        ''' throws, and cmdOK_Click sets the result only after both reads succeed.
        ''' </summary>
        Private WithEvents cmdOK As New Button With {.Text = "OK"}
        Private ReadOnly cmdCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}

        Public Sub New()
            Dim grid As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .AutoSize = True, .Padding = New Padding(8)}
            ' Casting the first control to Control makes every tuple (String, Control), so combos
            ' and the checkbox fit one array. Each pair fills one row of the two-column grid, and
            ' the checkbox row gets an empty label.
            For Each row In {("Device 1", CType(cboDevice1, Control)), ("Line 1", cboLine1), ("Direction", cboDirection),
                             ("Device 2", cboDevice2), ("Line 2", cboLine2), ("", chkConstrained),
                             ("Activation device", cboActivationDevice), ("Activation line", cboActivationLine)}
                grid.Controls.Add(New Label With {.Text = row.Item1, .AutoSize = True, .Anchor = AnchorStyles.Left})
                grid.Controls.Add(row.Item2)
            Next
            LayOutDialog(Me, {grid}, {cmdCancel, cmdOK, cmdViewScript}, cmdOK, cmdCancel, New Size(420, 300))
            ' The combo holds the enum values themselves, so OnLoad can select
            ' PatchBayLink.Direction directly and ReadLink can cast SelectedItem back.
            For Each d As PatchBayLink.DirectionEnum In [Enum].GetValues(GetType(PatchBayLink.DirectionEnum))
                cboDirection.Items.Add(d)
            Next
        End Sub

        ''' <summary>A device or line in a list, shown by its description.</summary>
        Private Class Item
            ''' <summary>
            ''' Holds either a DeviceBase or a Line. Pick and Selected tell them apart by type.
            ''' </summary>
            Public Property Value As Object
            Public Property Caption As String
            ''' <summary>
            ''' The ComboBox shows whatever ToString returns.
            ''' </summary>
            Public Overrides Function ToString() As String
                Return Caption
            End Function
        End Class

        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            Text = If(IsNew, "Add Patch Bay Link", "Edit Patch Bay Link")
            ' Only enabled devices can be linked, as in the WPF window.
            Dim devices = HardwareConfiguration.Devices.Where(Function(d) d IsNot Nothing AndAlso d.Availability = DeviceBase.AvailabilityEnum.Enabled).ToList
            For Each combo In {cboDevice1, cboDevice2, cboActivationDevice}
                ' The Select runs once per combo, so each device combo gets its own Item objects
                ' over the same device list.
                combo.Items.AddRange(devices.Select(Function(d) New Item With {.Value = d, .Caption = $"{d.Description} ({d.DeviceReference})"}).ToArray)
            Next
            ' Order matters here. Picking a device raises SelectedIndexChanged, which fills the
            ' line combo. Only then can the following Pick find the line, so picking a line before
            ' its device would search an empty list.
            Pick(cboDevice1, PatchBayLink.Device1Reference)
            Pick(cboLine1, PatchBayLink.Line1Reference)
            Pick(cboDevice2, PatchBayLink.Device2Reference)
            Pick(cboLine2, PatchBayLink.Line2Reference)
            ' A reference no device has leaves the combo unselected. This includes the -1 that
            ' ReadLink stores for Always activation.
            Pick(cboActivationDevice, PatchBayLink.ActivationDeviceIndex)
            Pick(cboActivationLine, PatchBayLink.ActivationLineNumber)
            cboDirection.SelectedItem = PatchBayLink.Direction
            chkConstrained.Checked = PatchBayLink.ActivationType = PatchBayLink.ActivationTypeEnum.Constrained
            ' Called directly because setting Checked to the value it already has raises no
            ' CheckedChanged. Without this call, the activation combos would keep their default
            ' enabled state.
            chkConstrained_CheckedChanged(chkConstrained, EventArgs.Empty)
        End Sub

        ''' <summary>Selects the device with that reference, or the line with that index.</summary>
        Private Shared Sub Pick(combo As ComboBox, reference As Integer)
            ' For Each casts every entry to Item, so the combo must hold only Item objects.
            For Each it As Item In combo.Items
                Dim d = TryCast(it.Value, DeviceBase)
                ' Device items match on DeviceReference and line items on LineIndex. Every match
                ' sets SelectedItem, so if two entries share a value, the last one wins.
                If If(d IsNot Nothing, d.DeviceReference, DirectCast(it.Value, Line).LineIndex) = reference Then combo.SelectedItem = it
            Next
        End Sub

        Private Shared Sub ShowLines(device As ComboBox, lines As ComboBox)
            ' Clearing first means a device change always drops the previous line choice. With no
            ' device selected, the line list stays empty.
            lines.Items.Clear()
            Dim d = TryCast(TryCast(device.SelectedItem, Item)?.Value, DeviceBase)
            If d Is Nothing Then Exit Sub
            lines.Items.AddRange(d.Lines.Select(Function(l) New Item With {.Value = l, .Caption = $"({l.LineIndex}) {l.Description} [{l.LineType}]"}).ToArray)
        End Sub

        Private Sub cboDevice1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboDevice1.SelectedIndexChanged
            ShowLines(cboDevice1, cboLine1)
        End Sub

        Private Sub cboDevice2_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboDevice2.SelectedIndexChanged
            ShowLines(cboDevice2, cboLine2)
        End Sub

        Private Sub cboActivationDevice_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboActivationDevice.SelectedIndexChanged
            ShowLines(cboActivationDevice, cboActivationLine)
        End Sub

        Private Sub chkConstrained_CheckedChanged(sender As Object, e As EventArgs) Handles chkConstrained.CheckedChanged
            cboActivationDevice.Enabled = chkConstrained.Checked
            cboActivationLine.Enabled = chkConstrained.Checked
        End Sub

        Private Shared Function Selected(Of T As Class)(combo As ComboBox) As T
            ' Returns Nothing when nothing is selected or the value is not a T.
            Return TryCast(TryCast(combo.SelectedItem, Item)?.Value, T)
        End Function

        ''' <summary>
        ''' Writes the chosen values into target, after the checks of the WPF window and the server's
        ''' own rule (PatchBayLink.IsValid); throws with the reason when the link can't be made.
        ''' </summary>
        Private Sub ReadLink(target As PatchBayLink)
            Dim device1 = Selected(Of DeviceBase)(cboDevice1), line1 = Selected(Of Line)(cboLine1)
            Dim device2 = Selected(Of DeviceBase)(cboDevice2), line2 = Selected(Of Line)(cboLine2)
            Dim actDevice = Selected(Of DeviceBase)(cboActivationDevice), actLine = Selected(Of Line)(cboActivationLine)
            ' The checks run in order, and only the first failure's message reaches the user.
            If device1 Is Nothing Then Throw New Exception("Select Device 1.")
            If line1 Is Nothing Then Throw New Exception("Select Line 1.")
            If device2 Is Nothing Then Throw New Exception("Select Device 2.")
            If line2 Is Nothing Then Throw New Exception("Select Line 2.")
            If chkConstrained.Checked Then
                If actDevice Is Nothing Then Throw New Exception("Constrained activation needs an activation device.")
                If actLine Is Nothing Then Throw New Exception("Constrained activation needs an activation line.")
                ' Devices and lines are compared by object identity, not by reference numbers.
                If (actDevice Is device1 AndAlso actLine Is line1) OrElse (actDevice Is device2 AndAlso actLine Is line2) Then Throw New Exception("A link cannot be constrained by one of its own lines.")
            End If
            If device1 Is device2 AndAlso line1 Is line2 Then Throw New Exception("A line cannot be patched to itself.")
            ' Fields are written only after all selection checks pass, but before IsValid runs.
            target.Device1Reference = device1.DeviceReference
            target.Line1Reference = line1.LineIndex
            target.Device2Reference = device2.DeviceReference
            target.Line2Reference = line2.LineIndex
            ' With nothing selected, CType of Nothing yields the enum's zero value.
            target.Direction = CType(cboDirection.SelectedItem, PatchBayLink.DirectionEnum)
            target.ActivationType = If(chkConstrained.Checked, PatchBayLink.ActivationTypeEnum.Constrained, PatchBayLink.ActivationTypeEnum.Always)
            ' Always activation stores -1 for both the activation device and the activation line.
            target.ActivationDeviceIndex = If(chkConstrained.Checked, actDevice.DeviceReference, -1)
            target.ActivationLineNumber = If(chkConstrained.Checked, actLine.LineIndex, -1)
            ' A failure here leaves target already overwritten. That is why cmdOK_Click first
            ' reads into a throwaway link.
            If Not target.IsValid(device1, line1, device2, line2) Then Throw New Exception("These lines can't be linked this way: the line driven must be an output (two-way: both lines).")
        End Sub

        Private Sub cmdViewScript_Click(sender As Object, e As EventArgs) Handles cmdViewScript.Click
            Try
                ' The preview is a new object, so viewing the script never changes the link being
                ' edited.
                Dim preview As New PatchBayLink
                ReadLink(preview)
                Using viewer As New frmScriptViewer
                    viewer.PatchBayLink = preview
                    viewer.ShowDialog(Me)
                End Using
            Catch ex As Exception
                ' Both validation messages and any other exception are shown with the window
                ' title, and the dialog stays open.
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, Text)
            End Try
        End Sub

        Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
            Try
                ' Checked on a copy first, so a refused edit leaves the link as it was.
                ReadLink(New PatchBayLink)
                ' Writes the already-checked values into the caller's object.
                ReadLink(PatchBayLink)
                ' Setting DialogResult closes the modal dialog with OK.
                DialogResult = DialogResult.OK
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, Text)
            End Try
        End Sub
    End Class
End Namespace
