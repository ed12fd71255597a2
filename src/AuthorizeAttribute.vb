Imports System.Net
Imports System.Web.Http.Controllers
Imports System.Web
Imports System.Net.Http
Imports System.Web.Http
Imports System.Text
Imports Newtonsoft.Json

''' <summary>
''' Replaces Web API's stock authorization filter so that each request's outcome is recorded through
''' AddCardexTokens, along with the path, HTTP method, client IP and the bearer token with "Bearer "
''' removed. OnAuthorization calls IsAuthorized first. MyAuthorizeAttribute overrides IsAuthorized
''' and sets the shared mStrAuthorizationOverride flag. OnAuthorization then either logs Accepted
''' and lets the action run, or hands over to HandleUnauthorizedRequest. That handler sends 401 to
''' unauthenticated callers and 403 to authenticated ones, each with a JSON message body.
''' </summary>
Public Class AuthorizeAttribute
    Inherits System.Web.Http.AuthorizeAttribute

    Protected Overrides Sub HandleUnauthorizedRequest(actionContext As HttpActionContext)
        ' Reads the principal from the System.Web host context. Unauthenticated callers get 401
        ' here; authenticated callers whose check failed get 403 in the Else branch.
        If Not System.Web.HttpContext.Current.User.Identity.IsAuthenticated Then
            ' The base call sets its own 401 response, which the JSON response built at the end of
            ' this branch replaces.
            MyBase.HandleUnauthorizedRequest(actionContext)
            Dim mBearerToken As String = String.Empty
            With actionContext.Request
                Dim headers = .Headers
                Dim method = .Method.ToString()
                If headers.Contains("Authorization") Then
                    mBearerToken = headers.GetValues("Authorization").FirstOrDefault()
                End If

                ' Replace strips every occurrence of "Bearer ", not only the prefix, so "Bearer
                ' abc" becomes "abc". A missing header leaves the empty string, which fails
                ' StartsWith and is logged as it is.
                If mBearerToken.StartsWith("Bearer ") Then
                    mBearerToken = mBearerToken.Replace("Bearer ", "")
                End If

                AddCardexTokens(actionContext.Request.RequestUri.AbsolutePath, method, System.Net.HttpStatusCode.Unauthorized, System.Net.HttpStatusCode.Unauthorized.ToString(), GetIpAddress().Trim(), mBearerToken)

            End With
            Dim json As String = JsonConvert.SerializeObject(New With {.Message = "Authorization has been denied for this request."})
            actionContext.Response = New HttpResponseMessage With {
                    .StatusCode = HttpStatusCode.Unauthorized,
                    .Content = New StringContent(json, Encoding.UTF8, "application/json")
                }
        Else
            Dim mBearerToken As String = String.Empty
            With actionContext.Request
                Dim headers = .Headers
                Dim method = .Method.ToString()
                If headers.Contains("Authorization") Then
                    mBearerToken = headers.GetValues("Authorization").FirstOrDefault()
                End If

                If mBearerToken.StartsWith("Bearer ") Then
                    mBearerToken = mBearerToken.Replace("Bearer ", "")
                End If
                AddCardexTokens(actionContext.Request.RequestUri.AbsolutePath, method, System.Net.HttpStatusCode.Forbidden, System.Net.HttpStatusCode.Forbidden.ToString(), GetIpAddress().Trim(), mBearerToken)
            End With
            Dim json As String = JsonConvert.SerializeObject(New With {.Message = "Client authenticated but does not have permission to access the requested resource."})
            actionContext.Response = New HttpResponseMessage With {
                    .StatusCode = HttpStatusCode.Forbidden,
                    .Content = New StringContent(json, Encoding.UTF8, "application/json")
                }
        End If
    End Sub

    Public Overrides Sub OnAuthorization(actionContext As HttpActionContext)
        ' IsAuthorized is evaluated first in this condition, so the debug flag it sets is current
        ' when the Else branch reads it. AllowAnonymous on the action or the controller sends a
        ' failed check to the Else branch, where it is logged as Accepted.
        If Not IsAuthorized(actionContext) AndAlso Not (actionContext.ActionDescriptor.GetCustomAttributes(Of AllowAnonymousAttribute)().Any() OrElse
                actionContext.ControllerContext.ControllerDescriptor.GetCustomAttributes(Of AllowAnonymousAttribute)().Any()) Then
            HandleUnauthorizedRequest(actionContext)
        Else
            Dim mBearerToken As String = String.Empty
            With actionContext.Request
                Dim headers = .Headers
                Dim method = .Method.ToString()
                If headers.Contains("Authorization") Then
                    mBearerToken = headers.GetValues("Authorization").FirstOrDefault()
                End If

                If mBearerToken.StartsWith("Bearer ") Then
                    mBearerToken = mBearerToken.Replace("Bearer ", "")
                End If

                ' When IsAuthorized took the debug override, a fixed marker is logged in place of
                ' whatever token the header carried.
                If (mStrAuthorizationOverride = True) Then
                    mBearerToken = "DEBUG MODE"
                End If

                ' No response is set here, so Web API goes on to run the action.
                AddCardexTokens(actionContext.Request.RequestUri.AbsolutePath, method, System.Net.HttpStatusCode.Accepted, System.Net.HttpStatusCode.Accepted.ToString(), GetIpAddress().Trim(), mBearerToken)

            End With
        End If
    End Sub

End Class

Public Class MyAuthorizeAttribute
    Inherits AuthorizeAttribute

    ''' <summary>
    ''' Resets the shared flag on every call so it reflects the latest call. While GetDebugVar
    ''' returns True, every request is authorized without consulting the principal.
    ''' </summary>
    Protected Overrides Function IsAuthorized(actioncontext As HttpActionContext) As Boolean
        mStrAuthorizationOverride = False
        If GetDebugVar() = True Then
            mStrAuthorizationOverride = True
            IsAuthorized = True
        Else
            ' Do your normal authorization logic
            IsAuthorized = MyBase.IsAuthorized(actioncontext)
        End If
    End Function

End Class
