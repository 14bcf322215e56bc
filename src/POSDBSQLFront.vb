Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace Global.POSDBSQLFront

    ''' <summary>
    ''' Column lists for INSERT ... SELECT copies between a Front table and its permanent table.
    ''' </summary>
    Public Class POSGenerateDBSQL

        Public Shared Function GenerateAllColumnSQL(ByVal dbUtil As CDBUtil, ByVal cnn As MySqlConnection, ByVal trans As MySqlTransaction, ByVal tableName As String, ByVal exceptColumn() As String) As String
            Return GenerateAllColumnSQL(dbUtil, cnn, trans, tableName, "", exceptColumn)
        End Function

        Public Shared Function GenerateAllColumnSQL(ByVal dbUtil As CDBUtil, ByVal cnn As MySqlConnection, ByVal trans As MySqlTransaction, ByVal tableName As String, ByVal exceptColumn() As String, ByVal isHasColumn As Boolean) As String
            Return GenerateAllColumnSQL(dbUtil, cnn, trans, tableName, "", exceptColumn)
        End Function

        ''' <summary>
        ''' The table's column names in table order, each behind the prefix, joined with ", ", less
        ''' the excepted names. Read from information_schema, which LOCK TABLES does not block.
        ''' </summary>
        Public Shared Function GenerateAllColumnSQL(ByVal dbUtil As CDBUtil, ByVal cnn As MySqlConnection, ByVal trans As MySqlTransaction, ByVal tableName As String, ByVal prefix As String, ByVal exceptColumn() As String) As String
            Dim columns As New List(Of String)
            Using cmd As New MySqlCommand("Select COLUMN_NAME From information_schema.COLUMNS Where TABLE_SCHEMA = DATABASE() AND TABLE_NAME = LOWER(@table) Order by ORDINAL_POSITION", cnn, trans)
                cmd.Parameters.AddWithValue("@table", tableName)
                Using reader As MySqlDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim name As String = reader.GetString(0)
                        If Array.FindIndex(exceptColumn, Function(c) String.Equals(c, name, StringComparison.OrdinalIgnoreCase)) < 0 Then
                            columns.Add(prefix & name)
                        End If
                    End While
                End Using
            End Using
            Return String.Join(", ", columns)
        End Function

    End Class

    Public Class POSUtilSQL

        ''' <summary>
        ''' Appends the text and the time to ErrorLog.
        ''' </summary>
        Public Shared Function InsertErrorDetail(ByVal dbUtil As CDBUtil, ByVal cnn As MySqlConnection, ByVal errorText As String) As Integer
            Using cmd As New MySqlCommand("Insert INTO ErrorLog(ErrorDetail, ErrorDateTime) VALUES(@text, NOW())", cnn)
                cmd.Parameters.AddWithValue("@text", errorText)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

    End Class

    Public Class POSManageTransaction

        ''' <summary>
        ''' The computer's next TransactionID, kept in MaxTransactionNo. A computer without a row
        ''' there starts after its highest TransactionID in OrderTransaction and OrderTransactionFront.
        ''' </summary>
        Public Shared Function GetNewTransactionID(ByVal dbUtil As CDBUtil, ByVal cnn As MySqlConnection, ByVal comID As Integer) As Integer
            Return NextCounterValue(cnn, Nothing, "MaxTransactionNo", "MaxTransactionID", "ComputerID", comID,
                                    "Select GREATEST(IFNULL((Select Max(TransactionID) From OrderTransaction Where ComputerID = @key), 0), " &
                                    "IFNULL((Select Max(TransactionID) From OrderTransactionFront Where ComputerID = @key), 0)) + 1")
        End Function

    End Class

    Public Class POSDocumentIDSQL

        ''' <summary>
        ''' The shop's next DocumentID, kept in MaxDocumentID, starting after the shop's highest
        ''' DocumentID in Document.
        ''' </summary>
        Public Shared Function GetNewDocumentID(ByVal dbUtil As CDBUtil, ByVal cnn As MySqlConnection, ByVal trans As MySqlTransaction, ByVal headOrBranch As Integer, ByVal shopID As Integer) As Integer
            Return NextCounterValue(cnn, trans, "MaxDocumentID", "MaxDocumentID", "ShopID", shopID, "Select IFNULL(Max(DocumentID), 0) + 1 From Document Where ShopID = @key")
        End Function

    End Class

    Friend Module CounterTable

        ''' <summary>
        ''' The next value of a counter row (table, value column, key column and key): the stored
        ''' value plus one, or, when the key has no row yet, what startSQL gives; the row is written
        ''' back. startSQL reads the key as @key.
        ''' </summary>
        Friend Function NextCounterValue(ByVal cnn As MySqlConnection, ByVal trans As MySqlTransaction, ByVal table As String, ByVal valueColumn As String,
                                         ByVal keyColumn As String, ByVal key As Integer, ByVal startSQL As String) As Integer
            Dim newValue As Integer
            Using cmd As New MySqlCommand("Select " & valueColumn & " From " & table & " Where " & keyColumn & " = @key", cnn, trans)
                cmd.Parameters.AddWithValue("@key", key)
                Dim current As Object = cmd.ExecuteScalar()
                If current Is Nothing OrElse IsDBNull(current) Then
                    cmd.CommandText = startSQL
                    newValue = CInt(cmd.ExecuteScalar())
                    cmd.CommandText = "Insert INTO " & table & "(" & keyColumn & ", " & valueColumn & ") VALUES(@key, @value)"
                Else
                    newValue = CInt(current) + 1
                    cmd.CommandText = "Update " & table & " Set " & valueColumn & " = @value Where " & keyColumn & " = @key"
                End If
                cmd.Parameters.AddWithValue("@value", newValue)
                cmd.ExecuteNonQuery()
            End Using
            Return newValue
        End Function

    End Module

End Namespace
