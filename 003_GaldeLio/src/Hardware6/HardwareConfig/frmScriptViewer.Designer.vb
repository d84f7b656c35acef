Namespace Hardware6.HardwareConfig
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmScriptViewer
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmScriptViewer))
        Me.TextEditorControl1 = New ICSharpCode.TextEditor.TextEditorControl()
        Me.btnCopy = New System.Windows.Forms.Button()
        Me.optServiceLevel = New System.Windows.Forms.RadioButton()
        Me.optLineLevel = New System.Windows.Forms.RadioButton()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'TextEditorControl1
        '
        Me.TextEditorControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextEditorControl1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.TextEditorControl1.IsReadOnly = False
        Me.TextEditorControl1.Location = New System.Drawing.Point(12, 64)
        Me.TextEditorControl1.Name = "TextEditorControl1"
        Me.TextEditorControl1.ShowVRuler = False
        Me.TextEditorControl1.Size = New System.Drawing.Size(776, 374)
        Me.TextEditorControl1.TabIndex = 0
        Me.TextEditorControl1.Text = "TextEditorControl1"
        '
        'btnCopy
        '
        Me.btnCopy.Image = My.Resources.Resources.Copy_Trans_16
        Me.btnCopy.Location = New System.Drawing.Point(12, 35)
        Me.btnCopy.Name = "btnCopy"
        Me.btnCopy.Size = New System.Drawing.Size(75, 23)
        Me.btnCopy.TabIndex = 1
        Me.ToolTip1.SetToolTip(Me.btnCopy, "Copy to Clipboard")
        Me.btnCopy.UseVisualStyleBackColor = True
        '
        'optServiceLevel
        '
        Me.optServiceLevel.AutoSize = True
        Me.optServiceLevel.Checked = True
        Me.optServiceLevel.Location = New System.Drawing.Point(12, 12)
        Me.optServiceLevel.Name = "optServiceLevel"
        Me.optServiceLevel.Size = New System.Drawing.Size(120, 17)
        Me.optServiceLevel.TabIndex = 2
        Me.optServiceLevel.TabStop = True
        Me.optServiceLevel.Text = "Run at Service level"
        Me.optServiceLevel.UseVisualStyleBackColor = True
        '
        'optLineLevel
        '
        Me.optLineLevel.AutoSize = True
        Me.optLineLevel.Location = New System.Drawing.Point(162, 12)
        Me.optLineLevel.Name = "optLineLevel"
        Me.optLineLevel.Size = New System.Drawing.Size(104, 17)
        Me.optLineLevel.TabIndex = 3
        Me.optLineLevel.Text = "Run at Line level"
        Me.optLineLevel.UseVisualStyleBackColor = True
        '
        'frmScriptViewer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.optLineLevel)
        Me.Controls.Add(Me.optServiceLevel)
        Me.Controls.Add(Me.btnCopy)
        Me.Controls.Add(Me.TextEditorControl1)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(480, 320)
        Me.Name = "frmScriptViewer"
        Me.Text = "Script"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents TextEditorControl1 As ICSharpCode.TextEditor.TextEditorControl
    Friend WithEvents btnCopy As Button
    Friend WithEvents optServiceLevel As RadioButton
    Friend WithEvents optLineLevel As RadioButton
    Friend WithEvents ToolTip1 As ToolTip
End Class
End Namespace
