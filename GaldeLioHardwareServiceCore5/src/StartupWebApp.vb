Imports Microsoft.Owin.Cors
Imports Owin

''' <summary>
''' Configures the HTTP listener: CORS open to web pages, and SignalR at /signalr under the base
''' address.
''' </summary>
Public Class StartupWebApp
    Public Sub Configuration(app As IAppBuilder)
        app.UseCors(CorsOptions.AllowAll)
        app.MapSignalR()
    End Sub
End Class
