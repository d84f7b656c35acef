' A tree node with a caption, a node kind, an arbitrary Tag, and a child list that starts empty
' rather than Nothing.
Namespace HWConfig6
Public Class TreeNode

    Public Enum NodeTypeEnum
        Folder
        [Property]
        Method
        [Static]
    End Enum

    Public Property Caption As String
    Public Property TreeNodes As New List(Of TreeNode)
    Public Property NodeType As NodeTypeEnum
    Public Property Tag As Object

End Class
End Namespace
