Imports T = TransferTransAndGenSaleDoc.POSTransferTransactionAndGenerateSaleDocument

''' <summary>
''' Sale documents from sales and voids, shop summaries and the move to history.
''' </summary>
Public Class SaleDocumentTests

    ''' <summary>
    ''' Each sale-document line of a document type as "bill:order line:material=amount@price",
    ''' checking that its Document line has the same id, material and amount.
    ''' </summary>
    Private Shared Function SaleLines(ByVal db As PosDatabase, ByVal docTypeID As Integer, Optional ByVal docDate As String = SaleDay) As String
        Dim lines As New List(Of String)
        ' A sale line is kept only when DocDetail has a line with the same document, shop, detail
        ' id, product and amount. A sale line whose Document copy differs simply drops out of the
        ' string, so the expected text stops matching.
        For Each r As DataRow In db.Rows("Select sd.TransactionID, sd.OrderDetailID, sd.MaterialID, sd.UseSmallAmount, sd.MaterialPricePerUnit From SaleDocumentFront s, SaleDocDetailFront sd, DocDetail dd " &
                                         "Where s.SaleDocumentID = sd.SaleDocumentID AND s.SaleDocShopID = sd.SaleDocShopID AND dd.DocumentID = sd.SaleDocumentID AND dd.ShopID = sd.SaleDocShopID AND " &
                                         "dd.DocDetailID = sd.SaleDocDetailID AND dd.ProductID = sd.MaterialID AND dd.ProductAmount = sd.UseSmallAmount AND " &
                                         "s.DocumentTypeID = " & docTypeID & " AND s.DocumentDate = " & docDate & " Order by 1, 2, 3").Rows
            lines.Add(r(0) & ":" & r(1) & ":" & r(2) & "=" & Format(r(3)) & "@" & Format(r(4)))
        Next
        Return String.Join(" ", lines)
    End Function

    Private Shared Function Format(ByVal value As Object) As String
        ' 0.## rounds to at most two decimals and drops trailing zeros, so 6.0000 becomes 6 and
        ' 11.20 becomes 11.2. The invariant culture keeps the dot as separator whatever the
        ' machine's locale.
        Return CDec(value).ToString("0.##", Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Sub AddOtherReceiptType(ByVal db As PosDatabase)
        ' Maps pay type 1 to sale type 50 and void type 51, the types under which the
        ' other-receipt bills below are filed.
        db.Exec("Insert INTO PaymentTypeMaterialDocument(PayTypeID, SaleDocumentTypeID, VoidDocumentTypeID) VALUES(1, 50, 51)")
    End Sub

    <Fact>
    Public Sub SalesGoIntoTheDocumentTypeOfTheirReceiptType()
        Using db As New PosDatabase
            AddShop(db)
            AddReceipt(db)
            AddOtherReceiptType(db)
            AddBill(db, 5, docType:=8)
            AddBill(db, 6, docType:=37)
            AddBill(db, 7, docType:=50, statusID:=11)
            T.PrepareDataForReCreateSaleMaterialStockDocumentForOneDayOneShopForSaleDocument(db.DbUtil, db.Cnn, 1, SaleDate, 1)
            ' Group_Concat sorts the status/type/bill strings as text, so 11/50/7 comes before
            ' 2/37/6. One entry per bill shows that every bill reached MaterialUseInSale1 with its
            ' own status and receipt type.
            Assert.Equal("11/50/7,2/37/6,2/8/5", db.Scalar("Select Group_Concat(Distinct Concat(TransactionStatusID, '/', ReceiptDocType, '/', TransactionID) Order by 1) From MaterialUseInSale1"))

            T.CreateSaleStockMaterialForSaleDocument(db.DbUtil, db.Cnn, Nothing, "OrderTransaction", 7, 1, TransferTime, True, False)

            ' The receipt of document type 8 lands in sale document type 20 at price 0, while type
            ' 37 keeps a document type of its own.
            Assert.Equal("5:1:101=6@0 5:1:102=1.5@0 5:2:101=1@0", SaleLines(db, 20))
            ' Other receipts are linked and priced at the month's cost.
            Assert.Equal("7:1:101=6@10 7:1:102=1.5@0 7:2:101=1@10", SaleLines(db, 50))
            ' Only the other-receipt bill gets link rows, one per sale line: three for bill 7 and
            ' none for bill 5.
            Assert.Equal(3, db.Count("SaleVoidDocumentOrderDetailLink", "TransactionID = 7"))
            Assert.Equal(0, db.Count("SaleVoidDocumentOrderDetailLink", "TransactionID = 5"))
            ' MaxSaleDocumentDetailID records 3, the highest detail id of the three-line type-20
            ' document.
            Assert.Equal(3, CInt(db.Scalar("Select SaleDocDetailID From MaxSaleDocumentDetailID m, SaleDocumentFront s Where m.SaleDocumentID = s.SaleDocumentID AND s.DocumentTypeID = 20")))
            Assert.Equal("6:1:101=6@0 6:1:102=1.5@0 6:2:101=1@0", SaleLines(db, 37))
            Assert.Equal(3, db.Count("OrderTransaction", "AlreadyCalculateStock = 1"))

            ' The day's bills not yet calculated, of every shop.
            AddBill(db, 9, docType:=8)
            ' Bill 9 sits alone in shop 2 and is the only bill not yet flagged as calculated.
            db.Exec("Update OrderTransaction Set ShopID = 2 Where TransactionID = 9")
            T.PrepareDataForCreateSaleDocumentForNotCalculateStockForSaleDocument(db.DbUtil, db.Cnn, "OrderTransaction", "OrderDetail", 1, SaleDate, 1)
            ' With Property emptied, the overload without the leading 0 argument returns 0, yet
            ' the overload with it still writes bill 9's lines.
            db.Exec("Delete From Property")
            Assert.Equal(0, T.CreateSaleStockMaterialForSaleDocument(db.DbUtil, db.Cnn, Nothing, "OrderTransaction", 7, 1, TransferTime, True, False))
            T.CreateSaleStockMaterialForSaleDocument(db.DbUtil, db.Cnn, Nothing, 0, "OrderTransaction", 7, 1, TransferTime, True, False)
            Assert.Equal("5:1:101=6@0 5:1:102=1.5@0 5:2:101=1@0 9:1:101=6@0 9:1:102=1.5@0 9:2:101=1@0", SaleLines(db, 20))
            ' Four flagged bills: the three from the first pass plus bill 9. Bill 5's lines appear
            ' only once in the type-20 string above.
            Assert.Equal(4, db.Count("OrderTransaction", "AlreadyCalculateStock = 1"))
        End Using
    End Sub

    <Fact>
    Public Sub DayCallsTakeEachLinesSaleMode()
        Using db As New PosDatabase
            AddShop(db)
            AddBill(db, 5, docType:=8, saleMode:=2)
            db.Exec("Insert INTO ProductComponent(PGroupID, ProductID, SaleMode, MaterialID, MaterialAmount) VALUES(2, 11, 2, 101, 1), (2, 11, 2, 102, 5); " &
                    "Insert INTO OrderDetail(TransactionID, ComputerID, OrderDetailID, ProductID, ProductSetType, Amount, SaleMode) VALUES(5, 1, 3, 20, 1, 2, 1)")
            T.PrepareDataForReCreateSaleMaterialStockDocumentForOneDayOneShopForSaleDocument(db.DbUtil, db.Cnn, 1, SaleDate, 1)
            Assert.Equal(5D, CDec(db.Scalar("Select UseAmount From MaterialUseInSale1 Where OrderDetailID = 2 AND MaterialID = 102")))
            ' Two of set 20 in sale mode 1: products 10 and 11 under sale mode 1.
            Assert.Equal("101=6.0000,102=1.0000", db.Scalar("Select Group_Concat(Concat(MaterialID, '=', UseAmount) Order by MaterialID) From MaterialUseInSale1 Where OrderDetailID = 3"))
            T.PrepareDataForCreateSaleDocumentForNotCalculateStockForSaleDocument(db.DbUtil, db.Cnn, "OrderTransaction", "OrderDetail", 1, SaleDate, 1)
            ' The day call for bills not yet calculated gives the same 5, so both prepare routes
            ' pick components by sale mode alike.
            Assert.Equal(5D, CDec(db.Scalar("Select UseAmount From MaterialUseInSale1 Where OrderDetailID = 2 AND MaterialID = 102")))
        End Using
    End Sub

    <Fact>
    Public Sub VoidsGoIntoTheirTypeOnTheBusinessDayOfTheVoid()
        Using db As New PosDatabase
            AddShop(db)
            ' Shop hours run from 10:00 to 02:00 of the next day, so a business day crosses
            ' midnight.
            db.Exec("Update ProductLevel Set OpenHour = '2000-01-01 10:00:00', CloseHour = '2000-01-01 02:00:00'")
            AddBill(db, 5, docType:=8, statusID:=8)
            AddBill(db, 6, docType:=37, statusID:=8)
            AddBill(db, 7, docType:=8, statusID:=8)
            ' Every bill is voided at 01:30 on the 18th except bill 7, which is voided at 11:00.
            ' Bill 6 moves to shop 2, and every order line gets status 4.
            db.Exec("Update OrderTransaction Set VoidTime = '2026-03-18 01:30:00'; Update OrderTransaction Set ShopID = 2 Where TransactionID = 6; " &
                    "Update OrderTransaction Set VoidTime = '2026-03-18 11:00:00' Where TransactionID = 7; Update OrderDetail Set OrderStatusID = 4")

            T.PrepareDataForCreateSaleDocumentForOneTransactionForSaleDocument(db.DbUtil, db.Cnn, Properties(db), 5, 1, "OrderTransaction", "OrderDetail", 1, False)
            ' With the last two flags set to False and True, the prepared lines go into void type
            ' 21 rather than sale type 20.
            T.CreateSaleStockMaterialForSaleDocument(db.DbUtil, db.Cnn, Nothing, 0, "OrderTransaction", 7, 1, TransferTime, False, True)
            ' A void at 01:30 in a shop open from 10:00 to 02:00 belongs to the day before.
            Assert.Equal("5:1:101=6@0 5:1:102=1.5@0 5:2:101=1@0", SaleLines(db, 21, "'2026-03-17'"))

            ' Shop 2 has no hours: 08:00 to 22:00, so the void keeps its date; only line 2 is listed.
            T.PrepareDataForCreateSaleDocumentForOneTransactionForSaleDocument(db.DbUtil, db.Cnn, Properties(db), 6, 1, "OrderTransaction", "OrderDetail", "2", 1, False)
            T.CreateSaleStockMaterialForSaleDocument(db.DbUtil, db.Cnn, Nothing, 0, "OrderTransaction", 7, 1, TransferTime, False, True)
            ' Bill 6, a type-37 receipt, is voided into document type 43, dated the 18th.
            Assert.Equal("6:2:101=1@0", SaleLines(db, 43, "'2026-03-18'"))

            T.PrepareDataForCreateSaleDocumentForOneTransactionForSaleDocument(db.DbUtil, db.Cnn, Properties(db), 7, 1, "OrderTransaction", "OrderDetail", 1, False)
            T.CreateSaleStockMaterialForSaleDocument(db.DbUtil, db.Cnn, Nothing, 0, "OrderTransaction", 7, 1, TransferTime, False, True)
            ' At 11:00 the shop is already open, so bill 7's void stays on the 18th.
            Assert.Equal("7:1:101=6@0 7:1:102=1.5@0 7:2:101=1@0", SaleLines(db, 21, "'2026-03-18'"))
            ' Each of the three voided bills is flagged once it is written.
            Assert.Equal(3, db.Count("OrderTransaction", "AlreadyCalculateStock = 1"))
        End Using
    End Sub

    <Fact>
    Public Sub VoidingANormalReceiptWritesItsVoidDocument()
        Using db As New PosDatabase
            AddShop(db)
            AddBill(db, 5, docType:=8)
            T.PrepareDataForCreateSaleDocumentForOneTransactionForSaleDocument(db.DbUtil, db.Cnn, Properties(db), 5, 1, "OrderTransaction", "OrderDetail", 1, False)
            ' The sale is written first, into type 20 on the sale day.
            T.CreateSaleStockMaterialForSaleDocument(db.DbUtil, db.Cnn, Nothing, 0, "OrderTransaction", 7, 1, TransferTime, True, False)

            T.CreateVoidStockDocumentNormalReceiptForSaleDocument(db.DbUtil, db.Cnn, Nothing, 5, 1, "OrderTransaction", 7, 1, "'2026-03-17 21:00:00'")
            ' The void call refills MaterialUseInSale1 with transaction status 8 and order status
            ' 4 on every row.
            Assert.Equal("8/4", db.Scalar("Select Group_Concat(Distinct Concat(TransactionStatusID, '/', OrderStatusID)) From MaterialUseInSale1"))
            Assert.Equal("5:1:101=6@0 5:1:102=1.5@0 5:2:101=1@0", SaleLines(db, 21))
            ' The void document mirrors the sale document line for line, amounts and prices
            ' included.
            Assert.Equal(SaleLines(db, 20), SaleLines(db, 21))

            ' Without a Property row nothing more is written.
            db.Exec("Delete From Property")
            T.CreateVoidStockDocumentNormalReceiptForSaleDocument(db.DbUtil, db.Cnn, Nothing, 5, 1, "OrderTransaction", 7, 1, "'2026-03-18 21:00:00'")
            ' String.Join of no lines gives an empty string, so this shows that no type-21 line
            ' was dated the 18th.
            Assert.Equal("", SaleLines(db, 21, "'2026-03-18'"))
        End Using
    End Sub

    <Fact>
    Public Sub VoidingAnOtherReceiptCopiesItsLinkedSaleLines()
        Using db As New PosDatabase
            AddShop(db)
            AddReceipt(db)
            AddOtherReceiptType(db)
            AddBill(db, 7, docType:=50, statusID:=11)
            ' Bill 8 is sold alongside bill 7 but is never voided.
            AddBill(db, 8, docType:=50, statusID:=11)
            T.PrepareDataForReCreateSaleMaterialStockDocumentForOneDayOneShopForSaleDocument(db.DbUtil, db.Cnn, 1, SaleDate, 1)
            T.CreateSaleStockMaterialForSaleDocument(db.DbUtil, db.Cnn, Nothing, 0, "OrderTransaction", 7, 1, TransferTime, True, False)

            ' The void is dated the day after the sale.
            T.CreateVoidAmountAndPriceForStockDocumentOtherReceiptForSaleDocument(db.DbUtil, db.Cnn, Nothing, 7, 1, SaleDate.AddDays(1), 7, 1, TransferTime)
            ' The type-51 void copies each linked sale line with its amount and its price of 10 or
            ' 0.
            Assert.Equal("7:1:101=6@10 7:1:102=1.5@0 7:2:101=1@10", SaleLines(db, 51, "'2026-03-18'"))
            Assert.Equal(3, CInt(db.Scalar("Select Count(*) From SaleVoidDocumentOrderDetailLink l, SaleDocumentFront s Where l.VoidDocID = s.SaleDocumentID AND s.DocumentTypeID = 51 AND l.TransactionID = 7")))
            ' Bill 8's link rows keep VoidDocID 0, because only bill 7 was voided.
            Assert.Equal(0, db.Count("SaleVoidDocumentOrderDetailLink", "TransactionID = 8 AND VoidDocID <> 0"))

            ' Voiding again replaces the earlier void lines; each link points at its own sale line's copy.
            T.CreateVoidAmountAndPriceForStockDocumentOtherReceiptForSaleDocument(db.DbUtil, db.Cnn, Nothing, 0, 7, 1, SaleDate.AddDays(1), 7, 1, TransferTime)
            Assert.Equal("7:1:101=6@10 7:1:102=1.5@0 7:2:101=1@10", SaleLines(db, 51, "'2026-03-18'"))
            ' Each link is joined to both its sale line and its void DocDetail line, and the two
            ' must share a product. This yields three rows, one per sale line.
            Assert.Equal(3, CInt(db.Scalar("Select Count(*) From SaleVoidDocumentOrderDetailLink l, DocDetail s, DocDetail v Where l.TransactionID = 7 AND " &
                                           "s.DocumentID = l.SaleDocID AND s.ShopID = l.SaleDocShopID AND s.DocDetailID = l.SaleDocDetailID AND " &
                                           "v.DocumentID = l.VoidDocID AND v.ShopID = l.VoidDocShopID AND v.DocDetailID = l.VoidDocDetailID AND v.ProductID = s.ProductID")))
        End Using
    End Sub

    ''' <summary>
    ''' Front documents 1, 2 and 5 are type 20 on the 17th: 1 from computer 1, 2 from computer 2,
    ''' and 5 of product level 2. Document 3 is type 21 on the 18th, and document 4 is type 20 on
    ''' the 16th. History document 6 adds material 103 on the 17th. Document 1 with its DocDetail
    ''' and MaxSaleDocumentDetailID rows is removed by the summary run.
    ''' </summary>
    Private Shared Sub AddComputerSaleDocuments(ByVal db As PosDatabase)
        db.Exec("Insert INTO SaleDocumentFront(SaleDocumentID, SaleDocShopID, ProductLevelID, DocumentTypeID, DocumentDate, SaleFromComputerID) VALUES" &
                "(1, 1, 1, 20, '2026-03-17', 1), (2, 1, 1, 20, '2026-03-17', 2), (3, 1, 1, 21, '2026-03-18', 1), (4, 1, 1, 20, '2026-03-16', 1), (5, 1, 2, 20, '2026-03-17', 1); " &
                "Insert INTO SaleDocDetailFront(SaleDocumentID, SaleDocShopID, SaleDocDetailID, MaterialID, UseSmallAmount, UnitName, UnitID, MaterialNetPrice) VALUES" &
                "(1, 1, 1, 101, 2, 'g', 1, 20), (2, 1, 1, 101, 3, 'g', 1, 36), (2, 1, 2, 102, 0, 'g', 1, 5), (3, 1, 1, 101, 4, 'g', 1, 8), (4, 1, 1, 101, 1, 'g', 1, 1), (5, 1, 1, 101, 9, 'g', 1, 9); " &
                "Insert INTO SaleDocumentHistory(SaleDocumentID, SaleDocShopID, ProductLevelID, DocumentTypeID, DocumentDate, SaleFromComputerID) VALUES(6, 1, 1, 20, '2026-03-17', 3); " &
                "Insert INTO SaleDocDetailHistory(SaleDocumentID, SaleDocShopID, SaleDocDetailID, MaterialID, UseSmallAmount, UnitName, UnitID, MaterialNetPrice) VALUES(6, 1, 1, 103, 4, 'g', 1, 10); " &
                "Insert INTO Document(DocumentID, ShopID, ProductLevelID, DocumentTypeID, DocumentDate) VALUES(1, 1, 1, 20, '2026-03-17'); " &
                "Insert INTO DocDetail(DocumentID, ShopID, DocDetailID, ProductID) VALUES(1, 1, 1, 101); " &
                "Insert INTO MaxSaleDocumentDetailID(SaleDocumentID, SaleDocShopID, SaleDocDetailID) VALUES(1, 1, 1)")
    End Sub

    Private Shared Function SummaryLines(ByVal db As PosDatabase, ByVal docTypeID As Integer, ByVal docDate As String) As String
        Dim lines As New List(Of String)
        ' Reads only documents with FromInvID = -1, as the summary writes them. Each entry is
        ' detail:product=amount@unit price=net price.
        For Each r As DataRow In db.Rows("Select dd.DocDetailID, dd.ProductID, dd.ProductAmount, dd.ProductPricePerUnit, dd.ProductNetPrice From Document d, DocDetail dd Where d.DocumentID = dd.DocumentID AND " &
                                         "d.ShopID = dd.ShopID AND d.DocumentTypeID = " & docTypeID & " AND d.DocumentDate = " & docDate & " AND d.FromInvID = -1 Order by dd.DocDetailID").Rows
            lines.Add(r(0) & ":" & r(1) & "=" & Format(r(2)) & "@" & Format(r(3)) & "=" & Format(r(4)))
        Next
        Return String.Join(" ", lines)
    End Function

    <Fact>
    Public Sub SummaryCombinesEveryComputersDocumentsOfEachDayOfARange()
        Using db As New PosDatabase
            AddComputerSaleDocuments(db)
            ' Inside the caller's transaction, a rollback undoes the whole run.
            Using trans As MySqlTransaction = db.Cnn.BeginTransaction()
                T.GenerateSummarySaleDocumentFromBetweenDate(db.DbUtil, db.Cnn, trans, 0, 1, SaleDate.AddDays(1), SaleDate, 7, 1, TransferTime)
                trans.Rollback()
            End Using
            ' Nothing remains after the rollback, not even the log row, so every write of the run
            ' went through the caller's transaction.
            Assert.Equal("", SummaryLines(db, 20, "'2026-03-17'"))
            Assert.Equal(0, db.Count("SaleDocumentSummaryLog"))

            T.GenerateSummarySaleDocumentFromBetweenDate(db.DbUtil, db.Cnn, Nothing, 0, 1, SaleDate.AddDays(1), SaleDate, 7, 1, TransferTime)

            ' Material 101 adds documents 1 and 2 from both computers: 2 + 3 = 5 units, 20 + 36 =
            ' 56 net, 56 / 5 = 11.2 a unit. Document 5, of product level 2, adds nothing. Material
            ' 102 has amount 0, so its unit price is 0 and no division happens. Material 103 comes
            ' from history alone: 10 / 4 = 2.5.
            Assert.Equal("1:101=5@11.2=56 2:102=0@0=5 3:103=4@2.5=10", SummaryLines(db, 20, "'2026-03-17'"))
            ' Type 21 on the 18th holds only document 3: 4 units, net 8, unit price 2.
            Assert.Equal("1:101=4@2=8", SummaryLines(db, 21, "'2026-03-18'"))
            ' The 16th lies before the range, so document 4 gets no summary.
            Assert.Equal("", SummaryLines(db, 20, "'2026-03-16'"))
            ' The old DocDetail line of Document 1 and every MaxSaleDocumentDetailID row are gone
            ' after the run.
            Assert.Equal(0, db.Count("DocDetail", "DocumentID = 1"))
            Assert.Equal(0, db.Count("MaxSaleDocumentDetailID"))
            Dim log As DataRow = Row(db, "Select * From SaleDocumentSummaryLog")
            ' Flag 0 marks a between-dates run. The log stores the 17th as start and the 18th as
            ' end.
            Assert.Equal({1, 0}, {CInt(log("LogID")), CInt(log("IsFromLastSaleDate"))})
            Assert.Equal({SaleDate, SaleDate.AddDays(1)}, {CDate(log("StartDocumentDate")), CDate(log("EndDocumentDate"))})
        End Using
    End Sub

    <Fact>
    Public Sub SummaryAddsAMaterialsFrontAndHistoryAmounts()
        Using db As New PosDatabase
            AddComputerSaleDocuments(db)
            db.Exec("Insert INTO SaleDocDetailFront(SaleDocumentID, SaleDocShopID, SaleDocDetailID, MaterialID, UseSmallAmount, UnitName, UnitID, MaterialNetPrice) VALUES(1, 1, 2, 103, 4, 'g', 1, 10)")
            T.GenerateSummarySaleDocumentFromBetweenDate(db.DbUtil, db.Cnn, Nothing, 0, 1, SaleDate.AddDays(1), SaleDate, 7, 1, TransferTime)
            ' Material 103 now has 4 from front document 1 and 4 from history document 6: 8 units,
            ' 10 + 10 = 20 net, 2.5 a unit.
            Assert.Equal("1:101=5@11.2=56 2:102=0@0=5 3:103=8@2.5=20", SummaryLines(db, 20, "'2026-03-17'"))
        End Using
    End Sub

    <Fact>
    Public Sub SummaryFromTheLastSaleDateStartsAtTheLastRunsBusinessDay()
        Using db As New PosDatabase
            AddShop(db)
            db.Exec("Update ProductLevel Set OpenHour = '2000-01-01 10:00:00', CloseHour = '2000-01-01 02:00:00'")
            AddComputerSaleDocuments(db)
            ' Without a logged run it starts at the earliest front document.
            T.GenerateSummarySaleDocumentFromLastSaleDate(db.DbUtil, db.Cnn, Nothing, 0, 1, 7, 1, "'2026-03-18 01:00:00'")
            ' The earliest front document is document 4 on the 16th: 1 unit of material 101, net
            ' 1.
            Assert.Equal("1:101=1@1=1", SummaryLines(db, 20, "'2026-03-16'"))
            Dim log As DataRow = Row(db, "Select * From SaleDocumentSummaryLog")
            Assert.Equal({1, 1}, {CInt(log("LogID")), CInt(log("IsFromLastSaleDate"))})
            ' Flag 1 marks a run from the last sale date. Its range runs from the 16th to the
            ' 18th.
            Assert.Equal({SaleDate.AddDays(-1), SaleDate.AddDays(1)}, {CDate(log("StartDocumentDate")), CDate(log("EndDocumentDate"))})

            ' The logged run at 01:00 on the 18th belongs to the 17th, so the 16th is left alone.
            db.Exec("Delete From DocDetail Where DocumentID IN (Select DocumentID From Document Where FromInvID = -1)")
            T.GenerateSummarySaleDocumentFromLastSaleDate(db.DbUtil, db.Cnn, Nothing, 0, 1, 7, 1, "'2026-03-19 12:00:00'")
            Assert.Equal("", SummaryLines(db, 20, "'2026-03-16'"))
            Assert.Equal("1:101=5@11.2=56 2:102=0@0=5 3:103=4@2.5=10", SummaryLines(db, 20, "'2026-03-17'"))
            log = Row(db, "Select * From SaleDocumentSummaryLog Where LogID = 2")
            ' The second log row starts on the 17th, the business day of the first run, and ends
            ' on the 18th.
            Assert.Equal({SaleDate, SaleDate.AddDays(1)}, {CDate(log("StartDocumentDate")), CDate(log("EndDocumentDate"))})
        End Using
    End Sub

    <Fact>
    Public Sub SaleDocumentsUpToTheDayMoveToHistory()
        ' Each lock mode runs on a fresh database and must give the same result.
        For Each lockTable As Boolean In {False, True}
            Using db As New PosDatabase
                AddComputerSaleDocuments(db)
                ' History already holds a stale document 1 of type 99 with a material-999 line.
                db.Exec("Insert INTO SaleDocumentHistory(SaleDocumentID, SaleDocShopID, DocumentTypeID, DocumentDate) VALUES(1, 1, 99, '2026-03-01'); " &
                        "Insert INTO SaleDocDetailHistory(SaleDocumentID, SaleDocShopID, SaleDocDetailID, MaterialID) VALUES(1, 1, 7, 999)")
                Assert.True(T.TransferSaleDocumentFromFrontToRealTable(db.DbUtil, db.Cnn, SaleDate, TransferTime, lockTable))

                ' Only document 3, dated after the 17th, stays in front. Every document up to the
                ' 17th moves, whatever its computer or product level.
                Assert.Equal("3", db.Scalar("Select Group_Concat(SaleDocumentID) From SaleDocumentFront"))
                Assert.Equal("3", db.Scalar("Select Group_Concat(SaleDocumentID) From SaleDocDetailFront"))
                Assert.Equal("1,2,4,5,6", db.Scalar("Select Group_Concat(SaleDocumentID Order by 1) From SaleDocumentHistory"))
                ' Document 1 in history now has type 20 and only material 101, so history rows
                ' with the same key are replaced, not kept beside the new ones.
                Assert.Equal(20, CInt(db.Scalar("Select DocumentTypeID From SaleDocumentHistory Where SaleDocumentID = 1")))
                Assert.Equal("1/101,2/101,2/102,4/101,5/101,6/103", db.Scalar("Select Group_Concat(Concat(SaleDocumentID, '/', MaterialID) Order by 1) From SaleDocDetailHistory"))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub FailedMoveToHistoryRollsBackAndIsLogged()
        Using db As New PosDatabase
            AddComputerSaleDocuments(db)
            ' Dropping UnitName from the history detail table makes the copy of detail lines fail.
            db.Exec("Alter Table SaleDocDetailHistory Drop Column UnitName")
            Assert.False(T.TransferSaleDocumentFromFrontToRealTable(db.DbUtil, db.Cnn, SaleDate, TransferTime, False))
            ' All five front documents remain and history still holds only document 6, so the
            ' header copy was undone too.
            Assert.Equal(5, db.Count("SaleDocumentFront"))
            Assert.Equal(1, db.Count("SaleDocumentHistory"))
            ' One ErrorLog row names the failing step and gives the date as 17 03 2026, in dd MM
            ' yyyy form.
            Assert.Equal(1, db.Count("ErrorLog", "ErrorDetail LIKE 'Error At Transfer Data From SaleDocDetailFront To History.%For TransferSaleDocument Before 17 03 2026.'"))
        End Using
    End Sub

End Class
