' Stand-in for ICSharpCode.TextEditor (the TextEditorControl code editor), which no package registry
' serves: a plain multi-line text box with the members its callers use. Highlighting is not drawn.
Namespace ICSharpCode.TextEditor

    Public Class TextEditorControl
        Inherits TextBox

        Public Sub New()
            Multiline = True
            ScrollBars = Windows.Forms.ScrollBars.Both
            WordWrap = False
            AcceptsTab = True
            Font = New Drawing.Font(Drawing.FontFamily.GenericMonospace, 9.0F)
        End Sub

        ''' <summary>The highlighting asked for, by name (e.g. "JavaScript").</summary>
        Public Property HighlightingName As String

        Public Sub SetHighlighting(name As String)
            HighlightingName = name
        End Sub

        Public Property IsReadOnly As Boolean
            Get
                Return [ReadOnly]
            End Get
            Set(value As Boolean)
                [ReadOnly] = value
            End Set
        End Property

        ''' <summary>The vertical ruler is not drawn; the setting is kept.</summary>
        Public Property ShowVRuler As Boolean
    End Class

End Namespace
