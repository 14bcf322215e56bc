' Turns sales, voids and redeems into stock material document details, and clears sale documents
' so stock can be recalculated. The void builder copies each transaction's key and stock fields
' into a work table named with the posComID suffix. It retrieves one sale document per stock
' inventory and close computer pair, and copies detail rows from the documents the void links
' already point to. The Prepare functions run two steps in a fixed order: first fill the
' per-computer order detail work table, then generate material use from it, with both steps keyed
' by posComID. The delete function walks rows sorted by shop and issues one batch of statements
' per shop.
Imports POSMySQL.POSControl
Imports pRoMiSeProgramProperty
Imports pRoMiSeProgramProperty.ProgramPropertyFunction
Imports pRoMiSeUtil.pRoMiSeUtil

Imports MySql.Data.MySqlClient


Partial Public Class POSTransferTransactionAndGenerateSaleDocument

    ''' <summary>
    ''' Writes new document detail rows for voided transactions and repoints their void links to
    ''' those rows. All SQL runs on objCnn inside objTrans, so the caller decides whether the work
    ''' is committed. It works either on one transaction (transID, comID) or, when both are -1, on
    ''' every matching transaction of a shop on saleDate.
    ''' </summary>
    Public Shared Function CreateAmountAndPriceMaterialDocDetailFromVoid(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal headOrBranch As Integer, _
                                                                         ByVal transID As Integer, ByVal comID As Integer, ByVal saleFromProductLevelID As Integer, ByVal materialToInventoryID As Integer, ByVal transactionUDDID As String, _
                                                                         ByVal transactionTableName As String, ByVal orderDetailTableName As String, ByVal receiptHeaderID As Integer, _
                                                                         ByVal materialDocTypeID As Integer, ByVal saleDate As Date, ByVal staffID As Integer, ByVal posComID As Integer, _
                                                                         ByVal transStatusID As String, ByVal orderStatusID As String, ByVal updateDateTime As String) As Integer
        Dim sql, saleDateString As String
        Dim dt, dt1 As DataTable
        Dim a, b As Integer

        Dim saleDocID, saleDocShopID, saleDocDetailID As Integer

        ' The formatted date is concatenated into the SQL text with no quotes added, so it must
        ' already be a complete MySQL date literal.
        saleDateString = FormatDateForMySQL(saleDate)

        ' The table is dropped before it is created, so rows left by an earlier run that stopped
        ' before the final drop are never mixed into this one. As a temporary table it commits
        ' nothing, so the caller's transaction stays whole.
        sql = "Drop Temporary Table If Exists SelectTransactionForVoid" & posComID & "; "
        dbUtil.sqlExecute(sql, objCnn, objTrans)
        ' Only the transaction key plus StockInvID and CloseComputerID are kept; the last two
        ' later decide which document each void's rows go into. The posComID suffix gives each
        ' computer its own table name.
        sql = "Create Temporary Table If Not Exists SelectTransactionForVoid" & posComID & " (TransactionID int NOT NULL, ComputerID int NOT NULL, ShopID int NOT NULL,  " & _
            " StockInvID int NOT NULL, CloseComputerID int NOT NULL); "
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        ' Day mode needs both IDs to be -1. If only one is -1, the Else branch runs and matches
        ' that literal value. For example, transID = -1 with comID = 5 looks up TransactionID -1
        ' on computer 5.
        If transID = -1 And comID = -1 Then
            ' transStatusID is placed inside IN (...) as given, for example "2, 3", so it must be
            ' a non-empty comma list. saleFromProductLevelID is compared against ShopID, and
            ' receiptHeaderID against DocType.
            sql = "Insert INTO SelectTransactionForVoid" & posComID & " Select TransactionID, ComputerID, ShopID, StockInvID, CloseComputerID From " & _
                transactionTableName & " Where SaleDate = " & _
                saleDateString & " AND TransactionStatusID IN (" & transStatusID & ") AND " & _
                " ShopID = " & saleFromProductLevelID & " AND DocType = " & receiptHeaderID
            dbUtil.sqlExecute(sql, objCnn, objTrans)

            sql = "Select TransactionID, ComputerID From SelectTransactionForVoid" & posComID
            dt = dbUtil.List(sql, objCnn, objTrans)
            ' DeleteExistVoidOrderDetailLinkForThisTransaction runs once for each collected
            ' transaction, using the IDs just read back from the work table. This happens before
            ' any document is retrieved or detail row written. An empty day simply skips the loop.
            For a = 0 To dt.Rows.Count - 1
                DeleteExistVoidOrderDetailLinkForThisTransaction(dbUtil, objCnn, objTrans, dt.Rows(a)("TransactionID"), dt.Rows(a)("ComputerID"), False)
            Next
        Else
            sql = "Insert INTO SelectTransactionForVoid" & posComID & " Select TransactionID, ComputerID, ShopID, StockInvID, CloseComputerID From " & _
            transactionTableName & " Where TransactionID = " & transID & " AND ComputerId = " & comID
            dbUtil.sqlExecute(sql, objCnn, objTrans)

            ' In single-transaction mode the same call runs directly on the given IDs. It runs
            ' even when the insert above found no row.
            DeleteExistVoidOrderDetailLinkForThisTransaction(dbUtil, objCnn, objTrans, transID, comID, False)
        End If

        ' Each distinct (StockInvID, CloseComputerID) pair gets one target document. For example,
        ' transactions with pairs (1,3), (1,3) and (2,3) give two iterations, so all rows of the
        ' first two transactions share one document.
        sql = "Select Distinct StockInvID, CloseComputerID From SelectTransactionForVoid" & posComID & " Order by StockInvID "
        dt = dbUtil.List(sql, objCnn, objTrans)
        For b = 0 To dt.Rows.Count - 1
            ' This call is the only place saleDocID and saleDocShopID are set, so it has to return
            ' them through its arguments. materialDocTypeID, saleDate and transactionUDDID are
            ' passed on unchanged for every pair.
            ManageSaleDocument.AddOrRetrieveDocumentIDDocShopID(dbUtil, objCnn, objTrans, headOrBranch, dt.Rows(b)("StockInvID"), materialDocTypeID, saleDate, dt.Rows(b)("CloseComputerID"), _
                                                                     staffID, updateDateTime, saleDocID, saleDocShopID, False, transactionUDDID)
            ' This query joins three sources: the existing void links for the collected
            ' transactions, the DocDetail rows those links point to (document, shop and detail ID
            ' must all match), and the current pair's filter. Product amount, price and net price
            ' are read under Material/Price aliases so the insert below can copy them as they are.
            sql = "Select svo.TransactionID, svo.ComputerID, svo.OrderDetailID, svo.SaleDocID, svo.SaleDocShopID, svo.SaleDocDetailID, dd.ProductID as MaterialID,  dd.ProductAmount as MaterialAmount, dd.ProductUnit, dd.UnitName, dd.UnitSmallAmount, dd.UnitID,  dd.ProductPricePerUnit as PricePerUnit, dd.ProductNetPrice as NetPrice From " & _
               "SaleVoidDocumentOrderDetailLink svo, SelectTransactionForVoid" & posComID & " st, DocDetail dd " & _
               "Where svo.TransactionID = st.TransactionID AND svo.ComputerID = st.ComputerID AND " & _
               " dd.DocumentID = svo.SaleDocID AND dd.ShopID = svo.SaleDocShopID AND " & _
               " dd.DocDetailID = svo.SaleDocDetailID AND st.StockInvID = " & dt.Rows(b)("StockInvID") & " AND " & _
               " st.CloseComputerID = " & dt.Rows(b)("CloseComputerID")
            dt1 = dbUtil.List(sql, objCnn, objTrans)
            For a = 0 To dt1.Rows.Count - 1
                ' A fresh detail ID is fetched for every row, because each inserted line needs its
                ' own ID within saleDocID/saleDocShopID.
                saleDocDetailID = ManageSaleDocument.GetSaleDocDetailID(dbUtil, objCnn, objTrans, saleDocID, saleDocShopID, False)
                ManageSaleDocument.InsertSaleDocDetail(dbUtil, objCnn, objTrans, saleDocID, saleDocShopID, saleDocDetailID, dt1.Rows(a)("MaterialID"), dt1.Rows(a)("ProductUnit"), dt1.Rows(a)("MaterialAmount"), _
                                    dt1.Rows(a)("UnitName"), dt1.Rows(a)("UnitSmallAmount"), dt1.Rows(a)("UnitID"), dt1.Rows(a)("PricePerUnit"), dt1.Rows(a)("NetPrice"))

                ' The link for this order detail line gets the new document, shop and detail IDs,
                ' passed first. The old IDs read from the link row are passed last to identify
                ' what is being replaced.
                UpdateVoidOrderDetailLink(dbUtil, objCnn, objTrans, dt1.Rows(a)("TransactionID"), dt1.Rows(a)("ComputerID"), dt1.Rows(a)("OrderDetailID"), saleDocID, saleDocShopID, saleDocDetailID, _
                                          dt1.Rows(a)("SaleDocID"), dt1.Rows(a)("SaleDocShopID"), dt1.Rows(a)("SaleDocDetailID"))
            Next
        Next

        ' Dropping here only runs when every step above succeeded. After a failure, the drop at
        ' the start of the next call removes the leftover table.
        sql = "Drop Temporary Table If Exists SelectTransactionForVoid" & posComID & "; "
        dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function


    ''' <summary>
    ''' Reads HeadOrBranch from the first row of Property and hands every other argument to the
    ''' overload below. If Property has no rows, it returns 0 and creates nothing.
    ''' </summary>
    Public Shared Function CreateSaleStockMaterialForDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal transactionTableName As String, ByVal materialDocTypeID As Integer, _
                                                                  ByVal staffID As Integer, ByVal posComID As Integer, ByVal isSummaryAmountInOneDay As Boolean, ByVal updateDateTime As String) As Integer
        Dim dt As DataTable
        Dim sql As String

        sql = "Select * From Property "
        dt = dbUtil.List(sql, objCnn, objTrans)
        If dt.Rows.Count = 0 Then
            Return 0
        End If

        Return CreateSaleStockMaterialForDocument(dbUtil, objCnn, objTrans, dt.Rows(0)("HeadOrBranch"), transactionTableName, materialDocTypeID, staffID, posComID, isSummaryAmountInOneDay, updateDateTime)

    End Function


    Public Shared Function CreateSaleStockMaterialForDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal headOrBranch As Integer, ByVal transactionTableName As String, _
                                                                 ByVal materialDocTypeID As Integer, ByVal staffID As Integer, ByVal posComID As Integer, ByVal isSummaryAmountInOneDay As Boolean, ByVal updateDateTime As String) As Integer
        ' isSummaryAmountInOneDay picks between the summary builder and the per-line amount and
        ' price builder. Both receive an empty transactionUDDID here.
        If isSummaryAmountInOneDay Then
            CreateSummaryAmountMaterialDocDetailFromSale(dbUtil, objCnn, objTrans, headOrBranch, "", transactionTableName, _
                                                                   materialDocTypeID, staffID, posComID, updateDateTime)
        Else
            CreateAmountAndPriceMaterialDocDetailFromSale(dbUtil, objCnn, objTrans, headOrBranch, "", transactionTableName, _
                                                           materialDocTypeID, staffID, posComID, updateDateTime)
        End If
    End Function

    Public Shared Function CreateSaleStockMaterialForDocumentFromMPOS(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                                      ByVal headOrBranch As Integer, ByVal transactionTableName As String, ByVal transactionUDDID As String, _
                                                                      ByVal materialDocTypeID As Integer, ByVal staffID As Integer, ByVal posComID As Integer, _
                                                                      ByVal isSummaryAmountInOneDay As Boolean, ByVal updateDateTime As String) As Integer
        ' This does the same dispatch as the overload above, but forwards the caller's
        ' transactionUDDID instead of an empty one.
        If isSummaryAmountInOneDay Then
            CreateSummaryAmountMaterialDocDetailFromSale(dbUtil, objCnn, objTrans, headOrBranch, transactionUDDID, transactionTableName, _
                                                                   materialDocTypeID, staffID, posComID, updateDateTime)
        Else
            CreateAmountAndPriceMaterialDocDetailFromSale(dbUtil, objCnn, objTrans, headOrBranch, transactionUDDID, transactionTableName, _
                                                           materialDocTypeID, staffID, posComID, updateDateTime)
        End If
    End Function

    Public Shared Function PrepareDataForCreateSaleDocumentForOneTransactionForDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                                               ByVal programPropertyList As List(Of ProgramProperty_Data), _
                                                                               ByVal transID As Integer, ByVal comID As Integer, ByVal transactionTableName As String, _
                                                                               ByVal orderDetailTableName As String, ByVal posComID As Integer, ByVal transDate As Date, _
                                                                               ByVal isSummaryAmountInOneDay As Boolean, ByVal usingInvFromPrinter As Boolean) As Integer

        ' This forwards to the overload below with createOnlyOrderID set to "".
        Return PrepareDataForCreateSaleDocumentForOneTransactionForDocument(dbUtil, objCnn, programPropertyList, _
                                                                               transID, comID, transactionTableName, _
                                                                              orderDetailTableName, "", posComID, transDate, _
                                                                            isSummaryAmountInOneDay, usingInvFromPrinter)


    End Function

    Public Shared Function PrepareDataForCreateSaleDocumentForOneTransactionForDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                               ByVal programPropertyList As List(Of ProgramProperty_Data), _
                                                               ByVal transID As Integer, ByVal comID As Integer, ByVal transactionTableName As String, _
                                                               ByVal orderDetailTableName As String, ByVal createOnlyOrderID As String, ByVal posComID As Integer, ByVal transDate As Date, _
                                                               ByVal isSummaryAmountInOneDay As Boolean, ByVal usingInvFromPrinter As Boolean) As Integer

        ' The detail step must run before the material step, since both use the posComID work
        ' tables. Neither call receives a transaction object, so they run directly on objCnn. The
        ' trailing False marks a sale rather than a redeem; the redeem path passes True.
        CreateTransactionDetailForCalculateStockForSpecificTransactionForDocument(dbUtil, objCnn, _
                                                                       transID, comID, transactionTableName, _
                                                                      orderDetailTableName, createOnlyOrderID, posComID, transDate, usingInvFromPrinter, False)

        GenerateMaterialUseInSaleFromSelectOrderDetailTempForDocument(dbUtil, objCnn, programPropertyList, posComID, isSummaryAmountInOneDay, False)

    End Function

    Public Shared Function PrepareDataForCreateSaleDocumentForNotCalculateStockForDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                                           ByVal transactionTableName As String, ByVal orderDetailTableName As String, ByVal receiptHeaderID As Integer, _
                                                                            ByVal posComID As Integer, ByVal transStatusID As String, ByVal orderStatusID As String, _
                                                                            ByVal transDate As Date, ByVal shopID As Integer, ByVal isSummaryAmountInOneDay As Boolean) As Integer


        ' Program properties are loaded for POS type, shop and computer before the detail step, so
        ' the material step below can use them. The inventory-from-printer flag is looked up per
        ' shop here instead of being passed in.
        Dim programPropertyList As List(Of ProgramProperty_Data) = ListProgramPropertyIntoList(dbUtil, objCnn, PropertyProgramType.POS, shopID, posComID)


        CreateTransactionDetailForCalculateStockForNotCalculateStockYetForDocument(dbUtil, objCnn, transactionTableName, orderDetailTableName, _
                                                                           receiptHeaderID, posComID, transStatusID, orderStatusID, transDate, IsUsingInventoryFromPrinterByZone(dbUtil, objCnn, shopID))

        GenerateMaterialUseInSaleFromSelectOrderDetailTempForDocument(dbUtil, objCnn, programPropertyList, posComID, isSummaryAmountInOneDay, False)

    End Function

    Public Shared Function PrepareDataForReCreateSaleMaterialStockDocumentForOneDayOneShopForDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer, _
                                                                                 ByVal receiptHeaderID As Integer, ByVal saleDate As Date, _
                                                                                 ByVal posComID As Integer, ByVal transStatusID As String, ByVal orderStatusID As String) As Integer
        Dim programPropertyList As List(Of ProgramProperty_Data) = ListProgramPropertyIntoList(dbUtil, objCnn, PropertyProgramType.POS, shopID, posComID)
        Dim isSummaryAmountInOneDay As Boolean

        Dim transactionTable, orderTable As String

        transactionTable = "OrderTransaction"
        orderTable = "OrderDetail"
        ' Only receipt header 8 switches to one summed amount per day; any other ID, for example
        ' 1, uses per-line amounts. Table names are fixed to OrderTransaction/OrderDetail, so this
        ' day rebuild always reads the regular sale tables.
        If receiptHeaderID = 8 Then
            isSummaryAmountInOneDay = True
        Else
            isSummaryAmountInOneDay = False
        End If
        CreateTransactionDetailForCalculateStockForOneDayOneShopForDocument(dbUtil, objCnn, transactionTable, orderTable, _
                                                                   shopID, receiptHeaderID, saleDate, posComID, transStatusID, orderStatusID, _
                                                                    IsUsingInventoryFromPrinterByZone(dbUtil, objCnn, shopID), False)

        GenerateMaterialUseInSaleFromSelectOrderDetailTempForDocument(dbUtil, objCnn, programPropertyList, posComID, isSummaryAmountInOneDay, False)

    End Function

    Public Shared Function PrepareDataForCreateSaleDocumentForOneRedeemForDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                               ByVal programPropertyList As List(Of ProgramProperty_Data), _
                                                               ByVal transID As Integer, ByVal comID As Integer, ByVal transactionTableName As String, _
                                                               ByVal orderDetailTableName As String, ByVal posComID As Integer, ByVal transDate As Date) As Integer

        ' Redeems always use a specific transaction with no order filter, with the printer
        ' inventory flag off and the final flag True. The material step is likewise forced to
        ' summary mode with its redeem flag set.
        CreateTransactionDetailForCalculateStockForSpecificTransactionForDocument(dbUtil, objCnn, transID, comID, transactionTableName, _
                                                                      orderDetailTableName, "", posComID, transDate, False, True)

        GenerateMaterialUseInSaleFromSelectOrderDetailTempForDocument(dbUtil, objCnn, programPropertyList, posComID, True, True)

    End Function

    Public Shared Function PrepareDataForReCreateSaleMaterialStockDocumentFromRedeemForOneDayOneShopForDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer, _
                                                                             ByVal redeemHeaderID As Integer, ByVal saleDate As Date, _
                                                                            ByVal posComID As Integer, ByVal transStatusID As String) As Integer

        Dim programPropertyList As List(Of ProgramProperty_Data) = ListProgramPropertyIntoList(dbUtil, objCnn, PropertyProgramType.POS, shopID, posComID)

        Dim transactionTable, orderTable As String
        Dim isSummaryAmountInOneDay As Boolean

        ' The redeem day rebuild always reads the redeem point tables. It uses fixed values:
        ' header ID 60, order status "1", printer inventory off and summary mode on. Only
        ' transStatusID comes from the caller.
        transactionTable = "RedeemPointOrderTransaction"
        orderTable = "RedeemPointOrderDetail"
        isSummaryAmountInOneDay = True

        CreateTransactionDetailForCalculateStockForOneDayOneShopForDocument(dbUtil, objCnn, transactionTable, orderTable, _
                                                                   shopID, 60, saleDate, posComID, transStatusID, "1", False, True)

        GenerateMaterialUseInSaleFromSelectOrderDetailTempForDocument(dbUtil, objCnn, programPropertyList, posComID, isSummaryAmountInOneDay, True)

    End Function

    ''' <summary>
    ''' This moves rows in the per-computer work tables from one transaction key to another, for
    ''' example from (100, 2) to (5, 1). SelectOrderDetailTemp is always updated. MaterialUseInSale
    ''' is updated only outside summary mode, where it carries per-transaction keys. No transaction
    ''' object is passed, so both updates run directly on objCnn.
    ''' </summary>
    Public Shared Function ChangeTransactionIDComputerIDInCreateStockTempTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                                                      ByVal fromTransID As Integer, ByVal fromTransComID As Integer, _
                                                                                      ByVal toTransID As Integer, ByVal toTransComID As Integer, _
                                                                                      ByVal posComID As Integer, ByVal isSummaryAmountInOneDay As Boolean) As Integer
        Dim sql As String

        sql = "Update SelectOrderDetailTemp" & posComID & " Set TransactionID = " & toTransID & ", ComputerID = " & toTransComID & _
            " Where ComputerID = " & fromTransComID & " AND TransactionID = " & fromTransID
        dbUtil.sqlExecute(sql, objCnn)
        If Not isSummaryAmountInOneDay Then
            sql = "Update MaterialUseInSale" & posComID & " Set TransactionID = " & toTransID & ", ComputerID = " & toTransComID & _
                " Where ComputerID = " & fromTransComID & " AND TransactionID = " & fromTransID
            dbUtil.sqlExecute(sql, objCnn)
        End If

    End Function

    Public Shared Function GetVoidDocumentTypeFromPaymentType(ByVal dbUtil As CDBUtil, _
                                                           ByVal objCnn As MySqlConnection, _
                                                           ByVal objTrans As MySqlTransaction, _
                                                           ByVal transID As Integer, _
                                                           ByVal comID As Integer) As Integer


        Dim sql As String
        Dim dt As DataTable


        ' Each payment row whose pay type has an entry in PaymentTypeMaterialDocument is returned.
        ' When several payments match, only the first row's VoidDocumentTypeID is used. When none
        ' match, the result is 0.
        sql = "Select pm.PayTypeID, VoidDocumentTypeID From PayDetail pd, PaymentTypeMaterialDocument pm " & _
              "Where pd.TransactionID = " & transID & " AND ComputerID = " & comID & " AND " & _
              " pd.PayTypeID = pm.PayTypeID "
        dt = dbUtil.List(sql, objCnn, objTrans)
        If dt.Rows.Count = 0 Then
            Return 0
        End If

        Return dt.Rows(0)("VoidDocumentTypeID")

    End Function

    Public Shared Function GetOtherReceiptTransactionDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal transID As Integer, ByVal comID As Integer) As DataTable
        Dim sql As String

        ' Returns whatever rows match the key, normally one. An unknown key gives an empty table
        ' rather than an error.
        sql = "Select ShopID, StockInvID, DocType From OrderTransaction Where TransactionID = " & transID & " AND ComputerID = " & comID
        GetOtherReceiptTransactionDetail = dbUtil.List(sql, objCnn, objTrans)

    End Function


    ''' <summary>
    ''' Clears sale documents of the given types for one product level between the two dates,
    ''' inclusive at both ends. It covers three stores in order: Document, SaleDocumentFront and
    ''' SaleDocumentHistory. groupOfDocTypeID is a comma list placed inside IN (...). All statements
    ''' run on objCnn with no transaction, so each one takes effect on its own.
    ''' </summary>
    Public Shared Function DeleteSaleMaterialDocumentForRecalculateSaleStock(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                                             ByVal startDocDate As Date, ByVal endDocDate As Date, ByVal shopID As Integer, ByVal groupOfDocTypeID As String) As Integer
        Dim sql, sqlDelete As String
        Dim dt As DataTable
        Dim a, shopIDOld As Integer
        Dim startDocDateString, endDocDateString As String
        Dim docIDList As String
        Dim docIsOver As Boolean

        startDocDateString = FormatDateForMySQL(startDocDate)
        endDocDateString = FormatDateForMySQL(endDocDate)

        ' Sorting by ShopID keeps each shop's documents together, so the loop below can batch them
        ' by shop.
        sql = " Select DocumentID, ShopID  From Document " & _
              " Where DocumentTypeID IN (" & groupOfDocTypeID & ") AND ProductLevelID = " & shopID & _
              " AND   DocumentDate >= " & startDocDateString & _
              " AND DocumentDate <= " & endDocDateString & _
              " Order By ShopID "
        dt = dbUtil.List(sql, objCnn)

        docIDList = ""
        If dt.Rows.Count > 0 Then
            ' shopIDOld is seeded from the first row so the first row does not count as a shop
            ' change.
            shopIDOld = dt.Rows(0)("ShopID")
        End If
        ' The loop runs one step past the last row. That extra pass (a = Count) only flushes the
        ' final shop's batch. For example, rows (doc 10, shop 1), (11, 1), (12, 2) build "10, 11,
        ' " and flush it for shop 1 at a = 2, then start "12, " and flush that at a = 3.
        For a = 0 To dt.Rows.Count
            ' With no rows, the loop would still enter once at a = 0, so it stops here before any
            ' row is read.
            If dt.Rows.Count = 0 Then Exit For

            If a = dt.Rows.Count Then
                docIsOver = True
            Else
                If shopIDOld <> dt.Rows(a)("ShopID") Then
                    docIsOver = True
                Else
                    docIsOver = False
                End If
            End If
            ' A batch is flushed only when the shop changes or the rows end, and only if it holds
            ' at least one ID.
            If docIsOver And Not docIDList = "" Then
                'Complete One Shop
                docIDList = Mid(docIDList, 1, Len(docIDList) - 2)
                sqlDelete = "Delete From DocDetail Where DocumentID In (" & docIDList & ") AND ShopID = " & shopIDOld
                dbUtil.sqlExecute(sqlDelete, objCnn)
                ' For Document, only the detail rows are removed. The header stays and its
                ' UpdateDate is set to the current time.
                sqlDelete = "Update Document Set UpdateDate = " & FormatDateTimeForMySQL(Now) & " Where DocumentID IN (" & _
                    docIDList & ") AND ShopID = " & shopIDOld
                dbUtil.sqlExecute(sqlDelete, objCnn)
            End If

            If a = dt.Rows.Count Then Exit For

            ' The reset comes after the flush above, so the flush still uses the previous shop's
            ' ID and list before both move to the new shop.
            If shopIDOld <> dt.Rows(a)("ShopID") Then
                docIDList = ""
                shopIDOld = dt.Rows(a)("ShopID")
            End If
            docIDList = docIDList & dt.Rows(a)("DocumentID") & ", "
        Next


        ' The front sale documents use the same sentinel loop, grouped by SaleDocShopID, and here
        ' the headers are deleted as well.
        sql = " Select SaleDocumentID, SaleDocShopID  From SaleDocumentFront " & _
              " Where DocumentTypeID IN (" & groupOfDocTypeID & ") AND ProductLevelID = " & shopID & _
              " AND   DocumentDate >= " & startDocDateString & _
              " AND DocumentDate <= " & endDocDateString & _
              " Order by SaleDocShopID "
        dt = dbUtil.List(sql, objCnn)

        docIDList = ""
        If dt.Rows.Count > 0 Then
            shopIDOld = dt.Rows(0)("SaleDocShopID")
        End If
        For a = 0 To dt.Rows.Count
            If dt.Rows.Count = 0 Then Exit For

            If a = dt.Rows.Count Then
                docIsOver = True
            Else
                If shopIDOld <> dt.Rows(a)("SaleDocShopID") Then
                    docIsOver = True
                Else
                    docIsOver = False
                End If
            End If
            If docIsOver And Not docIDList = "" Then
                'Complete One Shop
                docIDList = Mid(docIDList, 1, Len(docIDList) - 2)
                ' Details are deleted before their headers, and the per-document
                ' MaxSaleDocumentDetailID rows go last. Each delete in the batch is limited to the
                ' same document IDs and shop.
                sqlDelete = "Delete From SaleDocDetailFront Where SaleDocumentID IN (" & docIDList & ") AND SaleDocShopID = " & shopIDOld
                dbUtil.sqlExecute(sqlDelete, objCnn)
                sqlDelete = "Delete From SaleDocumentFront Where SaleDocumentID IN (" & docIDList & ") AND SaleDocShopID = " & shopIDOld
                dbUtil.sqlExecute(sqlDelete, objCnn)
                sqlDelete = "Delete From MaxSaleDocumentDetailID Where SaleDocumentID IN (" & docIDList & ") AND SaleDocShopID = " & shopIDOld
                dbUtil.sqlExecute(sqlDelete, objCnn)
            End If

            If a = dt.Rows.Count Then Exit For

            If shopIDOld <> dt.Rows(a)("SaleDocShopID") Then
                docIDList = ""
                shopIDOld = dt.Rows(a)("SaleDocShopID")
            End If
            docIDList = docIDList & dt.Rows(a)("SaleDocumentID") & ", "
        Next


        ' The history documents are cleared with the identical pattern: details first, then
        ' headers, then their MaxSaleDocumentDetailID rows.
        sql = " Select SaleDocumentID, SaleDocShopID  From SaleDocumentHistory " & _
              " Where DocumentTypeID IN (" & groupOfDocTypeID & ") AND ProductLevelID = " & shopID & _
              " AND   DocumentDate >= " & startDocDateString & _
              " AND DocumentDate <= " & endDocDateString & _
              " Order by SaleDocShopID "
        dt = dbUtil.List(sql, objCnn)

        docIDList = ""
        If dt.Rows.Count > 0 Then
            shopIDOld = dt.Rows(0)("SaleDocShopID")
        End If
        For a = 0 To dt.Rows.Count
            If dt.Rows.Count = 0 Then Exit For

            If a = dt.Rows.Count Then
                docIsOver = True
            Else
                If shopIDOld <> dt.Rows(a)("SaleDocShopID") Then
                    docIsOver = True
                Else
                    docIsOver = False
                End If
            End If
            If docIsOver And Not docIDList = "" Then
                'Complete One Shop
                docIDList = Mid(docIDList, 1, Len(docIDList) - 2)
                sqlDelete = "Delete From SaleDocDetailHistory Where SaleDocumentID IN (" & docIDList & ") AND SaleDocShopID = " & shopIDOld
                dbUtil.sqlExecute(sqlDelete, objCnn)
                sqlDelete = "Delete From SaleDocumentHistory Where SaleDocumentID IN (" & docIDList & ") AND SaleDocShopID = " & shopIDOld
                dbUtil.sqlExecute(sqlDelete, objCnn)
                sqlDelete = "Delete From MaxSaleDocumentDetailID Where SaleDocumentID IN (" & docIDList & ") AND SaleDocShopID = " & shopIDOld
                dbUtil.sqlExecute(sqlDelete, objCnn)
            End If

            ' On the sentinel pass nothing is left to read, so the loop stops here after the final
            ' flush.
            If a = dt.Rows.Count Then Exit For

            If shopIDOld <> dt.Rows(a)("SaleDocShopID") Then
                docIDList = ""
                shopIDOld = dt.Rows(a)("SaleDocShopID")
            End If
            docIDList = docIDList & dt.Rows(a)("SaleDocumentID") & ", "
        Next


    End Function


End Class
