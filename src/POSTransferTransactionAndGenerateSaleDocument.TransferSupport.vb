' Supports moving a POS transaction from the "Front" working tables into the real order tables and
' building its sale and stock documents. One function builds a single MySQL LOCK TABLES statement
' from a base table list plus optional groups chosen by flags, and a companion releases every lock
' the session holds. Other helpers link process rows to order details and list front order details
' not yet copied to OrderDetail. Others delete generated material documents, remove sale document
' details tied to a voided transaction, and move a colliding transaction to a new ID along with
' its history rows. All SQL is built by concatenating IDs and formatted dates into strings.
Imports POSMySQL.POSControl
Imports pRoMiSeUtil.pRoMiSeUtil
Imports MySql.Data.MySqlClient
Imports POSDBSQLFront.POSManageTransaction
Partial Public Class POSTransferTransactionAndGenerateSaleDocument
    ''' <summary>
    ''' While LOCK TABLES is in force, MySQL lets the session use only the listed tables, under
    ''' exactly the listed aliases, so every table and alias the transfer queries touch must be in
    ''' this one statement. posComID is appended to per-terminal table names, so posComID 3 locks
    ''' MaterialUseInSale3 and SelectOrderDetailTemp3. The result of sqlExecute is returned
    ''' unchanged.
    ''' </summary>
    Private Shared Function LockTableForTransferFromFrontToRealTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal genStockType As CreateSaleStockType, ByVal isSplitTransaction As Integer, ByVal bolManualSelectPromotion As Boolean, ByVal bolHasOtherIncome As Boolean, ByVal bolHasDeliveryTransferIn As Boolean, ByVal bolHasDispatcherTask As Boolean, ByVal posComID As Integer, ByVal bolHasPrepaidTopup As Boolean, ByVal bolHasLoyalty As Boolean) As Integer
        Dim strLock As String = "Lock Table OrderTransaction WRITE, OrderTransactionFront WRITE,  OrderDetail WRITE, OrderDetailFront WRITE, OrderDetailFront od WRITE, OrderDiscountDetail WRITE,  OrderDiscountDetailFront WRITE, PayDetail WRITE, PayDetailFront WRITE,  PayByVoucher WRITE, PayByVoucherFront WRITE, OrderSpaProductSetLinkDetail WRITE,  OrderProductSetLinkDetailFront WRITE, OrderBookRecord WRITE, OrderBookRecordFront WRITE,  OrderCommentDetail WRITE, OrderCommentLinkFront WRITE, OrderCommentWithPriceDetail WRITE,  OrderStaffDetail WRITE,  OrderStaffDetailFront WRITE, OrderDetailPriceCalculateTemp WRITE,  OrderProcessDetail WRITE, OrderProcessDetailFront WRITE, OrderPrintNoRecordFront WRITE,  OrderPrintNoRecordFront op WRITE, OrderPrintNoRecord WRITE, OrderPromotionDiscountDetail WRITE, OrderPromotionDiscountDetailFront WRITE,  OrderTransactionDeliveryDetail WRITE, OrderTransactionDeliveryDetailFront WRITE,  OrderCreateCouponVoucher WRITE, OrderCreateCouponVoucherFront WRITE "
        ' A genStockType matching neither case adds no document or material tables to the lock.
        Select Case genStockType
            Case CreateSaleStockType.FromNormalDocument
                ' Document, DocDetail and others appear both bare and with an alias (d, dd, mus)
                ' because MySQL requires each alias used in a query to be locked on its own.
                strLock &= ", MaxDocumentID WRITE, Document WRITE, Document d WRITE, DocDetail WRITE, DocDetail dd WRITE,  SaleVoidDocumentOrderDetailLink WRITE,  MaterialUseInSale" & posComID & " mus WRITE,MaterialUseInSale" & posComID & " WRITE,  Materials m WRITE, UnitSmall us WRITE, SelectOrderDetailTemp" & posComID & " WRITE, DocumentType dt WRITE "
            Case CreateSaleStockType.FromSaleDocument
                strLock &= ", MaxDocumentID WRITE, Document WRITE, Document d WRITE, DocDetail WRITE, DocDetail dd WRITE,  SaleVoidDocumentOrderDetailLink WRITE, SaleDocumentFront WRITE,  SaleDocDetailFront WRITE, MaxSaleDocumentDetailID WRITE,  MaterialUseInSale" & posComID & " mus WRITE,MaterialUseInSale" & posComID & " WRITE,  Materials m WRITE, PaymentTypeMaterialDocument WRITE, UnitSmall us WRITE, SelectOrderDetailTemp" & posComID & " WRITE, DocumentType dt WRITE "
        End Select
        ' isSplitTransaction is an Integer used as a condition, so any nonzero value adds the
        ' split tables.
        If isSplitTransaction Then
            strLock &= ", SplitOrderTransaction WRITE, SplitOrderTransactionFront WRITE "
        End If
        If bolManualSelectPromotion Then
            strLock &= ", OrderSelectPromotionTemp WRITE "
        End If
        If bolHasOtherIncome Then
            strLock &= ", OrderTransactionOtherIncomeDetailFront WRITE, OrderTransactionOtherIncomeDetail WRITE "
        End If
        If bolHasDeliveryTransferIn Then
            strLock &= ", Delivery_TransferInTransactionFront WRITE, Delivery_TransferInTransaction WRITE "
        End If
        If bolHasDispatcherTask Then
            strLock &= ", Delivery_DispatcherTaskLink WRITE, Delivery_DispatcherTaskLinkFront WRITE "
        End If
        If bolHasPrepaidTopup Then
            strLock &= ", OrderPrepaidTopupInfo WRITE, OrderPrepaidTopupInfoFront WRITE "
        End If
        If bolHasLoyalty Then
            strLock &= ", OrderLoyaltyCard WRITE, OrderLoyaltyCardFront WRITE, VSmart_GenerateDataInfoFront WRITE, VSmart_OrderDetail WRITE, VSmart_OrderDetailFront WRITE, VSmart_OrderMaster WRITE, VSmart_OrderMasterFront WRITE, VSmart_RedeemDetail WRITE, VSmart_RedeemDetailFront WRITE, VSmart_RedeemMaster WRITE, VSmart_RedeemMasterFront WRITE "
            ' The existence check runs before the lock is taken, so these VSmart payment and
            ' discount tables are locked only when VSmart_OrderDiscountData exists; MySQL rejects
            ' the whole LOCK TABLES statement if any listed table is missing.
            If IsTableExist(dbUtil, objCnn, "VSmart_OrderDiscountData") Then
                strLock &= ", VSmart_OrderPaymentData WRITE, VSmart_OrderPaymentDataFront WRITE, VSmart_OrderDiscountData WRITE, VSmart_OrderDiscountDataFront WRITE "
            End If
        End If
        strLock &= ";"
        LockTableForTransferFromFrontToRealTable = dbUtil.sqlExecute(strLock, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Runs on the connection alone, with no transaction. In MySQL, UNLOCK TABLES after LOCK TABLES
    ''' also implicitly commits any active transaction on that session.
    ''' </summary>
    Private Shared Function UnlockAllTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Integer
        Dim strLockTable As String

        strLockTable = "Unlock TABLES;"

        UnlockAllTable = dbUtil.sqlExecute(strLockTable, objCnn)
    End Function

    ''' <summary>
    ''' For each front order detail of the transaction with a nonzero ProcessID, writes its
    ''' TransactionID, ComputerID and OrderDetailID into the OrderProcessDetailFront rows that have
    ''' that ProcessID and the given productLevelID. It runs outside any transaction.
    ''' </summary>
    Private Shared Function SetTransactionIDToOrderProcessDetailFront(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, ByVal productLevelID As Integer) As Integer
        Dim strSQL As String
        Dim dt As DataTable
        Dim i As Integer

        strSQL = "Select Distinct TransactionID, ComputerID, OrderDetailID, ProcessID From OrderDetailFront Where TransactionID = " & transID & " AND ComputerID = " & transComID & " AND ProcessID <> 0 "
        dt = dbUtil.List(strSQL, objCnn)

        ' The update matches on ProcessID and level only. If two order details share ProcessID 7,
        ' the row processed later overwrites the first, and the last row read wins.
        For i = 0 To dt.Rows.Count - 1
            strSQL = "Update OrderProcessDetailFront Set TransactionID = " & dt.Rows(i).Item("TransactionID") & " ,ComputerID = " & dt.Rows(i).Item("ComputerID") & _
                ", OrderDetailID = " & dt.Rows(i).Item("OrderDetailID") & " " & _
                "Where ProcessID = " & dt.Rows(i).Item("ProcessID") & " AND ProductLevelID = " & productLevelID
            dbUtil.sqlExecute(strSQL, objCnn)
        Next
    End Function

    ''' <summary>
    ''' Returns the OrderDetailIDs in OrderDetailFront for this transaction that are not yet in
    ''' OrderDetail, as a ", " separated list. For example, OrderDetail holding 1 and 2 and the
    ''' front table holding 1 to 4 gives "3, 4".
    ''' </summary>
    Private Shared Function RetrieveOrderIDWhenTransferToRealTableSecondTime(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer) As String
        Dim strSQL As String
        Dim dt As DataTable
        Dim i As Integer
        Dim strOrderDetailString As String

        strSQL = "Select OrderDetailID From OrderDetail Where TransactionID = " & transID & " AND ComputerID = " & transComID
        dt = dbUtil.List(strSQL, objCnn)

        strOrderDetailString = ""
        For i = 0 To dt.Rows.Count - 1
            strOrderDetailString = strOrderDetailString & dt.Rows(i).Item("OrderDetailID") & ", "
        Next

        ' "-1" keeps the NOT IN clause valid SQL when OrderDetail has no rows for the transaction,
        ' because an empty "IN ()" is a syntax error.
        If strOrderDetailString = "" Then
            strOrderDetailString = "-1"
        Else
            ' Mid drops the trailing ", " (two characters), so "5, 6, " becomes "5, 6".
            strOrderDetailString = Mid(strOrderDetailString, 1, Len(strOrderDetailString) - 2)
        End If

        strSQL = "Select OrderDetailID From OrderDetailFront Where TransactionID = " & transID & " AND ComputerID = " & transComID & " AND OrderDetailID NOT IN (" & strOrderDetailString & ") "
        dt = dbUtil.List(strSQL, objCnn)


        strOrderDetailString = ""
        For i = 0 To dt.Rows.Count - 1
            strOrderDetailString = strOrderDetailString & dt.Rows(i).Item("OrderDetailID") & ", "
        Next
        ' When every front detail is already in OrderDetail, the result is "-1", which callers can
        ' place directly in an IN list that then matches nothing.
        If strOrderDetailString = "" Then
            strOrderDetailString = "-1"
        Else
            strOrderDetailString = Mid(strOrderDetailString, 1, Len(strOrderDetailString) - 2)
        End If

        RetrieveOrderIDWhenTransferToRealTableSecondTime = strOrderDetailString
    End Function

    ''' <summary>
    ''' Finds every document of docTypeID dated docDate whose ProductLevelID equals shopID. It then
    ''' deletes each one's DocDetail rows and Document row, keyed by DocumentID and the document's
    ''' own ShopID column, all inside objTrans.
    ''' </summary>
    Public Shared Function DeleteSaleMaterialDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                      ByVal docDate As Date, ByVal shopID As Integer, ByVal docTypeID As Integer) As Integer
        Dim strSQL As String
        Dim dt As DataTable
        Dim i As Integer

        strSQL = "Select DocumentID, ShopID From Document Where DocumentTypeID = " & docTypeID & " AND DocumentDate = " & FormatDateForMySQL(docDate) & " AND  ProductLevelID = " & shopID
        dt = dbUtil.List(strSQL, objCnn, objTrans)

        ' Details are deleted before their header so no DocDetail row is left for a Document that
        ' no longer exists.
        For i = 0 To dt.Rows.Count - 1
            strSQL = "Delete From DocDetail Where DocumentID = " & dt.Rows(i).Item("DocumentID") & " AND ShopID = " & dt.Rows(i).Item("ShopID")
            dbUtil.sqlExecute(strSQL, objCnn, objTrans)

            strSQL = "Delete From Document Where DocumentID = " & dt.Rows(i).Item("DocumentID") & " AND ShopID = " & dt.Rows(i).Item("ShopID")
            dbUtil.sqlExecute(strSQL, objCnn, objTrans)
        Next

    End Function

    ''' <summary>
    ''' Groups the link rows by (SaleDocID, SaleDocShopID) and makes one DeleteSaleDocDetailAndFront
    ''' call per sale document with its detail IDs joined. Rows (10,1,5), (10,1,6) and (11,1,2) give
    ''' a call for document 10 with "5, 6", then one for document 11 with "2".
    ''' </summary>
    Public Shared Function ClearExistSaleVoidOrderDetailLinkForThisTransaction(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal transID As Integer, ByVal comID As Integer, ByVal isUseSaleDocumentFeature As Boolean) As Integer
        Dim dt As DataTable
        Dim strSQL As String
        Dim integrateSaleDocDetailID As String
        Dim oldSaleDocID As Integer, oldSaleDocShopID As Integer
        Dim i As Integer

        ' The ORDER BY keeps all rows of one sale document next to each other; without it a
        ' document could be split into several groups and calls.
        strSQL = "Select SaleDocID, SaleDocShopID, SaleDocDetailID From SaleVoidDocumentOrderDetailLink Where TransactionID = " & transID & " AND ComputerID = " & comID & " Order by SaleDocID, SaleDocShopID, SaleDocDetailID "
        dt = dbUtil.List(strSQL, objCnn, objTrans)

        ' With no link rows, the function returns before
        ' DeleteExistVoidOrderDetailLinkForThisTransaction and the link delete below are reached.
        If dt.Rows.Count = 0 Then
            'do not has void sale document
            Exit Function
        End If

        integrateSaleDocDetailID = ""
        oldSaleDocID = dt.Rows(0).Item("SaleDocID")
        oldSaleDocShopID = dt.Rows(0).Item("SaleDocShopID")
        For i = 0 To dt.Rows.Count - 1
            ' A new group starts when either the document ID or its shop ID changes. The first row
            ' never triggers a flush because the old values were seeded from it.
            If oldSaleDocID <> dt.Rows(i).Item("SaleDocID") Or oldSaleDocShopID <> dt.Rows(i).Item("SaleDocShopID") Then
                If Trim(integrateSaleDocDetailID) <> "" Then
                    'do delete old sale document first
                    integrateSaleDocDetailID = Mid(integrateSaleDocDetailID, 1, Len(integrateSaleDocDetailID) - 2)
                    Call ManageSaleDocument.DeleteSaleDocDetailAndFront(dbUtil, objCnn, objTrans, oldSaleDocID, oldSaleDocShopID, integrateSaleDocDetailID, isUseSaleDocumentFeature)
                End If

                integrateSaleDocDetailID = ""
                oldSaleDocID = dt.Rows(i).Item("SaleDocID")
                oldSaleDocShopID = dt.Rows(i).Item("SaleDocShopID")
            End If

            integrateSaleDocDetailID = integrateSaleDocDetailID & dt.Rows(i).Item("SaleDocDetailID") & ", "
        Next

        ' The loop flushes a group only when the key changes, so the last group is deleted here
        ' after the loop.
        If Trim(integrateSaleDocDetailID) <> "" Then
            'do delete old sale document first
            integrateSaleDocDetailID = Mid(integrateSaleDocDetailID, 1, Len(integrateSaleDocDetailID) - 2)
            Call ManageSaleDocument.DeleteSaleDocDetailAndFront(dbUtil, objCnn, objTrans, oldSaleDocID, oldSaleDocShopID, integrateSaleDocDetailID, isUseSaleDocumentFeature)
        End If

        'remain batch product which create in void transaction
        Call DeleteExistVoidOrderDetailLinkForThisTransaction(dbUtil, objCnn, objTrans, transID, comID, isUseSaleDocumentFeature)

        ' The link rows are removed last, after every sale document detail they point to has been
        ' deleted.
        strSQL = "Delete From SaleVoidDocumentOrderDetailLink Where TransactionID = " & transID & " AND ComputerID = " & comID
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)
    End Function
    
    ''' <summary>
    ''' Deletes the MaxTransactionNo row for comID before asking GetNewTransactionID for an ID. The
    ''' new transaction keeps the same computer ID. It runs on the connection without a transaction.
    ''' </summary>
    Public Shared Function CreateNewTransactionIDForDuplicateEntry(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal comID As Integer, ByRef newTransID As Integer, ByRef newTransComID As Integer) As Integer
        Dim strSQL As String
        strSQL = "Delete From MaxTransactionNo Where ComputerID = " & comID
        dbUtil.sqlExecute(strSQL, objCnn)

        newTransComID = comID
        newTransID = GetNewTransactionID(dbUtil, objCnn, newTransComID)
    End Function

    ''' <summary>
    ''' Marks the new transaction's note with its old IDs and moves history rows from the old ID
    ''' pair to the new one. Only rows stamped after the old transaction's OpenTime are moved, so
    ''' older history for the same ID pair stays put. dtTransDetail must have at least one row with
    ''' TransactionNote and OpenTime columns; only row 0 is read.
    ''' </summary>
    Public Shared Sub UpdateNewTransactionIDForDuplicateEntryInOtherTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal transID As Integer, ByVal comID As Integer, ByVal dtTransDetail As DataTable, ByVal newTransID As Integer, ByVal newTransComID As Integer)
        Dim strNewValue As String
        Dim strSQL As String
        Dim strOpenTime As String

        ' For a note "table 5" with old IDs 12 and 3, the stored note becomes "table 5 |
        ' OldTransactionID = 12, OldComputerID = 3".
        strNewValue = dtTransDetail.Rows(0).Item("TransactionNote") & " | OldTransactionID = " & transID & ", OldComputerID = " & comID
        ' This note update runs without objTrans, while the history updates below run inside it.
        strSQL = "Update OrderTransaction Set TransactionNote = '" & ReplaceSuitableStringForSQL(strNewValue) & "' Where TransactionID = " & newTransID & " AND ComputerID = " & newTransComID
        dbUtil.sqlExecute(strSQL, objCnn)

        ' When OpenTime is null there is no cut-off time, and no history rows are moved.
        If Not IsDBNull(dtTransDetail.Rows(0).Item("OpenTime")) Then
            strOpenTime = FormatDateTimeForMySQL(dtTransDetail.Rows(0).Item("OpenTime"))

            strSQL = "Update HistoryOfPrintBillDetail Set TransactionID = " & newTransID & ", ComputerID = " & newTransComID & " Where TransactionID = " & transID & " AND ComputerID = " & comID & " AND PrintDateTime > " & strOpenTime
            dbUtil.sqlExecute(strSQL, objCnn, objTrans)

            strSQL = "Update HistoryOfChangeDetailSubmitOrder Set TransactionID = " & newTransID & ", ComputerID = " & newTransComID & " Where TransactionID = " & transID & " AND ComputerID = " & comID & " AND ChangeDateTime > " & strOpenTime
            dbUtil.sqlExecute(strSQL, objCnn, objTrans)

            strSQL = "Update HistoryOfMoveTable Set TransactionID = " & newTransID & ", ComputerID = " & newTransComID & " Where TransactionID = " & transID & " AND ComputerID = " & comID & " AND MoveDateTime > " & strOpenTime
            dbUtil.sqlExecute(strSQL, objCnn, objTrans)
            ' HistoryOfMoveTable records both a source and a destination transaction, so both
            ' column pairs are remapped; HistoryOfMoveOrderDetail below is handled the same way.
            strSQL = "Update HistoryOfMoveTable Set ToTransactionID = " & newTransID & ", ToComputerID = " & newTransComID & " Where ToTransactionID = " & transID & " AND ToComputerID = " & comID & " AND MoveDateTime > " & strOpenTime
            dbUtil.sqlExecute(strSQL, objCnn, objTrans)

            strSQL = "Update HistoryOfMoveOrderDetail Set TransactionID = " & newTransID & ", ComputerID = " & newTransComID & " Where TransactionID = " & transID & " AND ComputerID = " & comID & " AND MoveDateTime > " & strOpenTime
            dbUtil.sqlExecute(strSQL, objCnn, objTrans)
            strSQL = "Update HistoryOfMoveOrderDetail Set ToTransactionID = " & newTransID & ", ToComputerID = " & newTransComID & " Where ToTransactionID = " & transID & " AND ToComputerID = " & comID & " AND MoveDateTime > " & strOpenTime
            dbUtil.sqlExecute(strSQL, objCnn, objTrans)

            strSQL = "Update HistoryOfCreateCouponVoucher Set TransactionID = " & newTransID & ", ComputerID = " & newTransComID & " Where TransactionID = " & transID & " AND ComputerID = " & comID & " AND CreateDateTime > " & strOpenTime
            dbUtil.sqlExecute(strSQL, objCnn, objTrans)
            ' This shares the CreateDateTime cut-off used for HistoryOfCreateCouponVoucher just
            ' above.
            strSQL = "Update HistoryOfCreateTransactionFromVoidTransaction Set TransactionID = " & newTransID & ", ComputerID = " & newTransComID & " Where TransactionID = " & transID & " AND ComputerID = " & comID & " AND CreateDateTime > " & strOpenTime
            dbUtil.sqlExecute(strSQL, objCnn, objTrans)

            strSQL = "Update HistoryOfChangePromotionDetail Set TransactionID = " & newTransID & ", ComputerID = " & newTransComID & " Where TransactionID = " & transID & " AND ComputerID = " & comID & " AND ChangeDateTime > " & strOpenTime
            dbUtil.sqlExecute(strSQL, objCnn, objTrans)

            ' Reprint history uses its own RePrintDateTime column against the same OpenTime
            ' cut-off.
            strSQL = "Update HistoryOfRePrintOrderDetail Set TransactionID = " & newTransID & ", ComputerID = " & newTransComID & " Where TransactionID = " & transID & " AND ComputerID = " & comID & " AND RePrintDateTime > " & strOpenTime
            dbUtil.sqlExecute(strSQL, objCnn, objTrans)
        End If

    End Sub


End Class
