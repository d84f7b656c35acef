' Builds and drives the line grid of the hardware configuration form. Load sets up the columns,
' moves the config frame beside the hardware tree, fills the serial port lists, opens the server
' connection and starts the hardware query timer. Mouse and key handlers on the grid edit per-line
' settings in place (colour, Active Low flag, line direction, VND on/off commands) and set
' BeenEdited whenever a value changes. Mouse down records the start cell in shared fields that the
' move and up handlers use for drag selections and range toggles. ShowAdvancedVNDLineConfig
' refills the VND command columns from the current device's line commands after an edit.
Option Explicit On
Option Infer Off
Imports System.ServiceModel
Imports System.IO.Ports
Imports GaldeLio.HardwareServiceCore6
Imports GaldeLio.Common6

Namespace Hardware6.HardwareConfig
Partial Public Class frmConfiguration
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Pixel gap used in load to space fraConfig from the hardware tree and from the form's right
    ''' edge.
    ''' </summary>
    Private Const Icon_XKeys As Integer = 10
    Private mServicePort As Integer = HardwareShared.DefaultPort

    ''' <summary>
    ''' BeenEdited is cleared only after every setup call has run, so the form always opens with no
    ''' pending edits.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ___BRDebug.EnterMethod()

        Me.Text = My.Application.Info.Title

        With grdMain
            .RowHeadersVisible = False
            .RowTemplate.Height() = 21
            .AllowUserToResizeColumns = True
            .AllowUserToResizeRows = False
            ' Users cannot type into cells. Every change goes through the click, key and
            ' edit-control handlers below, which is where BeenEdited gets set.
            .EditMode = DataGridViewEditMode.EditProgrammatically
            .MultiSelect = True

            ' Cells are found by column index in the handlers, so the order of the Columns.Add
            ' calls fixes which index each column gets; inserting a column shifts all later ones.
            Dim vbColumn As New DataGridViewTextBoxColumn
            vbColumn.Name = "Line"
            vbColumn.Width = 34
            vbColumn.ToolTipText = "Line Number"
            With vbColumn
                ' The line-number column keeps the control colour even when selected, so it reads
                ' like a row header rather than data.
                .DefaultCellStyle.BackColor = System.Drawing.Color.FromKnownColor(System.Drawing.KnownColor.Control)
                .DefaultCellStyle.SelectionBackColor = System.Drawing.Color.FromKnownColor(System.Drawing.KnownColor.Control)
                .DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black

                .SortMode = DataGridViewColumnSortMode.NotSortable
            End With
            .Columns.Add(vbColumn)

            vbColumn = New DataGridViewTextBoxColumn
            vbColumn.Name = "Type"
            vbColumn.Width = 75
            vbColumn.ToolTipText = "Input/Output"
            With vbColumn
                ' A white selection background hides the selection highlight in the Type column.
                .DefaultCellStyle.SelectionBackColor = System.Drawing.Color.White
                .DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
                .SortMode = DataGridViewColumnSortMode.NotSortable
            End With
            .Columns.Add(vbColumn)


            vbColumn = New DataGridViewTextBoxColumn
            vbColumn.Name = "C"
            vbColumn.Width = 20
            vbColumn.ToolTipText = "Colour"
            ' Cells here show the line colour itself; the click handlers write it to both
            ' BackColor and SelectionBackColor so it still shows while selected.
            With vbColumn
                .DefaultCellStyle.SelectionBackColor = System.Drawing.Color.White
                .SortMode = DataGridViewColumnSortMode.NotSortable
            End With
            .Columns.Add(vbColumn)

            vbColumn = New DataGridViewTextBoxColumn
            vbColumn.Name = "L"
            vbColumn.Width = 20
            vbColumn.ToolTipText = "Active Low"
            With vbColumn
                ' Holds "Y" for active low and an empty value otherwise; centring keeps the Y in
                ' the middle of the narrow column.
                .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                .SortMode = DataGridViewColumnSortMode.NotSortable
            End With
            .Columns.Add(vbColumn)

            vbColumn = New DataGridViewTextBoxColumn
            vbColumn.Name = "Description"
            vbColumn.Width = 200
            vbColumn.ToolTipText = "Line Description"
            With vbColumn
                .SortMode = DataGridViewColumnSortMode.NotSortable
            End With
            .Columns.Add(vbColumn)

            ' Link columns go into the grid before they are set up: Mono's need their grid for it.
            Dim lcolumn As New DataGridViewLinkColumn
            .Columns.Add(lcolumn)
            lcolumn.Name = "Times"
            lcolumn.Width = 50
            lcolumn.ToolTipText = "Edit Active Times"
            ' Starts hidden, like the time type, ON and OFF columns below.
            lcolumn.Visible = False
            lcolumn.LinkColor = Drawing.Color.Blue
            lcolumn.ActiveLinkColor = Drawing.Color.Blue
            lcolumn.VisitedLinkColor = Drawing.Color.Blue
            lcolumn.LinkBehavior = LinkBehavior.HoverUnderline
            lcolumn.Text = "Times"

            vbColumn = New DataGridViewTextBoxColumn
            vbColumn.Name = "Time Type"
            vbColumn.Width = 60
            vbColumn.ToolTipText = "Time type"
            With vbColumn
                .SortMode = DataGridViewColumnSortMode.NotSortable
            End With
            vbColumn.Visible = False
            .Columns.Add(vbColumn)

            vbColumn = New DataGridViewTextBoxColumn
            vbColumn.Name = "ON"
            vbColumn.Width = 150
            vbColumn.ToolTipText = "ON String"
            With vbColumn
                .SortMode = DataGridViewColumnSortMode.NotSortable
            End With
            vbColumn.Visible = False
            .Columns.Add(vbColumn)

            vbColumn = New DataGridViewTextBoxColumn
            vbColumn.Name = "OFF"
            vbColumn.Width = 150
            vbColumn.ToolTipText = "OFF String"
            With vbColumn
                .SortMode = DataGridViewColumnSortMode.NotSortable
            End With
            vbColumn.Visible = False
            .Columns.Add(vbColumn)

            lcolumn = New DataGridViewLinkColumn
            .Columns.Add(lcolumn)
            lcolumn.Name = "Script"
            lcolumn.Width = 50
            lcolumn.ToolTipText = "Edit Script"
            lcolumn.Visible = True
            lcolumn.LinkColor = Drawing.Color.Blue
            lcolumn.ActiveLinkColor = Drawing.Color.Blue
            lcolumn.VisitedLinkColor = Drawing.Color.Blue
            lcolumn.LinkBehavior = LinkBehavior.HoverUnderline
            lcolumn.SortMode = DataGridViewColumnSortMode.NotSortable
            lcolumn.Text = "Script..."

            .SelectionMode = DataGridViewSelectionMode.CellSelect
        End With

        'take us out of the tabcontrol
        tabConfigHidden.Controls.Remove(fraConfig)

        Me.Controls.Add(fraConfig)


        ' Places the frame just right of the hardware tree with a 10-pixel gap and stretches it to
        ' 10 pixels short of the client area's right edge; with the tree at Left 12 and Width 200
        ' the frame starts at 222. Top and height follow the tree.
        fraConfig.Left = tvwHardware.Left + tvwHardware.Width + Icon_XKeys
        fraConfig.Top = tvwHardware.Top
        fraConfig.Width = ClientSize.Width - fraConfig.Left - Icon_XKeys
        fraConfig.Height = tvwHardware.Height

        pnlKMUDP.Left = pnlKMUSB.Left
        ' One port list, read once here, feeds all three serial port boxes.
        Dim sPorts() As String = SerialPort.GetPortNames()

        cboKMTronicSerialPort.Items.AddRange(sPorts)
        ' Count converts to Boolean, so the first port is selected only when at least one exists;
        ' with no ports the box stays unselected.
        If cboKMTronicSerialPort.Items.Count Then cboKMTronicSerialPort.SelectedIndex = 0

        cboRS232SerialPort.Items.AddRange(sPorts)
        If cboRS232SerialPort.Items.Count Then cboRS232SerialPort.SelectedIndex = 0

        cboVNDComPort.Items.AddRange(sPorts)
        If cboVNDComPort.Items.Count Then cboVNDComPort.SelectedIndex = 0

        ShowDeviceFrame(False)

        grdMain_Resize(sender, e)

        OpenServerConnection()

        fraLines_Resize(sender, e)
        frmConfiguration_SizeChanged(Me, System.EventArgs.Empty)

        tmrQueryHardware.Enabled = True

        'Add the tooltip for the VND ComPortSettings text box
        tipMain.SetToolTip(Me.txtVNDComPortSettings, $"Baud rate, data bits, parity, stop bits{vbLf}e.g. 9600,8,0,1")

        ' Registering the form as a message filter lets it see application messages before they
        ' reach their controls; the form must implement IMessageFilter for this call to compile.
        Application.AddMessageFilter(Me)

        BeenEdited = False

        ___BRDebug.ExitMethod()

    End Sub

    Private Sub grdMain_CellMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles grdMain.CellMouseClick

        Dim col As Drawing.Color

        ' Row index -1 is the column header row, which grdMain_ColumnHeaderMouseClick handles
        ' instead.
        If e.RowIndex > -1 Then
            Select Case e.ColumnIndex
                Case ColumnColor ' the colour column
                    ' The cell's SelectionBackColor holds the line colour, so it is passed as the
                    ' colour the picker starts from.
                    col = GetColour(grdMain.Rows(e.RowIndex).Cells(e.ColumnIndex).Style.SelectionBackColor)
                    ' The colour is written back only if one was picked and it differs from the
                    ' current one. Reopening the picker and keeping the same colour does not mark
                    ' the form edited.
                    If Not col.IsEmpty AndAlso Not col.Equals(grdMain.Rows(e.RowIndex).Cells(e.ColumnIndex).Style.SelectionBackColor) Then
                        grdMain.Rows(e.RowIndex).Cells(e.ColumnIndex).Style.BackColor = col
                        grdMain.Rows(e.RowIndex).Cells(e.ColumnIndex).Style.SelectionBackColor = col
                        BeenEdited = True
                    End If
                ' Single clicks make no change in this handler; the flag is changed by double
                ' click, mouse-up, Space/Backspace and the header click.
                Case ColumnActiveLow ' the Active Low column, protect from left clicks

                Case ColumnDescription 'the description
                    ShowEditControl(True, False)
            End Select
        End If

    End Sub

    Private Sub grdMain_CellMouseDoubleClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles grdMain.CellMouseDoubleClick

        ' Only left double clicks edit; right or middle double clicks are ignored for every
        ' column.
        If e.Button <> MouseButtons.Left Then Exit Sub

        If e.ColumnIndex = ColumnActiveLow Then ' toggle the checkbox
            If e.RowIndex > -1 Then
                Dim oCell As DataGridViewCell
                oCell = grdMain.Rows(e.RowIndex).Cells(e.ColumnIndex)
                If oCell IsNot Nothing Then
                    ' Appending "" turns a Nothing value into an empty string, so an unset cell
                    ' counts as not active low and becomes "Y".
                    If oCell.Value & "" = "" Then
                        oCell.Value = "Y"
                    Else
                        oCell.Value = ""
                    End If
                    BeenEdited = True
                End If
            End If
        ElseIf e.ColumnIndex = ColumnVNDOn Then ' single line text advanced

            If e.RowIndex < 0 Then Exit Sub

            ' The ON/OFF command editors apply only to virtual network devices; for any other
            ' device the double click does nothing.
            Dim lVNDDevice As VirtualNetworkDevice = TryCast(mCurrentDevice, VirtualNetworkDevice)
            If lVNDDevice Is Nothing Then Exit Sub

            Using lfrmVNDLineCommand As New frmVNDLineCommand

                lfrmVNDLineCommand.AllowInsertEncoded = False

                ' Grid rows are zero-based and line numbers one-based, so row 0 looks up the
                ' command with LineNumber 1. Lines set to Never get no dialog, and exiting inside
                ' Using still disposes it.
                Dim lLineCommand As VNDLineCommand = (From lC In lVNDDevice.LineCommands Where lC.LineNumber = e.RowIndex + 1).FirstOrDefault
                If lLineCommand Is Nothing OrElse lLineCommand.TimeType = VNDLineCommand.LineTimeEnum.Never Then Exit Sub

                lfrmVNDLineCommand.txtEdit.Text = lLineCommand.OnCommand
                ' Puts the caret at the end of the existing command text.
                lfrmVNDLineCommand.txtEdit.SelectionStart = lfrmVNDLineCommand.txtEdit.Text.Length

                If lfrmVNDLineCommand.ShowDialog(Me) = DialogResult.OK Then
                    lLineCommand.OnCommand = lfrmVNDLineCommand.txtEdit.Text

                    ' Redraws the ON, OFF and time columns from the device's commands so the grid
                    ' shows the new text.
                    Me.ShowAdvancedVNDLineConfig(mCurrentDevice)
                    BeenEdited = True
                End If

            End Using

        ElseIf e.ColumnIndex = ColumnVNDOff Then ' single line text advanced

            ' Same flow as the ON column, but reads and writes OffCommand.
            If e.RowIndex < 0 Then Exit Sub

            Dim lVNDDevice As VirtualNetworkDevice = TryCast(mCurrentDevice, VirtualNetworkDevice)
            If lVNDDevice Is Nothing Then Exit Sub

            Using lfrmVNDLineCommand As New frmVNDLineCommand

                lfrmVNDLineCommand.AllowInsertEncoded = False

                Dim lLineCommand As VNDLineCommand = (From lC In lVNDDevice.LineCommands Where lC.LineNumber = e.RowIndex + 1).FirstOrDefault
                If lLineCommand Is Nothing OrElse lLineCommand.TimeType = VNDLineCommand.LineTimeEnum.Never Then Exit Sub

                lfrmVNDLineCommand.txtEdit.Text = lLineCommand.OffCommand
                lfrmVNDLineCommand.txtEdit.SelectionStart = lfrmVNDLineCommand.txtEdit.Text.Length

                If lfrmVNDLineCommand.ShowDialog(Me) = DialogResult.OK Then
                    lLineCommand.OffCommand = lfrmVNDLineCommand.txtEdit.Text

                    Me.ShowAdvancedVNDLineConfig(mCurrentDevice)
                    BeenEdited = True
                End If

            End Using

        End If

    End Sub

    Private Sub grdMain_CellMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles grdMain.CellMouseDown

        ' The press cell is kept in fields shared with CellMouseMove, CellMouseUp and
        ' grdMain_SizeChanged; the row stays set after release, so the edit box sizing still
        ' refers to it.
        mbSelecting = True
        mSelectionStartCol = e.ColumnIndex
        mSelectionStartRow = e.RowIndex

    End Sub

    Private Sub grdMain_CellMouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles grdMain.CellMouseMove

        ' Drag selection starts only once the pointer leaves the column where the button was
        ' pressed, and is rebuilt on each move. Cells in the column under the pointer, from the
        ' press row to the pointer row, are selected; every other cell is cleared. Example: press
        ' on row 2, move to row 5 of another column, and rows 2 to 5 of that column are selected.
        ' If the pointer row is above the press row, no cell qualifies.
        If mbSelecting Then
            If e.ColumnIndex <> mSelectionStartCol Then
                Dim startRow As Integer = mSelectionStartRow
                Dim startCol As Integer = e.ColumnIndex
                Dim endCol As Integer = e.ColumnIndex
                Dim endRow As Integer = e.RowIndex

                Dim iRow, iCol As Integer
                ' Visits every cell on each move event, so cost grows with rows times columns.
                For iRow = 0 To grdMain.Rows.Count - 1
                    For iCol = 0 To grdMain.ColumnCount - 1
                        If iCol >= startCol AndAlso iCol <= endCol AndAlso iRow >= startRow AndAlso iRow <= endRow Then
                            grdMain.Rows(iRow).Cells(iCol).Selected = True
                        Else
                            grdMain.Rows(iRow).Cells(iCol).Selected = False
                        End If
                    Next iCol
                Next iRow
            End If
        End If

    End Sub

    Private Sub grdMain_CellMouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles grdMain.CellMouseUp

        If e.RowIndex > -1 Then
            Select Case e.ColumnIndex
                Case ColumnActiveLow 'Active Low
                    ' A drag that began on the header (row -1) has no start row to read, so no
                    ' Active Low change is made.
                    If mSelectionStartRow < 0 Then Exit Select
                    ' The start row's state decides the whole range: if it is "Y", every row from
                    ' start to release is cleared, otherwise each is set to "Y". Example: start
                    ' row 2 holds "Y", release on row 5, and rows 2 to 5 become empty. A press and
                    ' release on one row flips that row; releasing above the start row runs the
                    ' loop zero times.
                    Dim SetChecked As Boolean = grdMain.Rows(mSelectionStartRow).Cells(ColumnActiveLow).Value & "" = "Y"

                    For i As Integer = mSelectionStartRow To e.RowIndex
                        grdMain.Rows(i).Cells(ColumnActiveLow).Value = IIf(Not SetChecked, "Y", "")
                    Next
                    BeenEdited = True

                Case ColumnDescription ' the Description
                    ShowEditControl(True, False)
            End Select
        End If

        ' Cleared on every release, including on the header, so the next move does not extend a
        ' finished drag.
        mbSelecting = False

    End Sub

    Private Sub grdMain_ColumnHeaderMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles grdMain.ColumnHeaderMouseClick

        ' Any header click first hides the in-place description editor.
        txtEdit.Visible = False

        Select Case e.ColumnIndex
            Case ColumnColor
                If e.Button <> MouseButtons.Left Then Exit Sub
                ' DefaultButton2 makes No the default, so pressing Enter leaves the colours
                ' unchanged.
                Dim lresponse As MsgBoxResult = MsgBox("Do you want to set the colour for all lines on this device ?", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, My.Application.Info.Title)
                If lresponse = MsgBoxResult.Yes Then
                    ' Passing Empty opens the picker with no starting colour; an Empty result
                    ' means nothing was picked and no row is changed.
                    Dim col As Drawing.Color = GetColour(Drawing.Color.Empty)
                    If Not col.Equals(System.Drawing.Color.Empty) Then
                        Dim i As Integer
                        For i = 0 To grdMain.Rows.Count - 1
                            grdMain.Rows(i).Cells(ColumnColor).Style.BackColor = col
                            grdMain.Rows(i).Cells(ColumnColor).Style.SelectionBackColor = col
                        Next
                        BeenEdited = True
                    End If
                End If
            Case ColumnActiveLow
                ' The question is asked before the button is checked, so a right click also shows
                ' it, but only a left click with Yes inverts. Each row flips on its own: "Y"
                ' becomes empty, and anything else, including an empty value, becomes "Y".
                If MsgBox("Do you want to invert Active Low for all lines on this device ?", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, My.Application.Info.Title) = MsgBoxResult.Yes _
                    AndAlso e.Button = MouseButtons.Left Then
                    For i As Integer = 0 To grdMain.Rows.Count - 1
                        If grdMain.Rows(i).Cells(ColumnActiveLow).Value = "Y" Then
                            grdMain.Rows(i).Cells(ColumnActiveLow).Value = ""
                        Else
                            grdMain.Rows(i).Cells(ColumnActiveLow).Value = "Y"
                        End If
                        BeenEdited = True
                    Next i
                    ' Like the colour column, allow the ActiveLow column to be inverted.
                End If
            Case ColumnDescription 'description
                If e.Button = MouseButtons.Right Then
                    Dim pos As System.Drawing.Point
                    Dim rect As System.Drawing.Rectangle
                    ' e.Location is relative to the header cell, so the column's left edge within
                    ' the grid is added to get a grid point before converting to screen
                    ' coordinates. Y is used as is because the header row sits at the top of the
                    ' grid.
                    rect = grdMain.GetColumnDisplayRectangle(e.ColumnIndex, True)
                    pos = New System.Drawing.Point(e.Location.X + rect.Left, e.Location.Y)

                    cmsGrid.Show(grdMain.PointToScreen(pos))
                End If
        End Select

    End Sub

    Private Sub grdMain_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles grdMain.KeyUp

        ' Each selected cell is handled on its own, so one key press acts on every selected Active
        ' Low cell and ignores selected cells of other columns.
        If grdMain.SelectedCells.Count > 0 Then
            For Each oCell As DataGridViewCell In grdMain.SelectedCells
                Select Case oCell.ColumnIndex
                    Case ColumnActiveLow ' toggle the checkbox
                        Select Case e.KeyCode
                            Case Keys.Back
                                oCell.Value = ""
                                BeenEdited = True

                            ' Space flips each cell separately rather than setting them all alike:
                            ' a selection of "Y", "", "Y" becomes "", "Y", "".
                            Case Keys.Space
                                'toggle according to value field
                                If oCell.Value = "Y" Then
                                    oCell.Value = ""
                                Else
                                    oCell.Value = "Y"
                                End If
                                BeenEdited = True
                        End Select
                    Case ColumnDescription 'description
                        ' F2 calls ShowEditControl once per selected Description cell.
                        If e.KeyCode = Keys.F2 Then
                            ShowEditControl(True, False)
                        End If
                End Select
            Next
        End If

    End Sub

    Private Sub grdMain_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdMain.Resize

    End Sub

    Private Sub grdMain_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdMain.SizeChanged

        If txtEdit.Visible Then
            Try
                ' The editor is sized from the Description cell of the row where the last press
                ' began.
                Dim lRect As System.Drawing.Rectangle = grdMain.GetCellDisplayRectangle(ColumnDescription, mSelectionStartRow, True)
                txtEdit.Width = lRect.Width
            Catch lEx As Exception
                ' do nothing... caused by the column being out of view of the grid
            End Try
        End If

    End Sub

    Private Sub grdMain_CellDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdMain.CellDoubleClick
        Dim leType As HardwareLineTypeEnum

        'change from input to output on line click
        If e.ColumnIndex = ColumnType Then
            With mCurrentDevice
                ' Only XKeys GPIO devices allow line direction to be changed. Double-clicking
                ' the Type column does nothing for other devices.
                If Not ((.Type = HardwareDeviceTypeEnum.XKeys AndAlso
                    TypeOf mCurrentDevice Is XKeysDevice AndAlso
                    DirectCast(mCurrentDevice, XKeysDevice).XKeysDeviceType = XKeysApi.XKeysDeviceTypeEnum.GPIO)) Then Exit Sub
            End With
        End If

        Dim liLineNo As Integer = e.RowIndex + 1
        If mCurrentDevice.Type = HardwareDeviceTypeEnum.XKeys Then
            'only lines 5 to 14 of the XKeys device are programmable
            If liLineNo < 5 OrElse liLineNo > 14 Then Return
        End If


        If e.ColumnIndex = ColumnType Then 'working with the Type column
            With mCurrentDevice
                ' Searches the device's lines for the one with the matching LineIndex; if none
                ' matches, nothing changes and BeenEdited is not set.
                For Each loLine As Line In .Lines
                    If loLine.LineIndex = liLineNo Then
                        If loLine.LineType = HardwareLineTypeEnum.Input Then
                            Me.grdMain.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = "Output"
                            ' Both the grid cell and the line object are updated, so the new
                            ' direction is kept with the device and not just shown.
                            loLine.LineType = HardwareLineTypeEnum.Output
                            leType = HardwareLineTypeEnum.Output
                        ElseIf loLine.LineType = HardwareLineTypeEnum.Output Then
                            Me.grdMain.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = "Input"
                            loLine.LineType = HardwareLineTypeEnum.Input
                            leType = HardwareLineTypeEnum.Input
                        End If
                        BeenEdited = True
                        Exit For
                    End If
                Next loLine
            End With
        End If

    End Sub

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Any value other than the two listed returns an empty string.
    ''' </summary>
    Private Function GetLineTypeDescription(ByVal LineType As HardwareLineTypeEnum) As String
        ' These are the same texts CellDoubleClick writes into the Type column when a line's
        ' direction flips.
        Select Case LineType
            Case HardwareLineTypeEnum.Input
                Return "Input"
            Case HardwareLineTypeEnum.Output
                Return "Output"
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Fills the ON, OFF, time-type and time-link cells of each row from the VND line commands; a
    ''' non-VND device leaves the grid untouched. One row is filled per device line, so the grid
    ''' must already hold at least that many rows.
    ''' </summary>
    Private Sub ShowAdvancedVNDLineConfig(ByRef device As DeviceBase)

        Dim lVNDDevice As VirtualNetworkDevice = TryCast(device, VirtualNetworkDevice)

        If lVNDDevice Is Nothing Then Exit Sub

        With grdMain
            For i As Integer = 0 To device.Lines.Count - 1
                With .Rows(i)
                    ' SetAdvancedMatchLineColours is called once per line, before that row's cells
                    ' are filled.
                    Me.SetAdvancedMatchLineColours()
                    Dim lLineIndex As Integer = i
                    ' Matches row i to LineNumber i + 1. If several commands share a number the
                    ' first is used, and a line without one gets blank cells.
                    Dim lLineCommand As VNDLineCommand = (From lC In lVNDDevice.LineCommands Where lC.LineNumber = lLineIndex + 1).Take(1).FirstOrDefault
                    If lLineCommand Is Nothing Then
                        .Cells(ColumnVNDOn).Value = ""
                        .Cells(ColumnVNDOff).Value = ""
                        .Cells(ColumnVNDTimeInfo).Value = ""
                    Else
                        .Cells(ColumnVNDOn).Value = lLineCommand.OnCommand
                        .Cells(ColumnVNDOff).Value = lLineCommand.OffCommand
                        ' Choose is one-based, so the TimeType's numeric value is shifted up by
                        ' one: 0 gives "Never", 1 "Always", 2 "Specific". A value outside 0 to 2
                        ' makes Choose return Nothing and leaves the cell empty.
                        .Cells(ColumnVNDTimeInfo).Value = Choose(Val(lLineCommand.TimeType) + 1, "Never", "Always", "Specific")
                    End If
                    ' Every row's time link shows "Edit...", with or without a command.
                    .Cells(ColumnVNDTime).Value = "Edit..."
                End With
            Next
        End With

    End Sub

End Class

End Namespace
