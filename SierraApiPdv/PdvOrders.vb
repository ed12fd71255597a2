Imports Mono.Data.Sqlite
Imports Newtonsoft.Json
Imports PdvOrders_Structures

Namespace SierraApiPdv
    ' The PDV's data, read from the SQLite database that Web.config's SqliteDatabase names.
    Public Module PdvDatabase
        ''' <summary>
        ''' Opens and returns a new connection on each call, and the caller owns it and must dispose
        ''' it, as the Using blocks here do. The file path is resolved against the application's
        ''' base directory, so the setting names a file inside the deployed site unless it is
        ''' rooted.
        ''' </summary>
        Public Function OpenConnection() As SqliteConnection
            Dim objConnection As New SqliteConnection("Data Source=" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings("SqliteDatabase")))
            objConnection.Open()
            Return objConnection
        End Function

        ' Rows of a PDV table (orders or tickets) of one day (as ParseFecha gives it), or of all days for Nothing.
        Friend Function ReadTickets(strTable As String, strDay As String) As List(Of ticket)
            Dim lstTickets As New List(Of ticket)
            Using objConnection = OpenConnection(), objCommand = objConnection.CreateCommand()
                ' The table name is joined into the text because SQL parameters can't name a
                ' table, and the day goes in as a parameter. SQLite's date() cuts a stored
                ' '2020-01-02 18:00:00' to '2020-01-02', so every row of that day matches whatever
                ' its time.
                objCommand.CommandText = "SELECT folio, fecha, total FROM " & strTable & If(strDay Is Nothing, "", " WHERE date(fecha) = @fecha") & " ORDER BY folio"
                If strDay IsNot Nothing Then objCommand.Parameters.AddWithValue("@fecha", strDay)
                Using objReader = objCommand.ExecuteReader()
                    While objReader.Read()
                        ' Columns are read by position, in the SELECT's order: folio as a 64-bit
                        ' integer, fecha as text and total as decimal.
                        lstTickets.Add(New ticket With {.folio = objReader.GetInt64(0), .fecha = objReader.GetString(1), .total = objReader.GetDecimal(2)})
                    End While
                End Using
            End Using
            Return lstTickets
        End Function

        ''' <summary>
        ''' Turns the caller's day into the yyyy-MM-dd text that ReadTickets compares against.
        ''' 'today' gives the server's local date, and any other text must match the format exactly,
        ''' so '2020-1-2' or Nothing throws, which the callers turn into an error status.
        ''' </summary>
        Friend Function ParseFecha(fecha As String) As String
            If fecha = "today" Then Return Date.Now.ToString("yyyy-MM-dd")
            Return Date.ParseExact(fecha, "yyyy-MM-dd", CultureInfo.InvariantCulture).ToString("yyyy-MM-dd")
        End Function
    End Module

    Public Class PdvOrders
        Public Function GetOrders(strSessionId As String, strClientIp As String, strUrlPath As String, strUserId As String, strUser As String, strMethod As String) As String
            Dim objResult As New OrdersInternal With {.status = "200"}
            Try
                ' The Orders object is serialized here and the resulting text is stored in the
                ' ticket field, so the response carries it as a JSON string inside the outer JSON.
                objResult.ticket = JsonConvert.SerializeObject(New Orders With {.ticket = ReadTickets("orders", Nothing)})
            Catch ex As Exception
                ' Any failure while reading leaves ticket unset and only changes the status.
                objResult.status = "400"
            End Try
            Return JsonConvert.SerializeObject(objResult)
        End Function
    End Class

    Public Class PdvTickets
        Public Function GetTickets(fecha As String, strSessionId As String, strClientIp As String, strUrlPath As String, strUserId As String, strUser As String, strMethod As String) As String
            Dim objResult As New TicketsInternal With {.status = "200"}
            Try
                Dim strDay = ParseFecha(fecha)
                objResult.ticketsResponse = New tickets With {.ticket = ReadTickets("tickets", strDay), .fecha = strDay}
            Catch ex As Exception
                ' A bad date or a database failure lands here, and ticketsResponse then stays
                ' Nothing.
                objResult.status = "500"
            End Try
            Return JsonConvert.SerializeObject(objResult)
        End Function
    End Class

    Public Class PdvAud
        Public Function GetAuditoriaIngresos(fecha As String, strSessionId As String, strClientIp As String, strUrlPath As String, strUserId As String, strUser As String, strMethod As String) As String
            Dim objResult As New auditoriaInternal With {.status = "200"}
            Try
                Dim strDay = ParseFecha(fecha)
                Dim lstTickets = ReadTickets("tickets", strDay)
                ' The count and the sum come from the same list, so they always describe the same
                ' rows. Tickets of 10.5 and 4.25 give tickets 2 and total 14.75, and a day with no
                ' tickets gives 0 and 0.
                objResult.audResponse = New auditoria With {.status = "200", .data = New dataAud With {.fecha = strDay, .tickets = lstTickets.Count, .total = lstTickets.Sum(Function(t) t.total)}}
            Catch ex As Exception
                objResult.status = "500"
            End Try
            Return JsonConvert.SerializeObject(objResult)
        End Function
    End Class
End Namespace

Namespace PdvOrders_Structures
    Public Class ticket
        Public folio As Long
        Public fecha As String
        Public total As Decimal
    End Class

    Public Class Orders
        Public ticket As List(Of ticket)
    End Class

    Public Class OrdersInternal
        Public status As String
        Public ticket As String
    End Class

    Public Class tickets
        Public ticket As List(Of ticket)
        Public fecha As String
    End Class

    Public Class TicketsInternal
        Public status As String
        Public ticketsResponse As tickets
    End Class

    Public Class dataAud
        Public fecha As String
        Public tickets As Integer
        Public total As Decimal
    End Class

    Public Class auditoria
        Public status As String
        Public data As dataAud
    End Class

    Public Class auditoriaInternal
        Public status As String
        Public audResponse As auditoria
    End Class
End Namespace
