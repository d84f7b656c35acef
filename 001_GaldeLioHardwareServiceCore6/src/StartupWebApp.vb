Imports System.Web.Http
Imports Microsoft.Owin.Cors
Imports Owin
Imports Swashbuckle.Application

''' <summary>
''' OWIN start-up of the HTTP listeners: CORS, the SignalR hubs and the Web API routes
''' (HardwareController's actions as &lt;base&gt;/Hardware/&lt;action&gt;) with the Swagger page
''' &lt;base&gt;/swagger/ui/index.
''' </summary>
Public Class StartupWebApp
    Public Sub Configuration(app As IAppBuilder)
        app.UseCors(CorsOptions.AllowAll)
        app.MapSignalR()
        Dim config As New HttpConfiguration()
        config.Routes.MapHttpRoute("HardwareApi", "{controller}/{action}")
        config.EnableSwagger().EnableSwaggerUi()
        app.UseWebApi(config)
    End Sub
End Class
