Imports System.Reflection
Imports System.Resources
Imports System.Text.RegularExpressions

''' <summary>The pages and images the WPF programs name, looked up in their built *.g.resources.</summary>
Public Class ResourceTests

    ''' <summary>The folder of GaldeLio.slnx, above the tests' bin folder.</summary>
    Friend Shared Function RepoRoot() As String
        Dim root = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(root, "GaldeLio.slnx"))
            root = Path.GetDirectoryName(root)
        Loop
        Return root
    End Function

    ''' <summary>
    ''' Every StartupUri, /NAME;component/ URI and relative image URI in the program's XAML and code
    ''' is a key of its HWMonitor6.g.resources / HWConfig6.g.resources (pages as .baml, at the root).
    ''' </summary>
    <Theory>
    <InlineData("002_GaldeLio", "HWMonitor6")>
    <InlineData("003_GaldeLio", "HWConfig6")>
    Public Sub EveryNamedPageAndImageIsBuiltIn(part As String, program As String)
        Dim src = Path.Combine(RepoRoot(), part, "src")
        Dim exe = Assembly.ReflectionOnlyLoadFrom(Path.Combine(src, "bin", "Debug", "net48", program & ".exe"))
        Dim keys As New List(Of String)
        Using reader As New ResourceReader(exe.GetManifestResourceStream(program & ".g.resources"))
            Dim e = reader.GetEnumerator()
            Do While e.MoveNext()
                keys.Add(CStr(e.Key))
            Loop
        End Using
        Dim named As New List(Of String)
        Dim uri As New Regex("StartupUri=""([^""]+)""|""/" & program & ";component/([^""]+)""|""([^""{}:/][^""{}:]*\.(?:png|ico|jpg|bmp|gif))""", RegexOptions.IgnoreCase)
        For Each f In Directory.GetFiles(Path.Combine(src, program)).Where(Function(n) n.EndsWith(".xaml") OrElse n.EndsWith(".vb"))
            For Each m As Match In uri.Matches(File.ReadAllText(f))
                named.Add(Regex.Replace((m.Groups(1).Value & m.Groups(2).Value & m.Groups(3).Value).ToLowerInvariant(), "\.xaml$", ".baml"))
            Next
        Next
        Assert.NotEmpty(named)
        Assert.Empty(named.Except(keys))
    End Sub

End Class
