Imports T = TransferTransAndGenSaleDoc.POSTransferTransactionAndGenerateSaleDocument

''' <summary>
''' Stock documents from sales and voids, their prices, their removal and the
''' per-computer work tables.
''' </summary>
Public Class StockDocumentTests

    ''' <summary>
    ''' Each linked document line of a bill as "order line:material=amount", in order.
    ''' </summary>
    Private Shared Function LinkedLines(ByVal db As PosDatabase, ByVal transID As Integer) As String
        Dim lines As New List(Of String)
        ' Joins each link row to the sale document line it points at by document id, shop id and
        ' line id. Ordering by order line and then material keeps the joined string stable, so the
        ' asserts can compare it whole.
        For Each r As DataRow In db.Rows("Select l.OrderDetailID, dd.ProductID, dd.ProductAmount From SaleVoidDocumentOrderDetailLink l, DocDetail dd " &
                                         "Where dd.DocumentID = l.SaleDocID AND dd.ShopID = l.SaleDocShopID AND dd.DocDetailID = l.SaleDocDetailID AND l.TransactionID = " & transID &
                                         " Order by l.OrderDetailID, dd.ProductID").Rows
            ' Uses the invariant culture and "0.##", so 4 prints as "4" and 1.5 as "1.5" under any
            ' thread culture. Amounts with more than two decimals are rounded in the text.
            lines.Add(r(0) & ":" & r(1) & "=" & CDec(r(2)).ToString("0.##", Globalization.CultureInfo.InvariantCulture))
        Next
        Return String.Join(" ", lines)
    End Function

    ''' <summary>
    ''' Lists every line of the documents that the raw SQL condition in where selects, as
    ''' "material=amount" ordered by material. Lines are not summed here, so two entries for one
    ''' material mean two lines were written.
    ''' </summary>
    Private Shared Function DocumentLines(ByVal db As PosDatabase, ByVal where As String) As String
        Dim lines As New List(Of String)
        For Each r As DataRow In db.Rows("Select dd.ProductID, dd.ProductAmount From Document d, DocDetail dd Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND " & where & " Order by dd.ProductID").Rows
            lines.Add(r(0) & "=" & CDec(r(1)).ToString("0.##", Globalization.CultureInfo.InvariantCulture))
        Next
        Return String.Join(" ", lines)
    End Function

    <Fact>
    Public Sub MaterialUseFollowsComponentsSetsUnselectedComponentsVoidsAndSaleModes()
        Using db As New PosDatabase
            AddShop(db)
            AddReceipt(db)
            AddBill(db, 5)
            SetProperty(db, 98, "3")
            db.Exec("Insert INTO OrderDetail(TransactionID, ComputerID, OrderDetailID, ProductID, ProductSetType, Amount, OrderStatusID, SaleMode) VALUES " &
                    "(5, 1, 3, 20, 1, 1, 1, 1), (5, 1, 4, 10, 0, 5, 3, 1), (5, 1, 5, 11, 0, 2, 1, 2); " &
                    "Insert INTO ProductComponent(PGroupID, ProductID, SaleMode, MaterialID, MaterialAmount) VALUES(2, 11, 3, 102, 5); " &
                    "Insert INTO OrderUnSelectComponent(TransactionID, ComputerID, OrderDetailID, MaterialID, MaterialAmount) VALUES(5, 1, 1, 101, 2)")

            ' A culture with a decimal comma still writes 1.5 as a number.
            Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            Try
                ' The prepare call fills the work tables for one bill, and the create call turns
                ' what prepare left into document lines and links, so the two run in this order.
                T.PrepareDataForCreateSaleDocumentForOneTransactionForDocument(db.DbUtil, db.Cnn, Properties(db), 5, 1, "OrderTransaction", "OrderDetail", 1, SaleDate, False, False)
                T.CreateSaleStockMaterialForDocument(db.DbUtil, db.Cnn, Nothing, "OrderTransaction", 2, 7, 1, False, TransferTime)
            Finally
                ' Restored in Finally so that a call that throws does not leave later tests on
                ' this thread running under the German culture.
                Threading.Thread.CurrentThread.CurrentCulture = culture
            End Try

            ' Line 1: 3 x product 10 less the unselected 2 of 101; line 3: set 20 through products
            ' 10 and 11; line 4 is void; line 5: product 11 in sale mode 2 falls back to sale mode 3
            ' (property 98).
            Assert.Equal("1:101=4 1:102=1.5 2:101=1 3:101=3 3:102=0.5 5:102=10", LinkedLines(db, 5))
            ' All sale lines of the bill go into a single document of type 2, the type passed to
            ' the create call.
            Assert.Equal(1, db.Count("Document", "DocumentTypeID = 2"))
            ' Material 101 has 3 lines priced at 10 a unit, taken from the fixture receipt (100
            ' for 10 units). Material 102 has no receipt, so its 3 lines get 0. Document 900 is
            ' left out because it is the receipt itself.
            Assert.Equal(6, db.Count("DocDetail", "ProductID = 101 AND ProductPricePerUnit = 10 AND DocumentID <> 900") + db.Count("DocDetail", "ProductID = 102 AND ProductPricePerUnit = 0"))
            ' No Where clause is needed because bill 5 is the only bill at this point, and the
            ' create call has set its flag to 1.
            Assert.Equal(1, CInt(db.Scalar("Select AlreadyCalculateStock From OrderTransaction")))

            ' Without property 98 the minimum sale mode is 1; a list of order ids limits the lines.
            ' Set 20 in sale mode 2 takes its products from sale mode 1.
            db.Exec("Delete From ProgramPropertyValue")
            AddBill(db, 6, saleMode:=2)
            db.Exec("Insert INTO OrderDetail(TransactionID, ComputerID, OrderDetailID, ProductID, ProductSetType, Amount, SaleMode) VALUES(6, 1, 3, 20, 1, 1, 2)")
            T.PrepareDataForCreateSaleDocumentForOneTransactionForDocument(db.DbUtil, db.Cnn, Properties(db), 6, 1, "OrderTransaction", "OrderDetail", "2, 3", 1, SaleDate, False, False)
            T.CreateSaleStockMaterialForDocument(db.DbUtil, db.Cnn, Nothing, 0, "OrderTransaction", 2, 7, 1, False, TransferTime)
            Assert.Equal("2:101=1 3:101=3 3:102=0.5", LinkedLines(db, 6))
        End Using
    End Sub

    <Fact>
    Public Sub StockInventoryComesFromPrinterZoneThenProductGroupThenSaleModeSetting()
        Using db As New PosDatabase
            AddShop(db)
            AddBill(db, 5)
            AddBill(db, 6, statusID:=9)
            db.Exec("Insert INTO OrderDetail(TransactionID, ComputerID, OrderDetailID, ProductID, Amount, SaleMode, OrderTableID, PrinterID) VALUES(5, 1, 3, 10, 1, 2, 7, 3); " &
                    "Update OrderDetail Set OrderTableID = 7, PrinterID = 3 Where OrderDetailID = 1; " &
                    "Insert INTO TableZone(ZoneID, ShopID) VALUES(1, 1); Insert INTO TableNo(TableID, ZoneID) VALUES(7, 1); " &
                    "Insert INTO PrinterByTableZone(PrinterID, ZoneID, StockInvID) VALUES(3, 1, 2); " &
                    "Insert INTO ProductLevel(ProductLevelID, StockInventoryCode) VALUES(3, 'S3'); " &
                    "Update Products Set ProductDeptID = 2 Where ProductID = 11; Insert INTO ProductDept(ProductDeptID, ProductGroupID) VALUES(1, 1), (2, 2); " &
                    "Insert INTO ProductGroup(ProductGroupID, ProductGroupCode) VALUES(1, 'G1'), (2, 'G2'); " &
                    "Insert INTO ProductStockToInvSetting(StockInventoryCode, ForGroupCode) VALUES('S3', 'G2'); " &
                    "Insert INTO SaleModeProductLevelProperty(SaleMode, ProductLevelID, StockToInvID) VALUES(2, 1, 4)")

            T.PrepareDataForReCreateSaleMaterialStockDocumentForOneDayOneShopForDocument(db.DbUtil, db.Cnn, 1, 2, SaleDate, 1, "2", "1")
            T.CreateSaleStockMaterialForDocument(db.DbUtil, db.Cnn, Nothing, "OrderTransaction", 2, 7, 1, False, TransferTime)

            ' One document per stock inventory; bill 6 has another status.
            Assert.Equal(3, db.Count("Document"))
            Assert.Equal("101=6 102=1.5", DocumentLines(db, "d.ProductLevelID = 2"))
            Assert.Equal("101=1", DocumentLines(db, "d.ProductLevelID = 3"))
            Assert.Equal("101=2 102=0.5", DocumentLines(db, "d.ProductLevelID = 4"))
            ' Bill 6, with status 9, gets no links and adds nothing to the three documents'
            ' amounts.
            Assert.Equal(0, db.Count("SaleVoidDocumentOrderDetailLink", "TransactionID = 6"))
        End Using
    End Sub

    ''' <summary>
    ''' The day summary sums per material across lines and bills. Bill 5 gives 3 x 2 + 1 = 7 of 101
    ''' and 1.5 of 102, and bill 6 doubles both to 14 and 3 in the same single document.
    ''' </summary>
    <Fact>
    Public Sub DaySummaryAddsToItsLinesAndMarksTheBills()
        Using db As New PosDatabase
            AddShop(db)
            AddBill(db, 5, docType:=8)
            ' With the Property table empty, the create call returns 0 and writes no document.
            db.Exec("Delete From Property")
            T.PrepareDataForCreateSaleDocumentForNotCalculateStockForDocument(db.DbUtil, db.Cnn, "OrderTransaction", "OrderDetail", 8, 1, "2", "1", SaleDate, 1, True)
            Assert.Equal(0, T.CreateSaleStockMaterialForDocument(db.DbUtil, db.Cnn, Nothing, "OrderTransaction", 20, 7, 1, True, TransferTime))
            Assert.Equal(0, db.Count("Document"))

            db.Exec("Insert INTO Property(PropertyID) VALUES(1)")
            ' No new prepare call runs before this one. The work tables filled for bill 5 are
            ' still read, so a create call that wrote nothing leaves them in place.
            T.CreateSaleStockMaterialForDocument(db.DbUtil, db.Cnn, Nothing, "OrderTransaction", 20, 7, 1, True, TransferTime)
            Assert.Equal("101=7 102=1.5", DocumentLines(db, "d.DocumentTypeID = 20"))
            Assert.Equal(1, CInt(db.Scalar("Select AlreadyCalculateStock From OrderTransaction Where TransactionID = 5")))

            ' The next run takes only the bills not yet calculated, and adds to the same lines.
            AddBill(db, 6, docType:=8)
            ' Bill 5 already has its flag set, so only bill 6 is taken. If bill 5 were counted
            ' again, the totals would read 21 of 101 and 4.5 of 102.
            T.PrepareDataForCreateSaleDocumentForNotCalculateStockForDocument(db.DbUtil, db.Cnn, "OrderTransaction", "OrderDetail", 8, 1, "2", "1", SaleDate, 1, True)
            T.CreateSaleStockMaterialForDocument(db.DbUtil, db.Cnn, Nothing, 0, "OrderTransaction", 20, 7, 1, True, TransferTime)
            Assert.Equal("101=14 102=3", DocumentLines(db, "d.DocumentTypeID = 20"))
            Assert.Equal(1, db.Count("Document"))
            Assert.Equal(2, db.Count("OrderTransaction", "AlreadyCalculateStock = 1"))
        End Using
    End Sub

    ''' <summary>
    ''' Bills 5 and 6 share UDDID U-1 and so share one document. That document holds 6 lines,
    ''' because each bill's 3 lines are kept apart and not summed. Bill 7's UDDID contains a single
    ''' quote and still gets its own document with 3 lines.
    ''' </summary>
    <Fact>
    Public Sub MobileDocumentsAreFoundAndMadeByTheirUDDID()
        Using db As New PosDatabase
            AddShop(db)
            AddBill(db, 5)
            AddBill(db, 6)
            AddBill(db, 7)
            For Each bill As KeyValuePair(Of Integer, String) In {New KeyValuePair(Of Integer, String)(5, "U-1"), New KeyValuePair(Of Integer, String)(6, "U-1"), New KeyValuePair(Of Integer, String)(7, "U'2")}
                T.PrepareDataForCreateSaleDocumentForOneTransactionForDocument(db.DbUtil, db.Cnn, Properties(db), bill.Key, 1, "OrderTransaction", "OrderDetail", 1, SaleDate, False, False)
                T.CreateSaleStockMaterialForDocumentFromMPOS(db.DbUtil, db.Cnn, Nothing, 0, "OrderTransaction", bill.Value, 2, 7, 1, False, TransferTime)
            Next
            Assert.Equal(6, CInt(db.Scalar("Select Count(*) From Document d, DocDetail dd Where d.DocumentID = dd.DocumentID AND d.DocumentUDDID = 'U-1'")))
            ' The quote is doubled inside the SQL literal so that it matches the stored value U'2.
            Assert.Equal(3, CInt(db.Scalar("Select Count(*) From Document d, DocDetail dd Where d.DocumentID = dd.DocumentID AND d.DocumentUDDID = 'U''2'")))
            Assert.Equal(2, db.Count("Document"))
        End Using
    End Sub

    ''' <summary>
    ''' Redeem 5 has 1 of product 10 and 4 of product 11 with IsCreateVoucherCoupon = 1. Only the
    ''' first line counts, giving 2 of 101 and 0.5 of 102. The day form adds redeem 6's 1 of product
    ''' 11 to reach 3 of 101, and redeem 7, with status 9, stays out.
    ''' </summary>
    <Fact>
    Public Sub RedeemsAreSummedPerDayWithoutVoucherLines()
        Using db As New PosDatabase
            AddShop(db)
            db.Exec("Insert INTO RedeemPointOrderTransaction(TransactionID, ComputerID, ShopID, StockInvID, TransactionStatusID, RedeemDate) VALUES(5, 1, 1, 1, 2, " & SaleDay & "), (6, 1, 1, 1, 2, " & SaleDay & "), (7, 1, 1, 1, 9, " & SaleDay & "); " &
                    "Insert INTO RedeemPointOrderDetail(TransactionID, ComputerID, OrderDetailID, ProductID, Amount, IsCreateVoucherCoupon) VALUES" &
                    "(5, 1, 1, 10, 1, 0), (5, 1, 2, 11, 4, 1), (6, 1, 1, 11, 1, 0), (7, 1, 1, 11, 1, 0)")
            T.PrepareDataForCreateSaleDocumentForOneRedeemForDocument(db.DbUtil, db.Cnn, Properties(db), 5, 1, "RedeemPointOrderTransaction", "RedeemPointOrderDetail", 1, SaleDate)
            T.CreateSaleStockMaterialForDocument(db.DbUtil, db.Cnn, Nothing, "RedeemPointOrderTransaction", 60, 7, 1, True, TransferTime)
            Assert.Equal("101=2 102=0.5", DocumentLines(db, "d.DocumentTypeID = 60"))
            Assert.Equal(1, CInt(db.Scalar("Select AlreadyCalculateStock From RedeemPointOrderTransaction Where TransactionID = 5")))

            ' Only the lines are removed, so the amounts checked next come from the day run alone.
            db.Exec("Delete From DocDetail")
            T.PrepareDataForReCreateSaleMaterialStockDocumentFromRedeemForOneDayOneShopForDocument(db.DbUtil, db.Cnn, 1, 60, SaleDate, 1, "2")
            T.CreateSaleStockMaterialForDocument(db.DbUtil, db.Cnn, Nothing, "RedeemPointOrderTransaction", 60, 7, 1, True, TransferTime)
            Assert.Equal("101=3 102=0.5", DocumentLines(db, "d.DocumentTypeID = 60"))
        End Using
    End Sub

    ''' <summary>
    ''' Follows the link through its void columns instead of its sale columns. It adds the unit
    ''' price and the document type, as "line:material=amount@price/type".
    ''' </summary>
    Private Shared Function VoidLines(ByVal db As PosDatabase, ByVal transID As Integer) As String
        Dim lines As New List(Of String)
        For Each r As DataRow In db.Rows("Select l.OrderDetailID, dd.ProductID, dd.ProductAmount, dd.ProductPricePerUnit, d.DocumentTypeID From SaleVoidDocumentOrderDetailLink l, DocDetail dd, Document d " &
                                         "Where dd.DocumentID = l.VoidDocID AND dd.ShopID = l.VoidDocShopID AND dd.DocDetailID = l.VoidDocDetailID AND d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND " &
                                         "l.TransactionID = " & transID & " Order by l.OrderDetailID, dd.ProductID").Rows
            lines.Add(r(0) & ":" & r(1) & "=" & CDec(r(2)).ToString("0.##", Globalization.CultureInfo.InvariantCulture) & "@" & CDec(r(3)).ToString("0.##", Globalization.CultureInfo.InvariantCulture) & "/" & r(4))
        Next
        Return String.Join(" ", lines)
    End Function

    <Fact>
    Public Sub VoidedBillsLinkedSaleLinesAreCopiedIntoTheVoidDocument()
        Using db As New PosDatabase
            AddShop(db)
            AddReceipt(db)
            AddBill(db, 5)
            AddBill(db, 6)
            T.PrepareDataForReCreateSaleMaterialStockDocumentForOneDayOneShopForDocument(db.DbUtil, db.Cnn, 1, 2, SaleDate, 1, "2", "1")
            T.CreateSaleStockMaterialForDocument(db.DbUtil, db.Cnn, Nothing, "OrderTransaction", 2, 7, 1, False, TransferTime)
            ' Inside the caller's transaction, a rollback undoes the void.
            Using trans As MySqlTransaction = db.Cnn.BeginTransaction()
                ' The void copies the linked sale lines, so the sale documents from the create
                ' call above must already exist.
                T.CreateAmountAndPriceMaterialDocDetailFromVoid(db.DbUtil, db.Cnn, trans, 5, 1, 1, 1, "OrderTransaction", "OrderDetail", 2, 3, SaleDate, 7, 1, "2", "1", TransferTime)
                trans.Rollback()
            End Using
            Assert.Equal("", VoidLines(db, 5))
            T.CreateAmountAndPriceMaterialDocDetailFromVoid(db.DbUtil, db.Cnn, Nothing, 5, 1, 1, 1, "OrderTransaction", "OrderDetail", 2, 3, SaleDate, 7, 1, "2", "1", TransferTime)
            Assert.Equal("1:101=6@10/3 1:102=1.5@0/3 2:101=1@10/3", VoidLines(db, 5))
            ' Only the bill named in the call is voided.
            Assert.Equal("", VoidLines(db, 6))

            ' The day form voids every bill of the shop's day; bill 5's earlier void lines go first.
            T.CreateAmountAndPriceMaterialDocDetailFromVoid(db.DbUtil, db.Cnn, Nothing, 0, -1, -1, 1, 1, "", "OrderTransaction", "OrderDetail", 2, 3, SaleDate, 7, 1, "2", "1", TransferTime)
            ' Bill 5's lines are the same as before, not doubled. Had its earlier void lines
            ' stayed, the type 3 documents would hold 9 lines instead of 6.
            Assert.Equal("1:101=6@10/3 1:102=1.5@0/3 2:101=1@10/3", VoidLines(db, 5))
            Assert.Equal("1:101=6@10/3 1:102=1.5@0/3 2:101=1@10/3", VoidLines(db, 6))
            Assert.Equal(6, db.Count("DocDetail", "DocumentID IN (Select DocumentID From Document Where DocumentTypeID = 3)"))
        End Using
    End Sub

    ''' <summary>
    ''' Only documents 1 and 2 count for 101: (100 + 260) / (10 + 20) = 12 a unit, so lines of 2 and
    ''' 3 units get net prices 24 and 36. Document 2, dated the 31st, still counts. Document 3
    ''' differs only by type 5, whose CalculateStandardProfitLoss is 0; document 4 only by its
    ''' February date; document 5 only by status 1. Taking document 3 in would give 1260 / 40 =
    ''' 31.5.
    ''' </summary>
    <Fact>
    Public Sub MonthCostIsTheWeightedAverageOfTheMonthsMovements()
        Using db As New PosDatabase
            db.Exec("Insert INTO DocumentType(DocumentTypeID, ShopID, LangID, ComputerID, MovementInStock, CalculateStandardProfitLoss) VALUES(1, 1, 1, 0, 1, 1), (4, 1, 1, 0, -1, 1), (5, 1, 1, 0, 1, 0); " &
                    "Insert INTO Document(DocumentID, ShopID, ProductLevelID, DocumentTypeID, DocumentDate, DocumentStatus) VALUES" &
                    "(1, 1, 1, 1, '2026-03-02', 2), (2, 1, 1, 1, '2026-03-31', 2), (3, 1, 1, 5, '2026-03-05', 2), (4, 1, 1, 1, '2026-02-28', 2), (5, 1, 1, 1, '2026-03-05', 1), (6, 1, 1, 4, '2026-03-06', 2); " &
                    "Insert INTO DocDetail(DocumentID, ShopID, DocDetailID, ProductID, UnitSmallAmount, ProductNetPrice) VALUES" &
                    "(1, 1, 1, 101, 10, 100), (2, 1, 1, 101, 20, 260), (3, 1, 1, 101, 10, 900), (4, 1, 1, 101, 10, 900), (5, 1, 1, 101, 10, 900), " &
                    "(1, 1, 2, 102, 4, 40), (6, 1, 1, 102, 4, 60); " &
                    "Insert INTO Document(DocumentID, ShopID, ProductLevelID, DocumentTypeID, DocumentDate) VALUES(10, 1, 1, 2, '2026-03-17'); " &
                    "Insert INTO DocDetail(DocumentID, ShopID, DocDetailID, ProductID, UnitSmallAmount) VALUES(10, 1, 1, 101, 2), (10, 1, 2, 101, 3), (10, 1, 3, 102, 1), (10, 1, 4, 101, 1)")
            T.InsertProductPricePerUnitIntoMaterialDocument(db.DbUtil, db.Cnn, Nothing, 10, 1, "1, 2, 3", 1, "101, 102", SaleDate, False)
            Dim prices As DataTable = db.Rows("Select ProductPricePerUnit, ProductNetPrice From DocDetail Where DocumentID = 10 Order by DocDetailID")
            Assert.Equal({12D, 24D}, {CDec(prices.Rows(0)(0)), CDec(prices.Rows(0)(1))})
            Assert.Equal({12D, 36D}, {CDec(prices.Rows(1)(0)), CDec(prices.Rows(1)(1))})
            ' 4 units in and 4 units out net to zero units.
            Assert.Equal({0D, 0D}, {CDec(prices.Rows(2)(0)), CDec(prices.Rows(2)(1))})
            Assert.Equal(0D, CDec(prices.Rows(3)(0)))
        End Using
    End Sub

    ''' <summary>
    ''' The mobile form matches by UDDID, day and inventory; it clears lines but keeps headers and
    ''' gives them a new UpdateDate. The plain form matches by day, inventory and type, and removes
    ''' whole documents of any shop. The recalculation form matches by date range, inventory and
    ''' type list.
    ''' </summary>
    <Fact>
    Public Sub DeletesRemoveOnlyTheDocumentsTheyName()
        Using db As New PosDatabase
            db.Exec("Insert INTO Document(DocumentID, ShopID, ProductLevelID, DocumentTypeID, DocumentDate, DocumentUDDID, UpdateDate) VALUES" &
                    "(1, 1, 1, 20, '2026-03-17', 'U1', '2000-01-01'), (2, 1, 1, 21, '2026-03-17', 'U1', '2000-01-01'), (3, 1, 1, 20, '2026-03-18', 'U2', '2000-01-01'), " &
                    "(4, 2, 1, 20, '2026-03-17', 'U2', '2000-01-01'), (5, 1, 2, 20, '2026-03-17', 'U1', '2000-01-01')")
            For i As Integer = 1 To 5
                ' Each line takes its document's ShopID, so the joins on DocumentID and ShopID
                ' find it; document 4 belongs to shop 2.
                db.Exec("Insert INTO DocDetail(DocumentID, ShopID, DocDetailID) VALUES(" & i & ", " & db.Scalar("Select ShopID From Document Where DocumentID = " & i) & ", 1)")
            Next
            db.Exec("Insert INTO SaleDocumentFront(SaleDocumentID, SaleDocShopID, ProductLevelID, DocumentTypeID, DocumentDate) VALUES(1, 1, 1, 20, '2026-03-17'), (2, 1, 1, 37, '2026-03-17'), (3, 2, 1, 21, '2026-03-18'); " &
                    "Insert INTO SaleDocumentHistory SELECT * FROM SaleDocumentFront; " &
                    "Insert INTO SaleDocDetailFront(SaleDocumentID, SaleDocShopID, SaleDocDetailID) VALUES(1, 1, 1), (2, 1, 1), (3, 2, 1); " &
                    "Insert INTO SaleDocDetailHistory SELECT * FROM SaleDocDetailFront; " &
                    "Insert INTO MaxSaleDocumentDetailID(SaleDocumentID, SaleDocShopID, SaleDocDetailID) VALUES(1, 1, 1), (2, 1, 1), (3, 2, 1)")

            ' No match changes nothing.
            T.DeleteSaleMaterialDocument(db.DbUtil, db.Cnn, Nothing, SaleDate, 9, 20)
            T.DeleteSaleMaterialDocumentForCalculateStockFromMPOS(db.DbUtil, db.Cnn, "U9", SaleDay, 1)
            T.DeleteSaleMaterialDocumentForRecalculateSaleStock(db.DbUtil, db.Cnn, SaleDate, SaleDate, 9, "20, 21")
            ' After three calls that name inventory 9 or UDDID U9, the counts of documents, lines,
            ' front sale documents and history lines are unchanged.
            Assert.Equal({5, 5, 3, 3}, {db.Count("Document"), db.Count("DocDetail"), db.Count("SaleDocumentFront"), db.Count("SaleDocDetailHistory")})

            ' Documents of UDDID U1 on the day in inventory 1 lose their lines and keep their headers.
            T.DeleteSaleMaterialDocumentForCalculateStockFromMPOS(db.DbUtil, db.Cnn, "U1", SaleDay, 1)
            ' Documents 1 and 2 match U1, the day and inventory 1, although their types are 20 and
            ' 21. Document 5 is also U1 but has ProductLevelID 2, so it keeps its line.
            Assert.Equal("3,4,5", db.Scalar("Select Group_Concat(DocumentID Order by DocumentID) From DocDetail"))
            ' The two cleared headers get an UpdateDate later than the 2000 value they were
            ' inserted with.
            Assert.Equal(2, db.Count("Document", "UpdateDate > '2001-01-01'"))

            ' A day's type 20 documents of inventory 1 go whole: document 4 of shop 2 too.
            T.DeleteSaleMaterialDocument(db.DbUtil, db.Cnn, Nothing, SaleDate, 1, 20)
            ' Documents 1 and 4 are type 20 on the day in inventory 1. Document 2 is type 21,
            ' document 3 is on the next day and document 5 is in inventory 2.
            Assert.Equal("2,3,5", db.Scalar("Select Group_Concat(DocumentID Order by DocumentID) From Document"))
            Assert.Equal("3,5", db.Scalar("Select Group_Concat(DocumentID Order by DocumentID) From DocDetail"))

            ' A range of types clears document lines and whole sale documents, front and history.
            T.DeleteSaleMaterialDocumentForRecalculateSaleStock(db.DbUtil, db.Cnn, SaleDate, SaleDate.AddDays(1), 1, "20, 21")
            ' Document 3, type 20 on the range's second day, loses its line but keeps its header,
            ' like document 2. Document 5, in inventory 2, keeps its line.
            Assert.Equal("5", db.Scalar("Select Group_Concat(DocumentID) From DocDetail"))
            Assert.Equal(3, db.Count("Document"))
            For Each table As String In {"SaleDocumentFront", "SaleDocDetailFront", "SaleDocumentHistory", "SaleDocDetailHistory", "MaxSaleDocumentDetailID"}
                ' Sale documents 1 (type 20) and 3 (type 21, shop 2, next day) go from all five
                ' tables. Document 2 survives because type 37 is outside the list.
                Assert.Equal("2", db.Scalar("Select Group_Concat(SaleDocumentID) From " & table))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ClearingABillsLinksRemovesItsSaleAndVoidLinesPerDocument()
        Using db As New PosDatabase
            db.Exec("Insert INTO SaleVoidDocumentOrderDetailLink(TransactionID, ComputerID, OrderDetailID, SaleDocID, SaleDocShopID, SaleDocDetailID, VoidDocID, VoidDocShopID, VoidDocDetailID) VALUES" &
                    "(5, 1, 1, 10, 1, 1, 30, 1, 1), (5, 1, 2, 10, 1, 3, 0, 0, 0), (5, 1, 3, 12, 1, 2, 31, 1, 4), (6, 1, 1, 10, 1, 2, 30, 1, 2)")
            For Each doc As Integer In {10, 12, 30, 31}
                For line As Integer = 1 To 4
                    db.Exec("Insert INTO DocDetail(DocumentID, ShopID, DocDetailID) VALUES(" & doc & ", 1, " & line & "); " &
                            "Insert INTO SaleDocDetailFront(SaleDocumentID, SaleDocShopID, SaleDocDetailID) VALUES(" & doc & ", 1, " & line & ")")
                Next
            Next
            T.ClearExistSaleVoidOrderDetailLinkForThisTransaction(db.DbUtil, db.Cnn, Nothing, 5, 1, True)
            For Each table As String In {"DocDetail", "SaleDocDetailFront"}
                ' Builds "document/line" keys from either table's column names. Ordering by the
                ' first column lets both tables be compared with one expected string.
                Dim idColumns As String = If(table = "DocDetail", "DocumentID, '/', DocDetailID", "SaleDocumentID, '/', SaleDocDetailID")
                Assert.Equal("10/2,10/4,12/1,12/3,12/4,30/2,30/3,30/4,31/1,31/2,31/3", db.Scalar("Select Group_Concat(Concat(" & idColumns & ") Order by 1) From " & table))
            Next
            Assert.Equal(0, db.Count("SaleVoidDocumentOrderDetailLink", "TransactionID = 5"))
            ' Bill 5's three links are deleted and bill 6's one link remains.
            Assert.Equal(1, db.Count("SaleVoidDocumentOrderDetailLink"))

            ' Without the flag only the document lines go.
            T.ClearExistSaleVoidOrderDetailLinkForThisTransaction(db.DbUtil, db.Cnn, Nothing, 6, 1, False)
            Assert.Equal(0, db.Count("DocDetail", "DocumentID IN (10, 30) AND DocDetailID = 2"))
            Assert.Equal(2, db.Count("SaleDocDetailFront", "SaleDocumentID IN (10, 30) AND SaleDocDetailID = 2"))
        End Using
    End Sub

    <Fact>
    Public Sub WorkTablesAreReKeyedOrDropped()
        Using db As New PosDatabase
            AddShop(db)
            AddBill(db, 5)
            AddBill(db, 6)
            T.PrepareDataForReCreateSaleMaterialStockDocumentForOneDayOneShopForDocument(db.DbUtil, db.Cnn, 1, 2, SaleDate, 1, "2", "1")
            T.ChangeTransactionIDComputerIDInCreateStockTempTable(db.DbUtil, db.Cnn, 5, 1, 15, 2, 1, False)
            Assert.Equal("15/2,15/2,6/1,6/1", db.Scalar("Select Group_Concat(Concat(TransactionID, '/', ComputerID) Order by 1) From SelectOrderDetailTemp1"))
            Assert.Equal(3, db.Count("MaterialUseInSale1", "TransactionID = 15 AND ComputerID = 2"))
            Assert.Equal(3, db.Count("MaterialUseInSale1", "TransactionID = 6"))

            ' Summed per day, MaterialUseInSale has no bill keys to change.
            T.PrepareDataForCreateSaleDocumentForNotCalculateStockForDocument(db.DbUtil, db.Cnn, "OrderTransaction", "OrderDetail", 2, 1, "2", "1", SaleDate, 1, True)
            ' With the flag True, bill 6's 2 order lines in SelectOrderDetailTemp1 still become
            ' 16/2.
            T.ChangeTransactionIDComputerIDInCreateStockTempTable(db.DbUtil, db.Cnn, 6, 1, 16, 2, 1, True)
            Assert.Equal(2, db.Count("SelectOrderDetailTemp1", "TransactionID = 16"))

            ' One work table is dropped first, and the drop call still removes the other two, so
            ' it copes with a table that is already gone.
            db.Exec("Drop Table ProductTempForValidSaleMode1")
            T.DropSaleDocumentTempTable(db.DbUtil, db.Cnn, 1)
            For Each table As String In {"ProductTempForValidSaleMode1", "MaterialUseInSale1", "SelectOrderDetailTemp1"}
                Assert.False(T.IsTableExist(db.DbUtil, db.Cnn, table))
            Next
        End Using
    End Sub

End Class
