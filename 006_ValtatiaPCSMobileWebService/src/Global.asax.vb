' Configures Web API once at startup. It maps attribute routes and removes the XML formatter so
' responses are JSON, then finalizes the configuration.
Imports System.Web.Http

Public Class WebApiApplication
    Inherits System.Web.HttpApplication

    Sub Application_Start()
        GlobalConfiguration.Configuration.MapHttpAttributeRoutes()

        ' Remove XmlFormatter
        GlobalConfiguration.Configuration.Formatters.Remove(GlobalConfiguration.Configuration.Formatters.XmlFormatter)

        ' Initialise WebAPI
        GlobalConfiguration.Configuration.EnsureInitialized()
    End Sub
End Class
