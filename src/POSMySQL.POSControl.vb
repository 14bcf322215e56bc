Imports MySql.Data.MySqlClient

Namespace Global.POSMySQL.POSControl

    ''' <summary>
    ''' Runs the library's SQL on the caller's connection. Calls with and without a transaction may
    ''' be mixed on one connection: the server keeps one session, so a statement sent without the
    ''' transaction object still runs inside the open transaction.
    ''' </summary>
    Public Class CDBUtil

        Public Function List(ByVal sql As String, ByVal cnn As MySqlConnection) As DataTable
            Return List(sql, cnn, Nothing)
        End Function

        ''' <summary>
        ''' Runs a query and returns its rows.
        ''' </summary>
        Public Function List(ByVal sql As String, ByVal cnn As MySqlConnection, ByVal trans As MySqlTransaction) As DataTable
            Dim dt As New DataTable
            Using cmd As New MySqlCommand(sql, cnn, trans)
                Using adapter As New MySqlDataAdapter(cmd)
                    adapter.Fill(dt)
                End Using
            End Using
            Return dt
        End Function

        Public Function sqlExecute(ByVal sql As String, ByVal cnn As MySqlConnection) As Integer
            Return sqlExecute(sql, cnn, Nothing)
        End Function

        ''' <summary>
        ''' Runs a statement and returns the number of rows it changed.
        ''' </summary>
        Public Function sqlExecute(ByVal sql As String, ByVal cnn As MySqlConnection, ByVal trans As MySqlTransaction) As Integer
            Using cmd As New MySqlCommand(sql, cnn, trans)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

    End Class

End Namespace
