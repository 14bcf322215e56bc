' Moves sale documents dated on or before a cutoff, with their detail rows, from the front tables
' into the history tables inside one serializable transaction. A first pass finds documents
' already present in history and deletes those history rows, so the second pass can insert fresh
' copies and then delete the front rows. Both passes read rows sorted by shop and send one
' statement per shop, with an IN list of that shop's document IDs. Optional table locks are taken
' first and released after both commit and rollback. A failure is logged with the step it happened
' in.
Option Strict Off
Option Explicit On

Imports System.Data
Imports POSDBSQLFront.POSUtilSQL
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports POSMySQL
Imports POSMySQL.POSControl
Imports pRoMiSeUtil.pRoMiSeUtil

Partial Public Class POSTransferTransactionAndGenerateSaleDocument

#Region "Transfer Document"
    ''' <summary>
    ''' Returns True after commit, or False after rollback and logging. Every statement runs on the
    ''' same transaction, so a failure leaves both front and history tables unchanged.
    ''' </summary>
    Public Shared Function TransferSaleDocumentFromFrontToRealTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transferToDate As Date, ByVal transferDataDateTime As String, ByVal lockTable As Boolean) As Boolean
        Dim lastShopID As Integer
        Dim cmdStr As String
        Dim fullDocumentIDList As String
        Dim dR As DataTable
        Dim i As Integer
        Dim newShop As Boolean
        Dim errStr As String = ""
        Dim transferDate As String
        Dim transferTrans As MySqlTransaction

        ' The formatted date is joined straight into both SELECTs as the cutoff, so it must
        ' already be a valid SQL date expression.
        transferDate = FormatDateForMySQL(transferToDate)

        ' Serializable isolation keeps the rows read by the SELECTs stable until the commit.
        transferTrans = objCnn.BeginTransaction(IsolationLevel.Serializable)
        Try
            If lockTable Then
                LockTableForTransferSaleDocumentFromFrontToRealTable(dbUtil, objCnn, transferTrans)
            End If

            ' ********* Delete Existed SaleDocumentID in SaleDocumentHistory and SaleDocDetailHistory *********
            ' ====> Documents that are already in History are deleted from History first,
            '       then transferred again from SaleDocumentFront and SaleDocDetailFront.
            errStr = "Delete Exist Data From SaleDocumentHistory/ SaleDocDetailHistory."
            ' The join matches on both document ID and shop, because IDs are only unique per shop.
            ' The sort by shop is what lets the loop below group IDs per shop.
            cmdStr = "Select sf.SaleDocumentID, sf.SaleDocShopID From SaleDocumentFront sf, SaleDocumentHistory sh Where sf.SaleDocumentID = sh.SaleDocumentID AND sf.SaleDocShopID = sh.SaleDocShopID AND  sf.DocumentDate <= " & transferDate & " Order by sf.SaleDocShopID "

            dR = dbUtil.List(cmdStr, objCnn, transferTrans)
            fullDocumentIDList = ""
            If dR.Rows.Count > 0 Then
                ' Option Strict Off lets the row value be compared with and assigned to the
                ' Integer shop ID through late binding.
                lastShopID = dR.Rows(0)("SaleDocShopID")
            End If
            ' The loop goes one past the last index so that the extra pass flushes the last shop's
            ' group. Rows for shops 1, 1, 2 with IDs a, b, c: i=2 sees the shop change and flushes
            ' "a, b" for shop 1, i=3 flushes "c" for shop 2.
            For i = 0 To dR.Rows.Count
                ' With no rows the loop exits at once and nothing is deleted.
                If dR.Rows.Count = 0 Then
                    Exit For
                Else
                    If i = dR.Rows.Count Then ' last row
                        newShop = True
                    Else
                        If lastShopID <> dR.Rows(i)("SaleDocShopID") Then
                            newShop = True
                        Else
                            newShop = False
                        End If
                    End If
                End If

                ' The list is empty on the first row, so a flush only happens once a group has
                ' been built.
                If newShop And (fullDocumentIDList <> "") Then ' Clear Data For Last Shop
                    ' Strips the trailing ", " left by the append below.
                    fullDocumentIDList = Mid(fullDocumentIDList, 1, Len(fullDocumentIDList) - 2)

                    ' Detail rows are removed before their header rows, matching the order the
                    ' copy below recreates them.
                    cmdStr = "Delete From SaleDocDetailHistory Where SaleDocumentID IN (" & fullDocumentIDList & ")" & " AND SaleDocShopID = " & lastShopID

                    dbUtil.sqlExecute(cmdStr, objCnn, transferTrans)


                    cmdStr = "Delete From SaleDocumentHistory Where SaleDocumentID IN (" & fullDocumentIDList & ")" & " AND SaleDocShopID = " & lastShopID

                    dbUtil.sqlExecute(cmdStr, objCnn, transferTrans)
                End If

                If i = dR.Rows.Count Then
                    Exit For
                End If

                ' A new shop starts a fresh list. The flush above has already used the old list
                ' with the old shop ID.
                If lastShopID <> dR.Rows(i)("SaleDocShopID") Then
                    fullDocumentIDList = ""
                    lastShopID = dR.Rows(i)("SaleDocShopID")
                End If

                ' IDs are joined without quotes, so they must be numeric for the IN list to parse.
                fullDocumentIDList = fullDocumentIDList & dR.Rows(i)("SaleDocumentID") & ", "
            Next

            ' ******************  Transfer Data From SaleDocumentFront To History ********************

            errStr = "Find SaleDocument To Transfer To History Table."
            ' This pass selects every front document up to the cutoff, including those just
            ' cleared from history, so they are copied again here.
            cmdStr = "Select SaleDocumentID, SaleDocShopID From SaleDocumentFront Where DocumentDate <= " & transferDate & " Order by SaleDocShopID"

            dR = dbUtil.List(cmdStr, objCnn, transferTrans)
            fullDocumentIDList = ""
            If dR.Rows.Count > 0 Then
                lastShopID = dR.Rows(0)("SaleDocShopID")
            End If
            For i = 0 To dR.Rows.Count
                If dR.Rows.Count = 0 Then
                    Exit For
                Else
                    If i = dR.Rows.Count Then ' last row
                        newShop = True
                    Else
                        If lastShopID <> dR.Rows(i)("SaleDocShopID") Then
                            newShop = True
                        Else
                            newShop = False
                        End If
                    End If
                End If

                If newShop And (fullDocumentIDList <> "") Then
                    fullDocumentIDList = Mid(fullDocumentIDList, 1, Len(fullDocumentIDList) - 2)

                    errStr = "Transfer Data From SaleDocumentFront To History.(For SaleDocShopID = " & lastShopID & " AND SaleDocumentID IN (" & fullDocumentIDList & "))"
                    ' Only the listed columns are copied; any other history columns take their
                    ' defaults.
                    cmdStr = "Insert INTO SaleDocumentHistory" & _
                             "(SaleDocumentID, SaleDocShopID, ProductLevelID, " & _
                             " DocumentTypeID, DocumentDate, SaleFromComputerID)" & _
                             " Select SaleDocumentID, SaleDocShopID, ProductLevelID, DocumentTypeID, " & _
                             " DocumentDate, SaleFromComputerID From SaleDocumentFront Where SaleDocumentID IN (" & fullDocumentIDList & ") AND SaleDocShopID = " & lastShopID

                    dbUtil.sqlExecute(cmdStr, objCnn, transferTrans)


                    errStr = "Transfer Data From SaleDocDetailFront To History.(For SaleDocShopID = " & lastShopID & " AND SaleDocumentID IN (" & fullDocumentIDList & "))"
                    ' Details are copied with the same ID list and shop filter as their headers,
                    ' so each header arrives with all its lines.
                    cmdStr = "Insert INTO SaleDocDetailHistory" & _
                             "(SaleDocumentID, SaleDocShopID, SaleDocDetailID, " & _
                             " TransactionID, ComputerID, OrderDetailID, MaterialID, UseSmallAmount, UnitName, " & _
                             " UnitID, MaterialPricePerUnit, MaterialNetPrice)" & _
                             " Select SaleDocumentID, SaleDocShopID, SaleDocDetailID, " & _
                             " TransactionID, ComputerID, OrderDetailID, MaterialID, UseSmallAmount, UnitName, " & _
                             " UnitID, MaterialPricePerUnit, MaterialNetPrice From SaleDocDetailFront" & _
                             " Where SaleDocumentID IN (" & fullDocumentIDList & ") AND SaleDocShopID = " & lastShopID

                    dbUtil.sqlExecute(cmdStr, objCnn, transferTrans)


                    ' errStr is set before each statement so the catch block can report which step
                    ' and which IDs failed.
                    errStr = "Delete Data From SaleDocumentFront.(For SaleDocShopID = " & lastShopID & " AND SaleDocumentID IN (" & fullDocumentIDList & "))"
                    ' Front rows are deleted only after both inserts succeed in the same
                    ' transaction, so nothing is lost if an insert fails.
                    cmdStr = "Delete From SaleDocumentFront Where SaleDocumentID IN (" & fullDocumentIDList & ") AND SaleDocShopID = " & lastShopID

                    dbUtil.sqlExecute(cmdStr, objCnn, transferTrans)


                    errStr = "Delete Data From SaleDocDetailFront.(For SaleDocShopID = " & lastShopID & " AND SaleDocumentID IN (" & fullDocumentIDList & "))"
                    cmdStr = "Delete From SaleDocDetailFront Where SaleDocumentID IN (" & fullDocumentIDList & ") AND SaleDocShopID = " & lastShopID

                    dbUtil.sqlExecute(cmdStr, objCnn, transferTrans)
                End If

                If i = dR.Rows.Count Then
                    Exit For
                End If

                If lastShopID <> dR.Rows(i)("SaleDocShopID") Then
                    lastShopID = dR.Rows(i)("SaleDocShopID")
                    fullDocumentIDList = ""
                End If

                fullDocumentIDList = fullDocumentIDList & dR.Rows(i)("SaleDocumentID") & ", "
            Next
            ' The commit happens before the tables are unlocked.
            transferTrans.Commit()
            If lockTable Then
                UnlockAllTable(dbUtil, objCnn)
            End If

            Return True
        Catch ex As Exception
            ' Rollback undoes both the history deletions and the transfer.
            transferTrans.Rollback()

            If lockTable Then
                UnlockAllTable(dbUtil, objCnn)
            End If
            ' The logged text holds the failed step, the exception and the cutoff date as day
            ' month year.
            cmdStr = "Error At " & errStr & vbLf & ex.ToString & vbLf & " For TransferSaleDocument Before " & Format(transferToDate, "dd MM yyyy") & "."
            InsertErrorDetail(dbUtil, objCnn, cmdStr)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' MySQL needs each alias used in a locked session to be locked under that alias, so sf and sh
    ''' are listed as well as the plain table names. Returns whatever sqlExecute returns.
    ''' </summary>
    Private Shared Function LockTableForTransferSaleDocumentFromFrontToRealTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction) As Integer
        Dim cmdStr As String
        cmdStr = "Lock Table SaleDocumentFront WRITE, SaleDocDetailFront WRITE, " & _
                 " SaleDocumentHistory WRITE, SaleDocDetailHistory WRITE, SaleDocumentFront sf WRITE, SaleDocumentHistory sh WRITE"

        Return dbUtil.sqlExecute(cmdStr, objCnn, objTrans)
    End Function

    Public Shared Function IsTableExist(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal tableName As String) As Boolean
        Dim listTableData As DataTable

        ' Any returned row counts as the table existing. The name passes through
        ' ReplaceSuitableStringForSQL before being quoted into the LIKE pattern.
        listTableData = dbUtil.List("Show TABLES Like '" & ReplaceSuitableStringForSQL(tableName) & "'", objCnn)
        If listTableData.Rows.Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function
#End Region

    Private Enum TransferTransactionType
        NormalTransfer = 0
        ForAddOrderAfterPaidTransactionFirstTime
        ForAddOrderAfterPaidTransactionSecondTime
    End Enum

End Class
