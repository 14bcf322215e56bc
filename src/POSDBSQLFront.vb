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
            Dim newID As Integer
            Using cmd As New MySqlCommand("Select MaxTransactionID From MaxTransactionNo Where ComputerID = @com", cnn)
                cmd.Parameters.AddWithValue("@com", comID)
                Dim current As Object = cmd.ExecuteScalar()
                If current Is Nothing OrElse IsDBNull(current) Then
                    cmd.CommandText = "Select GREATEST(IFNULL((Select Max(TransactionID) From OrderTransaction Where ComputerID = @com), 0), " &
                                      "IFNULL((Select Max(TransactionID) From OrderTransactionFront Where ComputerID = @com), 0)) + 1"
                    newID = CInt(cmd.ExecuteScalar())
                    cmd.CommandText = "Insert INTO MaxTransactionNo(ComputerID, MaxTransactionID) VALUES(@com, @id)"
                Else
                    newID = CInt(current) + 1
                    cmd.CommandText = "Update MaxTransactionNo Set MaxTransactionID = @id Where ComputerID = @com"
                End If
                cmd.Parameters.AddWithValue("@id", newID)
                cmd.ExecuteNonQuery()
            End Using
            Return newID
        End Function

    End Class

    Public Class POSDocumentIDSQL

        ''' <summary>
        ''' The shop's next DocumentID, kept in MaxDocumentID, starting after the shop's highest
        ''' DocumentID in Document.
        ''' </summary>
        Public Shared Function GetNewDocumentID(ByVal dbUtil As CDBUtil, ByVal cnn As MySqlConnection, ByVal trans As MySqlTransaction, ByVal headOrBranch As Integer, ByVal shopID As Integer) As Integer
            Dim newID As Integer
            Using cmd As New MySqlCommand("Select MaxDocumentID From MaxDocumentID Where ShopID = @shop", cnn, trans)
                cmd.Parameters.AddWithValue("@shop", shopID)
                Dim current As Object = cmd.ExecuteScalar()
                If current Is Nothing OrElse IsDBNull(current) Then
                    cmd.CommandText = "Select IFNULL(Max(DocumentID), 0) + 1 From Document Where ShopID = @shop"
                    newID = CInt(cmd.ExecuteScalar())
                    cmd.CommandText = "Insert INTO MaxDocumentID(ShopID, MaxDocumentID) VALUES(@shop, @id)"
                Else
                    newID = CInt(current) + 1
                    cmd.CommandText = "Update MaxDocumentID Set MaxDocumentID = @id Where ShopID = @shop"
                End If
                cmd.Parameters.AddWithValue("@id", newID)
                cmd.ExecuteNonQuery()
            End Using
            Return newID
        End Function

    End Class

End Namespace
