Imports Microsoft.Owin
Imports Microsoft.Owin.Cors
Imports Microsoft.Owin.Security.Jwt
Imports Microsoft.Owin.Security
Imports Owin
Imports System.Configuration
Imports System
Imports System.IdentityModel.Tokens.Jwt
Imports System.Text

Namespace SierraWebApi
    ''' <summary>
    ''' Configures the OWIN pipeline. CORS is opened to every origin, and JWT bearer tokens are
    ''' validated against the configured issuer and audience and a symmetric key built from the
    ''' UTF-8 bytes of mStrSecretKey. The middleware is passive, so a token is checked only when the
    ''' bearer authentication type is requested.
    ''' </summary>
    Public Class Startup
        Public Sub Configuration(app As IAppBuilder)
            app.UseCors(CorsOptions.AllowAll)

            app.UseJwtBearerAuthentication(
                New JwtBearerAuthenticationOptions With {
                    .AuthenticationMode = AuthenticationMode.Passive,
                    .TokenValidationParameters = New Microsoft.IdentityModel.Tokens.TokenValidationParameters() With {
                        .ValidateIssuer = True,
                        .ValidateAudience = True,
                        .ValidateIssuerSigningKey = True,
                        .ValidIssuer = mStrIssuerURL,
                        .ValidAudience = mStrAudience,
                        .IssuerSigningKey = New Microsoft.IdentityModel.Tokens.SymmetricSecurityKey(System.Text.Encoding.UTF8.GetBytes(mStrSecretKey)),
                        .ValidateLifetime = True,
                        .LifetimeValidator = AddressOf LifetimeValidator
                    }
                }
            )
        End Sub

        ''' <summary>
        ''' Replaces the default lifetime check: a token passes only if it has an expiry later than
        ''' the current UTC time. notBefore is ignored and no clock skew is allowed, so a token that
        ''' expired one second ago fails, as does one with no expiry.
        ''' </summary>
        Public Function LifetimeValidator(notBefore As Date?, expires As Date?, securityToken As Microsoft.IdentityModel.Tokens.SecurityToken, validationParameters As Microsoft.IdentityModel.Tokens.TokenValidationParameters) As Boolean
            If (expires.HasValue) Then
                If (expires > Date.UtcNow) Then
                    Return True
                End If
            End If
            Return False
        End Function
    End Class
End Namespace
