Imports Mono.Data.Sqlite

' The service started as the README starts it, on its own loopback port, from its own copy of the built site.
Public Class Service
    Implements IDisposable

    Public ReadOnly Site As String
    Private ReadOnly objProcess As Process
    Private ReadOnly objClient As New HttpClient
    Private ReadOnly strUrl As String

    ''' <summary>
    ''' Each instance works on its own copy of the built site under the temp directory, named by
    ''' port, so services on different ports share no database, configuration or log. App_Data is
    ''' removed from the copy before the start.
    ''' </summary>
    Public Sub New(intPort As Integer, Optional blnDebug As Boolean = False, Optional blnJwtParameters As Boolean = True)
        Dim strRoot = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../.."))
        Site = Path.Combine(Path.GetTempPath(), "sierra-test-" & intPort)
        Process.Start("rm", "-rf " & Site).WaitForExit()
        Process.Start("cp", "-r " & Path.Combine(strRoot, "site") & " " & Site).WaitForExit()
        Process.Start("rm", "-rf " & Path.Combine(Site, "App_Data")).WaitForExit()
        ' The placeholder API key becomes 'test-key', which the tests then send, and the debug
        ' switch changes only when asked.
        Dim strConfig = File.ReadAllText(Site & "/Web.config").Replace("""ApiKey"" value=""YOUR_API_KEY""", """ApiKey"" value=""test-key""")
        If blnDebug Then strConfig = strConfig.Replace("""DebugMode"" value=""false""", """DebugMode"" value=""true""")
        File.WriteAllText(Site & "/Web.config", strConfig)
        If Not blnJwtParameters Then File.Delete(Site & "/JWT_Parameters.json")
        ' start.sh is given the port and the site copy as its arguments.
        objProcess = Process.Start(New ProcessStartInfo(Path.Combine(strRoot, "start.sh"), intPort & " " & Site) With {.UseShellExecute = False})
        strUrl = "http://127.0.0.1:" & intPort
        ' Every request carries this Origin, which the CORS test expects echoed back.
        objClient.DefaultRequestHeaders.Add("Origin", "http://caller.test")
        ' Waits up to 120 tries of 500 ms, about a minute, for /orders to answer with anything but
        ' 502. A refused connection surfaces from .Result as an AggregateException and counts as
        ' not ready.
        For intTry = 1 To 120
            Try
                If Send("/orders").StatusCode <> HttpStatusCode.BadGateway Then Exit For
            Catch ex As AggregateException
            End Try
            Threading.Thread.Sleep(500)
        Next
    End Sub

    ' GET, or POST of a JSON body when one is given.
    Public Function Send(strPath As String, Optional strToken As String = Nothing, Optional strBody As String = Nothing) As HttpResponseMessage
        Dim objRequest As New HttpRequestMessage(If(strBody Is Nothing, HttpMethod.Get, HttpMethod.Post), strUrl & strPath)
        If strToken IsNot Nothing Then objRequest.Headers.Authorization = New Headers.AuthenticationHeaderValue("Bearer", strToken)
        If strBody IsNot Nothing Then objRequest.Content = New StringContent(strBody, Text.Encoding.UTF8, "application/json")
        Return objClient.SendAsync(objRequest).Result
    End Function

    Public Function Token(strUser As String, Optional intMinutes As Integer = 60) As String
        ' Signs with the copy's own JWT_Parameters.json, so the token matches what the running
        ' service checks.
        Return SignIn.Program.CreateToken(strUser, intMinutes, Site & "/JWT_Parameters.json")
    End Function

    Public Function Sql(strSql As String, ParamArray values As Object()) As Object
        Using objConnection As New SqliteConnection("Data Source=" & Site & "/App_Data/sierra.db")
            objConnection.Open()
            Using objCommand = objConnection.CreateCommand()
                objCommand.CommandText = strSql
                For i = 0 To values.Length - 1
                    objCommand.Parameters.AddWithValue("@p" & i, values(i))
                Next
                Return objCommand.ExecuteScalar()
            End Using
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Sends SIGTERM and then waits up to ten seconds for the script to exit.
        Process.Start("kill", "-TERM " & objProcess.Id).WaitForExit()
        objProcess.WaitForExit(10000)
    End Sub
End Class

Public Class MainService
    Inherits Service

    Public Sub New()
        MyBase.New(18080)
        ' Runs after the base constructor has waited for the service, seeding an active and an
        ' inactive user for the shared tests.
        Sql("INSERT INTO users (user, valid) VALUES ('admin', '1'), ('inactive', '0')")
    End Sub
End Class

Public Module Extensions
    <Runtime.CompilerServices.Extension>
    Public Function Body(objResponse As HttpResponseMessage) As String
        Return objResponse.Content.ReadAsStringAsync().Result
    End Function
End Module
