''' <summary>
''' The moves from the Front tables to the permanent tables other than a closed bill's transfer.
''' </summary>
Public Class FrontTransferTests

    ''' <summary>
    ''' Maps each clear stage number to the permanent tables that stage deletes from. Stages 7 and
    ''' 16 clear two tables each, and stages 1 and 11 have no entry: stage 11 is the split table,
    ''' tested on its own, and stage 1 is expected to delete nothing.
    ''' </summary>
    Private Shared ReadOnly StageTables As New Dictionary(Of Integer, String()) From {
        {2, {"OrderDetail"}}, {3, {"OrderDiscountDetail"}}, {4, {"PayDetail"}}, {5, {"PayByVoucher"}}, {6, {"OrderPromotionDiscountDetail"}},
        {7, {"OrderProductLinkDetail", "OrderSpaProductSetLinkDetail"}}, {8, {"OrderBookRecord"}}, {9, {"OrderStaffDetail"}},
        {10, {"OrderTransactionOtherIncomeDetail"}}, {12, {"OrderPrintNoRecord"}}, {13, {"OrderCreateCouponVoucher"}},
        {14, {"OrderProcessDetail"}}, {15, {"OrderTransactionDeliveryDetail"}}, {16, {"OrderCommentDetail", "OrderCommentWithPriceDetail"}}, {17, {"OrderPrepaidTopupInfo"}}}

    <Fact>
    Public Sub ClearingAStageDeletesThatStagesRowsOfTheBillAndLogsIt()
        Using db As New PosDatabase
            For Each tables As String() In StageTables.Values
                For Each table As String In tables
                    ' Three rows go into each table: the target bill (5, 1), another bill on the
                    ' same computer (6, 1) and the same bill number on another computer (5, 2).
                    ' Only a delete that matches both TransactionID and ComputerID leaves the last
                    ' two.
                    db.Exec("Insert INTO " & table & "(TransactionID, ComputerID) VALUES(5, 1), (6, 1), (5, 2)")
                Next
            Next
            For Each stage As Integer In StageTables.Keys
                ' Stages run one at a time in dictionary order, so each stage's asserts also check
                ' that earlier stages left this stage's tables alone.
                POSTransferTransactionAndGenerateSaleDocument.ClearDuplicateOrderDataForThisTransaction(db.DbUtil, db.Cnn, 5, 1, stage, TransferTime)
                For Each table As String In StageTables(stage)
                    Assert.Equal(0, db.Count(table, "TransactionID = 5 AND ComputerID = 1"))
                    ' Two rows left means the other bill and the other computer's bill survived,
                    ' and only the target row went.
                    Assert.Equal(2, db.Count(table))
                Next
            Next
            ' One ErrorLog line is expected per stage, 15 in all. The % in the middle of the
            ' pattern stands for the table name in each message.
            Assert.Equal(StageTables.Count, db.Count("ErrorLog", "ErrorDetail LIKE 'Try To Delete Exist Data In %For TransactionID = 5 AND ComputerID = 1'"))
        End Using
    End Sub

    <Fact>
    Public Sub ClearingTheSplitStageDeletesTheRowsWhereTheBillIsTheSplit()
        Using db As New PosDatabase
            ' Bill 21 on computer 2 appears twice: as the split made from bill 20, and as the
            ' source that bill 23 was split from.
            db.Exec("Insert INTO SplitOrderTransaction(SplitTransactionID, SplitComputerID, TransactionID, ComputerID) VALUES(21, 2, 20, 2), (23, 2, 21, 2)")
            ' Stage 11 deletes only the row whose SplitTransactionID is the bill. The row where 21
            ' is the source TransactionID stays, as the next two asserts show.
            POSTransferTransactionAndGenerateSaleDocument.ClearDuplicateOrderDataForThisTransaction(db.DbUtil, db.Cnn, 21, 2, 11, TransferTime)
            Assert.Equal(23, CInt(db.Scalar("Select SplitTransactionID From SplitOrderTransaction")))
            Assert.Equal(1, db.Count("SplitOrderTransaction"))
        End Using
    End Sub

    <Fact>
    Public Sub StagesWithoutTablesDeleteNothing()
        Using db As New PosDatabase
            db.Exec("Insert INTO OrderTransaction(TransactionID, ComputerID) VALUES(5, 1); Insert INTO OrderDetail(TransactionID, ComputerID, OrderDetailID) VALUES(5, 1, 1)")
            ' Stages -1, 0, 1 and 18 have no tables. Each call returns 0 and touches neither the
            ' header in OrderTransaction nor the detail line, and writes no log.
            For Each stage As Integer In {-1, 1, 0, 18}
                Assert.Equal(0, POSTransferTransactionAndGenerateSaleDocument.ClearDuplicateOrderDataForThisTransaction(db.DbUtil, db.Cnn, 5, 1, stage, TransferTime))
            Next
            Assert.Equal(1, db.Count("OrderTransaction"))
            Assert.Equal(1, db.Count("OrderDetail"))
            Assert.Equal(0, db.Count("ErrorLog"))
        End Using
    End Sub

    <Fact>
    Public Sub NewNumberFollowsTheComputersHighestAndTakesTheNoteAndLaterHistory()
        Using db As New PosDatabase
            ' Computer 1 has bill 5 in OrderTransaction, bill 9 in OrderTransactionFront and 3 in
            ' MaxTransactionNo. Computer 2's 30 is ignored. The expected new number is 9 + 1 = 10,
            ' so the highest of these wins and the computer ID is kept.
            db.Exec("Insert INTO OrderTransaction(TransactionID, ComputerID) VALUES(5, 1), (30, 2); Insert INTO OrderTransactionFront(TransactionID, ComputerID) VALUES(9, 1); " &
                    "Insert INTO MaxTransactionNo(ComputerID, MaxTransactionID) VALUES(1, 3), (2, 30)")
            Dim newID, newComID As Integer
            POSTransferTransactionAndGenerateSaleDocument.CreateNewTransactionIDForDuplicateEntry(db.DbUtil, db.Cnn, 5, 1, newID, newComID)
            Assert.Equal({10, 1}, {newID, newComID})

            ' Each entry names a history table and its time column, split apart on the colon
            ' below.
            Dim history As String() = {"HistoryOfPrintBillDetail:PrintDateTime", "HistoryOfChangeDetailSubmitOrder:ChangeDateTime", "HistoryOfMoveTable:MoveDateTime",
                                       "HistoryOfMoveOrderDetail:MoveDateTime", "HistoryOfCreateCouponVoucher:CreateDateTime", "HistoryOfCreateTransactionFromVoidTransaction:CreateDateTime",
                                       "HistoryOfChangePromotionDetail:ChangeDateTime", "HistoryOfRePrintOrderDetail:RePrintDateTime"}
            For Each item As String In history
                Dim parts As String() = item.Split(":"c)
                ' Each history table gets bill 5 once after and once before the header's open
                ' time, plus a row of bill 6 that must never move.
                db.Exec("Insert INTO " & parts(0) & "(TransactionID, ComputerID, " & parts(1) & ") VALUES(5, 1, '2026-03-17 13:00:00'), (5, 1, '2026-03-17 11:00:00'), (6, 1, '2026-03-17 13:00:00')")
            Next
            ' This row points at bill 5 only through ToTransactionID, and its time is after the
            ' open time.
            db.Exec("Insert INTO HistoryOfMoveTable(TransactionID, ComputerID, ToTransactionID, ToComputerID, MoveDateTime) VALUES(4, 1, 5, 1, '2026-03-17 14:00:00')")
            ' Stands in for the bill header. TransactionNote goes into the new bill's note, and
            ' OpenTime divides history rows that move from rows that stay.
            Dim header As DataTable = db.Rows("Select 'Paid' as TransactionNote, CAST('2026-03-17 12:00:00' AS DATETIME) as OpenTime")
            Using trans As MySqlTransaction = db.Cnn.BeginTransaction()
                ' Runs inside a caller's transaction here. The second call further down passes
                ' Nothing, so both forms are exercised.
                POSTransferTransactionAndGenerateSaleDocument.UpdateNewTransactionIDForDuplicateEntryInOtherTable(db.DbUtil, db.Cnn, trans, 5, 1, header, newID, newComID)
                trans.Commit()
            End Using
            For Each item As String In history
                Dim parts As String() = item.Split(":"c)
                ' Rows timed after the open time are renumbered to the new bill 10.
                Assert.Equal(1, db.Count(parts(0), "TransactionID = 10 AND " & parts(1) & " > '2026-03-17 12:00:00'"))
                ' Rows timed before the open time keep the old bill number 5.
                Assert.Equal(1, db.Count(parts(0), "TransactionID = 5 AND " & parts(1) & " < '2026-03-17 12:00:00'"))
                ' Bill 6 is never touched.
                Assert.Equal(1, db.Count(parts(0), "TransactionID = 6"))
            Next
            ' The move row's ToTransactionID follows the bill to 10, while its own TransactionID 4
            ' is kept.
            Assert.Equal(1, db.Count("HistoryOfMoveTable", "TransactionID = 4 AND ToTransactionID = 10"))

            ' Without an open time only the note changes.
            db.Exec("Insert INTO OrderTransaction(TransactionID, ComputerID, TransactionNote) VALUES(11, 1, '')")
            ' The SQL literal 'x''y' gives the note x'y, with a quote in it. A NULL OpenTime means
            ' no history rows move.
            header = db.Rows("Select 'x''y' as TransactionNote, NULL as OpenTime")
            POSTransferTransactionAndGenerateSaleDocument.UpdateNewTransactionIDForDuplicateEntryInOtherTable(db.DbUtil, db.Cnn, Nothing, 6, 1, header, 11, 1)
            ' The new bill's note becomes the header note, then " | ", then the old bill and
            ' computer. The quote survives, so the note is escaped before it reaches the SQL.
            Assert.Equal("x'y | OldTransactionID = 6, OldComputerID = 1", db.Scalar("Select TransactionNote From OrderTransaction Where TransactionID = 11"))
            ' With no open time, bill 6's history row stays where it was.
            Assert.Equal(1, db.Count("HistoryOfPrintBillDetail", "TransactionID = 6"))
        End Using
    End Sub

    <Fact>
    Public Sub DepositLinesMoveToTheDepositTables()
        Using db As New PosDatabase
            db.Exec("Insert INTO OrderDetailFront(TransactionID, ComputerID, OrderDetailID, ProductID, Amount, OrderStatusID, Price) VALUES(5, 1, 1, 10, 2, -2, 50), (5, 1, 2, 11, 1, 1, 20), (6, 1, 1, 10, 1, -2, 50); " &
                    "Insert INTO OrderDetailPriceCalculateTemp(TransactionID, ComputerID, OrderID, FoodRetailPrice, FoodTotalPrice, CalculatePrice) VALUES(5, 1, 1, 100, 90, 80), (5, 1, 2, 20, 20, 20); " &
                    "Insert INTO OrderDiscountDetailFront(TransactionID, ComputerID, OrderDetailID) VALUES(5, 1, 1), (5, 1, 2); " &
                    "Insert INTO OrderProductSetLinkDetailFront(TransactionID, ComputerID, OrderDetailID) VALUES(5, 1, 1), (5, 1, 2); " &
                    "Insert INTO OrderPromotionDiscountDetailFront(TransactionID, ComputerID, OrderDetailID) VALUES(5, 1, 1); " &
                    "Insert INTO OrderCommentLinkFront(TransactionID, ComputerID, OrderDetailID, ProductID, CommentForOrderID) VALUES(5, 1, 1, 90, 1), (5, 1, 2, 90, 2); " &
                    "Insert INTO OrderTransactionOtherIncomeDetailFront(TransactionID, ComputerID, OtherIncomeID) VALUES(5, 1, 8); " &
                    "Insert INTO PayByVoucherFront(TransactionID, ComputerID, VoucherNo) VALUES(5, 1, 'V1'); " &
                    "Insert INTO OrderTransactionDeliveryDetailFront(TransactionID, ComputerID, DeliveryStatus) VALUES(5, 1, 0), (6, 1, 0)")
            ' The stage text starts empty and is handed to the transfer.
            Dim stage As String = ""
            Using trans As MySqlTransaction = db.Cnn.BeginTransaction()
                POSTransferTransactionAndGenerateSaleDocument.TransferNormalTranactionToDepositTable(db.DbUtil, db.Cnn, trans, 5, 1, TransferTime, stage)
                trans.Commit()
            End Using

            Dim deposit As DataRow = Row(db, "Select * From DepositOrderDetail")
            Assert.Equal(1, db.Count("DepositOrderDetail"))
            Assert.Equal({1D, 2D, 2D, 100D, 90D, 80D}, {CDec(deposit("DepositOrderID")), CDec(deposit("OrderStatusID")), CDec(deposit("Amount")),
                                                      CDec(deposit("TotalRetailPrice")), CDec(deposit("TotalPrice")), CDec(deposit("SalePrice"))})
            Assert.Equal("5/1", db.Scalar("Select Group_Concat(Concat(TransactionID, '/', OrderDetailID)) From DepositOrderProductLinkDetail"))
            Assert.Equal(1, db.Count("DepositOrderPromotionDiscountDetail", "TransactionID = 5"))
            Assert.Equal("5/1", db.Scalar("Select Group_Concat(Concat(TransactionID, '/', OrderDetailID)) From DepositOrderCommentDetailLink"))
            ' Bill-level rows with no line key move whole for bill 5.
            Assert.Equal(1, db.Count("DepositOtherIncomeDetail", "OtherIncomeID = 8"))
            Assert.Equal(1, db.Count("DepositPayByVoucher", "VoucherNo = 'V1'"))
            ' The deposit line and its rows leave; the other line and the other bill stay.
            Assert.Equal(0, db.Count("OrderDetailFront", "TransactionID = 5 AND OrderDetailID = 1"))
            Assert.Equal(2, db.Count("OrderDetailFront"))
            For Each table As String In {"OrderDiscountDetailFront", "OrderProductSetLinkDetailFront", "OrderCommentLinkFront"}
                Assert.Equal(2, CInt(db.Scalar("Select Sum(OrderDetailID) From " & table)))
            Next
            ' The bill-level front tables of bill 5 end up empty.
            Assert.Equal(0, db.Count("OrderPromotionDiscountDetailFront") + db.Count("PayByVoucherFront") + db.Count("OrderTransactionOtherIncomeDetailFront"))
            ' Bill 5's delivery row is updated to status 1, while bill 6's keeps 0.
            Assert.Equal(1, CInt(db.Scalar("Select DeliveryStatus From OrderTransactionDeliveryDetailFront Where TransactionID = 5")))
            Assert.Equal(0, CInt(db.Scalar("Select DeliveryStatus From OrderTransactionDeliveryDetailFront Where TransactionID = 6")))
        End Using
    End Sub

    <Fact>
    Public Sub LoyaltyRowsMoveUnlessARowStillWaitsToBeSent()
        Using db As New PosDatabase
            Dim vsmart As String() = {"VSmart_OrderDetail", "VSmart_OrderMaster", "VSmart_OrderPaymentData", "VSmart_OrderDiscountData", "VSmart_RedeemDetail", "VSmart_RedeemMaster"}
            ' Bill 5 is marked as already sent to loyalty (1) and bill 6 as not yet sent (0).
            db.Exec("Insert INTO OrderLoyaltyCardFront(TransactionID, ComputerID, CardNo) VALUES(5, 1, 'L5'), (6, 1, 'L6'); " &
                    "Insert INTO VSmart_GenerateDataInfoFront(TransactionID, ComputerID, SuccessSendToLoyalty) VALUES(5, 1, 1), (6, 1, 0)")
            For Each table As String In vsmart
                ' The VSmart tables key their rows by POS_TransactionID and POS_ComputerID instead
                ' of TransactionID and ComputerID.
                db.Exec("Insert INTO " & table & "Front(POS_TransactionID, POS_ComputerID, DataValue) VALUES(5, 1, 'a'), (6, 1, 'b')")
            Next
            Dim stage As String = ""
            Using trans As MySqlTransaction = db.Cnn.BeginTransaction()
                ' Moves bill 5 on computer 1 to the permanent number 15 on computer 2.
                POSTransferTransactionAndGenerateSaleDocument.TransferOrderLoyaltyDataToRealTable(db.DbUtil, db.Cnn, trans, 5, 1, 15, 2, stage)
                ' Moves bill 6 to 16. Its VSmart rows are expected to stay in front because it has
                ' not been sent.
                POSTransferTransactionAndGenerateSaleDocument.TransferOrderLoyaltyDataToRealTable(db.DbUtil, db.Cnn, trans, 6, 1, 16, 2, stage)
                trans.Commit()
            End Using
            Assert.Equal(1, db.Count("OrderLoyaltyCard", "TransactionID = 15 AND ComputerID = 2 AND CardNo = 'L5'"))
            ' The loyalty card row moves for bill 6 too, so the send flag gates only the VSmart
            ' rows.
            Assert.Equal(1, db.Count("OrderLoyaltyCard", "TransactionID = 16"))
            Assert.Equal(0, db.Count("OrderLoyaltyCardFront"))
            For Each table As String In vsmart
                ' Bill 5's VSmart rows arrive renumbered to 15/2 with their data intact.
                Assert.Equal(1, db.Count(table, "POS_TransactionID = 15 AND POS_ComputerID = 2 AND DataValue = 'a'"))
                Assert.Equal(1, db.Count(table))
                ' The single row left in each front table belongs to bill 6.
                Assert.Equal(6, CInt(db.Scalar("Select POS_TransactionID From " & table & "Front")))
            Next

            ' Without VSmart_OrderDiscountData the payment and discount rows stay in front.
            db.Exec("Drop Table VSmart_OrderDiscountData; Update VSmart_GenerateDataInfoFront Set SuccessSendToLoyalty = 1")
            ' Once bill 6 is marked sent, the master row moves even though
            ' VSmart_OrderDiscountData is gone, while its payment and discount rows stay in front.
            POSTransferTransactionAndGenerateSaleDocument.TransferOrderLoyaltyDataToRealTable(db.DbUtil, db.Cnn, Nothing, 6, 1, 16, 2, stage)
            Assert.Equal(1, db.Count("VSmart_OrderMaster", "POS_TransactionID = 16"))
            Assert.Equal(0, db.Count("VSmart_OrderMasterFront"))
            Assert.Equal(1, db.Count("VSmart_OrderPaymentDataFront"))
            Assert.Equal(1, db.Count("VSmart_OrderDiscountDataFront"))
        End Using
    End Sub

    <Fact>
    Public Sub OrderProcessRowsMoveForABillOrAShopsDay()
        Using db As New PosDatabase
            ' Bill 5 has three lines. Row 4 is bill 6 on the same date and product level. Row 5
            ' has a later order date, and row 6 has product level 2.
            db.Exec("Insert INTO OrderProcessDetailFront(ProcessID, ProductLevelID, TransactionID, ComputerID, OrderDetailID, OrderDate) VALUES " &
                    "(1, 1, 5, 1, 1, '2026-03-17'), (2, 1, 5, 1, 2, '2026-03-17'), (3, 1, 5, 1, 3, '2026-03-17'), (4, 1, 6, 1, 1, '2026-03-17'), (5, 1, 7, 1, 1, '2026-03-18'), (6, 2, 8, 1, 1, '2026-03-17')")
            Using trans As MySqlTransaction = db.Cnn.BeginTransaction()
                POSTransferTransactionAndGenerateSaleDocument.TransferOrderProcessFromOneTransactionFromFrontToRealTable(db.DbUtil, db.Cnn, trans, 5, 1, 15, 2, "1, 3")
                trans.Commit()
            End Using
            Assert.Equal(2, db.Count("OrderProcessDetail", "TransactionID = 15 AND ComputerID = 2 AND OrderDetailID IN (1, 3)"))
            Assert.Equal(2, db.Count("OrderProcessDetail"))
            Assert.Equal(1, db.Count("OrderProcessDetailFront", "TransactionID = 5"))

            POSTransferTransactionAndGenerateSaleDocument.TransferOrderProcessFromOneTransactionFromFrontToRealTable(db.DbUtil, db.Cnn, Nothing, 5, 1, 15, 2, "")
            Assert.Equal(1, db.Count("OrderProcessDetail", "TransactionID = 15 AND OrderDetailID = 2"))

            ' The day move takes rows for the sale day and product level 1. Only row 4 matches,
            ' and it keeps its own bill and computer numbers.
            POSTransferTransactionAndGenerateSaleDocument.TransferOrderProcessFromOneDayFromFrontToRealTable(db.DbUtil, db.Cnn, Nothing, SaleDay, 1)
            Assert.Equal(1, db.Count("OrderProcessDetail", "TransactionID = 6 AND ComputerID = 1 AND ProcessID = 4"))
            ' Rows 5 (later date) and 6 (other level) are left in front.
            Assert.Equal({5, 6}, {CInt(db.Scalar("Select Min(ProcessID) From OrderProcessDetailFront")), CInt(db.Scalar("Select Max(ProcessID) From OrderProcessDetailFront"))})
            Assert.Equal(2, db.Count("OrderProcessDetailFront"))
        End Using
    End Sub

    <Fact>
    Public Sub EVouchersMoveOnceUpToTheDayAndBrandOffsetsAreUndone()
        Using db As New PosDatabase
            db.Exec("Insert INTO Property(PropertyID, BrandID) VALUES(1, 3); " &
                    "Insert INTO EVoucher_UseInfoFront(TransactionID, ComputerID, VoucherSerialNumber, POS_ShopID, SaleDate) VALUES(5, 1, 'A', 12, '2026-03-16'), (6, 1, 'B', 12, '2026-03-18'), (7, 1, 'C', 13, '2026-03-16'); " &
                    "Insert INTO EVoucher_UseInfo(TransactionID, ComputerID, VoucherSerialNumber) VALUES(5, 1, 'A'); " &
                    "Insert INTO EVoucher_PurchaseVoucherDetailFront(TransactionID, ComputerID, OrderDetailID, VoucherSerialNumber, POS_ShopID, SaleDate) VALUES(5, 1, 1, 'P', 12, '2026-03-17'), (6, 1, 1, 'Q', 12, '2026-03-18'); " &
                    "Insert INTO Voucher_SyncLogFront(LogUDID, ShopID, TransactionID, ComputerID, SyncStatus) VALUES" &
                    "('u1', 30000012, 30000005, 30000001, 1), ('u2', 30012, 30005, 30001, 1), ('u3', 12, 7, 1, 0), ('u4', 12, 8, 1, 1), ('u5', 30000012, 30000009, 30000001, 0)")
            Using trans As MySqlTransaction = db.Cnn.BeginTransaction()
                ' Moves use rows for shop 12 dated up to the sale day. B is dated after it and C
                ' belongs to shop 13, so both stay. A is dated before the sale day and is still
                ' taken.
                POSTransferTransactionAndGenerateSaleDocument.TransferEVoucherUseInfoFromFrontToRealTable(db.DbUtil, db.Cnn, trans, SaleDay, 12)
                trans.Commit()
            End Using
            ' A already existed in EVoucher_UseInfo, so it leaves the front table without being
            ' copied a second time.
            Assert.Equal(1, db.Count("EVoucher_UseInfo", "VoucherSerialNumber = 'A'"))
            Assert.Equal(1, db.Count("EVoucher_UseInfo"))
            Assert.Equal(2, db.Count("EVoucher_UseInfoFront"))
            Assert.Equal(1, db.Count("EVoucher_PurchaseVoucherDetail", "VoucherSerialNumber = 'P' AND POS_ShopID = 12"))
            Assert.Equal(1, db.Count("EVoucher_PurchaseVoucherDetailFront"))
            ' The Property row sets brand 3. The sync rows u1 and u2 carry shop, bill and computer
            ' numbers in two prefixed forms, and both are expected to land as shop 12, bill 5 and
            ' computer 1.
            Assert.Equal(1, db.Count("Voucher_SyncLog", "LogUDID = 'u1' AND ShopID = 12 AND TransactionID = 5 AND ComputerID = 1"))
            Assert.Equal(1, db.Count("Voucher_SyncLog", "LogUDID = 'u2' AND ShopID = 12 AND TransactionID = 5 AND ComputerID = 1"))
            ' u1, u2 and u4 moved. u3 and u5, with SyncStatus 0, stay in front.
            Assert.Equal(3, db.Count("Voucher_SyncLog"))
            Assert.Equal(2, db.Count("Voucher_SyncLogFront", "SyncStatus = 0"))
            Assert.Equal(2, db.Count("Voucher_SyncLogFront"))

            ' A second run adds no duplicate.
            db.Exec("Insert INTO EVoucher_PurchaseVoucherDetailFront(TransactionID, ComputerID, OrderDetailID, VoucherSerialNumber, POS_ShopID, SaleDate) VALUES(5, 1, 1, 'P', 12, '2026-03-17'); " &
                    "Insert INTO Voucher_SyncLogFront(LogUDID, ShopID, SyncStatus) VALUES('u4', 12, 1)")
            ' The second run finds P and u4 already in the permanent tables, so their counts do
            ' not grow.
            POSTransferTransactionAndGenerateSaleDocument.TransferEVoucherUseInfoFromFrontToRealTable(db.DbUtil, db.Cnn, Nothing, SaleDay, 12)
            Assert.Equal(1, db.Count("EVoucher_PurchaseVoucherDetail"))
            Assert.Equal(3, db.Count("Voucher_SyncLog"))
        End Using
    End Sub

    <Fact>
    Public Sub KitchenDisplayRowsOfAShopsDayMove()
        Using db As New PosDatabase
            ' Headers 2 and 3 and detail 3 are for another shop or another date. Transaction 6 is
            ' dated the day before, unlike the EVoucher move, which also takes earlier days.
            db.Exec("Insert INTO KDS_OrderProcessHeaderFront(HeaderID, ShopID, OrderDate) VALUES(1, 1, '2026-03-17'), (2, 2, '2026-03-17'), (3, 1, '2026-03-18'); " &
                    "Insert INTO KDS_OrderProcessDetailFront(DetailID, ShopID, OrderDate) VALUES(1, 1, '2026-03-17'), (2, 1, '2026-03-17'), (3, 2, '2026-03-17'); " &
                    "Insert INTO KDSTransactionDetailFront(TransactionID, ComputerID, ShopID, SaleDate) VALUES(5, 1, 1, '2026-03-17'), (6, 1, 1, '2026-03-16')")
            Using trans As MySqlTransaction = db.Cnn.BeginTransaction()
                POSTransferTransactionAndGenerateSaleDocument.TransferKDSOrderProcessHeaderAndDetailFromFrontToRealTable(db.DbUtil, db.Cnn, trans, SaleDay, 1)
                trans.Commit()
            End Using
            ' Only rows for shop 1 on exactly the sale day move: header 1, details 1 and 2, and
            ' transaction 5.
            Assert.Equal({1, 2, 1}, {db.Count("KDS_OrderProcessHeader", "HeaderID = 1"), db.Count("KDS_OrderProcessDetail", "DetailID IN (1, 2)"), db.Count("KDSTransactionDetail", "TransactionID = 5")})
            Assert.Equal({1, 2, 1}, {db.Count("KDS_OrderProcessHeader"), db.Count("KDS_OrderProcessDetail"), db.Count("KDSTransactionDetail")})
            ' Each front table keeps the rows that did not match.
            Assert.Equal({2, 1, 1}, {db.Count("KDS_OrderProcessHeaderFront"), db.Count("KDS_OrderProcessDetailFront"), db.Count("KDSTransactionDetailFront")})
        End Using
    End Sub

    <Fact>
    Public Sub DeliveryTransferOutMovesAndClosesTheBill()
        Using db As New PosDatabase
            For Each table As String In {"Delivery_TransferOutTransactionFront", "OrderTransactionDeliveryDetailFront", "OrderTransactionFront"}
                ' Both bills get a row in the transfer-out table, in the delivery detail table and
                ' in the front bill header.
                db.Exec("Insert INTO " & table & "(TransactionID, ComputerID) VALUES(5, 1), (6, 1)")
            Next
            Using trans As MySqlTransaction = db.Cnn.BeginTransaction()
                POSTransferTransactionAndGenerateSaleDocument.TransferDeliveryTransferOutFromFrontToRealTable(db.DbUtil, db.Cnn, trans, 5, 1)
                trans.Commit()
            End Using
            ' Only bill 5 is copied to the permanent transfer-out table.
            Assert.Equal(5, CInt(db.Scalar("Select TransactionID From Delivery_TransferOutTransaction")))
            For Each table As String In {"Delivery_TransferOutTransactionFront", "OrderTransactionDeliveryDetailFront", "OrderTransactionFront"}
                ' In all three front tables only bill 6 remains, so bill 5's front header is
                ' deleted along with its delivery rows.
                Assert.Equal(6, CInt(db.Scalar("Select Group_Concat(TransactionID) From " & table)))
            Next
        End Using
    End Sub

End Class
