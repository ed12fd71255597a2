Imports System.Collections.Generic
Imports System.Text
Imports System.Web.Http
Imports System.Web.Http.Description
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Claims
Imports Newtonsoft.Json
Imports SierraApiPdv.PdvOrders
Imports SierraWebApi.SierraWebApi
Imports PdvOrders_Structures
Imports Swagger.Net.Annotations

Namespace Controllers
    ''' <summary>
    ''' Exposes GET endpoints for orders, auditoria and tickets, and a POST on tickets that checks
    ''' an API key carried in the URL, all behind the global authorization filter. Each action tags
    ''' the request with a fresh GUID session id and reads the "user" claim from the bearer
    ''' identity. It looks that user up with QueryUserData and stops with 503 on a failed lookup or
    ''' 401 on an inactive account. When the identity has no claims, it uses fixed anonymous values
    ''' instead. The GET actions then pass the session id, IP, path, method and user to a
    ''' SierraApiPdv class, which returns JSON text. That text is parsed into an internal type whose
    ''' string status decides between the success payload and an error reply.
    ''' </summary>
    <SwaggerResponse(HttpStatusCode.Unauthorized, "Ha sido negada esta solicitud por falta de autorizacion.")>
    <SwaggerResponse(HttpStatusCode.Forbidden, "No tiene permisos para esta solicitud.")>
    <SwaggerResponse(HttpStatusCode.BadRequest, "Error en solicitud.")>
    <SwaggerResponse(HttpStatusCode.InternalServerError, "Error de aplicacion interno.")>
    Public Class SierraPdvController
        Inherits ApiController

        <Route("orders")>
        <ResponseType(GetType(Orders))>
        <HttpGet>
        <SwaggerProduces("application/json")>
        Public Function GetOrders() As IHttpActionResult

            ' A new GUID per call ties together every activity-log line and the backend call for
            ' this one request.
            Dim strSessionId As String = Guid.NewGuid().ToString()
            Dim strClientIp As String = GetIpAddress()
            Dim strMethod = Me.ActionContext.Request.Method.ToString()
            Dim strUrlPath = Me.ActionContext.Request.RequestUri.AbsolutePath
            Dim strUserName = String.Empty
            ' dataUser starts as a new User_Data. It is then either replaced by the lookup result
            ' or filled with the fixed anonymous values below.
            Dim dataUser As New User_Data

            Dim identity = TryCast(User.Identity, ClaimsIdentity)

            ' Any claims at all send the request down the looked-up-user path; a principal with no
            ' claims takes the anonymous branch at the end.
            If identity.Claims.Count > 0 Then
                If (identity IsNot Nothing) Then
                    Dim claims = identity.Claims
                    ' Takes the first claim whose type is exactly "user". With no such claim, the
                    ' null-conditional leaves strUserName as Nothing, and that is what
                    ' QueryUserData receives.
                    strUserName = claims.Where(Function(p) Object.Equals(p.Type, "user")).FirstOrDefault()?.Value
                End If

                dataUser = QueryUserData(strUserName, 0)

                ' A false status means the lookup itself failed, so the reply is 503 carrying the
                ' lookup's own message rather than a verdict on the account.
                If dataUser.status <> True Then
                    '503
                    ' Database error
                    Dim objErrorQuery As New JSON_Token_ResponseError
                    objErrorQuery.error = "sqlite_error"
                    objErrorQuery.msg = dataUser.msg

                    WriteActivityLog("SessionID: " & strSessionId & " -- " & strClientIp & " -- User: " & strUserName & " -- " & objErrorQuery.error & " " & objErrorQuery.msg, 1)

                    Dim strJson As String = JsonConvert.SerializeObject(objErrorQuery)
                    Dim response As HttpResponseMessage = Request.CreateResponse(HttpStatusCode.ServiceUnavailable)
                    response.Content = New StringContent(strJson, Encoding.UTF8, "application/json")
                    ' Location echoes the full request URI, query string included, back to the
                    ' caller.
                    response.Headers.Location = New Uri(Request.RequestUri.ToString())

                    Return ResponseMessage(response)
                End If

                ' Only a non-empty valid value other than "0" lets the call through. For example,
                ' "1" passes, while "" or "0" returns 401 invalid_grant.
                If String.IsNullOrEmpty(dataUser.valid) = True OrElse dataUser.valid = "0" Then
                    '401
                    Dim objError As New JSON_Token_ResponseError
                    objError.error = "invalid_grant"
                    objError.msg = "Sorry your account is inactive. Please contact your administrator."

                    Dim strJson As String = JsonConvert.SerializeObject(objError)
                    WriteActivityLog("SessionID: " & strSessionId & " -- " & strClientIp & " -- User: " & strUserName & " -- " & objError.error & " " & objError.msg, 1)
                    Dim response As HttpResponseMessage = Request.CreateResponse(HttpStatusCode.Unauthorized)
                    response.Content = New StringContent(strJson, Encoding.UTF8, "application/json")
                    response.Headers.Location = New Uri(Request.RequestUri.ToString())

                    Return ResponseMessage(response)
                End If

            Else
                'not authenticated
                dataUser.userid = "999"
                ' No lookup or account check runs on this path, so requests that reach here are
                ' served and logged under these fixed values.
                dataUser.user = "Anonymous"
            End If

            ' The log uses dataUser.user, so a looked-up request shows the stored name and the
            ' claim-less path shows "Anonymous".
            WriteActivityLog("SessionID: " & strSessionId & " -- " & strClientIp & " -- User: " & dataUser.user & " -- REQUEST GET Orders.", 1)
            Dim objPdvGetOrders As New SierraApiPdv.PdvOrders
            ' The backend returns JSON text rather than an object, so it is parsed into
            ' OrdersInternal before anything is read from it.
            Dim objOrders = JsonConvert.DeserializeObject(Of OrdersInternal)(objPdvGetOrders.GetOrders(strSessionId, strClientIp, strUrlPath, dataUser.userid, dataUser.user, strMethod))


            Dim httpResponse As HttpResponseMessage
            Dim jsonOutput As String

            ' status is compared as text, so only the exact string "200" counts as success.
            If objOrders.status = "200" Then
                httpResponse = Request.CreateResponse(HttpStatusCode.OK)
                ' ticket is written out verbatim rather than serialized again, so whatever text
                ' the backend put there becomes the response body.
                jsonOutput = objOrders.ticket
            Else
                httpResponse = Request.CreateResponse(HttpStatusCode.BadRequest)
                ' Any other status becomes a 400 with a generic error body; the backend's own
                ' status is not passed on.
                jsonOutput = JsonConvert.SerializeObject(New JSON_Token_ResponseError With {.error = "Error!!", .msg = "Error al generar datos."})
            End If

            ' Both branches end here, so success and error bodies share the UTF-8 JSON content
            ' type.
            httpResponse.Content = New StringContent(jsonOutput, Encoding.UTF8, "application/json")

            ' ResponseMessage wraps the prepared message so that Web API sends it as built,
            ' without content negotiation.
            Return Me.ResponseMessage(httpResponse)
        End Function

        <Route("auditoria")>
        <ResponseType(GetType(auditoria))>
        <HttpGet>
        <SwaggerProduces("application/json")>
        Public Function GetAuditoria(Optional fecha As String = "today") As IHttpActionResult
            Dim strSessionId As String = Guid.NewGuid().ToString()
            Dim strClientIp As String = GetIpAddress()
            Dim strMethod = Me.ActionContext.Request.Method.ToString()
            Dim strUrlPath = Me.ActionContext.Request.RequestUri.AbsolutePath
            Dim strUserName = String.Empty
            Dim dataUser As New User_Data

            Dim identity = TryCast(User.Identity, ClaimsIdentity)

            ' Same claim lookup, account checks, and 503 and 401 replies as in GetOrders.
            If identity.Claims.Count > 0 Then
                If (identity IsNot Nothing) Then
                    Dim claims = identity.Claims
                    strUserName = claims.Where(Function(p) Object.Equals(p.Type, "user")).FirstOrDefault()?.Value
                End If

                dataUser = QueryUserData(strUserName, 0)

                If dataUser.status <> True Then
                    '503
                    ' Database error
                    Dim objErrorQuery As New JSON_Token_ResponseError
                    objErrorQuery.error = "sqlite_error"
                    objErrorQuery.msg = dataUser.msg

                    WriteActivityLog("SessionID: " & strSessionId & " -- " & strClientIp & " -- User: " & strUserName & " -- " & objErrorQuery.error & " " & objErrorQuery.msg, 1)

                    Dim strJson As String = JsonConvert.SerializeObject(objErrorQuery)
                    Dim response As HttpResponseMessage = Request.CreateResponse(HttpStatusCode.ServiceUnavailable)
                    response.Content = New StringContent(strJson, Encoding.UTF8, "application/json")
                    response.Headers.Location = New Uri(Request.RequestUri.ToString())

                    Return ResponseMessage(response)
                End If

                If String.IsNullOrEmpty(dataUser.valid) = True OrElse dataUser.valid = "0" Then
                    '401
                    Dim objError As New JSON_Token_ResponseError
                    objError.error = "invalid_grant"
                    objError.msg = "Sorry your account is inactive. Please contact your administrator."

                    Dim strJson As String = JsonConvert.SerializeObject(objError)
                    WriteActivityLog("SessionID: " & strSessionId & " -- " & strClientIp & " -- User: " & strUserName & " -- " & objError.error & " " & objError.msg, 1)
                    Dim response As HttpResponseMessage = Request.CreateResponse(HttpStatusCode.Unauthorized)
                    response.Content = New StringContent(strJson, Encoding.UTF8, "application/json")
                    response.Headers.Location = New Uri(Request.RequestUri.ToString())

                    Return ResponseMessage(response)
                End If

            Else
                'not authenticated
                dataUser.userid = "999"
                dataUser.user = "Anonymous"
            End If

            WriteActivityLog("SessionID: " & strSessionId & " -- " & strClientIp & " -- User: " & dataUser.user & " -- REQUEST GET Orders.", 1)
            Dim objPdvGetAud As New SierraApiPdv.PdvAud
            ' PdvAud answers with JSON text, which is parsed into auditoriaInternal before its
            ' status is compared with "200".
            Dim objAuditoria = JsonConvert.DeserializeObject(Of auditoriaInternal)(objPdvGetAud.GetAuditoriaIngresos(fecha, strSessionId, strClientIp, strUrlPath, dataUser.userid, dataUser.user, strMethod))


            Dim httpResponse As HttpResponseMessage
            Dim jsonOutput As String

            If objAuditoria.status = "200" Then
                httpResponse = Request.CreateResponse(HttpStatusCode.OK)
                ' Unlike GetOrders, the payload here is an object, audResponse, which is
                ' serialized to form the body.
                jsonOutput = JsonConvert.SerializeObject(objAuditoria.audResponse)
            Else
                httpResponse = Request.CreateResponse(HttpStatusCode.InternalServerError)
                ' On failure the reply is 500 with an auditoria carrying status "500" and an empty
                ' dataAud, so clients receive the same shape as on success.
                jsonOutput = JsonConvert.SerializeObject(New auditoria With {.status = "500", .data = New dataAud})
            End If

            httpResponse.Content = New StringContent(jsonOutput, Encoding.UTF8, "application/json")

            Return Me.ResponseMessage(httpResponse)
        End Function

        <Route("tickets")>
        <ResponseType(GetType(tickets))>
        <HttpGet>
        <SwaggerProduces("application/json")>
        Public Function GetTickets(Optional fecha As String = "today") As IHttpActionResult
            Dim strSessionId As String = Guid.NewGuid().ToString()
            Dim strClientIp As String = GetIpAddress()
            Dim strMethod = Me.ActionContext.Request.Method.ToString()
            Dim strUrlPath = Me.ActionContext.Request.RequestUri.AbsolutePath
            Dim strUserName = String.Empty
            Dim dataUser As New User_Data

            Dim identity = TryCast(User.Identity, ClaimsIdentity)

            If identity.Claims.Count > 0 Then
                If (identity IsNot Nothing) Then
                    Dim claims = identity.Claims
                    strUserName = claims.Where(Function(p) Object.Equals(p.Type, "user")).FirstOrDefault()?.Value
                End If

                dataUser = QueryUserData(strUserName, 0)

                If dataUser.status <> True Then
                    '503
                    ' Database error
                    Dim objErrorQuery As New JSON_Token_ResponseError
                    objErrorQuery.error = "sqlite_error"
                    objErrorQuery.msg = dataUser.msg

                    WriteActivityLog("SessionID: " & strSessionId & " -- " & strClientIp & " -- User: " & strUserName & " -- " & objErrorQuery.error & " " & objErrorQuery.msg, 1)

                    Dim strJson As String = JsonConvert.SerializeObject(objErrorQuery)
                    Dim response As HttpResponseMessage = Request.CreateResponse(HttpStatusCode.ServiceUnavailable)
                    response.Content = New StringContent(strJson, Encoding.UTF8, "application/json")
                    response.Headers.Location = New Uri(Request.RequestUri.ToString())

                    Return ResponseMessage(response)
                End If

                If String.IsNullOrEmpty(dataUser.valid) = True OrElse dataUser.valid = "0" Then
                    '401
                    Dim objError As New JSON_Token_ResponseError
                    objError.error = "invalid_grant"
                    objError.msg = "Sorry your account is inactive. Please contact your administrator."

                    Dim strJson As String = JsonConvert.SerializeObject(objError)
                    WriteActivityLog("SessionID: " & strSessionId & " -- " & strClientIp & " -- User: " & strUserName & " -- " & objError.error & " " & objError.msg, 1)
                    Dim response As HttpResponseMessage = Request.CreateResponse(HttpStatusCode.Unauthorized)
                    response.Content = New StringContent(strJson, Encoding.UTF8, "application/json")
                    response.Headers.Location = New Uri(Request.RequestUri.ToString())

                    Return ResponseMessage(response)
                End If

            Else
                'not authenticated
                dataUser.userid = "999"
                dataUser.user = "Anonymous"
            End If

            WriteActivityLog("SessionID: " & strSessionId & " -- " & strClientIp & " -- User: " & dataUser.user & " -- REQUEST GET Orders.", 1)
            Dim objPdvGetTickets As New SierraApiPdv.PdvTickets
            ' The backend result is parsed into TicketsInternal; ticketsResponse holds the payload
            ' that is serialized on success.
            Dim objTickets = JsonConvert.DeserializeObject(Of TicketsInternal)(objPdvGetTickets.GetTickets(fecha, strSessionId, strClientIp, strUrlPath, dataUser.userid, dataUser.user, strMethod))


            Dim httpResponse As HttpResponseMessage
            Dim jsonOutput As String

            If objTickets.status = "200" Then
                httpResponse = Request.CreateResponse(HttpStatusCode.OK)
                jsonOutput = JsonConvert.SerializeObject(objTickets.ticketsResponse)
            Else
                httpResponse = Request.CreateResponse(HttpStatusCode.InternalServerError)
                ' On failure the body is an empty ticket list dated by the server's local clock in
                ' yyyy-MM-dd form, not by the requested fecha. For example, fecha "today"
                ' requested just before midnight but answered just after it carries the new day's
                ' date.
                jsonOutput = JsonConvert.SerializeObject(New tickets With {.ticket = New List(Of ticket), .fecha = DateTime.Now.ToString("yyyy-MM-dd")})
            End If

            httpResponse.Content = New StringContent(jsonOutput, Encoding.UTF8, "application/json")

            Return Me.ResponseMessage(httpResponse)


        End Function

        ''' <summary>
        ''' The API key travels as the last path segment, as in tickets/X-API-KEY/{key}. The global
        ''' bearer authorization filter still runs before this action.
        ''' </summary>
        <Route("tickets/X-API-KEY/{APIKey}")>
        <ResponseType(GetType(tickets))>
        <HttpPost>
        <SwaggerProduces("application/json")>
        Public Function PostTickets(<FromBody()> ByVal value As String, ByVal APIKey As String) As IHttpActionResult
            Dim strSessionId As String = Guid.NewGuid().ToString()
            Dim strClientIp As String = GetIpAddress()
            Dim strMethod = Me.ActionContext.Request.Method.ToString()
            Dim strUrlPath = Me.ActionContext.Request.RequestUri.AbsolutePath
            Dim strUserName = String.Empty
            Dim dataUser As New User_Data

            Dim identity = TryCast(User.Identity, ClaimsIdentity)

            ' Claim lookup and account checks run exactly as in the GET actions before the key is
            ' looked at, so an inactive account gets 401 whatever key it sends.
            If identity.Claims.Count > 0 Then
                If (identity IsNot Nothing) Then
                    Dim claims = identity.Claims
                    strUserName = claims.Where(Function(p) Object.Equals(p.Type, "user")).FirstOrDefault()?.Value
                End If

                dataUser = QueryUserData(strUserName, 0)

                If dataUser.status <> True Then
                    '503
                    ' Database error
                    Dim objErrorQuery As New JSON_Token_ResponseError
                    objErrorQuery.error = "sqlite_error"
                    objErrorQuery.msg = dataUser.msg

                    WriteActivityLog("SessionID: " & strSessionId & " -- " & strClientIp & " -- User: " & strUserName & " -- " & objErrorQuery.error & " " & objErrorQuery.msg, 1)

                    Dim strJson As String = JsonConvert.SerializeObject(objErrorQuery)
                    Dim response As HttpResponseMessage = Request.CreateResponse(HttpStatusCode.ServiceUnavailable)
                    response.Content = New StringContent(strJson, Encoding.UTF8, "application/json")
                    response.Headers.Location = New Uri(Request.RequestUri.ToString())

                    Return ResponseMessage(response)
                End If

                If String.IsNullOrEmpty(dataUser.valid) = True OrElse dataUser.valid = "0" Then
                    '401
                    Dim objError As New JSON_Token_ResponseError
                    objError.error = "invalid_grant"
                    objError.msg = "Sorry your account is inactive. Please contact your administrator."

                    Dim strJson As String = JsonConvert.SerializeObject(objError)
                    WriteActivityLog("SessionID: " & strSessionId & " -- " & strClientIp & " -- User: " & strUserName & " -- " & objError.error & " " & objError.msg, 1)
                    Dim response As HttpResponseMessage = Request.CreateResponse(HttpStatusCode.Unauthorized)
                    response.Content = New StringContent(strJson, Encoding.UTF8, "application/json")
                    response.Headers.Location = New Uri(Request.RequestUri.ToString())

                    Return ResponseMessage(response)
                End If

            Else
                'not authenticated
                dataUser.userid = "999"
                dataUser.user = "Anonymous"
            End If

            Dim httpResponse As HttpResponseMessage
            Dim jsonOutput As String

            ' The route value is compared with the ApiKey entry in the application settings. A
            ' match answers 200 with a fixed OK body; any other value answers 401 with an Error
            ' body.
            If APIKey = ConfigurationManager.AppSettings("ApiKey") Then
                jsonOutput = "{ ""msg"":""OK"" }"
                httpResponse = Request.CreateResponse(HttpStatusCode.OK)
            Else
                jsonOutput = "{ ""msg"":""Error"" }"
                httpResponse = Request.CreateResponse(HttpStatusCode.Unauthorized)
            End If
            ' Logged after the key decision, so both outcomes write the same line with no mark of
            ' which one occurred.
            WriteActivityLog("SessionID: " & strSessionId & " -- " & strClientIp & " -- User: " & dataUser.user & " -- REQUEST POST Tickets.", 1)
            httpResponse.Content = New StringContent(jsonOutput, Encoding.UTF8, "application/json")

            Return Me.ResponseMessage(httpResponse)
        End Function

    End Class
End Namespace
