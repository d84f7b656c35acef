' Shows a patch bay link's generated script in a read-only, highlighted editor, rebuilding it
' whenever a link is assigned or the service-level option changes, and lets the user copy it.
Imports GaldeLio.HardwareServiceCore6

#Disable Warning IDE1006 ' Naming Styles
Namespace Hardware6.HardwareConfig
Public Class frmScriptViewer
#Enable Warning IDE1006 ' Naming Styles


    Private _link As PatchBayLink
    Public Property PatchBayLink() As HardwareServiceCore6.PatchBayLink
        Get
            Return _link
        End Get
        Set(ByVal value As HardwareServiceCore6.PatchBayLink)
            _link = value
            ' Assigning the link renders at once; assigning Nothing leaves the previous script on
            ' screen because ShowScript exits early.
            ShowScript()
        End Set
    End Property

    Private Sub ShowScript()
        If _link Is Nothing Then Exit Sub

        ' The option's checked state is passed to ToScript, so toggling it regenerates a different
        ' script variant.
        TextEditorControl1.Text = _link.ToScript(optServiceLevel.Checked)
        TextEditorControl1.Refresh()
    End Sub

    Private Sub btnCopy_Click(sender As Object, e As EventArgs) Handles btnCopy.Click
        Clipboard.SetText(TextEditorControl1.Text)
    End Sub

    Private Sub optServiceLevel_CheckedChanged(sender As Object, e As EventArgs) Handles optServiceLevel.CheckedChanged
        ShowScript()
    End Sub

    Private Sub frmScriptViewer_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        TextEditorControl1.SetHighlighting("JavaScript")
        ' Read-only keeps the shown text equal to the script built from the link.
        TextEditorControl1.IsReadOnly = True
    End Sub
End Class
End Namespace
