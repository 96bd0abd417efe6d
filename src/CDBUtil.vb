Namespace POSMySQL.POSControl
    ''' <summary>
    ''' Database helper of the page: opens the connection set in Web.config and runs its SQL.
    ''' </summary>
    Public Class CDBUtil
        ''' <summary>
        ''' Opens a new connection and hands it over open; the caller must close it, as List and
        ''' sqlExecute neither open nor close one.
        ''' </summary>
        Public Function EstablishConnection() As MySqlConnection
            Dim objCnn As New MySqlConnection(ConfigurationManager.ConnectionStrings("ConnectionString").ConnectionString)
            objCnn.Open()
            Return objCnn
        End Function

        ''' <summary>
        ''' Fills a new table with every row the query returns; the adapter leaves an already open
        ''' connection open.
        ''' </summary>
        Public Function List(ByVal strSQL As String, ByVal objCnn As MySqlConnection) As DataTable
            Dim dt As New DataTable
            Using da As New MySqlDataAdapter(strSQL, objCnn)
                da.Fill(dt)
            End Using
            Return dt
        End Function

        Public Sub sqlExecute(ByVal strSQL As String, ByVal objCnn As MySqlConnection)
            Using cmd As New MySqlCommand(strSQL, objCnn)
                cmd.ExecuteNonQuery()
            End Using
        End Sub
    End Class
End Namespace
