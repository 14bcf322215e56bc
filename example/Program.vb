Imports POSMySQL.POSControl
Imports pRoMiSeProgramProperty.ProgramPropertyFunction
Imports TransferTransAndGenSaleDoc

''' <summary>
''' The point-of-sale program's part when one bill closes: read the settings rows and program
''' properties, then move the bill from the Front tables.
''' Usage: TransferExample.exe "connection string" transactionID computerID
''' </summary>
Module Program

    ''' <summary>
    ''' Returns 2 for a wrong argument count, 1 when the transfer reports failure and 0 when it
    ''' succeeds; a non-numeric ID makes CInt throw instead.
    ''' </summary>
    Function Main(ByVal args As String()) As Integer
        If args.Length <> 3 Then
            Console.WriteLine("Usage: TransferExample.exe ""connection string"" transactionID computerID")
            Return 2
        End If
        Dim transID As Integer = CInt(args(1))
        Dim comID As Integer = CInt(args(2))
        Using cnn As New MySqlConnection(args(0))
            cnn.Open()
            Dim dbUtil As New CDBUtil
            ' The computer's row supplies the shop ID, so this read must come before the shop and
            ' property reads.
            Dim computer As DataRow = ReadRow(cnn, "Select * From ComputerAccess Where ComputerID = @id", comID)
            Dim shopID As Integer = CInt(computer("ProductLevelID"))
            Dim shop As DataRow = ReadRow(cnn, "Select * From ProductLevel Where ProductLevelID = @id", shopID)
            ' The Property query never uses @id, so its first row is taken whatever value is
            ' passed.
            Dim mainProperty As DataRow = ReadRow(cnn, "Select * From Property", 0)
            Dim properties As List(Of ProgramProperty_Data) = ListProgramPropertyIntoList(dbUtil, cnn, PropertyProgramType.POS, shopID, comID)

            ' The computer ID is passed again further down the argument list, and the current
            ' time, formatted for MySQL, is the transfer time.
            Dim moved As Boolean = POSTransferTransactionAndGenerateSaleDocument.TransferTransactionFromFrontToRealTable(dbUtil, cnn, transID, comID, properties, mainProperty, shop, computer,
                                                                                                                    False, 0, comID, False, pRoMiSeUtil.FormatDateTimeForMySQL(Now))
            Console.WriteLine("Transfer of bill " & transID & " of computer " & comID & ": " & If(moved, "done", "failed"))
            Return If(moved, 0, 1)
        End Using
    End Function

    Private Function ReadRow(ByVal cnn As MySqlConnection, ByVal sql As String, ByVal id As Integer) As DataRow
        Dim dt As New DataTable
        Using cmd As New MySqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@id", id)
            Using adapter As New MySqlDataAdapter(cmd)
                adapter.Fill(dt)
            End Using
        End Using
        ' When no row matches, Rows(0) throws rather than returning Nothing.
        Return dt.Rows(0)
    End Function

End Module
