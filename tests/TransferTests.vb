''' <summary>
''' J1: TransferTransactionFromFrontToRealTable.
''' </summary>
Public Class TransferTests

    <Fact>
    Public Sub PaidBillMovesEveryRowToItsPermanentTable()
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

            Assert.True(Transfer(db, 5))

            Assert.Equal(TransferTime.Trim("'"c), CDate(db.Scalar("Select UpdateDate From OrderTransaction Where TransactionID = 5 AND ComputerID = 1")).ToString("yyyy-MM-dd HH:mm:ss"))
            Assert.Equal(2, db.Count("OrderDetail", "TransactionID = 5"))
            Assert.Equal(0, db.Count("OrderDetail", "ProductSetType IN (14, 15)"))
            For Each table As String In {"OrderDiscountDetail", "PayDetail", "PayByVoucher", "OrderPromotionDiscountDetail", "OrderSpaProductSetLinkDetail", "OrderBookRecord"}
                Assert.Equal(1, db.Count(table, "TransactionID = 5 AND ComputerID = 1"))
            Next
            Assert.Equal(2, db.Count("OrderStaffDetail", "TransactionID = 5"))
            Assert.Equal(2, db.Count("OrderCommentWithPriceDetail", "TransactionID = 5"))
            Assert.Equal(3D, CDec(db.Scalar("Select Amount From OrderCommentDetail Where TransactionID = 5 AND OrderDetailID = 1 AND CommentID = 90")))
            Assert.Equal(1, db.Count("OrderCommentDetail"))
            For Each table As String In {"OrderTransactionFront", "OrderDetailFront", "OrderDiscountDetailFront", "PayDetailFront", "PayByVoucherFront", "OrderPromotionDiscountDetailFront",
                                         "OrderProductSetLinkDetailFront", "OrderBookRecordFront", "OrderStaffDetailFront", "OrderCommentLinkFront"}
                Assert.Equal(0, db.Count(table))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub OverloadThatReadsPropertyMovesNothingWithoutIt()
        Using db As New PosDatabase
            AddShop(db)
            AddFrontBill(db, 5)
            Dim shop As DataRow = Row(db, "Select * From ProductLevel")
            Dim computer As DataRow = Row(db, "Select * From ComputerAccess")
            db.Exec("Delete From Property")
            Assert.False(POSTransferTransactionAndGenerateSaleDocument.TransferTransactionFromFrontToRealTable(db.DbUtil, db.Cnn, 5, 1, Properties(db), shop, computer, False, 7, 1, False, TransferTime))
            Assert.Equal(0, db.Count("OrderTransaction"))
            db.Exec("Insert INTO Property(PropertyID, AutoCloseTransactionAfterPaid) VALUES(1, 1)")
            Assert.True(POSTransferTransactionAndGenerateSaleDocument.TransferTransactionFromFrontToRealTable(db.DbUtil, db.Cnn, 5, 1, Properties(db), shop, computer, False, 7, 1, False, TransferTime))
            Assert.Equal(2, db.Count("OrderDetail"))
            Assert.Equal(0, db.Count("OrderTransactionFront"))
        End Using
    End Sub

    <Fact>
    Public Sub StockAtRealTimeWritesAPricedLinkedDocumentLinePerMaterialOfEachLine()
        Using db As New PosDatabase
            AddShop(db, isStockAtRealTime:=1)
            AddReceipt(db)
            AddFrontBill(db, 5)

            Assert.True(Transfer(db, 5))

            Dim doc As DataRow = Row(db, "Select * From Document Where DocumentTypeID = 2")
            Assert.Equal({1, 1, 7}, {CInt(doc("ProductLevelID")), CInt(doc("FromInvID")), CInt(doc("InputBy"))})
            Assert.Equal(SaleDate, CDate(doc("DocumentDate")))
            Dim lines As DataTable = db.Rows("Select l.OrderDetailID, dd.ProductID, dd.ProductAmount, dd.ProductPricePerUnit, dd.ProductNetPrice From DocDetail dd, SaleVoidDocumentOrderDetailLink l " &
                                             "Where dd.DocumentID = l.SaleDocID AND dd.ShopID = l.SaleDocShopID AND dd.DocDetailID = l.SaleDocDetailID AND l.TransactionID = 5 AND dd.DocumentID = " & doc("DocumentID") & " Order by l.OrderDetailID, dd.ProductID")
            Assert.Equal(3, lines.Rows.Count)
            Assert.Equal({1D, 101D, 6D, 10D, 60D}, Values(lines.Rows(0)))
            Assert.Equal({1D, 102D, 1.5D, 0D, 0D}, Values(lines.Rows(1)))
            Assert.Equal({2D, 101D, 1D, 10D, 10D}, Values(lines.Rows(2)))
            Assert.Equal(1, CInt(db.Scalar("Select AlreadyCalculateStock From OrderTransaction Where TransactionID = 5")))
            Assert.False(POSTransferTransactionAndGenerateSaleDocument.IsTableExist(db.DbUtil, db.Cnn, "SelectOrderDetailTemp1"))
            Assert.False(POSTransferTransactionAndGenerateSaleDocument.IsTableExist(db.DbUtil, db.Cnn, "MaterialUseInSale1"))
        End Using
    End Sub

    <Fact>
    Public Sub ReceiptOfType8IsSummedIntoOneDayDocumentOfType20()
        Using db As New PosDatabase
            AddShop(db, isStockAtRealTime:=1)
            AddFrontBill(db, 5, docType:=8)
            AddFrontBill(db, 6, docType:=8)

            Assert.True(Transfer(db, 5))
            Assert.True(Transfer(db, 6))

            Assert.Equal(1, db.Count("Document", "DocumentTypeID = 20"))
            Dim lines As DataTable = db.Rows("Select ProductID, ProductAmount From DocDetail Order by ProductID")
            Assert.Equal(2, lines.Rows.Count)
            Assert.Equal({101D, 14D}, Values(lines.Rows(0)))
            Assert.Equal({102D, 3D}, Values(lines.Rows(1)))
            Assert.Equal(0, db.Count("SaleVoidDocumentOrderDetailLink"))
        End Using
    End Sub

    <Fact>
    Public Sub SaleDocumentFeatureAlsoWritesSaleDocumentLines()
        Using db As New PosDatabase
            AddShop(db, isStockAtRealTime:=2)
            AddFrontBill(db, 5, docType:=8)

            Assert.True(Transfer(db, 5))

            Dim doc As DataRow = Row(db, "Select * From SaleDocumentFront")
            Assert.Equal({20, 1, 1}, {CInt(doc("DocumentTypeID")), CInt(doc("ProductLevelID")), CInt(doc("SaleFromComputerID"))})
            Assert.Equal(1, db.Count("Document", "DocumentTypeID = 20 AND DocumentID = " & doc("SaleDocumentID")))
            Dim lines As DataTable = db.Rows("Select OrderDetailID, MaterialID, UseSmallAmount From SaleDocDetailFront Where TransactionID = 5 Order by OrderDetailID, MaterialID")
            Assert.Equal(3, lines.Rows.Count)
            Assert.Equal({1D, 101D, 6D}, Values(lines.Rows(0)))
            Assert.Equal({2D, 101D, 1D}, Values(lines.Rows(2)))
            Assert.Equal(3, db.Count("DocDetail", "DocumentID = " & doc("SaleDocumentID")))
            Assert.Equal(1, CInt(db.Scalar("Select AlreadyCalculateStock From OrderTransaction Where TransactionID = 5")))
        End Using
    End Sub

    Private Shared Function Values(ByVal r As DataRow) As Decimal()
        Return Array.ConvertAll(r.ItemArray, Function(v) CDec(v))
    End Function

End Class
