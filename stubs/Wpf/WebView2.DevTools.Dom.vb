' Stand-in for WebView2.DevTools.Dom (WebView2DevToolsContext and CreateDevToolsContextAsync):
' calls a function of the page loaded in a WebView2 with JSON arguments and returns its result.
Imports System.Runtime.CompilerServices
Imports System.Web.Script.Serialization
Imports Microsoft.Web.WebView2.Core

Namespace WebView2.DevTools.Dom

    Public Class WebView2DevToolsContext
        Private ReadOnly _Core As CoreWebView2
        Private Shared ReadOnly Json As New JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}

        Friend Sub New(core As CoreWebView2)
            _Core = core
        End Sub

        ''' <summary>Runs name(args...) in the page, for example setEditorValue("text").</summary>
        Public Async Function EvaluateFunctionAsync(name As String, ParamArray args As Object()) As Task(Of JsonValue)
            Dim argText = String.Join(",", If(args, {}).Select(Function(a) Json.Serialize(a)))
            Dim result = Await _Core.ExecuteScriptAsync($"{name}({argText})")
            Return New JsonValue(result)
        End Function

        ''' <summary>A function's result as the page returned it, in JSON.</summary>
        Public Class JsonValue
            Private ReadOnly _Json As String
            Friend Sub New(json As String)
                _Json = json
            End Sub
            Public Function GetString() As String
                If String.IsNullOrEmpty(_Json) OrElse _Json = "null" Then Return Nothing
                Return CStr(WebView2DevToolsContext.Json.DeserializeObject(_Json))
            End Function
        End Class
    End Class

    Public Module WebView2DevToolsContextExtensions
        <Extension()>
        Public Function CreateDevToolsContextAsync(core As CoreWebView2) As Task(Of WebView2DevToolsContext)
            Return Task.FromResult(New WebView2DevToolsContext(core))
        End Function
    End Module

End Namespace
