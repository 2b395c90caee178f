Namespace POSMySQL.POSControl
    Public Class CDBUtil

        ''' <summary>
        ''' Opens a new connection from the POSMySQL connection string. The caller owns it and must
        ''' close it, since List and sqlExecute only borrow an open connection.
        ''' </summary>
        Public Function EstablishConnection() As MySqlConnection
            Dim objCnn As New MySqlConnection(ConfigurationManager.ConnectionStrings("POSMySQL").ConnectionString)
            objCnn.Open()
            Return objCnn
        End Function

        ''' <summary>
        ''' Fills a new DataTable from the query. Only the adapter is disposed, so the passed
        ''' connection stays open for further calls.
        ''' </summary>
        Public Function List(ByVal strSQL As String, ByVal objCnn As MySqlConnection) As DataTable
            Dim dtResult As New DataTable
            Using objAdapter As New MySqlDataAdapter(strSQL, objCnn)
                objAdapter.Fill(dtResult)
            End Using
            Return dtResult
        End Function

        Public Sub sqlExecute(ByVal strSQL As String, ByVal objCnn As MySqlConnection)
            Using objCmd As New MySqlCommand(strSQL, objCnn)
                objCmd.ExecuteNonQuery()
            End Using
        End Sub

    End Class
End Namespace
