''' <summary>
''' The transfer of a closed bill: TransferTransactionFromFrontToRealTable.
''' </summary>
Public Class TransferTests

    <Fact>
    Public Sub PaidBillMovesEveryRowToItsPermanentTable()
        ' Every front table of bill 5 gets rows here, so one transfer is checked against each
        ' permanent table it feeds and each front table it must empty.
        Using db As New PosDatabase
            AddShop(db)
            AddFrontBill(db, 5)
            db.Exec("Insert INTO OrderDetailFront(TransactionID, ComputerID, OrderDetailID, ProductID, ProductSetType, Amount) VALUES(5, 1, 3, 90, 14, 1), (5, 1, 4, 91, 15, 1); " &
                    "Insert INTO OrderDiscountDetailFront(TransactionID, ComputerID, OrderDetailID) VALUES(5, 1, 1); " &
                    "Insert INTO PayByVoucherFront(TransactionID, ComputerID, VoucherNo) VALUES(5, 1, 'V1'); " &
                    "Insert INTO OrderPromotionDiscountDetailFront(TransactionID, ComputerID, OrderDetailID) VALUES(5, 1, 2); " &
                    "Insert INTO OrderProductSetLinkDetailFront(TransactionID, ComputerID, OrderDetailID) VALUES(5, 1, 1); " &
                    "Insert INTO OrderBookRecordFront(TransactionID, ComputerID, OrderDetailID) VALUES(5, 1, 1); " &
                    "Insert INTO OrderStaffDetailFront(TransactionID, ComputerID, OrderDetailID) VALUES(5, 1, 1), (5, 1, 2); " &
                    "Insert INTO OrderCommentLinkFront(TransactionID, ComputerID, OrderDetailID, ProductID, ProductCode, Amount, ProductSetType, ShopID, CommentForOrderID) VALUES " &
                    "(5, 1, 3, 90, 'C90', 1, 14, 1, 1), (5, 1, 5, 90, 'C90', 2, 16, 1, 1), (5, 1, 4, 91, 'C91', 1, 15, 1, 1), (5, 1, 6, 91, 'C91', 1, 15, 1, 2)")

            ' Transfer returns the Boolean result of the transfer; True is expected on every
            ' successful path tested here.
            Assert.True(Transfer(db, 5))

            ' TransferTime holds a quoted SQL literal, so its quotes are trimmed before it is
            ' compared with the stored UpdateDate in the same text format.
            Assert.Equal(TransferTime.Trim("'"c), CDate(db.Scalar("Select UpdateDate From OrderTransaction Where TransactionID = 5 AND ComputerID = 1")).ToString("yyyy-MM-dd HH:mm:ss"))
            ' The two front lines with set types 14 and 15 must not add to this count.
            Assert.Equal(2, db.Count("OrderDetail", "TransactionID = 5"))
            Assert.Equal(0, db.Count("OrderDetail", "ProductSetType IN (14, 15)"))
            ' Each of these tables gets exactly one row for bill 5. The row from
            ' OrderProductSetLinkDetailFront lands in OrderSpaProductSetLinkDetail, a table of a
            ' different name. PayDetail gets its row although this test adds no PayDetailFront row
            ' itself.
            For Each table As String In {"OrderDiscountDetail", "PayDetail", "PayByVoucher", "OrderPromotionDiscountDetail", "OrderSpaProductSetLinkDetail", "OrderBookRecord"}
                Assert.Equal(1, db.Count(table, "TransactionID = 5 AND ComputerID = 1"))
            Next
            ' Both staff rows carry over, one per order line.
            Assert.Equal(2, db.Count("OrderStaffDetail", "TransactionID = 5"))
            Assert.Equal(2, db.Count("OrderCommentWithPriceDetail", "TransactionID = 5"))
            Assert.Equal(3D, CDec(db.Scalar("Select Amount From OrderCommentDetail Where TransactionID = 5 AND OrderDetailID = 1 AND CommentID = 90")))
            ' Only the merged row exists, so no comment link yields a second OrderCommentDetail
            ' row.
            Assert.Equal(1, db.Count("OrderCommentDetail"))
            ' After a closed transfer, each front table listed here must be empty, including ones
            ' this test filled directly.
            For Each table As String In {"OrderTransactionFront", "OrderDetailFront", "OrderDiscountDetailFront", "PayDetailFront", "PayByVoucherFront", "OrderPromotionDiscountDetailFront",
                                         "OrderProductSetLinkDetailFront", "OrderBookRecordFront", "OrderStaffDetailFront", "OrderCommentLinkFront"}
                Assert.Equal(0, db.Count(table))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub OverloadThatReadsPropertyMovesNothingWithoutIt()
        ' This test calls the overload directly with the property rows passed in, instead of going
        ' through Transfer.
        Using db As New PosDatabase
            AddShop(db)
            AddFrontBill(db, 5)
            ' The shop and computer rows are read before Property is cleared, so only the property
            ' argument changes between the two calls.
            Dim shop As DataRow = Row(db, "Select * From ProductLevel")
            Dim computer As DataRow = Row(db, "Select * From ComputerAccess")
            ' Properties(db) below reads the now empty Property table.
            db.Exec("Delete From Property")
            ' Without any property row the overload returns False, and the count after it shows
            ' that no header was written.
            Assert.False(POSTransferTransactionAndGenerateSaleDocument.TransferTransactionFromFrontToRealTable(db.DbUtil, db.Cnn, 5, 1, Properties(db), shop, computer, False, 7, 1, False, TransferTime))
            Assert.Equal(0, db.Count("OrderTransaction"))
            ' Adding a property row with AutoCloseTransactionAfterPaid = 1 is enough for the same
            ' call to move the bill and empty the front header.
            db.Exec("Insert INTO Property(PropertyID, AutoCloseTransactionAfterPaid) VALUES(1, 1)")
            Assert.True(POSTransferTransactionAndGenerateSaleDocument.TransferTransactionFromFrontToRealTable(db.DbUtil, db.Cnn, 5, 1, Properties(db), shop, computer, False, 7, 1, False, TransferTime))
            Assert.Equal(2, db.Count("OrderDetail"))
            Assert.Equal(0, db.Count("OrderTransactionFront"))
        End Using
    End Sub

    <Fact>
    Public Sub StockAtRealTimeWritesAPricedLinkedDocumentLinePerMaterialOfEachLine()
        ' With IsStockAtRealTime = 1, each order line is broken into its materials and written as
        ' priced lines of a document of type 2.
        Using db As New PosDatabase
            AddShop(db, isStockAtRealTime:=1)
            AddReceipt(db)
            AddFrontBill(db, 5)

            Assert.True(Transfer(db, 5))

            ' The document header takes ProductLevelID 1, FromInvID 1 and InputBy 7, and its date
            ' is the sale date rather than the transfer time.
            Dim doc As DataRow = Row(db, "Select * From Document Where DocumentTypeID = 2")
            Assert.Equal({1, 1, 7}, {CInt(doc("ProductLevelID")), CInt(doc("FromInvID")), CInt(doc("InputBy"))})
            Assert.Equal(SaleDate, CDate(doc("DocumentDate")))
            ' SaleVoidDocumentOrderDetailLink joins each DocDetail line back to its order line
            ' through document ID, shop ID and detail ID.
            Dim lines As DataTable = db.Rows("Select l.OrderDetailID, dd.ProductID, dd.ProductAmount, dd.ProductPricePerUnit, dd.ProductNetPrice From DocDetail dd, SaleVoidDocumentOrderDetailLink l " &
                                             "Where dd.DocumentID = l.SaleDocID AND dd.ShopID = l.SaleDocShopID AND dd.DocDetailID = l.SaleDocDetailID AND l.TransactionID = 5 AND dd.DocumentID = " & doc("DocumentID") & " Order by l.OrderDetailID, dd.ProductID")
            Assert.Equal(3, lines.Rows.Count)
            Assert.Equal({1D, 101D, 6D, 10D, 60D}, Values(lines.Rows(0)))
            Assert.Equal({1D, 102D, 1.5D, 0D, 0D}, Values(lines.Rows(1)))
            Assert.Equal({2D, 101D, 1D, 10D, 10D}, Values(lines.Rows(2)))
            ' AlreadyCalculateStock is set to 1 on the header once its stock document is written.
            Assert.Equal(1, CInt(db.Scalar("Select AlreadyCalculateStock From OrderTransaction Where TransactionID = 5")))
            ' The work tables with suffix 1 must be gone after the transfer.
            Assert.False(POSTransferTransactionAndGenerateSaleDocument.IsTableExist(db.DbUtil, db.Cnn, "SelectOrderDetailTemp1"))
            Assert.False(POSTransferTransactionAndGenerateSaleDocument.IsTableExist(db.DbUtil, db.Cnn, "MaterialUseInSale1"))
        End Using
    End Sub

    <Fact>
    Public Sub ReceiptOfType8IsSummedIntoOneDayDocumentOfType20()
        ' Receipts of type 8 do not get per-line linked documents. Both bills fold into one
        ' document of type 20.
        Using db As New PosDatabase
            AddShop(db, isStockAtRealTime:=1)
            AddFrontBill(db, 5, docType:=8)
            AddFrontBill(db, 6, docType:=8)

            Assert.True(Transfer(db, 5))
            Assert.True(Transfer(db, 6))

            ' The second bill reuses the first bill's type-20 document instead of opening another.
            Assert.Equal(1, db.Count("Document", "DocumentTypeID = 20"))
            Dim lines As DataTable = db.Rows("Select ProductID, ProductAmount From DocDetail Order by ProductID")
            Assert.Equal(2, lines.Rows.Count)
            ' Amounts are summed per material across both bills. Each bill uses 6 + 1 = 7 of
            ' material 101, so 2 × 7 = 14. Material 102 gives 2 × 1.5 = 3.
            Assert.Equal({101D, 14D}, Values(lines.Rows(0)))
            Assert.Equal({102D, 3D}, Values(lines.Rows(1)))
            ' The summed document keeps no link from its lines to order lines.
            Assert.Equal(0, db.Count("SaleVoidDocumentOrderDetailLink"))
        End Using
    End Sub

    <Fact>
    Public Sub SaleDocumentFeatureAlsoWritesSaleDocumentLines()
        Using db As New PosDatabase
            ' IsStockAtRealTime = 2 adds a SaleDocumentFront header and SaleDocDetailFront lines
            ' alongside the stock document.
            AddShop(db, isStockAtRealTime:=2)
            AddFrontBill(db, 5, docType:=8)

            Assert.True(Transfer(db, 5))

            Dim doc As DataRow = Row(db, "Select * From SaleDocumentFront")
            ' The sale document is typed 20 like the day document, and it records the shop and the
            ' selling computer.
            Assert.Equal({20, 1, 1}, {CInt(doc("DocumentTypeID")), CInt(doc("ProductLevelID")), CInt(doc("SaleFromComputerID"))})
            ' The sale document and the stock Document share one ID, which is how the two are
            ' matched.
            Assert.Equal(1, db.Count("Document", "DocumentTypeID = 20 AND DocumentID = " & doc("SaleDocumentID")))
            Dim lines As DataTable = db.Rows("Select OrderDetailID, MaterialID, UseSmallAmount From SaleDocDetailFront Where TransactionID = 5 Order by OrderDetailID, MaterialID")
            Assert.Equal(3, lines.Rows.Count)
            Assert.Equal({1D, 101D, 6D}, Values(lines.Rows(0)))
            Assert.Equal({2D, 101D, 1D}, Values(lines.Rows(2)))
            ' Unlike the summed setting-1 case, this Document holds three DocDetail lines, one per
            ' order line and material.
            Assert.Equal(3, db.Count("DocDetail", "DocumentID = " & doc("SaleDocumentID")))
            Assert.Equal(1, CInt(db.Scalar("Select AlreadyCalculateStock From OrderTransaction Where TransactionID = 5")))
        End Using
    End Sub

    <Fact>
    Public Sub OrdersAddedAfterPayingMoveOnTheSecondTransfer()
        Using db As New PosDatabase
            ' With autoClose off and property 128 set to "1", a paid bill's header and lines stay
            ' in the front tables after the first transfer.
            AddShop(db, autoClose:=0)
            SetProperty(db, 128, "1")
            AddFrontBill(db, 5)
            db.Exec("Update ProductLevel Set HasSplitTransactionFeature = 1; Insert INTO SplitOrderTransactionFront(SplitTransactionID, SplitComputerID, TransactionID, ComputerID) VALUES(5, 1, 5, 1)")

            Assert.True(Transfer(db, 5))
            ' The two lines are already copied to OrderDetail while their front copies remain.
            Assert.Equal(2, db.Count("OrderDetail"))
            Assert.Equal(1, db.Count("OrderTransactionFront"))
            Assert.Equal(2, db.Count("OrderDetailFront"))

            db.Exec("Insert INTO OrderDetailFront(TransactionID, ComputerID, OrderDetailID, ProductID, Amount) VALUES(5, 1, 3, 11, 2)")
            Assert.True(Transfer(db, 5))
            Assert.Equal(3, db.Count("OrderDetail"))
            Assert.Equal(2D, CDec(db.Scalar("Select Amount From OrderDetail Where OrderDetailID = 3")))
            ' The header, payment and split rows stay single after the second transfer, and this
            ' time the front tables are emptied.
            Assert.Equal(1, db.Count("OrderTransaction"))
            Assert.Equal(1, db.Count("PayDetail"))
            Assert.Equal(1, db.Count("SplitOrderTransaction"))
            Assert.Equal(0, db.Count("OrderTransactionFront"))
            Assert.Equal(0, db.Count("OrderDetailFront"))
        End Using
    End Sub

    <Fact>
    Public Sub SecondTransferKeepsEveryLineOfThePerLineStockDocument()
        Using db As New PosDatabase
            ' This test repeats the two-transfer case with a per-line stock document of type 10,
            ' to check that the second pass keeps the first pass's lines.
            AddShop(db, isStockAtRealTime:=1, autoClose:=0)
            SetProperty(db, 128, "1")
            AddFrontBill(db, 5, docType:=10)
            Assert.True(Transfer(db, 5))
            db.Exec("Insert INTO OrderDetailFront(TransactionID, ComputerID, OrderDetailID, ProductID, Amount, SaleMode) VALUES(5, 1, 3, 11, 2, 1)")

            Assert.True(Transfer(db, 5))

            Dim lines As DataTable = db.Rows("Select l.OrderDetailID, dd.ProductID, dd.ProductAmount From DocDetail dd, SaleVoidDocumentOrderDetailLink l, Document d " &
                                             "Where dd.DocumentID = l.SaleDocID AND dd.ShopID = l.SaleDocShopID AND dd.DocDetailID = l.SaleDocDetailID AND d.DocumentID = dd.DocumentID AND d.DocumentTypeID = 10 " &
                                             "Order by l.OrderDetailID, dd.ProductID")
            Assert.Equal(4, lines.Rows.Count)
            Assert.Equal({1D, 101D, 6D}, Values(lines.Rows(0)))
            Assert.Equal({1D, 102D, 1.5D}, Values(lines.Rows(1)))
            Assert.Equal({2D, 101D, 1D}, Values(lines.Rows(2)))
            Assert.Equal({3D, 101D, 2D}, Values(lines.Rows(3)))
            ' Four DocDetail rows and four link rows mean that no duplicates were made anywhere.
            Assert.Equal(4, db.Count("DocDetail"))
            Assert.Equal(4, db.Count("SaleVoidDocumentOrderDetailLink"))
        End Using
    End Sub

    <Fact>
    Public Sub BillAlreadyMovedIsLeftAloneWithoutProperty128()
        Using db As New PosDatabase
            AddShop(db, autoClose:=0)
            AddFrontBill(db, 5)
            ' The header 5/1 already exists in OrderTransaction, and property 128 is not set.
            db.Exec("Insert INTO OrderTransaction(TransactionID, ComputerID) VALUES(5, 1)")

            ' The call still reports True but copies no lines and leaves both front lines in
            ' place.
            Assert.True(Transfer(db, 5))
            Assert.Equal(0, db.Count("OrderDetail"))
            Assert.Equal(2, db.Count("OrderDetailFront"))
        End Using
    End Sub

    <Fact>
    Public Sub DuplicateEntryMovesTheBillUnderTheNextNumber()
        Using db As New PosDatabase
            AddShop(db)
            AddFrontBill(db, 5)
            ' Bill 5 already exists as an older bill, and the stored maximum number is 2. The two
            ' print-history rows carry different dates, and a move-history row points at bill 5.
            db.Exec("Insert INTO OrderTransaction(TransactionID, ComputerID, TransactionNote) VALUES(5, 1, 'older bill'); " &
                    "Insert INTO MaxTransactionNo(ComputerID, MaxTransactionID) VALUES(1, 2); " &
                    "Insert INTO HistoryOfPrintBillDetail(TransactionID, ComputerID, PrintDateTime) VALUES(5, 1, '2026-03-17 13:00:00'), (5, 1, '2026-03-16 13:00:00'); " &
                    "Insert INTO HistoryOfMoveTable(TransactionID, ComputerID, ToTransactionID, ToComputerID, MoveDateTime) VALUES(4, 1, 5, 1, '2026-03-17 12:30:00')")

            Assert.True(Transfer(db, 5))

            ' The older bill keeps its note and is not overwritten.
            Assert.Equal("older bill", db.Scalar("Select TransactionNote From OrderTransaction Where TransactionID = 5"))
            ' The moved bill gets the next number, 6, and its note records the number it had
            ' before.
            Assert.Equal("Paid | OldTransactionID = 5, OldComputerID = 1", db.Scalar("Select TransactionNote From OrderTransaction Where TransactionID = 6 AND ComputerID = 1"))
            Assert.Equal(2, db.Count("OrderDetail", "TransactionID = 6 AND ComputerID = 1"))
            Assert.Equal(0, db.Count("OrderTransactionFront"))
            ' The stored maximum follows the number actually used, 6, rather than 2 + 1.
            Assert.Equal(6, CInt(db.Scalar("Select MaxTransactionID From MaxTransactionNo Where ComputerID = 1")))
            ' Only the later-dated print row is renumbered to 6. The earlier one stays on 5.
            Assert.Equal(1, db.Count("HistoryOfPrintBillDetail", "TransactionID = 6 AND PrintDateTime > '2026-03-17'"))
            Assert.Equal(1, db.Count("HistoryOfPrintBillDetail", "TransactionID = 5 AND PrintDateTime < '2026-03-17'"))
            ' History that pointed at bill 5 is redirected to 6.
            Assert.Equal(1, db.Count("HistoryOfMoveTable", "TransactionID = 4 AND ToTransactionID = 6"))
            ' The clash itself is written to ErrorLog.
            Assert.Equal(1, db.Count("ErrorLog", "ErrorDetail LIKE '%Duplicate entry%'"))
        End Using
    End Sub

    <Fact>
    Public Sub DuplicateEntryLinksTheStockLinesUnderTheNextNumber()
        Using db As New PosDatabase
            AddShop(db, isStockAtRealTime:=1)
            ' The first transfer fills bill 5, so the second bill 5 collides with it.
            AddFrontBill(db, 5)
            Assert.True(Transfer(db, 5))
            AddFrontBill(db, 5)

            Assert.True(Transfer(db, 5))

            ' The colliding bill is stored as 6.
            Assert.Equal(6, CInt(db.Scalar("Select Max(TransactionID) From OrderTransaction")))
            For Each transID As Integer In {5, 6}
                ' Each bill keeps its own three linked stock lines, so renumbering does not break
                ' the link from document lines to order lines.
                Assert.Equal(3, db.Count("SaleVoidDocumentOrderDetailLink l, DocDetail dd", "l.TransactionID = " & transID & " AND dd.DocumentID = l.SaleDocID AND dd.ShopID = l.SaleDocShopID AND dd.DocDetailID = l.SaleDocDetailID"))
            Next
            ' Three lines per bill give six document lines in total.
            Assert.Equal(6, db.Count("DocDetail"))
        End Using
    End Sub

    <Fact>
    Public Sub BillMissingFromTheFrontTablesIsLoggedAndReportedDone()
        Using db As New PosDatabase
            AddShop(db)
            AddFrontBill(db, 5)

            ' Transferring bill 6, which has no front rows, still returns True.
            Assert.True(Transfer(db, 6))

            ' Nothing is written, and bill 5 stays untouched in the front table.
            Assert.Equal(0, db.Count("OrderTransaction"))
            Assert.Equal(1, db.Count("OrderTransactionFront"))
            ' The message names both the transaction ID and the computer ID that were not found.
            Assert.Equal("Transaction Not Found For TransactionID = 6 ComputerID = 1", db.Scalar("Select ErrorDetail From ErrorLog"))
        End Using
    End Sub

    <Fact>
    Public Sub DeliveryRowsMoveAndInnerCityDeliveryKeepsItsFrontRows()
        Using db As New PosDatabase
            AddShop(db)
            ' SaleMode 3 marks delivery bills. Bill 5 uses SourceID 2 and bill 6 uses SourceID 1.
            AddFrontBill(db, 5, saleMode:=3)
            AddFrontBill(db, 6, saleMode:=3)
            db.Exec("Insert INTO OrderTransactionDeliveryDetailFront(TransactionID, ComputerID, SourceID) VALUES(5, 1, 2), (6, 1, 1); " &
                    "Insert INTO Delivery_TransferInTransactionFront(TransactionID, ComputerID, FromShopID) VALUES(5, 1, 9); " &
                    "Insert INTO Delivery_DispatcherTaskLinkFront(TransactionID, ComputerID, TaskID) VALUES(5, 1, 4)")

            Assert.True(Transfer(db, 5))
            Assert.True(Transfer(db, 6))

            ' Both bills copy their delivery row, even though bill 6 keeps its front copy as well.
            Assert.Equal(2, db.Count("OrderTransactionDeliveryDetail"))
            ' The transfer-in and dispatcher rows move with their column values intact.
            Assert.Equal(1, db.Count("Delivery_TransferInTransaction", "TransactionID = 5 AND FromShopID = 9"))
            Assert.Equal(1, db.Count("Delivery_DispatcherTaskLink", "TransactionID = 5 AND TaskID = 4"))
            Assert.Equal(0, db.Count("Delivery_TransferInTransactionFront") + db.Count("Delivery_DispatcherTaskLinkFront"))
            ' SourceID 1 is inner-city delivery: its header and delivery row stay open.
            Assert.Equal(6, CInt(db.Scalar("Select TransactionID From OrderTransactionFront")))
            Assert.Equal(6, CInt(db.Scalar("Select TransactionID From OrderTransactionDeliveryDetailFront")))
            ' The order lines of both bills move, including bill 6's, even though bill 6's header
            ' stays.
            Assert.Equal(0, db.Count("OrderDetailFront"))
        End Using
    End Sub

    <Fact>
    Public Sub FeatureRowsMoveWhenTheirFeatureIsOn()
        Using db As New PosDatabase
            AddShop(db)
            ' The split and checker features of the shop, together with the four properties set
            ' below, allow the feature rows to move.
            db.Exec("Update ProductLevel Set HasSplitTransactionFeature = 1, HasCheckerSystem = 1")
            For Each propertyID As Integer In {22, 45, 119, 120}
                SetProperty(db, propertyID, "1")
            Next
            AddFrontBill(db, 5)
            AddFeatureRows(db)

            Assert.True(Transfer(db, 5))

            Assert.Equal(1, db.Count("SplitOrderTransaction", "SplitTransactionID = 5 AND SplitComputerID = 1"))
            ' Both print-number rows move with PrintNo 3.
            Assert.Equal(2, db.Count("OrderPrintNoRecord", "TransactionID = 5 AND PrintNo = 3"))
            Assert.Equal(1, db.Count("OrderPrepaidTopupInfo", "TransactionID = 5"))
            Assert.Equal(1, db.Count("OrderTransactionOtherIncomeDetail", "TransactionID = 5 AND OtherIncomeID = 8"))
            Assert.Equal(1, db.Count("OrderLoyaltyCard", "TransactionID = 5 AND CardNo = 'L1'"))
            Assert.Equal(1, db.Count("VSmart_OrderMaster", "POS_TransactionID = 5"))
            Assert.Equal(1, db.Count("OrderProcessDetail", "TransactionID = 5 AND OrderDetailID = 2 AND ProcessID = 40"))
            ' OrderSelectPromotionTemp is emptied for the bill, although no permanent table is
            ' checked for it here.
            For Each table As String In {"SplitOrderTransactionFront", "OrderPrintNoRecordFront", "OrderPrepaidTopupInfoFront", "OrderTransactionOtherIncomeDetailFront",
                                         "OrderSelectPromotionTemp", "OrderLoyaltyCardFront", "VSmart_OrderMasterFront", "OrderProcessDetailFront"}
                Assert.Equal(0, db.Count(table))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub LockedTransferSucceedsWithTheLockedFeaturesOn()
        ' This test repeats the feature, delivery and real-time stock set-up with lockTable set to
        ' True, to check that every table touched can be used under the lock.
        Using db As New PosDatabase
            AddShop(db, isStockAtRealTime:=1)
            db.Exec("Update ProductLevel Set HasSplitTransactionFeature = 1, HasCheckerSystem = 1")
            For Each propertyID As Integer In {22, 45, 119, 120}
                SetProperty(db, propertyID, "1")
            Next
            AddReceipt(db)
            AddFrontBill(db, 5, saleMode:=3)
            AddFeatureRows(db)
            db.Exec("Insert INTO OrderTransactionDeliveryDetailFront(TransactionID, ComputerID, SourceID) VALUES(5, 1, 2); " &
                    "Insert INTO Delivery_TransferInTransactionFront(TransactionID, ComputerID) VALUES(5, 1); " &
                    "Insert INTO Delivery_DispatcherTaskLinkFront(TransactionID, ComputerID) VALUES(5, 1)")

            Assert.True(Transfer(db, 5, lockTable:=True))

            ' An empty ErrorLog shows that no step failed under the lock.
            Assert.Equal(0, db.Count("ErrorLog"))
            ' Document 900 is excluded so that only the three new lines of bill 5 are counted.
            Assert.Equal(3, db.Count("DocDetail", "DocumentID <> 900"))
            For Each table As String In {"OrderDetail", "SplitOrderTransaction", "OrderPrintNoRecord", "OrderTransactionOtherIncomeDetail", "OrderProcessDetail", "OrderPrepaidTopupInfo", "OrderLoyaltyCard", "VSmart_OrderMaster"}
                ' NotEqual is enough here: the test only needs to know that rows arrived.
                Assert.NotEqual(0, db.Count(table))
            Next
            For Each table As String In {"Delivery_TransferInTransaction", "Delivery_DispatcherTaskLink", "OrderTransactionDeliveryDetail"}
                ' Each delivery table gets exactly bill 5's single row.
                Assert.Equal(1, db.Count(table))
            Next
            For Each table As String In {"OrderDetailFront", "OrderSelectPromotionTemp", "OrderTransactionOtherIncomeDetailFront", "OrderPrepaidTopupInfoFront", "OrderLoyaltyCardFront", "VSmart_OrderMasterFront"}
                Assert.Equal(0, db.Count(table))
            Next

            ' The sale-document lock list, for a receipt of type 8.
            db.Exec("Update ProductLevel Set IsStockAtRealTime = 2")
            ' The second bill, 6, switches to setting 2 with a type-8 receipt, which takes the
            ' sale-document branch under the lock.
            AddFrontBill(db, 6, docType:=8)
            Assert.True(Transfer(db, 6, lockTable:=True))
            Assert.Equal(0, db.Count("ErrorLog"))
            ' Three sale-document lines match the per-line split of the bill's two order lines.
            Assert.Equal(3, db.Count("SaleDocDetailFront", "TransactionID = 6"))
        End Using
    End Sub

    ''' <summary>
    ''' Split, print number, top-up, other income, selected promotion, loyalty and order-process
    ''' rows of bill 5; line 2 is in order process 40.
    ''' </summary>
    Private Shared Sub AddFeatureRows(ByVal db As PosDatabase)
        db.Exec("Insert INTO SplitOrderTransactionFront(SplitTransactionID, SplitComputerID, TransactionID, ComputerID) VALUES(5, 1, 5, 1); " &
                "Insert INTO OrderPrintNoRecordFront(TransactionID, ComputerID, OrderDetailID, PrintNo) VALUES(5, 1, 1, 3), (5, 1, 2, 3); " &
                "Insert INTO OrderPrepaidTopupInfoFront(TransactionID, ComputerID, OrderDetailID) VALUES(5, 1, 1); " &
                "Insert INTO OrderTransactionOtherIncomeDetailFront(TransactionID, ComputerID, OtherIncomeID) VALUES(5, 1, 8); " &
                "Insert INTO OrderSelectPromotionTemp(TransactionID, ComputerID) VALUES(5, 1); " &
                "Insert INTO OrderLoyaltyCardFront(TransactionID, ComputerID, CardNo) VALUES(5, 1, 'L1'); " &
                "Insert INTO VSmart_OrderMasterFront(POS_TransactionID, POS_ComputerID, DataValue) VALUES(5, 1, 'M'); " &
                "Update OrderDetailFront Set ProcessID = 40 Where TransactionID = 5 AND OrderDetailID = 2; " &
                "Insert INTO OrderProcessDetailFront(ProcessID, ProductLevelID, OrderDate) VALUES(40, 1, " & SaleDay & ")")
    End Sub

    ''' <summary>
    ''' Each column is turned into a Decimal so that rows of mixed column types can be compared with
    ''' Decimal arrays. CDec throws on a DBNull column, so every selected column must be filled.
    ''' </summary>
    Private Shared Function Values(ByVal r As DataRow) As Decimal()
        Return Array.ConvertAll(r.ItemArray, Function(v) CDec(v))
    End Function

End Class
