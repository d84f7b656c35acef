Namespace My.Resources
    ''' <summary>The dialogs' shared images: blank placeholders where the art is missing.</summary>
    <HideModuleName()>
    Friend Module Resources
        Friend ReadOnly Property Copy_Trans_16 As Bitmap = New Bitmap(16, 16)
    End Module
End Namespace
