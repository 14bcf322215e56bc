' Shared helpers that move a POS transaction's order data between tables and keep its lines linked
' to sale and void documents, all keyed by the pair TransactionID and ComputerID.
' ClearDuplicateOrderDataForThisTransaction deletes the rows already present in the target table
' of one transfer stage. TransferNormalTranactionToDepositTable copies deposit lines (negative
' OrderStatusID) and their dependent rows from the front tables into deposit tables, then deletes
' them from the front, all inside the caller's transaction. SaleVoidDocumentOrderDetailLink holds
' one row per order line and sale document detail; its void columns drive
' DeleteExistVoidOrderDetailLinkForThisTransaction, which deletes those document details through
' ManageSaleDocument. Every statement is built by concatenating integer ids into SQL text and run
' through CDBUtil.
Imports POSMySQL
Imports POSMySQL.POSControl
Imports pRoMiSeProgramProperty
Imports MySql.Data.MySqlClient
Imports POSDBSQLFront

Partial Public Class POSTransferTransactionAndGenerateSaleDocument

#Region "Definitions"


#End Region

#Region "Function"

    ''' <summary>
    ''' Maps one transfer stage number to the table holding that stage's rows and deletes the rows
    ''' for this transaction and computer. It runs on objCnn with no transaction, so each delete
    ''' stands on its own. The result is what dbUtil.sqlExecute returns for the final delete, or 0
    ''' when the stage has nothing to clear. transferDateTime is not read.
    ''' </summary>
    Public Shared Function ClearDuplicateOrderDataForThisTransaction(ByVal dbUtil As CDBUtil, _
                                                                ByVal objCnn As MySqlConnection, _
                                                                ByVal transID As Integer, _
                                                                ByVal comID As Integer, _
                                                                ByVal transferStageNo As Integer, _
                                                                ByVal transferDateTime As String) As Integer

        Dim strSQL As String
        Dim logErrorStr As String

        ' The no-stage and transaction stages have no detail table here, so nothing is deleted and
        ' 0 is returned.
        If transferStageNo = TRANSFERSTAGE_NONE Then
            Return 0
        ElseIf transferStageNo = TRANSFERSTAGE_TRANSACTION Then
            Return 0
        ElseIf transferStageNo = TRANSFERSTAGE_ORDERDETAIL Then
            strSQL = "Delete From OrderDetail Where TransactionID = " & transID & " AND ComputerID = " & comID
            logErrorStr = "Try To Delete Exist Data In OrderDetail For TransactionID = " & transID & " AND ComputerID = " & comID
        ElseIf transferStageNo = TRANSFERSTAGE_ORDERDISCOUNTDETAIL Then
            strSQL = "Delete From OrderDiscountDetail Where TransactionID = " & transID & " AND ComputerID = " & comID
            logErrorStr = "Try To Delete Exist Data In OrderDiscountDetail For TransactionID = " & transID & " AND ComputerID = " & comID
        ElseIf transferStageNo = TRANSFERSTAGE_PAYDETAIL Then
            strSQL = "Delete From PayDetail Where TransactionID = " & transID & " AND ComputerID = " & comID
            logErrorStr = "Try To Delete Exist Data In PayDetail For TransactionID = " & transID & " AND ComputerID = " & comID
        ElseIf transferStageNo = TRANSFERSTAGE_PAYBYVOUCHER Then
            strSQL = "Delete From PayByVoucher Where TransactionID = " & transID & " AND ComputerID = " & comID
            logErrorStr = "Try To Delete Exist Data In PayByVoucher For TransactionID = " & transID & " AND ComputerID = " & comID
        ElseIf transferStageNo = TRANSFERSTAGE_ORDERPROMOTIONDISCOUNTDETAIL Then
            strSQL = "Delete From OrderPromotionDiscountDetail Where TransactionID = " & transID & " AND ComputerID = " & comID
            logErrorStr = "Try To Delete Exist Data In OrderPromotionDiscountDetail For TransactionID = " & transID & " AND ComputerID = " & comID
        ElseIf transferStageNo = TRANSFERSTAGE_ORDERPRODUCTSETLINKDETAIL Then
            ' The product-link stage clears two tables. This first delete runs at once, is not
            ' logged, and its result is dropped. Only the second delete is logged and returned.
            strSQL = "Delete From OrderProductLinkDetail Where TransactionID = " & transID & " AND ComputerID = " & comID
            dbUtil.sqlExecute(strSQL, objCnn)
            strSQL = "Delete From OrderSpaProductSetLinkDetail Where TransactionID = " & transID & " AND ComputerID = " & comID
            logErrorStr = "Try To Delete Exist Data In OrderSpaProductSetLinkDetail For TransactionID = " & transID & " AND ComputerID = " & comID
        ElseIf transferStageNo = TRANSFERSTAGE_ORDERBOOKRECORD Then
            strSQL = "Delete From OrderBookRecord Where TransactionID = " & transID & " AND ComputerID = " & comID
            logErrorStr = "Try To Delete Exist Data In OrderBookRecord For TransactionID = " & transID & " AND ComputerID = " & comID
        ElseIf transferStageNo = TRANSFERSTAGE_ORDERSTAFFDETAIL Then
            strSQL = "Delete From OrderStaffDetail Where TransactionID = " & transID & " AND ComputerID = " & comID
            logErrorStr = "Try To Delete Exist Data In OrderStaffDetail For TransactionID = " & transID & " AND ComputerID = " & comID
        ElseIf transferStageNo = TRANSFERSTAGE_ORDERTRANSACTIONOTHERINCOMEDETAIL Then
            strSQL = "Delete From OrderTransactionOtherIncomeDetail Where TransactionID = " & transID & " AND ComputerID = " & comID
            logErrorStr = "Try To Delete Exist Data In OrderTransactionOtherIncomeDetail For TransactionID = " & transID & " AND ComputerID = " & comID
        ElseIf transferStageNo = TRANSFERSTAGE_SPLITORDERTRANSACTION Then
            ' Split rows are matched on SplitTransactionID and SplitComputerID, because this table
            ' has its own key column names.
            strSQL = "Delete From SplitOrderTransaction Where SplitTransactionID = " & transID & " AND SplitComputerID = " & comID
            logErrorStr = "Try To Delete Exist Data In SplitOrderTransaction For TransactionID = " & transID & " AND ComputerID = " & comID
        ElseIf transferStageNo = TRANSFERSTAGE_ORDERPRINTNORECORD Then
            strSQL = "Delete From OrderPrintNoRecord Where TransactionID = " & transID & " AND ComputerID = " & comID
            logErrorStr = "Try To Delete Exist Data In OrderPrintNoRecord For TransactionID = " & transID & " AND ComputerID = " & comID
        ElseIf transferStageNo = TRANSFERSTAGE_ORDERCREATECOUPONVOUCHER Then
            strSQL = "Delete From OrderCreateCouponvoucher Where TransactionID = " & transID & " AND ComputerID = " & comID
            logErrorStr = "Try To Delete Exist Data In OrderCreateCouponVoucher For TransactionID = " & transID & " AND ComputerID = " & comID
        ElseIf transferStageNo = TRANSFERSTAGE_ORDERPREPAIDTOPUP Then
            strSQL = "Delete From OrderPrepaidTopupInfo Where TransactionID = " & transID & " AND ComputerID = " & comID
            logErrorStr = "Try To Delete Exist Data In OrderPrepaidTopupInfo For TransactionID = " & transID & " AND ComputerID = " & comID
        ElseIf transferStageNo = TRANSFERSTAGE_ORDERPROCESSDETAIL Then
            strSQL = "Delete From OrderProcessDetail Where TransactionID = " & transID & " AND ComputerID = " & comID
            logErrorStr = "Try To Delete Exist Data In OrderProcessDetail For TransactionID = " & transID & " AND ComputerID = " & comID
        ElseIf transferStageNo = TRANSFERSTAGE_ORDERDELIVERYDETAIL Then
            strSQL = "Delete From OrderTransactionDeliveryDetail Where TransactionID = " & transID & " AND ComputerID = " & comID
            logErrorStr = "Try To Delete Exist Data In OrderTransactionDeliveryDetail For TransactionID = " & transID & " AND ComputerID = " & comID
        ElseIf transferStageNo = TRANSFERSTAGE_ORDERCOMMENT Then
            ' The comment stage also clears two tables. OrderCommentDetail is deleted here without
            ' logging, and the returned count comes from OrderCommentWithPriceDetail.
            strSQL = "Delete From OrderCommentDetail Where TransactionID = " & transID & " AND ComputerID = " & comID
            dbUtil.sqlExecute(strSQL, objCnn)
            strSQL = "Delete From OrderCommentWithPriceDetail Where TransactionID = " & transID & " AND ComputerID = " & comID
            logErrorStr = "Try To Delete Exist Data In OrderComment For TransactionID = " & transID & " AND ComputerID = " & comID
        Else
            ' Any stage number not listed above is ignored and returns 0, so adding a stage needs
            ' a new branch here.
            Return 0
        End If
        ' The log entry is written before the delete runs, so it is recorded even if the delete
        ' then fails.
        If logErrorStr <> "" Then
            POSUtilSQL.InsertErrorDetail(dbUtil, objCnn, logErrorStr)
        End If
        Return dbUtil.sqlExecute(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Finds the link rows of this transaction that carry void document data and deletes those
    ''' details from their void documents, one ManageSaleDocument call per document. Reads and
    ''' deletes run in objTrans. The function has no Return statement, so it yields the Integer
    ''' default of 0.
    ''' </summary>
    Public Shared Function DeleteExistVoidOrderDetailLinkForThisTransaction(ByVal dbUtil As CDBUtil, _
                                                                            ByVal objCnn As MySqlConnection, _
                                                                            ByVal objTrans As MySqlTransaction, _
                                                                            ByVal transID As Integer, _
                                                                            ByVal comID As Integer, _
                                                                            ByVal isUseSaleDocumentFeature As Boolean) As Integer

        Dim i As Integer
        Dim objData As DataTable
        Dim strSql As String
        Dim strDeleteList As String
        Dim oldDocumentID As Integer
        Dim oldDocumentShopID As Integer

        ' A row counts as voided when any of its three void columns is non-zero. The ORDER BY
        ' places every row of the same VoidDocID and VoidDocShopID next to each other, and the
        ' grouping loop below relies on that.
        strSql = "Select VoidDocID, VoidDocShopID, VoidDocDetailID From SaleVoidDocumentOrderDetailLink Where TransactionID = " & _
                 transID & " AND ComputerID = " & comID & _
                 " AND  (VoidDocID <> 0 OR VoidDocShopID <> 0 OR VoidDocDetailID <> 0) Order by VoidDocID, VoidDocShopID, VoidDocDetailID "

        objData = dbUtil.List(strSql, objCnn, objTrans)

        ' When no rows are voided, no document is touched.
        If objData.Rows.Count <> 0 Then
            strDeleteList = ""
            ' Seeding the current document from the first row keeps the first pass of the loop
            ' from flushing an empty group.
            oldDocumentID = objData.Rows(0)("VoidDocID")
            oldDocumentShopID = objData.Rows(0)("VoidDocShopID")
            For i = 0 To objData.Rows.Count - 1
                ' A change in either document id or shop id ends the current group. Example: rows
                ' (10,1,3), (10,1,4), (11,1,2) produce the calls (10, 1, "3, 4") and then (11, 1,
                ' "2").
                If oldDocumentID <> objData.Rows(i)("VoidDocID") Or _
                   oldDocumentShopID <> objData.Rows(i)("VoidDocShopID") Then
                    If Trim(strDeleteList) <> "" Then
                        ' Each detail id is appended with ", ", so the trailing two characters are
                        ' cut off: "3, 4, " becomes "3, 4".
                        strDeleteList = Mid(strDeleteList, 1, Len(strDeleteList) - 2)
                        ManageSaleDocument.DeleteSaleDocDetailAndFront(dbUtil, objCnn, objTrans, oldDocumentID, oldDocumentShopID, strDeleteList, isUseSaleDocumentFeature)
                    End If
                    strDeleteList = ""
                    oldDocumentID = objData.Rows(i)("VoidDocID")
                    oldDocumentShopID = objData.Rows(i)("VoidDocShopID")
                End If
                strDeleteList = strDeleteList & objData.Rows(i)("VoidDocDetailID") & ", "
            Next i
            ' The last group is never followed by a document change inside the loop, so it is
            ' flushed here.
            If Trim(strDeleteList) <> "" Then
                strDeleteList = Mid(strDeleteList, 1, Len(strDeleteList) - 2)
                ManageSaleDocument.DeleteSaleDocDetailAndFront(dbUtil, objCnn, objTrans, oldDocumentID, oldDocumentShopID, strDeleteList, isUseSaleDocumentFeature)
            End If
        End If
    End Function

    ''' <summary>
    ''' Writes one link row joining an order line to a sale document detail. The void columns are
    ''' not set, so they take the table's defaults. Always returns 0, whatever the insert does.
    ''' </summary>
    Private Shared Function InsertSaleOrderDetailLink(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                                    ByVal transID As Integer, ByVal comID As Integer, _
                                                                    ByVal orderDetailID As Integer, ByVal saleDocID As Integer, _
                                                                    ByVal saleDocShopID As Integer, ByVal saleDocDetailID As Integer) As Integer

        Dim strSQL As String

        strSQL = "Insert INTO  SaleVoidDocumentOrderDetailLink" & _
                 "(TransactionID, ComputerID, OrderDetailID,  SaleDocID, SaleDocShopID, SaleDocDetailID) " & _
                 "VALUES(" & transID & ", " & comID & ", " & orderDetailID & ", " & saleDocID & ", " & saleDocShopID & ", " & saleDocDetailID & ")"
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)
        Return 0
    End Function

    ''' <summary>
    ''' Moves the deposit lines of one transaction, meaning the lines with OrderStatusID &lt; 0 in
    ''' OrderDetailFront, into the deposit tables, then removes them from the front tables. Every
    ''' statement runs in dbTrans. strStage is ByRef and is updated before each step, so the caller
    ''' holds the text of the step in progress if a statement throws.
    ''' </summary>
    Public Shared Sub TransferNormalTranactionToDepositTable(ByVal dbUtil As CDBUtil, _
                                                           ByVal objCnn As MySqlConnection, ByVal dbTrans As MySqlTransaction, _
                                                            ByVal transID As Integer, ByVal comID As Integer, _
                                                       ByVal transferDateTime As String, ByRef strStage As String)

        Dim depositOrderDetail As DataTable
        Dim i As Integer
        Dim allColumnSQL As String
        Dim exceptColumn As String()
        Dim strSQL As String
        Dim depositOrderIDList As String

        strStage = " Transfer Data From OrderDetailFront/ OrderDiscountDetailFront To DepositOrderDetail." & vbLf
        ' This is an inner join with OrderDetailPriceCalculateTemp on OrderID = OrderDetailID, so
        ' a deposit line with no price-calculation row is not copied. The status is stored
        ' negated: a front status of -2 becomes 2. Columns are renamed on the way, for example
        ' OrderDetailID to DepositOrderID and OtherFoodName to OtherProductName.
        strSQL = "INSERT INTO DepositOrderDetail" & _
                         "(TransactionID, ComputerID, DepositOrderID, ProductID, ProductSetType, Amount, OrderStatusID, OtherProductName, " & _
                         "Price, TotalRetailPrice,TotalPrice, SalePrice, VATType, DiscountAllow, PromotionPriceID, PromotionNPriceID, VoidStaffID, HasServiceCharge, " & _
                         "OrderStaffID, OrderComputerID, OrderTableID, " & _
                         "PrintStatus, PrinterID, PrintGroup, NoReprintOrder, SubmitOrderDateTime)" & _
                         " SELECT od.TransactionID, od.ComputerID, od.OrderDetailID, od.ProductID, od.ProductSetType, od.Amount, (od.OrderStatusID * -1), " & _
                         " od.OtherFoodName, od.Price, odd.FoodRetailPrice, odd.FoodTotalPrice, odd.CalculatePrice, od.VATType, od.DiscountAllow, " & _
                         " od.PromotionPriceID, od.PromotionNPriceID, od.VoidStaffID, od.HasServiceCharge, od.OrderStaffID, od.OrderComputerID, od.OrderTableID, " & _
                         " od.PrintStatus, od.PrinterID, od.PrintGroup, od.NoReprintOrder, od.SubmitOrderDateTime" & _
                         " From OrderDetailFront od, OrderDetailPriceCalculateTemp odd Where od.TransactionID = " & _
                                transID & " AND od.ComputerID = " & comID & " AND od.TransactionID = odd.TransactionID AND " & _
                                " od.ComputerID = odd.ComputerID AND od.OrderDetailID = odd.OrderID AND od.OrderStatusID < 0 "

        dbUtil.sqlExecute(strSQL, objCnn, dbTrans)

        ' An empty exclusion list makes GenerateAllColumnSQL return every column of the named
        ' table.
        exceptColumn = {}
        '' Order Product Link Detail
        strStage = " Transfer Data From OrderProductSetLinkDetailFront To DepositOrderProductLinkDetail." & vbLf
        ' The one generated column list is used on both sides of INSERT ... SELECT, so each listed
        ' column must exist in both the source and the target table.
        allColumnSQL = POSGenerateDBSQL.GenerateAllColumnSQL(dbUtil, objCnn, dbTrans, _
                                                            "OrderSpaProductSetLinkDetail", exceptColumn, False)
        ' Copies the link rows of deposit lines only, the same rows that are deleted from the
        ' front table below.
        strSQL = "INSERT INTO DepositOrderProductLinkDetail(" & allColumnSQL & ") SELECT " & allColumnSQL & " FROM OrderProductSetLinkDetailFront" & _
                 " Where TransactionID = " & transID & " AND ComputerID = " & comID & _
                 " AND OrderDetailID IN (Select OrderDetailID From OrderDetailFront Where TransactionID = " & transID & " AND ComputerID = " & comID & " AND OrderStatusID < 0)"

        dbUtil.sqlExecute(strSQL, objCnn, dbTrans)

        strStage = " Transfer Data From OrderPromotionDiscountDetailFront To DepositOrderPromotionDiscountDetail." & vbLf
        allColumnSQL = POSGenerateDBSQL.GenerateAllColumnSQL(dbUtil, objCnn, dbTrans, _
                                                            "OrderPromotionDiscountDetailFront", exceptColumn, False)
        ' The promotion rows are limited to deposit lines through the same OrderStatusID < 0
        ' subquery. That subquery reads OrderDetailFront, so every copy must run before the front
        ' delete further down.
        strSQL = "INSERT INTO DepositOrderPromotionDiscountDetail(" & allColumnSQL & ") SELECT " & allColumnSQL & " FROM OrderPromotionDiscountDetailFront" & _
                 " Where TransactionID = " & transID & " AND ComputerID = " & comID & _
                 " AND OrderDetailID IN (Select OrderDetailID From OrderDetailFront Where TransactionID = " & transID & " AND ComputerID = " & comID & " AND OrderStatusID < 0)"

        dbUtil.sqlExecute(strSQL, objCnn, dbTrans)

        strStage = " Transfer Data From OrderCommentLinkFront To DepositOrderCommentDetailLink." & vbLf
        ' The comment links use an explicit column list, so columns outside these nine are not
        ' carried to DepositOrderCommentDetailLink.
        strSQL = "Insert INTO DepositOrderCommentDetailLink(TransactionID, ComputerID, OrderDetailID, ProductID, " & _
                 " ProductCode, Amount, ProductSetType, ShopID, CommentForOrderID)" & _
                 " Select TransactionID, ComputerID, OrderDetailID, ProductID, ProductCode, Amount, ProductSetType, ShopID, CommentForOrderID" & _
                 " From OrderCommentLinkFront Where TransactionID = " & _
                                transID & " AND ComputerID = " & comID & _
                 " AND OrderDetailID IN (Select OrderDetailID From OrderDetailFront Where TransactionID = " & transID & " AND ComputerID = " & comID & " AND OrderStatusID < 0)"
        dbUtil.sqlExecute(strSQL, objCnn, dbTrans)

        strStage = " Transfer Data From OrderTransactionOtherIncomeDetailFront To DepositOtherIncomeDetail." & vbLf
        ' Other-income rows are copied for the whole transaction, not only for deposit lines, and
        ' are later deleted the same way.
        allColumnSQL = POSGenerateDBSQL.GenerateAllColumnSQL(dbUtil, objCnn, dbTrans, "DepositOtherIncomeDetail", exceptColumn, False)
        strSQL = "INSERT INTO DepositOtherIncomeDetail(" & allColumnSQL & ") SELECT " & allColumnSQL & " FROM OrderTransactionOtherIncomeDetailFront" & _
                 " Where TransactionID = " & transID & " AND ComputerID = " & comID

        dbUtil.sqlExecute(strSQL, objCnn, dbTrans)

        strStage = " Transfer Data From PayByVoucherFront To DepositPayByVoucher." & vbLf
        allColumnSQL = POSGenerateDBSQL.GenerateAllColumnSQL(dbUtil, objCnn, dbTrans, "DepositPayByVoucher", exceptColumn, False)
        ' Voucher payments are copied for the whole transaction without any line filter, matching
        ' the unfiltered delete from PayByVoucherFront below.
        strSQL = "INSERT INTO DepositPayByVoucher(" & allColumnSQL & ") SELECT " & allColumnSQL & " FROM PayByVoucherFront" & _
                 " Where TransactionID = " & transID & " AND ComputerID = " & comID

        dbUtil.sqlExecute(strSQL, objCnn, dbTrans)


        strStage = " Delete Deposit Order From OrderDetail." & vbLf
        ' The deposit line ids are read into memory before anything is deleted. Deleting
        ' OrderDetailFront rows first would leave this list empty, and the later deletes would
        ' then keep the dependent rows.
        strSQL = "Select OrderDetailID From OrderDetailFront Where TransactionID = " & transID & " AND ComputerID = " & comID & " AND OrderStatusID < 0 "
        depositOrderDetail = dbUtil.List(strSQL, objCnn, dbTrans)

        depositOrderIDList = ""
        For i = 0 To depositOrderDetail.Rows.Count - 1
            depositOrderIDList = depositOrderIDList & depositOrderDetail.Rows(i)("OrderDetailID") & ", "
        Next

        ' With no deposit lines the list becomes "-1", so the IN clauses below still form valid
        ' SQL.
        If depositOrderIDList = "" Then
            depositOrderIDList = "-1"
        Else : depositOrderIDList = Mid(depositOrderIDList, 1, Len(depositOrderIDList) - 2)
        End If

        ' These deletes remove exactly the lines whose ids were collected above, using a literal
        ' id list instead of a subquery. That keeps them correct after OrderDetailFront itself has
        ' been cleared.
        strSQL = "Delete From OrderDetailFront Where TransactionID = " & transID & " AND ComputerID = " & comID & _
                 " AND OrderDetailID IN (" & depositOrderIDList & ") "
        dbUtil.sqlExecute(strSQL, objCnn, dbTrans)

        ' OrderDiscountDetailFront rows of deposit lines are deleted, but nothing above copies
        ' from this table.
        strSQL = "Delete From OrderDiscountDetailFront Where TransactionID = " & transID & " AND ComputerID = " & comID & _
                 " AND OrderDetailID IN (" & depositOrderIDList & ") "
        dbUtil.sqlExecute(strSQL, objCnn, dbTrans)

        strSQL = "Delete From OrderPromotionDiscountDetailFront Where TransactionID = " & transID & " AND ComputerID = " & comID & _
                 " AND OrderDetailID IN (" & depositOrderIDList & ") "
        dbUtil.sqlExecute(strSQL, objCnn, dbTrans)

        strSQL = "Delete From OrderProductSetLinkDetailFront Where TransactionID = " & transID & " AND ComputerID = " & comID & _
                 " AND OrderDetailID IN (" & depositOrderIDList & ") "
        dbUtil.sqlExecute(strSQL, objCnn, dbTrans)

        strSQL = "Delete From OrderCommentLinkFront Where TransactionID = " & transID & " AND ComputerID = " & comID & _
                 " AND OrderDetailID IN (" & depositOrderIDList & ") "
        dbUtil.sqlExecute(strSQL, objCnn, dbTrans)

        ' Voucher and other-income rows go for the whole transaction, which mirrors their
        ' unfiltered copies above.
        strSQL = "Delete From PayByVoucherFront Where TransactionID = " & transID & " AND ComputerID = " & comID
        dbUtil.sqlExecute(strSQL, objCnn, dbTrans)

        strStage = " Delete OrderTransaction OtherIncome." & vbLf
        strSQL = "Delete From OrderTransactionOtherIncomeDetailFront Where TransactionID = " & transID & " AND ComputerID = " & comID
        dbUtil.sqlExecute(strSQL, objCnn, dbTrans)

        ' Every delivery detail row of the transaction gets DeliveryStatus = 1, whether or not it
        ' has deposit lines.
        strSQL = "Update OrderTransactionDeliveryDetailFront Set DeliveryStatus = 1" & _
                    " Where TransactionID = " & transID & " AND ComputerID = " & comID
        dbUtil.sqlExecute(strSQL, objCnn, dbTrans)

    End Sub

    ''' <summary>
    ''' Records the void document detail for one link row, the one of the given sale line. Any
    ''' non-zero void column makes the row count as voided in
    ''' DeleteExistVoidOrderDetailLinkForThisTransaction.
    ''' </summary>
    Private Shared Function UpdateVoidOrderDetailLink(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                      ByVal transID As Integer, _
                                                ByVal comID As Integer, ByVal orderDetailID As Integer, ByVal voidDocID As Integer, _
                                                ByVal voidDocShopID As Integer, ByVal voidDocDetailID As Integer, _
                                                ByVal saleDocID As Integer, ByVal saleDocShopID As Integer, ByVal saleDocDetailID As Integer) As Integer

        Dim strSQL As String

        ' All six key columns must match, so only the link row for this exact order line and sale
        ' document detail receives the void ids. If no row matches, nothing changes and the
        ' function still returns 0.
        strSQL = "Update SaleVoidDocumentOrderDetailLink Set VoidDocID = " & voidDocID & _
                 ", VoidDocShopID = " & voidDocShopID & _
                 ", VoidDocDetailID = " & voidDocDetailID & _
                 " Where TransactionID = " & transID & _
                    " AND ComputerID = " & comID & _
                    " AND  OrderDetailID = " & orderDetailID & _
                    " AND SaleDocID = " & saleDocID & " AND SaleDocShopID = " & saleDocShopID & " AND SaleDocDetailID = " & saleDocDetailID

        dbUtil.sqlExecute(strSQL, objCnn, objTrans)
        Return 0
    End Function

#End Region

End Class
