Namespace Hardware6.HardwareConfig
    ''' <summary>
    ''' The layout the plain dialogs share: their content, a row of buttons along the bottom, OK and
    ''' Cancel on Enter and Esc, centred on the owner at a fixed size.
    ''' </summary>
    Friend Module DialogLayout
        Friend Sub LayOutDialog(dialog As Form, content As Control(), buttons As Control(), okButton As Button, cancelButton As Button, size As Size)
            Dim buttonRow As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .AutoSize = True}
            buttonRow.Controls.AddRange(buttons)
            dialog.Controls.AddRange(content)
            dialog.Controls.Add(buttonRow)
            dialog.AcceptButton = okButton
            dialog.CancelButton = cancelButton
            dialog.StartPosition = FormStartPosition.CenterParent
            dialog.MinimizeBox = False
            dialog.MaximizeBox = False
            dialog.ShowInTaskbar = False
            dialog.ClientSize = size
        End Sub
    End Module
End Namespace
