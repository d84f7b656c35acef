' Bundles a named script with its group name, script text and root tree node, plus an ExpandParent
' flag. It is a plain holder that raises no change notification, so views bound to it will not see
' later edits.
Namespace HWConfig6
Public Class ExampleScriptInfo
    ''' <summary>
    ''' The constructor does not set this flag, so it stays False unless assigned afterwards.
    ''' </summary>
    Private _ExpandParent As Boolean
    Public Property ExpandParent As Boolean
        Get
            Return _ExpandParent
        End Get
        Set(ByVal value As Boolean)
            _ExpandParent = value
        End Set
    End Property

    Private _RootNode As TreeNode
    Public Property RootNode As TreeNode
        Get
            Return _RootNode
        End Get
        Set(ByVal value As TreeNode)
            _RootNode = value
        End Set
    End Property

    Private _GroupName As String
    Public Property GroupName As String
        Get
            Return _GroupName
        End Get
        Set(ByVal value As String)
            _GroupName = value
        End Set
    End Property


    Private _ScriptName As String
    Public Property ScriptName As String
        Get
            Return _ScriptName
        End Get
        Set(ByVal value As String)
            _ScriptName = value
        End Set
    End Property


    Private _Script As String
    Public Property Script As String
        Get
            Return _Script
        End Get
        Set(ByVal value As String)
            _Script = value
        End Set
    End Property


    ''' <summary>
    ''' Assigns all four arguments through the properties without checking them, so Nothing values
    ''' are stored as given.
    ''' </summary>
    Public Sub New(ByVal group As String, ByVal newScriptName As String, ByVal scriptText As String, ByVal root As TreeNode)
        GroupName = group
        ScriptName = newScriptName
        Script = scriptText
        RootNode = root
    End Sub
End Class
End Namespace
