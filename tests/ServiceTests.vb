''' <summary>
''' Drives the running service over HTTP and checks its status codes, bodies, cardex rows and
''' activity log. xUnit builds one MainService for the whole class and passes it to each test's
''' constructor, so these tests share one process and one database. Rows they insert accumulate,
''' which is why each test keeps to its own folio range (101s, 201s, 301s) and its own user or path.
''' StartTests need other start-up settings, so each of its tests starts and disposes its own
''' Service on its own port.
''' </summary>
Public Class ServiceTests
    Implements IClassFixture(Of MainService)

    Private ReadOnly objService As MainService

    Public Sub New(objMainService As MainService)
        objService = objMainService
    End Sub

    <Fact>
    Public Sub AnswersAnOriginWithTheCorsHeader()
        Dim objResponse = objService.Send("/orders", objService.Token("admin"))
        Assert.Equal(HttpStatusCode.OK, objResponse.StatusCode)
        Assert.Equal("http://caller.test", objResponse.Headers.GetValues("Access-Control-Allow-Origin").Single())
    End Sub

    <Fact>
    Public Sub NoTokenIsDeniedAndRecordedInTheCardex()
        Dim objResponse = objService.Send("/auditoria")
        Assert.Equal(HttpStatusCode.Unauthorized, objResponse.StatusCode)
        Assert.Equal("{""Message"":""Authorization has been denied for this request.""}", objResponse.Body())
        ' An unauthenticated request is still recorded, with code 401 and an empty token.
        Assert.Equal(401L, objService.Sql("SELECT code FROM cardex WHERE path = '/auditoria' AND token = ''"))
    End Sub

    <Fact>
    Public Sub ExpiredTokenIsDenied()
        ' The token expired five minutes ago.
        Assert.Equal(HttpStatusCode.Unauthorized, objService.Send("/orders", objService.Token("admin", -5)).StatusCode)
    End Sub

    <Fact>
    Public Sub InactiveAndUnknownUsersGetInvalidGrant()
        For Each strUser In {"inactive", "nobody"}
            Dim objResponse = objService.Send("/orders", objService.Token(strUser))
            Assert.Equal(HttpStatusCode.Unauthorized, objResponse.StatusCode)
            ' The token itself is valid here. 'inactive' has valid '0' and 'nobody' has no row,
            ' and both are refused with invalid_grant.
            Assert.Contains("""error"":""invalid_grant""", objResponse.Body())
        Next
    End Sub

    <Fact>
    Public Sub UnreadableDatabaseGivesSqliteError()
        Dim strDatabase = objService.Site & "/App_Data/sierra.db"
        File.Move(strDatabase, strDatabase & ".bak")
        Try
            ' Replacing the file with plain text makes SQLite reject it. The finally block puts
            ' the real database back so later tests in the shared fixture still work.
            File.WriteAllText(strDatabase, "this is not a database, only some text that fills its header")
            Dim objResponse = objService.Send("/orders", objService.Token("admin"))
            Assert.Equal(HttpStatusCode.ServiceUnavailable, objResponse.StatusCode)
            Assert.Contains("""error"":""sqlite_error""", objResponse.Body())
        Finally
            File.Delete(strDatabase)
            File.Move(strDatabase & ".bak", strDatabase)
        End Try
    End Sub

    <Fact>
    Public Sub ServedRequestLeavesCardexRowAndLogLine()
        objService.Sql("INSERT INTO users (user, valid) VALUES ('cashier', '1')")
        Dim strToken = objService.Token("cashier")
        Assert.Equal(HttpStatusCode.OK, objService.Send("/tickets", strToken).StatusCode)
        ' A served request is recorded with code 202 and the exact token sent.
        Assert.Equal(202L, objService.Sql("SELECT code FROM cardex WHERE path = '/tickets' AND method = 'GET' AND token = @p0", strToken))
        Assert.Contains("User: cashier -- REQUEST GET", File.ReadAllText(objService.Site & "/App_Data/activity.log"))
    End Sub

    <Fact>
    Public Sub OrdersAreListed()
        objService.Sql("INSERT INTO orders (folio, fecha, total) VALUES (101, '2020-01-01 09:00:00', 10), (102, '2020-01-05 10:00:00', 20)")
        Dim strBody = objService.Send("/orders", objService.Token("admin")).Body()
        Assert.Contains("""folio"":101", strBody)
        Assert.Contains("""folio"":102", strBody)
    End Sub

    <Fact>
    Public Sub TicketsAreThoseOfTheDay()
        ' Two tickets fall on the 2nd at different hours and one on the 3rd, so only 201 and 202
        ' must come back.
        objService.Sql("INSERT INTO tickets (folio, fecha, total) VALUES (201, '2020-01-02 09:00:00', 1), (202, '2020-01-02 18:00:00', 2), (203, '2020-01-03 09:00:00', 3)")
        Dim objResponse = objService.Send("/tickets?fecha=2020-01-02", objService.Token("admin"))
        Assert.Equal(HttpStatusCode.OK, objResponse.StatusCode)
        Dim strBody = objResponse.Body()
        Assert.Contains("""folio"":201", strBody)
        Assert.Contains("""folio"":202", strBody)
        Assert.DoesNotContain("""folio"":203", strBody)
        Assert.Contains("""fecha"":""2020-01-02""}", strBody)
    End Sub

    <Fact>
    Public Sub AuditoriaCountsAndSumsTheDay()
        objService.Sql("INSERT INTO tickets (folio, fecha, total) VALUES (301, '2020-02-02 09:00:00', 10.5), (302, '2020-02-02 12:00:00', 4.25), (303, '2020-02-03 09:00:00', 100)")
        Dim objResponse = objService.Send("/auditoria?fecha=2020-02-02", objService.Token("admin"))
        Assert.Equal(HttpStatusCode.OK, objResponse.StatusCode)
        ' 10.5 + 4.25 = 14.75 over two tickets, and 303 falls on the next day and is left out. The
        ' whole body is compared, so field order and number format matter.
        Assert.Equal("{""status"":""200"",""data"":{""fecha"":""2020-02-02"",""tickets"":2,""total"":14.75}}", objResponse.Body())
    End Sub

    <Fact>
    Public Sub NotADateGivesAnEmptyList()
        Dim objResponse = objService.Send("/tickets?fecha=notadate", objService.Token("admin"))
        Assert.Equal(HttpStatusCode.InternalServerError, objResponse.StatusCode)
        ' An unparseable date gives 500, with an empty ticket list in the body.
        Assert.Contains("""ticket"":[]", objResponse.Body())
    End Sub

    <Fact>
    Public Sub PostTicketsChecksTheApiKeySetting()
        ' The key in the path must equal the ApiKey setting, which Service set to 'test-key'. The
        ' placeholder YOUR_API_KEY is refused with 401.
        Dim objResponse = objService.Send("/tickets/X-API-KEY/test-key", objService.Token("admin"), """venta""")
        Assert.Equal(HttpStatusCode.OK, objResponse.StatusCode)
        Assert.Contains("""msg"":""OK""", objResponse.Body())
        objResponse = objService.Send("/tickets/X-API-KEY/YOUR_API_KEY", objService.Token("admin"), """venta""")
        Assert.Equal(HttpStatusCode.Unauthorized, objResponse.StatusCode)
        Assert.Contains("""msg"":""Error""", objResponse.Body())
    End Sub
End Class

Public Class StartTests
    <Fact>
    Public Sub DebugModePassesWithoutTokenAsAnonymous()
        ' Debug mode lets a request through with no token, recorded as 'DEBUG MODE' in the cardex
        ' and as Anonymous in the log.
        Using objService As New Service(18090, blnDebug:=True)
            Assert.Equal(HttpStatusCode.OK, objService.Send("/orders").StatusCode)
            Assert.Equal(202L, objService.Sql("SELECT code FROM cardex WHERE token = 'DEBUG MODE'"))
            Assert.Contains("User: Anonymous", File.ReadAllText(objService.Site & "/App_Data/activity.log"))
        End Using
    End Sub

    <Fact>
    Public Sub MissingJwtParametersStopsTheStart()
        Using objService As New Service(18100, blnJwtParameters:=False)
            ' Without JWT_Parameters.json the service answers with this error text instead of
            ' serving the route.
            Assert.Contains("JWT_Parameters.json Error!!", objService.Send("/orders").Body())
        End Using
    End Sub
End Class
