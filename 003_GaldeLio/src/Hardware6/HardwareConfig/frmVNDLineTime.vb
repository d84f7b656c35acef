Namespace Hardware6.HardwareConfig
    ''' <summary>
    ''' Edits a line command's time type and its list of active times (day, start, end). The caller
    ''' hands in a copy, so Cancel leaves its stored command as it was.
    ''' </summary>
    Public Class frmVNDLineTime
        Inherits Form

        ''' <summary>
        ''' SelectedIndex is used as the LineTimeEnum value in both directions. This relies on the
        ''' enum's values running 0, 1, 2 in name order.
        ''' </summary>
        Private ReadOnly cboTimeType As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 100}
        Private ReadOnly cboDay As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 100}
        Private ReadOnly txtStart As New TextBox With {.Text = "00:00", .Width = 60}
        Private ReadOnly txtEnd As New TextBox With {.Text = "23:59", .Width = 60}
        Private WithEvents cmdAdd As New Button With {.Text = "Add", .Width = 60}
        Private WithEvents cmdRemove As New Button With {.Text = "Remove", .Width = 60}
        Private ReadOnly lstTimes As New ListBox With {.Dock = DockStyle.Fill}
        Private ReadOnly cmdOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
        Private ReadOnly cmdCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
        ''' <summary>
        ''' Add and Remove change this object's Times list immediately, not only on OK.
        ''' </summary>
        Private _LineCommand As VNDLineCommand

        Public Sub New()
            cboTimeType.Items.AddRange([Enum].GetNames(GetType(VNDLineCommand.LineTimeEnum)))
            cboDay.Items.AddRange([Enum].GetNames(GetType(DayOfWeek)))
            ' DayOfWeek names run Sunday through Saturday with values 0 to 6, so the index equals
            ' the value. Monday is index 1.
            cboDay.SelectedIndex = DayOfWeek.Monday
            Dim top As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
            top.Controls.AddRange({cboTimeType, cboDay, txtStart, txtEnd, cmdAdd, cmdRemove})
            LayOutDialog(Me, {lstTimes, top}, {cmdCancel, cmdOK}, cmdOK, cmdCancel, New Size(520, 300))
        End Sub

        ''' <summary>
        ''' Must be set before the dialog is used, because Add, Remove and closing all dereference
        ''' _LineCommand.
        ''' </summary>
        Public Property LineCommand As VNDLineCommand
            Get
                Return _LineCommand
            End Get
            Set(value As VNDLineCommand)
                _LineCommand = value
                cboTimeType.SelectedIndex = _LineCommand.TimeType
                ShowTimes()
            End Set
        End Property

        Private Sub ShowTimes()
            lstTimes.Items.Clear()
            ' Rows are listed in Times order, so a list index is also a Times index.
            ' cmdRemove_Click relies on this.
            For Each t In _LineCommand.Times
                ' hh\:mm prints hours and minutes with an escaped colon and drops whole days.
                ' Example: 9:05 shows "09:05", and 1.02:00 shows "02:00".
                lstTimes.Items.Add($"{t.DayOfWeek} {t.StartTime:hh\:mm} - {t.EndTime:hh\:mm}")
            Next
        End Sub

        Private Sub cmdAdd_Click(sender As Object, e As EventArgs) Handles cmdAdd.Click
            ' Start is not checked against End, so a start after the end is added as typed.
            Dim lt As New VNDLineTime With {.DayOfWeek = CType(cboDay.SelectedIndex, DayOfWeek)}
            ' Text that is not a time leaves 00:00, as in the WPF window.
            TimeSpan.TryParse(txtStart.Text, lt.StartTime)
            TimeSpan.TryParse(txtEnd.Text, lt.EndTime)
            _LineCommand.Times.Add(lt)
            ShowTimes()
        End Sub

        Private Sub cmdRemove_Click(sender As Object, e As EventArgs) Handles cmdRemove.Click
            ' With no row selected, Remove does nothing.
            If lstTimes.SelectedIndex < 0 Then Exit Sub
            _LineCommand.Times.RemoveAt(lstTimes.SelectedIndex)
            ShowTimes()
        End Sub

        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            ' Only TimeType is written when the dialog closes. On Cancel it keeps its old value,
            ' but changes to Times already made stay in the object handed in.
            If DialogResult = DialogResult.OK Then _LineCommand.TimeType = CType(cboTimeType.SelectedIndex, VNDLineCommand.LineTimeEnum)
            MyBase.OnFormClosing(e)
        End Sub
    End Class
End Namespace
