' Builds the material-consumption data that sale stock documents are made from, plus a routine
' that empties the detail lines of existing documents. Three builder methods fill the per-computer
' table SelectOrderDetailTemp{posComID} with order lines. One handles a single transaction, one a
' shop's sale date, and one every transaction on a date not yet stock-calculated. Each can take
' the stock inventory from a printer/table-zone mapping instead of the transaction header. The
' generator then expands those lines into material amounts through product components and
' unselected components, summing them per order line into MaterialUseInSale{posComID}, so a
' builder must run before it. Every work table is suffixed with posComID, so each computer keeps
' its own copies.
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports System.Runtime.InteropServices
Imports pRoMiSeUtil
Imports pRoMiSeProgramProperty
Imports POSMySQL.POSControl

Partial Public Class POSTransferTransactionAndGenerateSaleDocument

    ''' <summary>
    ''' Empties the detail lines of the documents that match docUDDID, docDate and invID, issuing
    ''' one DELETE and one UPDATE per run of consecutive rows with the same ShopID. docDate is
    ''' concatenated unquoted, so callers must pass an already formatted SQL date literal. The
    ''' function never sets its return value, so it yields 0.
    ''' </summary>
    Public Shared Function DeleteSaleMaterialDocumentForCalculateStockFromMPOS(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal docUDDID As String, ByVal docDate As String, ByVal invID As Integer) As Integer
        Dim str As String
        Dim dt As DataTable
        Dim lastShopID As Integer
        Dim docIDList As String
        Dim docAlreadyDelete As Boolean
        Dim i As Integer

        ' In docUDDID, backslashes and single quotes are doubled so the value stays inside its
        ' MySQL string literal; docDate and invID are inserted as they are.
        str = " Select DocumentID, ShopID  From Document " & _
                " Where DocumentUDDID = '" & Replace(Replace(docUDDID, "\", "\\"), "'", "''") & "' " & _
                "AND DocumentDate = " & docDate & " AND ProductLevelID = " & invID
        dt = dbUtil.List(str, objCnn)
        docIDList = ""
        ' Seeding lastShopID with the first row's shop keeps the first iteration from being
        ' treated as a shop change and flushing an empty list.
        If dt.Rows.Count > 0 Then
            lastShopID = CInt(dt.Rows(0).Item("ShopID"))
        End If
        ' The loop runs one step past the last row, to i = Count, as a sentinel so the last shop's
        ' list still gets flushed after every real row has been collected.
        For i = 0 To dt.Rows.Count
            ' With no matching documents the loop exits at once and nothing is deleted or updated.
            If dt.Rows.Count = 0 Then Exit For
            If i = dt.Rows.Count Then
                docAlreadyDelete = True
            Else
                If lastShopID <> dt.Rows(i).Item("ShopID") Then
                    docAlreadyDelete = True
                Else
                    docAlreadyDelete = False
                End If
            End If
            ' A flush happens when the shop changes or at the sentinel step, and only if IDs were
            ' collected. Rows (10,S1), (11,S1), (12,S2) flush "10, 11" for S1 at i = 2 and "12"
            ' for S2 at i = 3.
            If docAlreadyDelete And docIDList <> "" Then
                ' Strips the trailing ", " appended after the last ID so the IN list is valid SQL.
                docIDList = Mid(docIDList, 1, Len(docIDList) - 2)
                str = "Delete From DocDetail " & _
                        "Where DocumentID In (" & docIDList & ")" & _
                        " AND ShopID = " & lastShopID
                dbUtil.sqlExecute(str, objCnn)
                ' The document headers are kept and only their UpdateDate is refreshed, while
                ' their detail lines are removed above.
                str = "Update Document Set UpdateDate = " & FormatDateTimeForMySQL(Now) & _
                        " Where DocumentID IN (" & docIDList & ") AND ShopID = " & lastShopID
                dbUtil.sqlExecute(str, objCnn)
            End If

            ' On the sentinel step there is no row to read, so the loop ends here after the final
            ' flush.
            If i = dt.Rows.Count Then Exit For
            If lastShopID <> dt.Rows(i).Item("ShopID") Then
                docIDList = ""
                lastShopID = CInt(dt.Rows(i).Item("ShopID"))
            End If
            docIDList &= dt.Rows(i).Item("DocumentID") & ", "
        Next
    End Function

    ''' <summary>
    ''' Fills SelectOrderDetailTemp{posComID} with the order lines of the transaction identified by
    ''' transID and comID, read from the given transaction and order-detail tables. A non-empty
    ''' createOnlyOrderID is a comma-separated OrderDetailID list that limits the rows; an empty one
    ''' keeps every line. The function never sets its return value, so it yields 0.
    ''' </summary>
    Private Shared Function CreateTransactionDetailForCalculateStockForSpecificTransactionForSaleDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal comID As Integer, ByVal transactionTableName As String, ByVal orderDetailTableName As String, ByVal createOnlyOrderID As String, ByVal posComID As Integer, ByVal usingInvFromPrinter As Boolean) As Integer
        Dim str As String

        ' The temp table is prepared before anything is inserted into it; all three builders start
        ' with this same call.
        CreateSelectOrderDetailTempTable(dbUtil, objCnn, posComID, True)
        ' This filter fragment is appended to every SELECT below, so order lines with
        ' OrderStatusID 3 never reach the temp table.
        str = " AND od.OrderStatusID <> 3 "

        If createOnlyOrderID <> "" Then
            str &= " AND od.OrderDetailID IN (" & createOnlyOrderID & ") "
        End If

        ' Without printer-based inventory, each line's StockInvID is simply the transaction
        ' header's ot.StockInvID.
        If usingInvFromPrinter = False Then
            str = "Insert INTO SelectOrderDetailTemp" & posComID & _
                    "(TransactionID, ComputerID, OrderDetailID, " & _
                    " TransactionStatusID, OrderStatusID, ReceiptDocType, ProductID, Amount, ProductSetType, " & _
                    " StockInvID, ShopID, SaleMode, SaleDate, VoidDate, CloseComputerID) " & _
                    "Select od.TransactionID, od.ComputerID, od.OrderDetailID, ot.TransactionStatusID, " & _
                    " od.OrderStatusID, ot.DocType, od.ProductID, od.Amount, od.ProductSetType, ot.StockInvID, " & _
                    " ot.ShopID, od.SaleMode, ot.SaleDate, ot.VoidTime, ot.CloseComputerID From " & transactionTableName & " ot, " & _
                    orderDetailTableName & " od " & _
                    "Where ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND " & _
                    " ot.TransactionID = " & transID & " AND ot.ComputerID = " & comID & " " & str
        Else
            ' With printer-based inventory, a UNION combines two row sets. The first takes
            ' pz.StockInvID when the line's printer and its table's zone match a
            ' PrinterByTableZone row with a non-zero inventory. The second uses the header's
            ' StockInvID when the left joins find no match or the match has StockInvID 0. Example:
            ' printer 5, zone 2 and row (5, 2, 7) give inventory 7; with no row, or with
            ' StockInvID 0, the header's inventory is used. The status filter is appended to both
            ' halves.
            str = "Insert INTO SelectOrderDetailTemp" & posComID & _
                    "(TransactionID, ComputerID, OrderDetailID, " & _
                    " TransactionStatusID, OrderStatusID, ReceiptDocType, ProductID, Amount, ProductSetType, " & _
                    " StockInvID, ShopID, SaleMode, SaleDate, VoidDate, CloseComputerID) " & _
                    "Select od.TransactionID, od.ComputerID, od.OrderDetailID, ot.TransactionStatusID, " & _
                    " od.OrderStatusID, ot.DocType, od.ProductID, od.Amount, od.ProductSetType, pz.StockInvID, " & _
                    " ot.ShopID, od.SaleMode, ot.SaleDate, ot.VoidTime, ot.CloseComputerID From " & transactionTableName & " ot, " & _
                    orderDetailTableName & " od, TableNo t, " & _
                    " PrinterByTableZone pz " & _
                    "Where ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND " & _
                    " ot.TransactionID = " & transID & " AND ot.ComputerID = " & comID & " AND " & _
                    " od.PrinterID = pz.PrinterID AND od.OrderTableID = t.TableID AND t.ZoneID = pz.ZoneID AND " & _
                    " pz.StockInvID <> 0 " & str & _
                    " UNION Select od.TransactionID, od.ComputerID, od.OrderDetailID, ot.TransactionStatusID, " & _
                    " od.OrderStatusID, ot.DocType, od.ProductID, od.Amount, od.ProductSetType, ot.StockInvID, " & _
                    " ot.ShopID, od.SaleMode, ot.SaleDate, ot.VoidTime, ot.CloseComputerID From " & transactionTableName & " ot JOIN " & _
                    orderDetailTableName & " od " & _
                    " ON ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID " & _
                    " LEFT OUTER JOIN TableNo t ON od.OrderTableID = t.TableID " & _
                    " LEFT OUTER JOIN PrinterByTableZone pz ON od.PrinterID = pz.PrinterID AND t.ZoneID = pz.ZoneID " & _
                    "Where ot.TransactionID = " & transID & " AND ot.ComputerID = " & comID & " AND " & _
                    " ((pz.PrinterID IS NULL) OR (pz.StockInvID = 0)) " & str
        End If
        ' The whole insert is a single statement, so the temp table is filled only through the
        ' branch chosen above.
        dbUtil.sqlExecute(str, objCnn)
        ' Every builder ends with this call on the filled temp table, so it applies to all
        ' inserted rows whichever branch produced them.
        UpdateStockInvInSelectOrderDetailTempByProductStockToInvSettingAndSaleModeProductLevelProperty(dbUtil, objCnn, posComID)
    End Function

    ''' <summary>
    ''' Same as the single-transaction version, but for every transaction of one shop on one sale
    ''' date.
    ''' </summary>
    Private Shared Function CreateTransactionDetailForCalculateStockForOneDayOneShopForSaleDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transactionTableName As String, ByVal orderDetailTableName As String, ByVal shopID As Integer, ByVal saleDate As Date, ByVal posComID As Integer, ByVal usingInvFromPrinter As Boolean) As Integer
        Dim str As String

        ' The same preparation as in the single-transaction builder, so earlier rows for this
        ' posComID do not mix with this day's rows.
        CreateSelectOrderDetailTempTable(dbUtil, objCnn, posComID, True)
        str = " AND od.OrderStatusID <> 3 "

        ' Here rows are selected by ot.SaleDate, formatted through FormatDateForMySQL, and
        ' ot.ShopID instead of by transaction and computer. There is no OrderDetailID restriction.
        If usingInvFromPrinter = False Then
            str = "Insert INTO SelectOrderDetailTemp" & posComID & _
                    "(TransactionID, ComputerID, OrderDetailID, " & _
                    " TransactionStatusID, OrderStatusID, ReceiptDocType, ProductID, Amount, ProductSetType, " & _
                    " StockInvID, ShopID, SaleMode, SaleDate, VoidDate, CloseComputerID) " & _
                    "Select od.TransactionID, od.ComputerID, od.OrderDetailID, ot.TransactionStatusID, " & _
                    " od.OrderStatusID, ot.DocType, od.ProductID, od.Amount, od.ProductSetType, ot.StockInvID, " & _
                    " ot.ShopID, od.SaleMode, ot.SaleDate, ot.VoidTime, ot.CloseComputerID From " & transactionTableName & " ot, " & _
                    orderDetailTableName & " od " & _
                    "Where ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND " & _
                    " ot.SaleDate = " & FormatDateForMySQL(saleDate) & " AND ot.ShopID = " & shopID & str
        Else
            ' It uses the same two-part UNION as the single-transaction builder: a matching zone
            ' row with a non-zero StockInvID supplies the inventory, otherwise the header's
            ' StockInvID is used. Both halves repeat the date and shop condition.
            str = "Insert INTO SelectOrderDetailTemp" & posComID & _
                    "(TransactionID, ComputerID, OrderDetailID, " & _
                    " TransactionStatusID, OrderStatusID, ReceiptDocType, ProductID, Amount, ProductSetType, " & _
                    " StockInvID, ShopID, SaleMode, SaleDate, VoidDate, CloseComputerID) " & _
                    "Select od.TransactionID, od.ComputerID, od.OrderDetailID, ot.TransactionStatusID, " & _
                    " od.OrderStatusID, ot.DocType, od.ProductID, od.Amount, od.ProductSetType, pz.StockInvID, " & _
                    " ot.ShopID, od.SaleMode, ot.SaleDate, ot.VoidTime, ot.CloseComputerID From " & transactionTableName & " ot, " & _
                    orderDetailTableName & " od, TableNo t, PrinterByTableZone pz " & _
                    "Where ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND " & _
                    " ot.SaleDate = " & FormatDateForMySQL(saleDate) & " AND " & _
                    " ot.ShopID = " & shopID & " AND od.PrinterID = pz.PrinterID AND od.OrderTableID = t.TableID AND " & _
                    " t.ZoneID = pz.ZoneID AND pz.StockInvID <> 0 " & str & _
                    " UNION Select od.TransactionID, od.ComputerID, od.OrderDetailID, ot.TransactionStatusID, " & _
                    " od.OrderStatusID, ot.DocType, od.ProductID, od.Amount, od.ProductSetType, ot.StockInvID, " & _
                    " ot.ShopID, od.SaleMode, ot.SaleDate, ot.VoidTime, ot.CloseComputerID From " & transactionTableName & " ot JOIN " & _
                    orderDetailTableName & " od " & _
                    " ON ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID " & _
                    " LEFT OUTER JOIN TableNo t ON od.OrderTableID = t.TableID " & _
                    " LEFT OUTER JOIN PrinterByTableZone pz ON od.PrinterID = pz.PrinterID AND t.ZoneID = pz.ZoneID " & _
                    "Where ot.SaleDate = " & FormatDateForMySQL(saleDate) & " AND " & _
                    " ot.ShopID = " & shopID & " AND ((pz.PrinterID IS NULL) OR (pz.StockInvID = 0)) " & str
        End If
        ' The rows for every transaction of that shop and day are inserted in this one statement.
        dbUtil.sqlExecute(str, objCnn)
        ' Stock inventories are post-processed the same way as for a single transaction.
        UpdateStockInvInSelectOrderDetailTempByProductStockToInvSettingAndSaleModeProductLevelProperty(dbUtil, objCnn, posComID)
    End Function

    ''' <summary>
    ''' Fills SelectOrderDetailTemp{posComID} with the lines of every transaction on saleDate whose
    ''' AlreadyCalculateStock is 0, across all shops since no ShopID condition is applied. The
    ''' function never sets its return value, so it yields 0.
    ''' </summary>
    Private Shared Function CreateTransactionDetailForCalculateStockForNotCalculateStockYetForSaleDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transactionTableName As String, ByVal orderDetailTableName As String, ByVal posComID As Integer, ByVal saleDate As Date, ByVal usingInvFromPrinter As Boolean) As Integer
        Dim str As String

        CreateSelectOrderDetailTempTable(dbUtil, objCnn, posComID, True)
        str = " AND od.OrderStatusID <> 3 "

        ' In this branch the inventory comes from the header, and only the AlreadyCalculateStock
        ' and SaleDate conditions select the transactions.
        If usingInvFromPrinter = False Then
            str = "Insert INTO SelectOrderDetailTemp" & posComID & _
                    "(TransactionID, ComputerID, OrderDetailID, " & _
                    " TransactionStatusID, OrderStatusID, ReceiptDocType, ProductID, Amount, ProductSetType, " & _
                    " StockInvID, ShopID, SaleMode, SaleDate, VoidDate, CloseComputerID) " & _
                    "Select od.TransactionID, od.ComputerID, od.OrderDetailID, ot.TransactionStatusID, " & _
                    " od.OrderStatusID, ot.DocType, od.ProductID, od.Amount, od.ProductSetType, ot.StockInvID, " & _
                    " ot.ShopID, od.SaleMode, ot.SaleDate, ot.VoidTime, ot.CloseComputerID From " & transactionTableName & " ot, " & _
                    orderDetailTableName & " od " & _
                    "Where ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND " & _
                    " ot.AlreadyCalculateStock = 0 AND ot.SaleDate = " & FormatDateForMySQL(saleDate) & str
        Else
            ' It uses the same printer/zone UNION as the other builders, with the
            ' AlreadyCalculateStock = 0 and SaleDate conditions repeated in both halves so neither
            ' half picks up already-calculated transactions.
            str = "Insert INTO SelectOrderDetailTemp" & posComID & _
                    "(TransactionID, ComputerID, OrderDetailID, " & _
                    " TransactionStatusID, OrderStatusID, ReceiptDocType, ProductID, Amount, ProductSetType, " & _
                    " StockInvID, ShopID, SaleMode, SaleDate, VoidDate, CloseComputerID) " & _
                    "Select od.TransactionID, od.ComputerID, od.OrderDetailID, ot.TransactionStatusID, " & _
                    " od.OrderStatusID, ot.DocType, od.ProductID, od.Amount, od.ProductSetType, pz.StockInvID, " & _
                    " ot.ShopID, od.SaleMode, ot.SaleDate, ot.VoidTime, ot.CloseComputerID From " & transactionTableName & " ot, " & _
                    orderDetailTableName & " od, " & _
                    " TableNo t, PrinterByTableZone pz " & _
                    "Where ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND " & _
                    " ot.AlreadyCalculateStock = 0 AND ot.SaleDate = " & FormatDateForMySQL(saleDate) & " AND " & _
                    " od.PrinterID = pz.PrinterID AND od.OrderTableID = t.TableID AND t.ZoneID = pz.ZoneID AND " & _
                    " pz.StockInvID <> 0 " & str & _
                    " UNION Select od.TransactionID, od.ComputerID, od.OrderDetailID, ot.TransactionStatusID, " & _
                    " od.OrderStatusID, ot.DocType, od.ProductID, od.Amount, od.ProductSetType, ot.StockInvID, " & _
                    " ot.ShopID, od.SaleMode, ot.SaleDate, ot.VoidTime, ot.CloseComputerID From " & transactionTableName & " ot JOIN " & _
                    orderDetailTableName & " od " & _
                    " ON ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID " & _
                    " LEFT OUTER JOIN TableNo t ON od.OrderTableID = t.TableID " & _
                    " LEFT OUTER JOIN PrinterByTableZone pz ON od.PrinterID = pz.PrinterID AND t.zoneID = pz.ZoneID " & _
                    "Where ot.AlreadyCalculateStock = 0 AND ot.SaleDate = " & FormatDateForMySQL(saleDate) & " AND " & _
                    " ((pz.PrinterID IS NULL) OR (pz.StockInvID = 0)) " & str
        End If
        ' The insert runs as a single statement.
        dbUtil.sqlExecute(str, objCnn)
        ' Inventory post-processing is applied to these rows as well.
        UpdateStockInvInSelectOrderDetailTempByProductStockToInvSettingAndSaleModeProductLevelProperty(dbUtil, objCnn, posComID)
    End Function

    ''' <summary>
    ''' Turns the order lines already in SelectOrderDetailTemp{posComID} into per-line material
    ''' usage in MaterialUseInSale{posComID}, using MaterialInSale{posComID} as a staging table that
    ''' is dropped at the end. The function never sets its return value, so it yields 0.
    ''' </summary>
    Private Shared Function GenerateMaterialUseInSaleFromSelectOrderDetailTempForSaleDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal programPropertyList As List(Of pRoMiSeProgramProperty.ProgramPropertyFunction.ProgramProperty_Data), ByVal posComID As Integer) As Integer
        Dim str As String

        ' This runs before the inserts below, because the component insert joins
        ' ProductTempForValidSaleMode{posComID}. That table pairs each order's product, sale mode
        ' and sale date with the product and sale mode whose components are used.
        CheckValidSaleModeForGenerateMaterialUseInSale(dbUtil, objCnn, programPropertyList, posComID)

        ' Dropping before creating discards staging rows left by an earlier run for the same
        ' posComID.
        str = "Drop Table If Exists MaterialInSale" & posComID & "; "
        dbUtil.sqlExecute(str, objCnn)
        str = "Create Table If Not Exists MaterialInSale" & posComID & "(TransactionID int NOT NULL, ComputerID int NOT NULL, " & _
                "OrderDetailID int NOT NULL, TransactionStatusID int NOT NULL, OrderStatusID int NOT NULL, " & _
                "ReceiptDocType int NOT NULL, MaterialID int NOT NULL, UseAmount decimal(18,4), StockInvID int NOT NULL, ShopID int NOT NULL, " & _
                "SaleDate date NULL, VoidDate datetime NULL, CloseComputerID int NOT NULL); "

        dbUtil.sqlExecute(str, objCnn)

        'For Set 
        str = "Insert INTO MaterialInSale" & posComID & _
                "(TransactionID, ComputerID, OrderDetailID, " & _
                " TransactionStatusID, OrderStatusID, ReceiptDocType, MaterialID, UseAmount, StockInvID, " & _
                " ShopID, SaleDate, VoidDate, CloseComputerID) " & _
                "Select od.TransactionID, od.ComputerID, od.OrderDetailID, od.TransactionStatusID, " & _
                " od.OrderStatusID, od.ReceiptDocType, pc.MaterialID, Sum(pc.MaterialAmount * od.Amount), " & _
                " od.StockInvID, od.ShopID, od.SaleDate, od.VoidDate, od.CloseComputerID From SelectOrderDetailTemp" & posComID & _
                " od, ProductTempForValidSaleMode" & posComID & " p, PComponentGroup pg, " & _
                " ProductComponent pc " & _
                "Where od.ProductID = p.MainProductID AND od.SaleMode = p.MainSaleMode AND od.SaleDate = p.SaleDate AND " & _
                " ((od.ProductSetType = p.ProductSet AND od.ProductSetType <> 1) OR (od.ProductSetType = - p.ProductSet AND od.ProductSetType = 1)) AND " & _
                " p.ValidProductID = pg.ProductID AND pg.SaleMode = 1 AND pg.PGroupID = pc.PGroupID AND " & _
                " pg.ProductID = pc.ProductID AND p.ValidSaleMode = pc.SaleMode AND " & _
                " pg.StartDate <= od.SaleDate AND ((pg.EndDate IS NULL) OR (pg.EndDate >= od.SaleDate)) AND " & _
                " p.ProductSet IN (0,3,12,14,15,16,-4,-6,-16,-17, -1) Group by od.TransactionID, od.ComputerID, od.OrderDetailID, pc.MaterialID, od.StockInvID, " & _
                " od.SaleDate, od.CloseComputerID "
        ' Each material's use is MaterialAmount times the order line's Amount, summed per order
        ' line and material; for example, 2 portions with a component of 0.15 give 0.3. Lines of
        ' ProductSetType 1 match the negated p.ProductSet, while other types need an exact match.
        ' Component groups must have SaleMode 1 and be in date on the sale date, and only the
        ' listed ProductSet values are expanded.
        dbUtil.sqlExecute(str, objCnn)

        'For UnSelectComponent
        str = "Insert INTO MaterialInSale" & posComID & _
                "(TransactionID, ComputerID, OrderDetailID, " & _
                " TransactionStatusID, OrderStatusID, ReceiptDocType, MaterialID, UseAmount, StockInvID, " & _
                " ShopID, SaleDate, VoidDate, CloseComputerID) " & _
                "Select od.TransactionID, od.ComputerID, od.OrderDetailID, od.TransactionStatusID, " & _
                " od.OrderStatusID, od.ReceiptDocType, ou.MaterialID, - Sum(ou.MaterialAmount), " & _
                " od.StockInvID, od.ShopID, od.SaleDate, od.VoidDate, od.CloseComputerID From SelectOrderDetailTemp" & posComID & _
                " od, OrderUnSelectComponent ou " & _
                "Where od.OrderDetailID = ou.OrderDetailID AND od.TransactionID = ou.TransactionID AND " & _
                " od.ComputerID = ou.ComputerID Group by od.TransactionID, od.ComputerID, od.OrderDetailID, ou.MaterialID, od.StockInvID, " & _
                " od.SaleDate, od.CloseComputerID "

        ' Components the customer left out are stored as negative sums of MaterialAmount and are
        ' not multiplied by the order Amount. An omitted 0.05 therefore gives a -0.05 row that
        ' offsets the positive row when the two are merged below.
        dbUtil.sqlExecute(str, objCnn)

        'Create MaterialUseInSale By sum Material For Each Order
        str = "Drop Table If Exists MaterialUseInSale" & posComID & "; "
        ' The previous result table is dropped so that only this run's lines end up in it.
        dbUtil.sqlExecute(str, objCnn)

        ' The final table adds each material's small unit id and name beside the amounts.
        str = "Create Table If Not Exists MaterialUseInSale" & posComID & _
                "(TransactionID int NOT NULL, ComputerID int NOT NULL, " & _
                "OrderDetailID int NOT NULL, TransactionStatusID int NOT NULL, OrderStatusID int NOT NULL, " & _
                "ReceiptDocType int NOT NULL, MaterialID int NOT NULL, UseAmount decimal(18,4), StockInvID int NOT NULL, " & _
                "ShopID int NOT NULL, SaleDate date NULL, VoidDate datetime NULL," & _
                "CloseComputerID int NOT NULL, UnitSmallID int NOT NULL, UnitSmallName varchar(50) NULl); "
        dbUtil.sqlExecute(str, objCnn)

        str = "Insert INTO MaterialUseInSale" & posComID & "(TransactionID, ComputerID, OrderDetailID, " & _
                " TransactionStatusID, OrderStatusID, ReceiptDocType, MaterialID, UseAmount, StockInvID, " & _
                " ShopID, SaleDate, VoidDate, CloseComputerID, UnitSmallID, UnitSmallName) " & _
                "Select mus.TransactionID, mus.ComputerID, mus.OrderDetailID, mus.TransactionStatusID, " & _
                " mus.OrderStatusID, mus.ReceiptDocType, mus.MaterialID, Sum(mus.UseAmount), " & _
                " mus.StockInvID, mus.ShopID, mus.SaleDate, mus.VoidDate, mus.CloseComputerID, " & _
                " us.UnitSmallID, us.UnitSmallName From MaterialInSale" & posComID & " mus, Materials m, UnitSmall us " & _
                "Where mus.MaterialID = m.MaterialID AND m.UnitSmallID = us.UnitSmallID AND m.Deleted = 0 " & _
                "Group by mus.TransactionID, mus.ComputerID, mus.OrderDetailID, mus.TransactionStatusID, " & _
                " mus.OrderStatusId, mus.ReceiptDocType, mus.MaterialID, mus.StockInvID, mus.ShopID, mus.SaleDate, " & _
                " mus.VoidDate, mus.CloseComputerID, us.UnitSmallID, us.UnitSmallName "

        ' Positive and negative staging rows are summed per order line and material; for example,
        ' 0.3 + (-0.05) gives 0.25. The inner joins keep only materials with Deleted = 0 whose
        ' UnitSmallID exists in UnitSmall, so other materials drop out. Rows whose sum is zero are
        ' still inserted.
        dbUtil.sqlExecute(str, objCnn)
        ' After the merge only MaterialUseInSale{posComID} remains for the steps that follow.
        str = "Drop Table If Exists MaterialInSale" & posComID & "; "
        dbUtil.sqlExecute(str, objCnn)
    End Function

    ''' <summary>
    ''' Reads HeadOrBranch from the first Property row inside objTrans and forwards every argument
    ''' plus that value to the overload that takes headOrBranch.
    ''' </summary>
    Public Shared Function CreateSaleStockMaterialForSaleDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal transactionTableName As String, ByVal staffID As Integer, ByVal posComID As Integer, ByVal updateDateTime As String, ByVal isCalSaleMaterial As Boolean, ByVal isCalVoidMaterial As Boolean) As Integer
        Dim str As String
        Dim dtProperty As DataTable
        Dim headOrBranch As Integer

        str = "Select * From Property "
        dtProperty = dbUtil.List(str, objCnn, objTrans)
        ' If Property has no rows, Exit Function returns the Integer default 0 and nothing is
        ' created.
        If dtProperty.Rows.Count = 0 Then Exit Function
        headOrBranch = CInt(dtProperty.Rows(0).Item("HeadOrBranch"))
        Return CreateSaleStockMaterialForSaleDocument(dbUtil, objCnn, objTrans, headOrBranch, transactionTableName, staffID, posComID, updateDateTime, isCalSaleMaterial, isCalVoidMaterial)
    End Function

End Class
