Namespace My
    Partial Friend Class MyApplication
        ''' <summary>
        ''' The profile whose server configuration the dialogs read: /profile=NAME on the command
        ''' line, else profile1, as for the server program.
        ''' </summary>
        Public ReadOnly Property ProfileName As String
            Get
                Dim arg = Environment.GetCommandLineArgs().FirstOrDefault(Function(a) a.ToLower().StartsWith("/profile="))
                Return If(arg Is Nothing, "profile1", arg.Substring(arg.IndexOf("=") + 1))
            End Get
        End Property
    End Class
End Namespace
