Imports System.Web.Http
Imports System.Web.Http.Owin
Imports System.Web.Http.WebHost

''' <summary>
''' Registers Web API only after ReadJWTParameters succeeds and throws otherwise, so startup fails.
''' Host authentication is suppressed so that only the bearer filter sets the principal, and
''' MyAuthorizeAttribute applies to every action.
''' </summary>
Public Module WebApiConfig
    Public Sub Register(ByVal config As HttpConfiguration)
        If Not ReadJWTParameters() = True Then
            Throw New Exception("An exception has occurred. JWT_Parameters.json Error!!")
        Else
            config.SuppressDefaultHostAuthentication()
            config.Filters.Add(New System.Web.Http.HostAuthenticationFilter("Bearer"))
            config.Filters.Add(New MyAuthorizeAttribute())

            ' Configuración y servicios de API web
            ' Rutas de API web
            config.MapHttpAttributeRoutes()

            config.Routes.MapHttpRoute(
                name:="DefaultApi",
                routeTemplate:="{controller}/{id}",
                defaults:=New With {.id = RouteParameter.Optional}
            )
        End If
    End Sub
End Module
