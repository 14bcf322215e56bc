' Moves one bill from the Front working tables into the permanent tables under the key
' transferTransID/transferTransComID, and can also build its material stock document. The function
' reads the main, shop and program properties first. From them it picks the transfer type, the
' stock document mode and the delivery and feature flags. It prepares the stock work tables before
' opening a serializable MySQL transaction. Inside that transaction it copies each table with
' INSERT ... SELECT, generates stock, deletes the Front rows and rekeys linked tables, then
' commits, unlocks and drops the work tables. On failure it rolls back, logs the step label, and
' may call itself once more.
Imports POSMySQL
Imports POSMySQL.POSControl
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports POSDBSQLFront
Imports pRoMiSeProgramProperty.ProgramPropertyFunction

Partial Public Class POSTransferTransactionAndGenerateSaleDocument

#Region "Transfer Transaction"

    ''' <summary>
    ''' Returns True when the bill was moved or when there was nothing to move: it is already in
    ''' OrderTransaction with property 128 at 0, or it is missing from OrderTransactionFront.
    ''' Returns False only after a failed attempt that had retrying turned off. transID/comID select
    ''' the Front rows, and transferTransID/transferTransComID are written into the permanent rows.
    ''' transferDateTime is joined into the SQL text as it stands, so the caller must pass a ready
    ''' SQL expression, quotes included.
    ''' </summary>
    Private Shared Function TransferTransactionFromFrontToRealTableStatement(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                                             ByVal transID As Integer, ByVal comID As Integer, _
                                                                             ByVal transferTransID As Integer, ByVal transferTransComID As Integer, _
                                                                             ByVal programPropertyList As List(Of ProgramProperty_Data), _
                                                                             ByVal rMainProperty As DataRow, ByVal rShopProperty As DataRow, ByVal rComputerProperty As DataRow, _
                                                                             ByVal isSummaryStockAmountInOneDay As Boolean, ByVal staffID As Integer, ByVal posComID As Integer, _
                                                                             ByVal lockTable As Boolean, ByVal transferDateTime As String, ByVal retryWhenError As Boolean) As Boolean

        Dim dt As DataTable
        Dim dtTransaction As DataTable
        Dim strSQL As String
        ' Label of the step that is running. Each step sets it before its SQL runs, so the Catch
        ' block can put the failing step at the head of the logged error text.
        Dim lastTransferTableName As String

        Dim isGenerateOrderProcessNeed As Boolean
        Dim needToCloseTransactionImmediately As Boolean
        Dim hasSelectPromotionFeature As Boolean
        Dim hasDeliveryTransferInTransaction As Boolean
        Dim isInnerCityDelivery As Boolean
        Dim hasDeliveryDispatcherTaskLinkFeature As Boolean
        Dim hasLoyaltyFeature As Boolean
        Dim hasMultiTopupFeature As Boolean
        Dim docType As Integer
        Dim stockDocType As Integer
        Dim createSaleStock As CreateSaleStockType
        ' Set to the matching TRANSFERSTAGE constant as each copy step starts. It goes back to
        ' TRANSFERSTAGE_NONE once the copying ends and before stock generation.
        Dim transferStage As Integer = TRANSFERSTAGE_NONE

        ' NormalTransfer copies everything and deletes all Front rows. The two
        ' ForAddOrderAfterPaid types are chosen below only when AutoCloseTransactionAfterPaid is 0
        ' and program property 128 is non-zero.
        Dim transferType As TransferTransactionType = TransferTransactionType.NormalTransfer

        ' With auto close off, a paid bill can stay open in Front and reach this function more
        ' than once. Property 128 non-zero with no OrderTransaction row gives FirstTime, and with
        ' a row gives SecondTime. Property 128 at 0 with a row already there means the bill was
        ' moved before, so the function returns True without doing anything.
        If rMainProperty.Item("AutoCloseTransactionAfterPaid") = 0 Then
            If GetProgramPropertyValue(programPropertyList, 128, 0) <> 0 Then
                transferType = TransferTransactionType.ForAddOrderAfterPaidTransactionFirstTime
            End If
            lastTransferTableName = " Check Transaction In OrderTransaction." & vbLf
            strSQL = "Select TransactionID, ComputerID From OrderTransaction Where " & _
                    "TransactionID = " & transID & " AND " & _
                    "ComputerID = " & comID
            ' This read runs on the plain connection before any transaction, so it only tells
            ' whether a permanent header row already exists under the Front key transID/comID.
            dt = dbUtil.List(strSQL, objCnn)
            If dt.Rows.Count <> 0 Then
                If GetProgramPropertyValue(programPropertyList, 128, 0) <> 0 Then
                    transferType = TransferTransactionType.ForAddOrderAfterPaidTransactionSecondTime
                Else
                    Return True
                End If
            End If
        End If

        ' Comma-separated OrderDetailID list placed inside "IN (...)" filters below. It is
        ' non-empty only on a SecondTime transfer; empty means every detail row of the bill is
        ' copied.
        Dim orderID As String = ""

        If transferType = TransferTransactionType.ForAddOrderAfterPaidTransactionSecondTime Then
            ' On a second transfer, detail tables (OrderDetail, discounts, promotions, set links,
            ' book records, comments, staff, prepaid top-up, print numbers) copy only the lines in
            ' this list. The header, PayDetail, other-income and split rows are deleted and copied
            ' again in full.
            orderID = RetrieveOrderIDWhenTransferToRealTableSecondTime(dbUtil, objCnn, transID, comID)
        End If

        lastTransferTableName = " Prepare Material Stock Document." & vbLf
        ' The header fields read here drive every later choice. StatusID and SaleMode pick the
        ' stock mode, SaleMode picks the delivery handling, DocType and SaleDate feed stock
        ' preparation, and the row itself is later passed to the duplicate-key update.
        strSQL = "Select StockInvID, OpenTime, DocType, SaleDate, IsSplitTransaction, TransactionStatusID, SaleMode, TransactionNote From " & _
                    "OrderTransactionFront Where " & _
                    "TransactionID = " & transID & " AND " & _
                    "ComputerID = " & comID
        dtTransaction = dbUtil.List(strSQL, objCnn)
        ' A missing Front header is logged and reported as success, so callers do not retry a bill
        ' that no longer exists.
        If dtTransaction.Rows.Count = 0 Then
            strSQL = "Transaction Not Found For TransactionID = " & transID & " ComputerID = " & comID
            POSUtilSQL.InsertErrorDetail(dbUtil, objCnn, strSQL)
            Return True
        Else
            ' Only the in-memory DataTable row is changed, not the database, so later readers of
            ' dtTransaction see "" instead of DBNull.
            If IsDBNull(dtTransaction.Rows(0).Item("TransactionNote")) Then
                dtTransaction.Rows(0).Item("TransactionNote") = ""
            End If
        End If


        Dim reNewOrderProcess As Boolean
        ' Program property 10 equal to 1 sets reNewOrderProcess, which is handed unchanged to
        ' whichever stock preparation helper runs.
        If GetProgramPropertyValue(programPropertyList, 10, 0) = 1 Then
            reNewOrderProcess = True
        Else
            reNewOrderProcess = False
        End If

        Dim hasPrepaidTopupFeature As Boolean
        ' Any non-zero value of property 120 turns on the OrderPrepaidTopupInfo copy, its Front
        ' delete and the matching table lock.
        If GetProgramPropertyValue(programPropertyList, 120, 0) <> 0 Then
            hasPrepaidTopupFeature = True
        Else
            hasPrepaidTopupFeature = False
        End If



        ' Only HasCheckerSystem 1 with property 39 not equal to 1 copies order process rows
        ' through the helper below. Every other case leaves OrderProcessDetailFront in place and
        ' only rekeys it when the keys differ. A value outside 0 to 3 matches no Case and keeps
        ' the default False.
        Select Case rShopProperty.Item("HasCheckerSystem")
            Case 0 'No Checker System
                isGenerateOrderProcessNeed = False
            Case 1
                If GetProgramPropertyValue(programPropertyList, 39, 0) = 1 Then
                    isGenerateOrderProcessNeed = False
                Else
                    isGenerateOrderProcessNeed = True
                End If
            Case 2, 3 'Not Allow Add Order when Checker System has open
                isGenerateOrderProcessNeed = False
        End Select


        ' Property 45 equal to 1 only adds the OrderSelectPromotionTemp cleanup and is passed to
        ' the lock helper; it does not change what is copied.
        If GetProgramPropertyValue(programPropertyList, 45, 0) = 1 Then
            hasSelectPromotionFeature = True
        Else
            hasSelectPromotionFeature = False
        End If

        ' Stock is made only for TransactionStatusID 2 or 11, and then only when IsStockAtRealTime
        ' is 1 (normal document) or 2 (sale document). For example, status 11 with
        ' IsStockAtRealTime 2 gives FromSaleDocument, while status 2 with IsStockAtRealTime 0
        ' gives NotCreate.
        Select Case dtTransaction.Rows(0).Item("TransactionStatusID")
            Case 2, 11

                Select Case rShopProperty.Item("IsStockAtRealTime")
                    Case 1
                        createSaleStock = CreateSaleStockType.FromNormalDocument
                    Case 2
                        createSaleStock = CreateSaleStockType.FromSaleDocument
                    Case Else
                        createSaleStock = CreateSaleStockType.NotCreate
                End Select
            Case Else
                createSaleStock = CreateSaleStockType.NotCreate
        End Select

        ' SaleMode 4 overrides the choice above, so such bills never create stock here, whatever
        ' their status.
        If dtTransaction.Rows(0).Item("SaleMode") = 4 Then
            createSaleStock = CreateSaleStockType.NotCreate
        End If

        ' The multi top-up rows are handled only when the OrderTransactionOtherIncomeDetail table
        ' exists in this database, so older schemas skip those steps.
        hasMultiTopupFeature = IsTableExist(dbUtil, objCnn, "OrderTransactionOtherIncomeDetail")

        ' For SaleMode 3 the first delivery detail row decides the delivery flags. SourceID 1
        ' marks inner-city delivery, which later keeps the Front header and delivery detail open.
        ' Any other SourceID enables the transfer-in copy if its table exists. With no delivery
        ' row both flags are False. SaleMode 4 still copies delivery detail later, but all three
        ' flags stay False for it.
        If dtTransaction.Rows(0).Item("SaleMode") = 3 Then

            strSQL = "Select * From OrderTransactionDeliveryDetailFront Where " & _
            "TransactionID = " & transID & " AND " & _
            "ComputerID = " & comID
            dt = dbUtil.List(strSQL, objCnn)
            If dt.Rows.Count = 0 Then
                hasDeliveryTransferInTransaction = False
                isInnerCityDelivery = False
            Else
                Select Case dt.Rows(0).Item("SourceID")
                    Case 1
                        isInnerCityDelivery = True
                        hasDeliveryTransferInTransaction = False
                    Case Else
                        isInnerCityDelivery = False
                        hasDeliveryTransferInTransaction = IsTableExist(dbUtil, objCnn, "Delivery_TransferInTransaction")
                End Select
            End If

            ' The dispatcher task link rows move only when that table exists; this check is made
            ' just for SaleMode 3.
            hasDeliveryDispatcherTaskLinkFeature = IsTableExist(dbUtil, objCnn, "Delivery_DispatcherTaskLink")
        Else
            hasDeliveryTransferInTransaction = False
            isInnerCityDelivery = False
            hasDeliveryDispatcherTaskLinkFeature = False
        End If

        ' Property 119 equal to 1 moves loyalty data. That happens only inside the Front cleanup
        ' block, so a FirstTime transfer never moves it.
        If GetProgramPropertyValue(programPropertyList, 119, 0) = 1 Then
            hasLoyaltyFeature = True
        Else
            hasLoyaltyFeature = False
        End If

        Select Case createSaleStock
            Case CreateSaleStockType.FromNormalDocument

                ' DocType 8 is written as stock document type 20 and forces the daily summary on,
                ' overriding the caller's isSummaryStockAmountInOneDay for the rest of this call
                ' and for the retry. Any other DocType is used unchanged for both values; for
                ' example, DocType 5 gives stockDocType 5.
                If dtTransaction.Rows(0).Item("DocType") = 8 Then
                    docType = 8
                    stockDocType = 20
                    isSummaryStockAmountInOneDay = True
                Else
                    docType = dtTransaction.Rows(0).Item("DocType")
                    stockDocType = dtTransaction.Rows(0).Item("DocType")
                End If

                ' This runs before BeginTransaction and is not passed objTran, so its work is not
                ' part of the rollback below. A failed transfer followed by a retry runs it a
                ' second time. The per-line document is cleared and written again for the whole bill,
                ' so only the day's summary, which adds, takes just the new lines.
                PrepareDataForCreateSaleDocumentForOneTransactionForDocument(dbUtil, objCnn, _
                                                                              programPropertyList, transID, comID, _
                                                                              "OrderTransactionFront", "OrderDetailFront", _
                                                                              If(isSummaryStockAmountInOneDay, orderID, ""), posComID, CDate(dtTransaction.Rows(0).Item("SaleDate")), isSummaryStockAmountInOneDay, _
                                                                              reNewOrderProcess)

            Case CreateSaleStockType.FromSaleDocument

                ' The sale-document preparation also runs on the plain connection before
                ' BeginTransaction, and it always receives orderID, unlike the normal document
                ' path, which passes it only when summarising.
                PrepareDataForCreateSaleDocumentForOneTransactionForSaleDocument(dbUtil, objCnn, programPropertyList, transID, comID, _
                                                                                  "OrderTransactionFront", "OrderDetailFront", _
                                                                                  orderID, posComID, reNewOrderProcess)

            Case CreateSaleStockType.NotCreate

        End Select

        ' After a duplicate entry the work tables are built from the Front keys; they are moved to
        ' the new keys so the stock steps link and write under the moved bill's number.
        If createSaleStock <> CreateSaleStockType.NotCreate And (transID <> transferTransID Or comID <> transferTransComID) Then
            ChangeTransactionIDComputerIDInCreateStockTempTable(dbUtil, objCnn, transID, comID, transferTransID, transferTransComID, posComID, _
                                                                isSummaryStockAmountInOneDay And createSaleStock = CreateSaleStockType.FromNormalDocument)
        End If

        ' OrderProcessDetailFront is updated outside the transaction as well, so a later rollback
        ' leaves this change in place. SaleMode 61 bills are skipped even when a checker system
        ' exists.
        If rShopProperty.Item("HasCheckerSystem") <> 0 And _
            dtTransaction.Rows(0).Item("SaleMode") <> 61 Then

            SetTransactionIDToOrderProcessDetailFront(dbUtil, objCnn, transID, comID, CInt(rShopProperty.Item("ProductLevelID")))

        End If

        ' Lists the key columns that GenerateAllColumnSQL leaves out of the generated column list,
        ' so each INSERT can supply the transfer keys itself. It is resized before the header,
        ' detail and split copies.
        Dim arrFeild(-1) As String
        ' Every statement that receives objTran, up to Commit, succeeds or rolls back together.
        ' The helper calls made earlier are not covered.
        Dim objTran As MySqlTransaction = objCnn.BeginTransaction(IsolationLevel.Serializable)
        Dim strColumn As String

        Try

            ' Locks the tables this run will touch; the feature flags decide which ones are
            ' included. The unlock happens after Commit when lockTable is set, and always in the
            ' Catch block.
            If lockTable Then
                LockTableForTransferFromFrontToRealTable(dbUtil, objCnn, objTran, createSaleStock, CInt(rShopProperty.Item("HasSplitTransactionFeature")), hasSelectPromotionFeature, _
                                                         hasMultiTopupFeature, hasDeliveryTransferInTransaction, hasDeliveryDispatcherTaskLinkFeature, posComID, hasPrepaidTopupFeature, hasLoyaltyFeature)
            End If


            ' A SecondTime transfer replaces the header: it deletes the row under transID/comID
            ' before inserting the current Front header again.
            If transferType = TransferTransactionType.ForAddOrderAfterPaidTransactionSecondTime Then
                lastTransferTableName = "Delete OrderTransaction For Transfer SecondTime"
                strSQL = "Delete From OrderTransaction Where " & _
                 "TransactionID = " & transID & " AND " & _
                 "ComputerID = " & comID
                dbUtil.sqlExecute(strSQL, objCnn, objTran)
            End If

            lastTransferTableName = " Transfer Data From OrderTransactionFront To OrderTransaction." & vbLf

            ' ReDim without Preserve creates three empty slots, so all three names are assigned
            ' again below.
            ReDim arrFeild(2)

            arrFeild(0) = "UpdateDate"
            arrFeild(1) = "TransactionID"
            arrFeild(2) = "ComputerID"

            transferStage = TRANSFERSTAGE_TRANSACTION

            ' Builds the shared column list for OrderTransaction minus the excluded keys and
            ' UpdateDate. The same list is used on both sides of INSERT ... SELECT, so the Front
            ' table needs those columns with the same names.
            strColumn = POSGenerateDBSQL.GenerateAllColumnSQL(dbUtil, objCnn, objTran, "OrderTransaction", arrFeild, False)

            ' UpdateDate in the permanent header takes transferDateTime, not the value stored in
            ' Front, and the keys take the transfer values.
            strSQL = "INSERT INTO OrderTransaction(" & strColumn & ", TransactionID, ComputerID, UpdateDate) SELECT " & _
                      strColumn & ", " & _
                      transferTransID & ", " & _
                      transferTransComID & ", " & _
                      transferDateTime & " FROM OrderTransactionFront Where " & _
                     "TransactionID = " & transID & " AND " & _
                     "ComputerID = " & comID

            dbUtil.sqlExecute(strSQL, objCnn, objTran)

            ' From here on only TransactionID and ComputerID are excluded, so UpdateDate in the
            ' detail tables is copied as stored in Front.
            ReDim arrFeild(1)

            arrFeild(0) = "TransactionID"
            arrFeild(1) = "ComputerID"

            transferStage = TRANSFERSTAGE_ORDERDETAIL
            lastTransferTableName = " Transfer Data From OrderDetailFront To OrderDetail." & vbLf
            strColumn = POSGenerateDBSQL.GenerateAllColumnSQL(dbUtil, objCnn, objTran, "OrderDetail", arrFeild, False)
            ' Lines with ProductSetType 14 or 15 stay out of OrderDetail. The comment copies
            ' further down take types 14, 15 and 16 from OrderCommentLinkFront instead.
            strSQL = "INSERT INTO OrderDetail(" & strColumn & ", TransactionID, ComputerID) SELECT " & _
              strColumn & ", " & _
              transferTransID & ", " & _
              transferTransComID & _
              " FROM OrderDetailFront Where " & _
              "TransactionID = " & transID & " AND " & _
              "ComputerID = " & comID & " AND " & _
              " ProductSetType NOT IN (14, 15) "

            ' On a second transfer, only the listed OrderDetailIDs are copied. Earlier lines are
            ' not deleted from OrderDetail, unlike the header and pay rows.
            If orderID <> "" Then
                strSQL = strSQL & " AND OrderDetailID IN (" & orderID & ")"
            End If

            dbUtil.sqlExecute(strSQL, objCnn, objTran)

            lastTransferTableName = " Transfer Data From OrderDiscountDetailFront To OrderDiscountDetail." & vbLf
            transferStage = TRANSFERSTAGE_ORDERDISCOUNTDETAIL
            strColumn = POSGenerateDBSQL.GenerateAllColumnSQL(dbUtil, objCnn, objTran, "OrderDiscountDetail", arrFeild, False)
            strSQL = "Insert INTO OrderDiscountDetail(" & strColumn & ", TransactionID, ComputerID) Select " & _
                     strColumn & ", " & _
                     transferTransID & ", " & _
                     transferTransComID & _
                     " From OrderDiscountDetailFront Where " & _
                     "TransactionID = " & transID & " AND " & _
                     "ComputerID = " & comID

            If orderID <> "" Then
                strSQL = strSQL & " AND OrderDetailID IN (" & orderID & ")"
            End If
            dbUtil.sqlExecute(strSQL, objCnn, objTran)

            ' PayDetail is deleted and copied again in full on a second transfer, with no orderID
            ' filter, so it always matches the current Front payments.
            If transferType = TransferTransactionType.ForAddOrderAfterPaidTransactionSecondTime Then
                lastTransferTableName = "Delete PayDetail For Transfer SecondTime"
                strSQL = "Delete From PayDetail Where " & _
                           "TransactionID = " & transID & " AND " & _
                           "ComputerID = " & comID
                dbUtil.sqlExecute(strSQL, objCnn, objTran)
            End If
            lastTransferTableName = " Transfer Data From PayDetailFront To PayDetail." & vbLf
            transferStage = TRANSFERSTAGE_PAYDETAIL
            strColumn = POSGenerateDBSQL.GenerateAllColumnSQL(dbUtil, objCnn, objTran, "PayDetail", arrFeild, False)
            strSQL = "Insert INTO PayDetail(" & strColumn & ", TransactionID, ComputerID) Select " & _
                     strColumn & ", " & _
                     transferTransID & ", " & _
                     transferTransComID & _
                     " From PayDetailFront Where " & _
                     "TransactionID = " & transID & " AND " & _
                     "ComputerID = " & comID

            dbUtil.sqlExecute(strSQL, objCnn, objTran)

            ' Voucher payments are copied on Normal and FirstTime transfers only. A SecondTime
            ' transfer neither deletes nor copies PayByVoucher.
            Select Case transferType
                Case Is <> TransferTransactionType.ForAddOrderAfterPaidTransactionSecondTime

                    lastTransferTableName = " Transfer Data From PayByVoucherFront To PayByVoucher." & vbLf
                    transferStage = TRANSFERSTAGE_PAYBYVOUCHER
                    strColumn = POSGenerateDBSQL.GenerateAllColumnSQL(dbUtil, objCnn, objTran, "PayByVoucher", arrFeild, False)
                    strSQL = "Insert INTO PayByVoucher(" & strColumn & ", TransactionID, ComputerID) Select " & _
                             strColumn & ", " & _
                             transferTransID & ", " & _
                             transferTransComID & _
                             " From PayByVoucherFront Where " & _
                             "TransactionID = " & transID & " AND " & _
                             "ComputerID = " & comID

                    dbUtil.sqlExecute(strSQL, objCnn, objTran)

            End Select

            ' Promotion discounts follow the same orderID filter as the other line-level tables.
            lastTransferTableName = " Transfer Data From OrderPromotionDiscountDetailFront To OrderPromotionDiscountDetail." & vbLf
            transferStage = TRANSFERSTAGE_ORDERPROMOTIONDISCOUNTDETAIL
            strColumn = POSGenerateDBSQL.GenerateAllColumnSQL(dbUtil, objCnn, objTran, "OrderPromotionDiscountDetail", arrFeild, False)
            strSQL = "Insert INTO OrderPromotionDiscountDetail(" & strColumn & ", TransactionID, ComputerID) Select " & _
                     strColumn & ", " & _
                     transferTransID & ", " & _
                     transferTransComID & _
                     " From OrderPromotionDiscountDetailFront Where " & _
                     "TransactionID = " & transID & " AND " & _
                     "ComputerID = " & comID
            If orderID <> "" Then
                strSQL = strSQL & " AND OrderDetailID IN (" & orderID & ")"
            End If
            dbUtil.sqlExecute(strSQL, objCnn, objTran)

            ' The source and target names differ here: OrderProductSetLinkDetailFront feeds
            ' OrderSpaProductSetLinkDetail, so both must share the columns of the target table.
            lastTransferTableName = " Transfer Data From OrderProductSetLinkDetailFront To OrderSpaProductSetLinkDetail." & vbLf
            transferStage = TRANSFERSTAGE_ORDERPRODUCTSETLINKDETAIL
            strColumn = POSGenerateDBSQL.GenerateAllColumnSQL(dbUtil, objCnn, objTran, "OrderSpaProductSetLinkDetail", arrFeild, False)
            strSQL = "INSERT INTO OrderSpaProductSetLinkDetail(" & strColumn & ", TransactionID, ComputerID) SELECT " & _
                      strColumn & ", " & _
                      transferTransID & ", " & _
                      transferTransComID & _
                      " FROM OrderProductSetLinkDetailFront Where " & _
                      "TransactionID = " & transID & " AND " & _
                      "ComputerID = " & comID
            If orderID <> "" Then
                strSQL = strSQL & " AND OrderDetailID IN (" & orderID & ")"
            End If
            dbUtil.sqlExecute(strSQL, objCnn, objTran)

            lastTransferTableName = " Transfer Data From OrderBookRecord To OrderBookRecord." & vbLf
            transferStage = TRANSFERSTAGE_ORDERBOOKRECORD
            strColumn = POSGenerateDBSQL.GenerateAllColumnSQL(dbUtil, objCnn, objTran, "OrderBookRecord", arrFeild, False)
            strSQL = "INSERT INTO OrderBookRecord(" & strColumn & ", TransactionID, ComputerID) SELECT " & _
                      strColumn & ", " & _
                      transferTransID & ", " & _
                      transferTransComID & _
                      " FROM OrderBookRecordFront Where " & _
                      "TransactionID = " & transID & " AND " & _
                      "ComputerID = " & comID
            If orderID <> "" Then
                strSQL = strSQL & " AND OrderDetailID IN (" & orderID & ")"
            End If
            dbUtil.sqlExecute(strSQL, objCnn, objTran)

            lastTransferTableName = " Transfer Data From OrderCommentLinkFront To OrderCommentWithPriceDetail." & vbLf
            transferStage = TRANSFERSTAGE_ORDERCOMMENT
            ' Explicit column mapping: the Front CommentForOrderID is stored as OrderLinkID. Only
            ' ProductSetType 15 rows go into OrderCommentWithPriceDetail.
            strSQL = "Insert INTO OrderCommentWithPriceDetail(TransactionID, ComputerID, OrderDetailID,  ProductID, ProductSetType, OrderLinkID) Select " & _
                     transferTransID & ", " & _
                     transferTransComID & ", " & _
                     "OrderDetailID, ProductID, ProductSetType, CommentForOrderID From OrderCommentLinkFront Where " & _
                     "TransactionID = " & transID & " AND " & _
                     "ComputerID = " & comID & " AND " & _
                     " ProductSetType IN (15) "

            If orderID <> "" Then
                strSQL = strSQL & " AND OrderDetailID IN (" & orderID & ")"
            End If

            dbUtil.sqlExecute(strSQL, objCnn, objTran)

            lastTransferTableName = " Transfer Data From OrderCommentLinkFront To OrderCommentDetail." & vbLf
            ' Types 14 and 16 are merged per comment and order line. CommentForOrderID becomes
            ' OrderDetailID, ProductID becomes CommentID and ProductCode becomes CommentCode. For
            ' example, two rows for the same comment on one line with Amount 1 and 2 become one
            ' row with Amount 3 and the larger ShopID.
            strSQL = "Insert INTO OrderCommentDetail(TransactionID, ComputerID, OrderDetailID,  CommentID, CommentCode, Amount, ShopID) Select " & _
                     transferTransID & ", " & _
                     transferTransComID & ", " & _
                     "CommentForOrderID, ProductID, ProductCode, Sum(Amount), Max(ShopID) From OrderCommentLinkFront Where " & _
                     "TransactionID = " & transID & " AND " & _
                     "ComputerID = " & comID & " AND " & _
                     " ProductSetType IN (14, 16) "

            If orderID <> "" Then
                strSQL = strSQL & " AND OrderDetailID IN (" & orderID & ")"
            End If
            ' GROUP BY is added after the optional orderID filter so that the WHERE clause stays
            ' complete before it.
            strSQL = strSQL & " Group by TransactionID, ComputerID, CommentForOrderID, ProductID, ProductCode "

            dbUtil.sqlExecute(strSQL, objCnn, objTran)


            lastTransferTableName = " Transfer Data From OrderStaffDetailFront To OrderStaffDetail." & vbLf
            transferStage = TRANSFERSTAGE_ORDERSTAFFDETAIL
            strColumn = POSGenerateDBSQL.GenerateAllColumnSQL(dbUtil, objCnn, objTran, "OrderStaffDetail", arrFeild, False)
            strSQL = "INSERT INTO OrderStaffDetail(" & strColumn & ", TransactionID, ComputerID) SELECT " & _
                      strColumn & ", " & _
                      transferTransID & ", " & _
                      transferTransComID & _
                      " FROM OrderStaffDetailFront Where " & _
                      "TransactionID = " & transID & " AND " & _
                      "ComputerID = " & comID
            If orderID <> "" Then
                strSQL = strSQL & " AND OrderDetailID IN (" & orderID & ")"
            End If

            dbUtil.sqlExecute(strSQL, objCnn, objTran)

            ' Other-income rows are replaced whole on a second transfer, like PayDetail. This is
            ' the only copy that passes True as the last argument of GenerateAllColumnSQL.
            If hasMultiTopupFeature Then

                If transferType = TransferTransactionType.ForAddOrderAfterPaidTransactionSecondTime Then
                    lastTransferTableName = "Delete OrderTransactionOtherIncomeDetail For Transfer SecondTime"
                    strSQL = "Delete From OrderTransactionOtherIncomeDetail Where " & _
                               "TransactionID = " & transID & " AND " & _
                               "ComputerID = " & comID
                    dbUtil.sqlExecute(strSQL, objCnn, objTran)
                End If

                lastTransferTableName = " Transfer Data From OrderTransactionOtherIncomeDetailFront To OrderTransactionOtherIncomeDetail." & vbLf
                transferStage = TRANSFERSTAGE_ORDERTRANSACTIONOTHERINCOMEDETAIL
                strColumn = POSGenerateDBSQL.GenerateAllColumnSQL(dbUtil, objCnn, objTran, "OrderTransactionOtherIncomeDetail", arrFeild, hasMultiTopupFeature)
                strSQL = "Insert INTO OrderTransactionOtherIncomeDetail(" & strColumn & ", TransactionID, ComputerID) Select " & _
                          strColumn & ", " & _
                          transferTransID & ", " & _
                          transferTransComID & _
                          " From OrderTransactionOtherIncomeDetailFront Where " & _
                          "TransactionID = " & transID & " AND " & _
                          "ComputerID = " & comID

                dbUtil.sqlExecute(strSQL, objCnn, objTran)

            End If

            ' Split rows are keyed by SplitTransactionID/SplitComputerID, so the exclusion list
            ' and WHERE clause switch to those names. Only HasSplitTransactionFeature equal to 1
            ' copies them, while the Front delete below runs for any non-zero value.
            If rShopProperty.Item("HasSplitTransactionFeature") = 1 Then

                If transferType = TransferTransactionType.ForAddOrderAfterPaidTransactionSecondTime Then
                    lastTransferTableName = "Delete SplitOrderTransaction For Transfer SecondTime"
                    strSQL = "Delete From SplitOrderTransaction Where " & _
                               "SplitTransactionID = " & transID & " AND " & _
                               "SplitComputerID = " & comID
                    dbUtil.sqlExecute(strSQL, objCnn, objTran)
                End If

                ReDim arrFeild(1)

                arrFeild(0) = "SplitTransactionID"
                arrFeild(1) = "SplitComputerID"

                lastTransferTableName = " Transfer Data From SplitOrderTransactionFront To SplitOrderTransaction." & vbLf
                transferStage = TRANSFERSTAGE_SPLITORDERTRANSACTION
                strColumn = POSGenerateDBSQL.GenerateAllColumnSQL(dbUtil, objCnn, objTran, "SplitOrderTransaction", arrFeild, False)
                strSQL = "INSERT INTO SplitOrderTransaction(" & strColumn & ", SplitTransactionID, SplitComputerID) SELECT " & _
                          strColumn & ", " & _
                          transferTransID & ", " & _
                          transferTransComID & _
                          " FROM SplitOrderTransactionFront Where " & _
                          "SplitTransactionID = " & transID & " AND " & _
                          "SplitComputerID = " & comID & " "

                dbUtil.sqlExecute(strSQL, objCnn, objTran)

            End If

            ' Puts back the TransactionID/ComputerID exclusions, because the split branch may have
            ' replaced them.
            ReDim arrFeild(1)

            arrFeild(0) = "TransactionID"
            arrFeild(1) = "ComputerID"

            ' The join with OrderDetailFront copies only print records whose detail line still
            ' exists in Front, and the orderID filter is applied to that detail line.
            If GetProgramPropertyValue(programPropertyList, 22, 0) = 1 Then
                lastTransferTableName = " Transfer Data From OrderPrintNoRecordFront To OrderPrintNoRecord." & vbLf
                transferStage = TRANSFERSTAGE_ORDERPRINTNORECORD
                strSQL = "INSERT INTO OrderPrintNoRecord(" & _
                         "TransactionID, " & _
                         "ComputerID, " & _
                         "OrderDetailID, " & _
                         "PrintNo) SELECT " & _
                         transferTransID & ", " & _
                         transferTransComID & ", " & _
                         "op.OrderDetailID, " & _
                         "op.PrintNo " & _
                         "FROM " & _
                         "OrderPrintNoRecordFront op, " & _
                         "OrderDetailFront od " & _
                         "Where op.TransactionID = " & transID & " AND " & _
                         "op.ComputerID = " & comID & " AND " & _
                         " op.TransactionID = od.TransactionID AND " & _
                         "op.ComputerID = od.ComputerID AND " & _
                         " op.OrderDetailID = od.OrderDetailID "

                If orderID <> "" Then
                    strSQL = strSQL & " AND od.OrderDetailID IN (" & orderID & ")"
                End If

                dbUtil.sqlExecute(strSQL, objCnn, objTran)
            End If

            ' Delivery rows are copied only for SaleMode 3 or 4 and never on a SecondTime
            ' transfer, because the first transfer already moved them.
            Select Case transferType
                Case Is <> TransferTransactionType.ForAddOrderAfterPaidTransactionSecondTime

                    If dtTransaction.Rows(0).Item("SaleMode") = 3 OrElse _
                               dtTransaction.Rows(0).Item("SaleMode") = 4 Then

                        lastTransferTableName = " Transfer Data From OrderTransactionDeliveryDetailFront To OrderTransactionDeliveryDetail." & vbLf
                        transferStage = TRANSFERSTAGE_ORDERDELIVERYDETAIL
                        strColumn = POSGenerateDBSQL.GenerateAllColumnSQL(dbUtil, objCnn, objTran, "OrderTransactionDeliveryDetail", arrFeild, False)
                        strSQL = "INSERT INTO OrderTransactionDeliveryDetail(" & strColumn & ", TransactionID, ComputerID) SELECT " & _
                                  strColumn & ", " & _
                                  transferTransID & ", " & _
                                  transferTransComID & _
                                  " FROM OrderTransactionDeliveryDetailFront Where " & _
                                  "TransactionID = " & transID & " AND " & _
                                  "ComputerID = " & comID
                        dbUtil.sqlExecute(strSQL, objCnn, objTran)

                        If hasDeliveryTransferInTransaction Then
                            lastTransferTableName = " Transfer Data From Delivery_TransferInTransactionFront To Delivery_TransferInTransaction." & vbLf
                            strColumn = POSGenerateDBSQL.GenerateAllColumnSQL(dbUtil, objCnn, objTran, "Delivery_TransferInTransaction", arrFeild, False)
                            strSQL = "INSERT INTO Delivery_TransferInTransaction(" & strColumn & ", TransactionID, ComputerID) SELECT " & _
                                      strColumn & ", " & _
                                      transferTransID & ", " & _
                                      transferTransComID & _
                                      " FROM Delivery_TransferInTransactionFront Where " & _
                                      "TransactionID = " & transID & " AND " & _
                                      "ComputerID = " & comID
                            dbUtil.sqlExecute(strSQL, objCnn, objTran)
                        End If

                        If hasDeliveryDispatcherTaskLinkFeature Then
                            lastTransferTableName = " Transfer Data From Delivery_DispatcherTaskLinkFront To Delivery_DispatcherTaskLink." & vbLf
                            strColumn = POSGenerateDBSQL.GenerateAllColumnSQL(dbUtil, objCnn, objTran, "Delivery_DispatcherTaskLink", arrFeild, False)
                            strSQL = "INSERT INTO Delivery_DispatcherTaskLink(" & strColumn & ", TransactionID, ComputerID) SELECT " & _
                                      strColumn & ", " & _
                                      transferTransID & ", " & _
                                      transferTransComID & _
                                      " FROM Delivery_DispatcherTaskLinkFront Where " & _
                                      "TransactionID = " & transID & " AND " & _
                                      "ComputerID = " & comID
                            dbUtil.sqlExecute(strSQL, objCnn, objTran)
                        End If
                    End If
            End Select

            ' Coupon voucher records are created on Normal and FirstTime transfers only.
            Select Case transferType
                Case Is <> TransferTransactionType.ForAddOrderAfterPaidTransactionSecondTime

                    lastTransferTableName = " Transfer Data From OrderCreateCouponVoucherFront to OrderCreateCouponVoucher." & vbLf
                    transferStage = TRANSFERSTAGE_ORDERCREATECOUPONVOUCHER
                    strColumn = POSGenerateDBSQL.GenerateAllColumnSQL(dbUtil, objCnn, objTran, "OrderCreateCouponVoucher", arrFeild, False)
                    strSQL = "INSERT INTO OrderCreateCouponVoucher(" & strColumn & ", TransactionID, ComputerID) SELECT " & _
                              strColumn & ", " & _
                              transferTransID & ", " & _
                              transferTransComID & _
                              " FROM OrderCreateCouponVoucherFront Where " & _
                              "TransactionID = " & transID & " AND " & _
                              "ComputerID = " & comID

                    dbUtil.sqlExecute(strSQL, objCnn, objTran)
            End Select

            ' Prepaid top-up rows follow the orderID filter, so a second transfer adds only the
            ' newly listed lines.
            If hasPrepaidTopupFeature Then
                lastTransferTableName = " Transfer Data From OrderPrepaidTopupInfoFront to OrderPrepaidTopupInfo." & vbLf
                transferStage = TRANSFERSTAGE_ORDERPREPAIDTOPUP
                strColumn = POSGenerateDBSQL.GenerateAllColumnSQL(dbUtil, objCnn, objTran, "OrderPrepaidTopupInfo", arrFeild, False)
                strSQL = "INSERT INTO OrderPrepaidTopupInfo(" & strColumn & ", TransactionID, ComputerID) SELECT " & _
                          strColumn & ", " & _
                          transferTransID & ", " & _
                          transferTransComID & _
                          " FROM OrderPrepaidTopupInfoFront Where " & _
                          "TransactionID = " & transID & " AND " & _
                          "ComputerID = " & comID
                If orderID <> "" Then
                    strSQL = strSQL & " AND OrderDetailID IN (" & orderID & ")"
                End If

                dbUtil.sqlExecute(strSQL, objCnn, objTran)
            End If

            ' With order processing on, the helper copies the rows into OrderProcessDetail.
            ' Without it, the rows stay in Front and only take the new keys when a duplicate-entry
            ' retry changed them, so they still match the moved bill.
            If isGenerateOrderProcessNeed Then
                lastTransferTableName = " Transfer Data From OrderProcessDetailFront to OrderProcessDetail." & vbLf
                transferStage = TRANSFERSTAGE_ORDERPROCESSDETAIL

                TransferOrderProcessFromOneTransactionFromFrontToRealTable(dbUtil, objCnn, objTran, transID, comID, transferTransID, transferTransComID, orderID)

            Else
                If transID <> transferTransID Or comID <> transferTransComID Then
                    lastTransferTableName = " Update TransactionID From OrderProcessDetailFront to OrderProcessDetail." & vbLf
                    transferStage = TRANSFERSTAGE_ORDERPROCESSDETAIL
                    strSQL = "Update OrderProcessDetailFront Set TransactionID = " & transferTransID & ", ComputerID = " & transferTransComID & " Where " & _
                             "TransactionID = " & transID & " AND " & _
                             "ComputerID = " & comID

                    dbUtil.sqlExecute(strSQL, objCnn, objTran)
                End If
            End If

            ' Copying is over; later failures are reported through lastTransferTableName only.
            transferStage = TRANSFERSTAGE_NONE

            lastTransferTableName = " Generate Material Stock Document." & vbLf

            ' Stock generation runs inside the transaction and reads the work tables built before
            ' BeginTransaction, now under the transfer keys. A failure here also undoes all the
            ' copies above.
            Select Case createSaleStock
                Case CreateSaleStockType.FromNormalDocument, CreateSaleStockType.FromSaleDocument

                    Select Case createSaleStock
                        Case CreateSaleStockType.FromNormalDocument

                            CreateSaleStockMaterialForDocument(dbUtil, objCnn, objTran, CInt(rMainProperty.Item("HeadOrBranch")), _
                                                                "OrderTransactionFront", _
                                                                stockDocType, staffID, posComID, isSummaryStockAmountInOneDay, transferDateTime)

                        Case CreateSaleStockType.FromSaleDocument

                            CreateSaleStockMaterialForSaleDocument(dbUtil, objCnn, objTran, CInt(rMainProperty.Item("HeadOrBranch")), _
                                                                    "OrderTransactionFront", staffID, posComID, transferDateTime, True, False)

                    End Select

                    ' AlreadyCalculateStock is set on the permanent header except on a FirstTime
                    ' transfer. The later SecondTime transfer rewrites the header and sets it
                    ' then.
                    Select Case transferType
                        Case Is <> TransferTransactionType.ForAddOrderAfterPaidTransactionFirstTime
                            strSQL = "Update OrderTransaction Set AlreadyCalculateStock = 1 Where " & _
                                     "TransactionID = " & transferTransID & " AND " & _
                                     "ComputerID = " & transferTransComID
                            dbUtil.sqlExecute(strSQL, objCnn, objTran)
                    End Select

                Case CreateSaleStockType.NotCreate

            End Select

            ' With AutoCloseTransactionAfterPaid at 1 the Front header is removed. With it at 0,
            ' only a SecondTime transfer removes it. For example, with property 128 on, the first
            ' transfer leaves the bill open in Front and the second one closes it.
            If rMainProperty.Item("AutoCloseTransactionAfterPaid") = 1 Then
                needToCloseTransactionImmediately = True
            Else
                needToCloseTransactionImmediately = False
                Select Case transferType
                    Case TransferTransactionType.ForAddOrderAfterPaidTransactionSecondTime
                        needToCloseTransactionImmediately = True
                End Select
            End If

            ' Inner-city delivery always keeps the Front header, even when the rules above asked
            ' to close it.
            If isInnerCityDelivery Then
                needToCloseTransactionImmediately = False
            End If

            If needToCloseTransactionImmediately Then
                lastTransferTableName = " Delete Data From OrderTransactionFront." & vbLf
                strSQL = "Delete From OrderTransactionFront Where " & _
                         "TransactionID = " & transID & " AND " & _
                         "ComputerID = " & comID

                dbUtil.sqlExecute(strSQL, objCnn, objTran)
            End If


            ' A FirstTime transfer deletes nothing from the Front detail tables, so the open bill
            ' stays whole for later orders. Normal and SecondTime transfers clear every Front
            ' table of the bill.
            Select Case transferType
                Case Is <> TransferTransactionType.ForAddOrderAfterPaidTransactionFirstTime

                    lastTransferTableName = " Delete Data From OrderDetailFront." & vbLf
                    strSQL = "Delete From OrderDetailFront Where " & _
                             "TransactionID = " & transID & " AND " & _
                             "ComputerID = " & comID

                    dbUtil.sqlExecute(strSQL, objCnn, objTran)

                    lastTransferTableName = " Delete Data From OrderDiscountDetailFront." & vbLf
                    strSQL = "Delete From OrderDiscountDetailFront Where " & _
                             "TransactionID = " & transID & " AND " & _
                             "ComputerID = " & comID

                    dbUtil.sqlExecute(strSQL, objCnn, objTran)

                    ' OrderDetailPriceCalculateTemp has no copy step; its rows are only removed
                    ' here.
                    lastTransferTableName = " Delete Data From OrderDetailPriceCalculateTemp." & vbLf
                    strSQL = "Delete From OrderDetailPriceCalculateTemp Where " & _
                             "TransactionID = " & transID & " AND " & _
                             "ComputerID = " & comID

                    dbUtil.sqlExecute(strSQL, objCnn, objTran)

                    lastTransferTableName = " Delete Data From PayDetailFront." & vbLf
                    strSQL = "Delete From PayDetailFront Where " & _
                             "TransactionID = " & transID & " AND " & _
                             "ComputerID = " & comID

                    dbUtil.sqlExecute(strSQL, objCnn, objTran)


                    lastTransferTableName = " Delete Data From OrderProductSetLinkDetailFront." & vbLf
                    strSQL = "Delete From OrderProductSetLinkDetailFront Where " & _
                              "TransactionID = " & transID & " AND " & _
                              "ComputerID = " & comID

                    dbUtil.sqlExecute(strSQL, objCnn, objTran)


                    lastTransferTableName = " Delete Data From OrderPromotionDiscountDetailFront." & vbLf
                    ' These two deletes run only after a SELECT inside the same transaction finds
                    ' rows; the other deletes run unconditionally.
                    strSQL = "Select TransactionID, ComputerID From OrderPromotionDiscountDetailFront Where " & _
                                "TransactionID = " & transID & " AND " & _
                                "ComputerID = " & comID
                    dt = dbUtil.List(strSQL, objCnn, objTran)
                    If dt.Rows.Count > 0 Then
                        strSQL = "Delete From OrderPromotionDiscountDetailFront Where " & _
                                    "TransactionID = " & transID & " AND " & _
                                    "ComputerID = " & comID
                        dbUtil.sqlExecute(strSQL, objCnn, objTran)
                    End If

                    lastTransferTableName = " Delete Data From PayByVoucherFront." & vbLf
                    strSQL = "Select TransactionID, ComputerID From PayByVoucherFront Where " & _
                                "TransactionID = " & transID & " AND " & _
                                "ComputerID = " & comID
                    dt = dbUtil.List(strSQL, objCnn, objTran)
                    If dt.Rows.Count > 0 Then
                        strSQL = "Delete From PayByVoucherFront Where " & _
                                    "TransactionID = " & transID & " AND " & _
                                    "ComputerID = " & comID
                        dbUtil.sqlExecute(strSQL, objCnn, objTran)
                    End If


                    lastTransferTableName = " Delete Data From OrderBookRecordFront." & vbLf
                    strSQL = "Delete From OrderBookRecordFront Where " & _
                              "TransactionID = " & transID & " AND " & _
                              "ComputerID = " & comID

                    dbUtil.sqlExecute(strSQL, objCnn, objTran)

                    lastTransferTableName = " Delete Data From OrderCommentLinkFront." & vbLf
                    strSQL = "Delete From OrderCommentLinkFront Where " & _
                             "TransactionID = " & transID & " AND " & _
                             "ComputerID = " & comID

                    dbUtil.sqlExecute(strSQL, objCnn, objTran)

                    lastTransferTableName = "Delete Data From OrderStaffDetailFront. " & vbLf
                    strSQL = "Delete From OrderStaffDetailFront Where " & _
                             "TransactionID = " & transID & " AND " & _
                             "ComputerID = " & comID

                    dbUtil.sqlExecute(strSQL, objCnn, objTran)

                    If hasMultiTopupFeature Then
                        lastTransferTableName = "Delete Data From OrderTransactionOtherIncomeDetail. " & vbLf
                        strSQL = "Delete From OrderTransactionOtherIncomeDetailFront Where " & _
                                 "TransactionID = " & transID & " AND " & _
                                 "ComputerID = " & comID

                        dbUtil.sqlExecute(strSQL, objCnn, objTran)
                    End If

                    If hasSelectPromotionFeature Then
                        lastTransferTableName = "Delete Data From OrderSelectPromotionTemp. " & vbLf
                        strSQL = "Delete From OrderSelectPromotionTemp Where " & _
                                 "TransactionID = " & transID & " AND " & _
                                 "ComputerID = " & comID

                        dbUtil.sqlExecute(strSQL, objCnn, objTran)
                    End If

                    ' The split Front rows are removed only when the header is also being removed,
                    ' so an open inner-city bill keeps its split data.
                    If rShopProperty.Item("HasSplitTransactionFeature") <> 0 And _
                        needToCloseTransactionImmediately Then
                        lastTransferTableName = "Delete Data From SplitTransaction. " & vbLf
                        strSQL = "Delete From SplitOrderTransactionFront Where " & _
                                 "SplitTransactionID = " & transID & " AND " & _
                                 "SplitComputerID = " & comID

                        dbUtil.sqlExecute(strSQL, objCnn, objTran)
                    End If

                    If GetProgramPropertyValue(programPropertyList, 22, 0) = 1 Then
                        lastTransferTableName = " Delete Data From OrderPrintNoRecordFront." & vbLf
                        strSQL = "Delete From OrderPrintNoRecordFront Where " & _
                                 "TransactionID = " & transID & " AND " & _
                                 "ComputerID = " & comID & " "

                        dbUtil.sqlExecute(strSQL, objCnn, objTran)
                    End If


                    ' Inner-city delivery keeps OrderTransactionDeliveryDetailFront along with its
                    ' open header. The transfer-in and dispatcher Front rows are removed whenever
                    ' their flags are set.
                    Select Case dtTransaction.Rows(0).Item("SaleMode")
                        Case 3, 4
                            If Not isInnerCityDelivery Then
                                lastTransferTableName = " Delete Data From OrderTransactionDeliveryDetailFront." & vbLf
                                strSQL = "Delete From OrderTransactionDeliveryDetailFront Where " & _
                                         "TransactionID = " & transID & " AND " & _
                                         "ComputerID = " & comID & " "

                                dbUtil.sqlExecute(strSQL, objCnn, objTran)


                            End If

                            If hasDeliveryTransferInTransaction Then
                                lastTransferTableName = " Delete Data From Delivery_TransferInTransactionFront." & vbLf
                                strSQL = "Delete From Delivery_TransferInTransactionFront Where " & _
                                         "TransactionID = " & transID & " AND " & _
                                         "ComputerID = " & comID & " "
                                dbUtil.sqlExecute(strSQL, objCnn, objTran)
                            End If

                            If hasDeliveryDispatcherTaskLinkFeature Then
                                lastTransferTableName = " Delete Data From Delivery_DispatcherTaskLinkFront." & vbLf
                                strSQL = "Delete From Delivery_DispatcherTaskLinkFront Where " & _
                                         "TransactionID = " & transID & " AND " & _
                                         "ComputerID = " & comID & " "
                                dbUtil.sqlExecute(strSQL, objCnn, objTran)
                            End If


                    End Select

                    lastTransferTableName = "Delete Data From OrderCreateCouponVoucherFront. " & vbLf
                    strSQL = "Delete From OrderCreateCouponVoucherFront Where " & _
                             "TransactionID = " & transID & " AND " & _
                             "ComputerID = " & comID

                    dbUtil.sqlExecute(strSQL, objCnn, objTran)


                    If hasPrepaidTopupFeature Then
                        lastTransferTableName = "Delete Data From OrderPrepaidTopupInfo. " & vbLf
                        strSQL = "Delete From OrderPrepaidTopupInfoFront Where " & _
                                 "TransactionID = " & transID & " AND " & _
                                 "ComputerID = " & comID

                        dbUtil.sqlExecute(strSQL, objCnn, objTran)
                    End If

                    ' Loyalty data moves inside the same transaction, and the helper also receives
                    ' the step label.
                    If hasLoyaltyFeature Then
                        TransferOrderLoyaltyDataToRealTable(dbUtil, objCnn, objTran, transID, comID, transferTransID, transferTransComID, lastTransferTableName)
                    End If

            End Select

            ' When a duplicate entry forced new keys, other tables that refer to the bill are
            ' moved to transferTransID/transferTransComID before Commit.
            If transID <> transferTransID Or comID <> transferTransComID Then
                lastTransferTableName = "Update New TransactionID For Dupliate Entry." & vbLf
                UpdateNewTransactionIDForDuplicateEntryInOtherTable(dbUtil, objCnn, objTran, transID, comID, dtTransaction, _
                                                                    transferTransID, transferTransComID)
            End If

            ' Commit happens only after every copy, stock step and delete has succeeded.
            objTran.Commit()

            If lockTable Then
                UnlockAllTable(dbUtil, objCnn)
            End If

            ' The stock work tables are dropped only when IsStockAtRealTime is 1, the
            ' normal-document path; the sale-document path does not drop them here.
            If rShopProperty.Item("IsStockAtRealTime") = 1 Then
                DropSaleDocumentTempTable(dbUtil, objCnn, posComID)
            End If

            Return True

        Catch ex As Exception
            ' Rollback undoes only the work done under objTran, and UnlockAllTable runs even when
            ' lockTable was False.
            objTran.Rollback()
            UnlockAllTable(dbUtil, objCnn)

            ' The log entry joins the step label, the full exception text and the Front key; the
            ' duplicate check below searches this combined text.
            strSQL = "Error At " & _
                     lastTransferTableName & _
                     ex.ToString & vbLf & _
                     " For TransactionID = " & transID & " ComputerID = " & comID
            POSUtilSQL.InsertErrorDetail(dbUtil, objCnn, strSQL)

            ' A retry calls this function again with retryWhenError False, so there are at most
            ' two attempts. When the error text contains "Duplicate entry",
            ' CreateNewTransactionIDForDuplicateEntry runs first. The second attempt redoes
            ' everything from the start, including the preparation before BeginTransaction.
            If retryWhenError Then
                If InStr(strSQL, "Duplicate entry") <> 0 Then
                    CreateNewTransactionIDForDuplicateEntry(dbUtil, objCnn, transID, comID, transferTransID, transferTransComID)
                End If

                Return TransferTransactionFromFrontToRealTableStatement(dbUtil, objCnn, transID, comID, _
                                                                transferTransID, transferTransComID, programPropertyList, rMainProperty, _
                                                                rShopProperty, rComputerProperty, isSummaryStockAmountInOneDay, staffID, posComID, _
                                                                lockTable, transferDateTime, False)

            Else

                ' A message box is shown only when the attempt that failed had retrying turned
                ' off; the function then returns False.
                strSQL = "Cannot Move Transaction Data when Close Transaction. Please Check at ErrorLog or Contact support"
                MessageBox.Show(strSQL, "Error when Transfer Close Transaction.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
        End Try

    End Function

#End Region

End Class
