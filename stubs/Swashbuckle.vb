' Stand-in for Swashbuckle.Core (Swagger for ASP.NET Web API), which no registry serves here.
' EnableSwagger().EnableSwaggerUi() serves swagger/ui/index: a plain HTML page that lists the
' API's routes as Web API's own ApiExplorer describes them.
Imports System.Net
Imports System.Net.Http
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Web.Http
Imports System.Web.Http.Description

Namespace Swashbuckle.Application

    Public Module HttpConfigurationExtensions
        <Extension>
        Public Function EnableSwagger(config As HttpConfiguration) As SwaggerEnabledConfiguration
            Return New SwaggerEnabledConfiguration(config)
        End Function
    End Module

    Public Class SwaggerEnabledConfiguration
        Private ReadOnly _Config As HttpConfiguration

        Public Sub New(config As HttpConfiguration)
            _Config = config
        End Sub

        Public Sub EnableSwaggerUi()
            _Config.Routes.MapHttpRoute("swagger_ui", "swagger/ui/{*assetPath}", Nothing, Nothing, New SwaggerUiHandler(_Config))
        End Sub
    End Class

    Friend Class SwaggerUiHandler
        Inherits HttpMessageHandler
        Private ReadOnly _Config As HttpConfiguration

        Public Sub New(config As HttpConfiguration)
            _Config = config
        End Sub

        ''' <summary>
        ''' Every path under swagger/ui, not only index, gets this same page.
        ''' </summary>
        Protected Overrides Function SendAsync(request As HttpRequestMessage, cancellationToken As CancellationToken) As Task(Of HttpResponseMessage)
            Dim html As New StringBuilder("<!DOCTYPE html><html><head><title>API</title></head><body><h1>API</h1><ul>")
            For Each api As ApiDescription In _Config.Services.GetApiExplorer().ApiDescriptions
                html.Append($"<li>{api.HttpMethod} {WebUtility.HtmlEncode(api.RelativePath)}</li>")
            Next
            html.Append("</ul></body></html>")
            Dim response = request.CreateResponse(HttpStatusCode.OK)
            response.Content = New StringContent(html.ToString(), Encoding.UTF8, "text/html")
            Return Task.FromResult(response)
        End Function
    End Class

End Namespace
