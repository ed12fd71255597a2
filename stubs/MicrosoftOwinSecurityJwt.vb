' Stand-in for the Microsoft.Owin.Security.Jwt package, which no registry here serves: only the members that
' Startup.vb calls. It hands on to the served OAuth bearer middleware and validates tokens with System.IdentityModel.Tokens.Jwt.
Imports System.IdentityModel.Tokens.Jwt
Imports System.Runtime.CompilerServices
Imports Microsoft.IdentityModel.Tokens
Imports Microsoft.Owin.Security
Imports Microsoft.Owin.Security.OAuth
Imports Owin

Namespace Global.Microsoft.Owin.Security.Jwt
    Public Class JwtBearerAuthenticationOptions
        Public Property AuthenticationMode As AuthenticationMode = AuthenticationMode.Active
        Public Property TokenValidationParameters As TokenValidationParameters
    End Class

    Public Module JwtBearerAuthenticationExtensions
        <Extension>
        Public Function UseJwtBearerAuthentication(app As IAppBuilder, options As JwtBearerAuthenticationOptions) As IAppBuilder
            Return app.UseOAuthBearerAuthentication(New OAuthBearerAuthenticationOptions With {
                .AuthenticationType = "Bearer",
                .AuthenticationMode = options.AuthenticationMode,
                .AccessTokenFormat = New JwtFormat(options.TokenValidationParameters)
            })
        End Function
    End Module

    Friend Class JwtFormat
        Implements ISecureDataFormat(Of AuthenticationTicket)

        Private ReadOnly objParameters As TokenValidationParameters

        Public Sub New(objValidationParameters As TokenValidationParameters)
            objParameters = objValidationParameters
        End Sub

        Public Function Protect(data As AuthenticationTicket) As String Implements ISecureDataFormat(Of AuthenticationTicket).Protect
            Throw New NotSupportedException()
        End Function

        ' The ticket of a valid token; Nothing (no identity) for a bad, foreign or expired one.
        Public Function Unprotect(protectedText As String) As AuthenticationTicket Implements ISecureDataFormat(Of AuthenticationTicket).Unprotect
            Try
                Dim objToken As SecurityToken = Nothing
                Dim objPrincipal = New JwtSecurityTokenHandler().ValidateToken(protectedText, objParameters, objToken)
                Return New AuthenticationTicket(New ClaimsIdentity(objPrincipal.Claims, "Bearer"), New AuthenticationProperties())
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
    End Class
End Namespace
