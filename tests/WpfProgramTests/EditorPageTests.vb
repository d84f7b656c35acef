Imports System.Text.RegularExpressions
Imports Microsoft.ClearScript.V8

''' <summary>The script editor's page (HWConfig6/MonacoEditor.html) without Monaco, run in V8 with a stand-in document.</summary>
Public Class EditorPageTests

    ''' <summary>setEditorValue (Clear, or a script pushed in) reports the text to the window, as typing does.</summary>
    <Fact>
    Public Sub PlainTextSetValueNotifiesTheWindow()
        Dim html = File.ReadAllText(Path.Combine(ResourceTests.RepoRoot(), "003_GaldeLio", "src", "HWConfig6", "MonacoEditor.html"))
        Using engine As New V8ScriptEngine()
            engine.Execute("var told = null, element = { style: {}, addEventListener: function () { } };" &
                "var document = { getElementById: function () { return element; }, createElement: function () { return {}; }, head: { appendChild: function () { } } };" &
                "var chrome = { webview: { hostObjects: { sync: { MonacoCallback: { OnMonacoEditorTextChanged: function (t) { told = t; } } } } } };")
            engine.Execute(Regex.Match(html, "<script>(.*)</script>", RegexOptions.Singleline).Groups(1).Value)
            engine.Execute("element.value = 'old script'; setEditorValue('');")
            Assert.Equal("", engine.Evaluate("told"))
        End Using
    End Sub

End Class
