Imports Mono.Data.Sqlite
Imports Newtonsoft.Json.Linq
Imports SierraApiPdv

Public Module ApiModule
    Public mStrIssuerURL As String = String.Empty
    Public mStrAudience As String = String.Empty
    Public mStrSecretKey As String = String.Empty
    Public mStrAuthorizationOverride As Boolean = False
    Private ReadOnly objLogLock As New Object

    ''' <summary>
    ''' Loads issuer, audience and signing key from JWT_Parameters.json in the base directory. A
    ''' missing file, bad JSON or a missing key ends in False instead of an exception, and fields
    ''' set before the failure keep their new values.
    ''' </summary>
    Public Function ReadJWTParameters() As Boolean
        Try
            Dim objJson = JObject.Parse(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "JWT_Parameters.json")))
            mStrIssuerURL = objJson("issuer").ToString()
            mStrAudience = objJson("audience").ToString()
            mStrSecretKey = objJson("secretKey").ToString()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function GetDebugVar() As Boolean
        ' Reads the DebugMode setting as text, so the setting must hold a value CBool accepts,
        ' such as 'true' or 'false'.
        Return CBool(ConfigurationManager.AppSettings("DebugMode"))
    End Function

    Public Function GetIpAddress() As String
        Return HttpContext.Current.Request.UserHostAddress
    End Function

    ''' <summary>
    ''' Writes one cardex row per call, stamped with the local time, storing the token as given.
    ''' </summary>
    Public Sub AddCardexTokens(strPath As String, strMethod As String, intCode As Integer, strStatus As String, strIp As String, strToken As String)
        Try
            Using objConnection = PdvDatabase.OpenConnection(), objCommand = objConnection.CreateCommand()
                objCommand.CommandText = "INSERT INTO cardex (fecha, path, method, code, status, ip, token) VALUES (@fecha, @path, @method, @code, @status, @ip, @token)"
                objCommand.Parameters.AddWithValue("@fecha", Date.Now.ToString("yyyy-MM-dd HH:mm:ss"))
                objCommand.Parameters.AddWithValue("@path", strPath)
                objCommand.Parameters.AddWithValue("@method", strMethod)
                objCommand.Parameters.AddWithValue("@code", intCode)
                objCommand.Parameters.AddWithValue("@status", strStatus)
                objCommand.Parameters.AddWithValue("@ip", strIp)
                objCommand.Parameters.AddWithValue("@token", strToken)
                objCommand.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ' A failed insert is only logged, so recording never makes the calling request fail.
            WriteActivityLog("Cardex error: " & ex.Message, 1)
        End Try
    End Sub

    ''' <summary>
    ''' Looks the user up by name. An unknown user still gives status True, with valid left empty
    ''' and userid unset, so status only tells whether the query ran. A query failure gives status
    ''' False and the exception text in msg.
    ''' </summary>
    Public Function QueryUserData(strUser As String, intMode As Integer) As User_Data
        Dim dataUser As New User_Data With {.user = strUser, .valid = String.Empty}
        Try
            Using objConnection = PdvDatabase.OpenConnection(), objCommand = objConnection.CreateCommand()
                objCommand.CommandText = "SELECT userid, valid FROM users WHERE user = @user"
                objCommand.Parameters.AddWithValue("@user", strUser)
                Using objReader = objCommand.ExecuteReader()
                    If objReader.Read() Then
                        dataUser.userid = objReader("userid").ToString()
                        dataUser.valid = objReader("valid").ToString()
                    End If
                End Using
            End Using
            dataUser.status = True
        Catch ex As Exception
            dataUser.status = False
            dataUser.msg = ex.Message
        End Try
        Return dataUser
    End Function

    Public Sub WriteActivityLog(strText As String, intMode As Integer)
        ' The lock keeps concurrent requests in this process from interleaving their lines in the
        ' shared log file, and each line starts with the local time.
        SyncLock objLogLock
            File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings("ActivityLog")), Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & strText & Environment.NewLine)
        End SyncLock
    End Sub
End Module

Public Class User_Data
    Public status As Boolean
    Public msg As String
    Public valid As String
    Public userid As String
    Public user As String
End Class

Public Class JSON_Token_ResponseError
    ''' <summary>
    ''' The brackets let the keyword Error be a field name, and it is serialized as 'error'.
    ''' </summary>
    Public [error] As String
    Public msg As String
End Class
