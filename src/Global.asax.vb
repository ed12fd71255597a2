Imports System.Web.Http

Public Class WebApiApplication
    Inherits System.Web.HttpApplication

    ''' <summary>
    ''' Runs once when the application starts, handing Web API configuration to
    ''' WebApiConfig.Register.
    ''' </summary>
    Protected Sub Application_Start()
        GlobalConfiguration.Configure(AddressOf WebApiConfig.Register)
    End Sub
End Class
