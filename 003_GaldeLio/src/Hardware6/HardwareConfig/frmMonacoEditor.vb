Namespace Hardware6.HardwareConfig
    ''' <summary>
    ''' The script editor: a plain text editor (the WPF twin's WebView2 editor is Windows-only).
    ''' Script set blank shows DefaultScript; OK keeps the edited text in Script.
    ''' </summary>
    Public Class frmMonacoEditor
        Inherits Form

        ''' <summary>
        ''' ScriptTypeEnum only picks the window title in the constructor. Nothing else in the form
        ''' reads it.
        ''' </summary>
        Public Enum ScriptTypeEnum
            ServiceStartup
            GlobalDeviceLineChanged
            SpecificLineChanged
        End Enum

        ''' <summary>
        ''' WordWrap is off and AcceptsTab is on, so script lines keep their layout and Tab inserts
        ''' a tab instead of moving focus. AcceptsReturn lets Enter start a new line, since no
        ''' AcceptButton is set.
        ''' </summary>
        Private ReadOnly txtScript As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .AcceptsReturn = True, .AcceptsTab = True,
                                                        .ScrollBars = ScrollBars.Both, .WordWrap = False, .Font = New Font(FontFamily.GenericMonospace, 9.0F)}
        Private WithEvents cmdClear As New Button With {.Text = "Clear"}
        Private ReadOnly cmdOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
        Private ReadOnly cmdCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}

        ''' <summary>
        ''' The Script setter reads DefaultScript at the moment it runs, so DefaultScript must be
        ''' assigned before Script. Setting it afterwards does not change the text shown.
        ''' </summary>
        Public Property DefaultScript As String

        Public Sub New(scriptType As ScriptTypeEnum, deviceName As String, lineName As String)
            Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .AutoSize = True}
            ' With right-to-left flow, OK sits at the right edge, then Cancel, then Clear.
            buttons.Controls.AddRange({cmdOK, cmdCancel, cmdClear})
            ' The fill text box is added before the bottom panel. Docking then gives the panel its
            ' strip first, and the text box fills only what is left rather than running under the
            ' buttons.
            Controls.Add(txtScript)
            Controls.Add(buttons)
            CancelButton = cmdCancel
            StartPosition = FormStartPosition.CenterParent
            ShowInTaskbar = False
            ClientSize = New Size(800, 500)
            Select Case scriptType
                Case ScriptTypeEnum.ServiceStartup
                    Text = "Hardware Script Editor - Service Startup Script"
                Case ScriptTypeEnum.GlobalDeviceLineChanged
                    Text = "Hardware Script Editor - Device Line Changed Script"
                Case ScriptTypeEnum.SpecificLineChanged
                    ' deviceName and lineName only appear in the title, and only for
                    ' SpecificLineChanged.
                    Text = $"Hardware Script Editor [Device '{deviceName}' Line '{lineName}']"
            End Select
        End Sub

        Public Property Script As String
            Get
                ' Returns the text exactly as edited. After Clear this is an empty string, not
                ' DefaultScript.
                Return txtScript.Text
            End Get
            Set(value As String)
                ' Example: Script = "   " shows DefaultScript, and if DefaultScript is also
                ' Nothing the box stays empty.
                txtScript.Text = If(String.IsNullOrWhiteSpace(value), DefaultScript, value)
            End Set
        End Property

        Private Sub cmdClear_Click(sender As Object, e As EventArgs) Handles cmdClear.Click
            ' Clear empties the box and does not restore DefaultScript.
            txtScript.Clear()
        End Sub
    End Class
End Namespace
