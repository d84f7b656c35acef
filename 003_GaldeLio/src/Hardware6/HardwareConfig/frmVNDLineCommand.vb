Namespace Hardware6.HardwareConfig
    ''' <summary>
    ''' Edits a line command (txtEdit). With AllowInsertEncoded the text box takes several lines and
    ''' EncodedText gives and takes the URL-encoded form; without it, Insert Encoded Text opens a
    ''' second such dialog and inserts its encoded text at the caret.
    ''' </summary>
    Public Class frmVNDLineCommand
        Inherits Form

        Friend WithEvents txtEdit As New TextBox With {.Dock = DockStyle.Fill, .ScrollBars = ScrollBars.Vertical}
        Private WithEvents cmdInsertEncoded As New Button With {.Text = "Insert Encoded Text...", .AutoSize = True}
        Private ReadOnly cmdOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
        Private ReadOnly cmdCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}

        Public Sub New()
            LayOutDialog(Me, {txtEdit}, {cmdCancel, cmdOK, cmdInsertEncoded}, cmdOK, cmdCancel, New Size(455, 80))
        End Sub

        Private _AllowInsertEncoded As Boolean
        Public Property AllowInsertEncoded As Boolean
            Get
                Return _AllowInsertEncoded
            End Get
            Set(value As Boolean)
                _AllowInsertEncoded = value
                txtEdit.Multiline = value
                txtEdit.AcceptsReturn = value
                cmdInsertEncoded.Visible = Not value
                ' Several lines get room to grow; a single line keeps the dialog short.
                ClientSize = New Size(455, If(value, 200, 80))
                AcceptButton = If(value, Nothing, cmdOK)
            End Set
        End Property

        ''' <summary>The text URL-encoded: "a b&amp;c" is "a+b%26c".</summary>
        Public Property EncodedText As String
            Get
                Return Net.WebUtility.UrlEncode(txtEdit.Text)
            End Get
            Set(value As String)
                txtEdit.Text = Net.WebUtility.UrlDecode(value)
            End Set
        End Property

        Private Sub cmdInsertEncoded_Click(sender As Object, e As EventArgs) Handles cmdInsertEncoded.Click
            Using dlg As New frmVNDLineCommand With {.Text = "Insert Encoded Text", .AllowInsertEncoded = True}
                ' Spaces come back as spaces rather than "+"; a literal plus stays "%2B".
                If dlg.ShowDialog(Me) = DialogResult.OK Then txtEdit.SelectedText = dlg.EncodedText.Replace("+", " ")
            End Using
        End Sub
    End Class
End Namespace
