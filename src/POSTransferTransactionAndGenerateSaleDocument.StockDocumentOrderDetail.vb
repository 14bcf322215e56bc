Imports pRoMiSeProgramProperty.ProgramPropertyFunction

Partial Public Class POSTransferTransactionAndGenerateSaleDocument

    ''' <summary>
    ''' Fills SelectOrderDetailTemp&lt;posComID&gt; with the order details of one transaction. A
    ''' transaction is identified by transID together with comID, since header and detail are always
    ''' joined on both TransactionID and ComputerID. Header and detail table names are passed in, so
    ''' the same query can run on different table sets.
    ''' </summary>
    Private Shared Function CreateTransactionDetailForCalculateStockForSpecificTransactionForDocument(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal transID As Integer, ByVal comID As Integer, ByVal transactionTableName As String, ByVal orderDetailTableName As String, ByVal createOnlyOrderID As String, ByVal posComID As Integer, ByVal saleDate As Date, ByVal usingInvFromPrinter As Boolean, ByVal isForRedeemTransaction As Boolean) As Integer
        ' The insert below targets SelectOrderDetailTemp & posComID, so the table must exist
        ' before it runs.
        Call CreateSelectOrderDetailTempTable(dbUtil, objCnn, posComID, False)

        Dim strStmt As String
        ' Appended to every non-redeem query, including both halves of the UNION, so order details
        ' with OrderStatusID 3 never reach the temp table there. The redeem branch does not append
        ' it.
        Dim strVoidOrder As String = " AND od.OrderStatusID <> 3 "

        ' createOnlyOrderID goes into the IN list as written, so it must be a comma-separated list
        ' of IDs. An empty string keeps all details. It rides on strVoidOrder, so the redeem
        ' branch ignores it too.
        If createOnlyOrderID <> "" Then
            'Only some list of order detail will be updated
            strVoidOrder = strVoidOrder & " AND od.OrderDetailID IN (" & createOnlyOrderID & ") "
        End If

        ' Redeem rows get a fixed OrderStatusID 1, SaleMode 1 and ProductSetType 0, with
        ' CloseComputerID taken from ot.ComputerID. Only details with IsCreateVoucherCoupon = 0
        ' are kept. Every branch here stores the saleDate argument as SaleDate, not the header's
        ' own date.
        If isForRedeemTransaction = False Then
            ' Non-printer mode takes StockInvID from the transaction header for every detail line.
            If usingInvFromPrinter = False Then
                'ใช้สูตรเดิม เก็บ Stock By Printer แยกต่างหาก คือใช้ StockInvID จาก TransactionHD แล้วนำค่านั้นไปคำนวณ Stock Product ใน StockInvID นั้น 
                'This code is old. Stock By Printer selling by tableNo is separated from sale computer.
                'New Code will stock by table and printer location in table.
                'Take StockInvID property from Transaction HD to OrderDetail.
                strStmt = "Insert INTO SelectOrderDetailTemp" & posComID & "(" &
                          "TransactionID, ComputerID, " &
                          " OrderDetailID, OrderStatusID, ProductID, SaleMode, Amount, ProductSetType, StockInvID, " &
                          " SaleDate, CloseComputerID, ShopID) " &
                          "Select od.TransactionID, od.ComputerID, od.OrderDetailID, " &
                          "od.OrderStatusID, od.ProductID, " &
                          " od.SaleMode, od.Amount, od.ProductSetType, ot.StockInvID, " & _
                          pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate) & ", " &
                          " ot.CloseComputerID, ot.ShopID " &
                          "From " & transactionTableName & " ot, " & orderDetailTableName & " od " &
                          "Where ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND " &
                          " ot.TransactionID = " & transID & " AND ot.ComputerID = " & comID & " " & _
                          strVoidOrder

            Else
                'Stock By Printer selling by tableNo is separated from sale computer.
                'New Code will stock by table and printer location in table.
                '1. ส่วน Stock ตาม Printer แยก จะ Join กับ Table และ Printer เพื่อดู StockInv จาก Location ของ Printer
                strStmt = "Insert INTO SelectOrderDetailTemp" & posComID & "(" &
                          "TransactionID, ComputerID,  OrderDetailID, OrderStatusID, ProductID, SaleMode, Amount, " &
                          "ProductSetType, StockInvID,  SaleDate, CloseComputerID, ShopID) " &
                          "Select od.TransactionID, od.ComputerID, od.OrderDetailID, od.OrderStatusID, od.ProductID,  " &
                          "od.SaleMode, od.Amount, od.ProductSetType, pz.StockInvID, " & _
                          pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate) & ", " &
                          " ot.CloseComputerID, ot.ShopID From " & transactionTableName & " ot, " & orderDetailTableName & " od, " &
                          "TableNo t,  PrinterByTableZone pz " &
                          "Where ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND " &
                          " ot.TransactionID = " & transID & " AND ot.ComputerID = " & comID & " AND " &
                          " od.OrderTableID = t.TableID AND od.PrinterID = pz.PrinterID AND t.ZoneID = pz.ZoneID AND " &
                          " pz.StockInvID <> 0 " & strVoidOrder

                '2. เก็บ Stock สำหรับ Transaction ที่อาจจะ Sale ที่ Computer ตรงๆ แทน การ Sale by Table จะใช้ ComputerID ที่ Close ทั้ง ComputerID ของ TransactionHD และ OrderDetail 
                strStmt = strStmt & " UNION " &
                          "Select od.TransactionID, od.ComputerID, od.OrderDetailID, od.OrderStatusID, od.ProductID,  " &
                          "od.SaleMode, od.Amount, od.ProductSetType, ot.StockInvID, " & _
                          pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate) & ", " &
                          " ot.CloseComputerID, ot.ShopID From " & transactionTableName & " ot " &
                          "JOIN " & orderDetailTableName & " od " &
                          " ON ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID " &
                          " LEFT OUTER JOIN TableNo t ON t.TableID = od.OrderTableID " &
                          "LEFT OUTER JOIN  PrinterByTableZone pz " &
                          "ON od.PrinterID = pz.PrinterID AND t.ZoneID = pz.ZoneID " &
                          "Where ot.TransactionID = " & transID & " AND ot.ComputerID = " & comID & " AND " &
                          " ((pz.StockInvID IS NULL) OR (pz.StockInvID = 0)) " & strVoidOrder
            End If
        Else
            'Transaction Redeem No need to gen Doc, No need to caculate stock by order detail and No need to split stock by tables.

            strStmt = "Insert INTO SelectOrderDetailTemp" & posComID & "(" &
                      "TransactionID, ComputerID,  OrderDetailID, OrderStatusID, ProductID, SaleMode, Amount, " &
                      "ProductSetType, StockInvID,  SaleDate, CloseComputerID, ShopID) " &
                      "Select od.TransactionID, od.ComputerID, od.OrderDetailID, " &
                      "1, od.ProductID, " &
                      "1, od.Amount, " &
                      "0, ot.StockInvID, " & _
                      pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate) & ", " &
                      " ot.ComputerID, ot.ShopID " &
                      "From " & transactionTableName & " ot, " & orderDetailTableName & " od " &
                      "Where ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND " &
                      " ot.TransactionID = " & transID & " AND ot.ComputerID = " & comID & " AND " &
                      "od.IsCreateVoucherCoupon = 0 "
            'Not order void when to redeem transaction.
            'ยังคง Field OrderStatusID คือเนื่องจาก
            '1. ไม่พบสาเหตุที่ต้อง Re-Generate OrderDetail ของ Redeem Transaction
            '2. ไม่ต้องเก็บ SubOrderID และ InputMatrixID จาก Original Transaction for determine EixtVoidOrder 
            '   - SubOrderID for case any original order can be expired. 
            '   - InputMatrixID for OrderSubFree.
        End If

        ' With printer stock, both SELECTs run as one INSERT. The first half takes StockInvID from
        ' the zone printer when the table zone and printer match with a non-zero StockInvID. The
        ' second half keeps details with no match or a zero StockInvID and uses the header's
        ' StockInvID. UNION drops identical rows, and OrderDetailID keeps distinct lines apart.
        ' The StockInv update below is given only posComID, so it must run after this insert has
        ' filled the table.
        Call dbUtil.sqlExecute(strStmt, objCnn)

        'Cal transaction for call stock when close transaction get source from selectOrderDetailTemp table.
        Call UpdateStockInvInSelectOrderDetailTempByProductStockToInvSettingAndSaleModeProductLevelProperty(dbUtil, objCnn, posComID)

        Return 0
    End Function

    ''' <summary>
    ''' Same fill for one shop and one sale date, limited to headers with ReceiptID &lt;&gt; 0 and
    ''' DocType equal to receiptHeaderID. transStatusID and orderStatusID are spliced into IN lists,
    ''' so each must be a non-empty comma-separated list. An empty one gives "IN ()", which MySQL
    ''' rejects.
    ''' </summary>
    Private Shared Function CreateTransactionDetailForCalculateStockForOneDayOneShopForDocument(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal transactionTableName As String, ByVal orderDetailTableName As String, ByVal shopID As Integer, ByVal receiptHeaderID As Integer, ByVal saleDate As Date, ByVal posComID As Integer, ByVal transStatusID As String, ByVal orderStatusID As String, ByVal usingInvFromPrinter As Boolean, ByVal isForRedeemTransaction As Boolean) As Integer
        Call CreateSelectOrderDetailTempTable(dbUtil, objCnn, posComID, False)

        Dim strStmt As String
        Dim strVoidOrder As String = " AND od.OrderStatusID <> 3 "

        ' The redeem branch matches RedeemDate instead of SaleDate and stores it as SaleDate. It
        ' does not use orderStatusID, ReceiptID or DocType.
        If isForRedeemTransaction = False Then
            If usingInvFromPrinter = False Then
                'ใช้สูตรเดิม เก็บ Stock By Printer แยกต่างหาก คือใช้ StockInvID จาก TransactionHD แล้วนำค่านั้นไปคำนวณ Stock Product ใน StockInvID นั้น 
                'This code is old. Stock By Printer selling by tableNo is separated from sale computer.
                'New Code will stock by table and printer location in table.
                'Take StockInvID property from Transaction HD to OrderDetail.
                strStmt = "Insert INTO SelectOrderDetailTemp" & posComID & "(" &
                          "TransactionID, ComputerID, " &
                          "OrderDetailID, OrderStatusID, ProductID, SaleMode, Amount, ProductSetType, StockInvID, " &
                          "SaleDate, CloseComputerID, ShopID) " &
                          "Select od.TransactionID, od.ComputerID, od.OrderDetailID, " &
                          "od.OrderStatusID, od.ProductID, " &
                          " od.SaleMode, od.Amount, od.ProductSetType, ot.StockInvID, ot.SaleDate, " &
                          "ot.CloseComputerID, ot.ShopID " & _
                          "From " & transactionTableName & " ot, " & orderDetailTableName & " od " &
                          "Where ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND ot.ReceiptID <> 0 AND " &
                          " ot.SaleDate = " & pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate) & " AND " &
                          "ot.TransactionStatusID IN (" & transStatusID & ") AND " &
                          " od.OrderStatusID IN (" & orderStatusID & ") AND ot.ShopID = " & shopID & " AND ot.DocType = " & receiptHeaderID & _
                          strVoidOrder
            Else
                'Stock By Printer selling by tableNo is separated from sale computer.
                'New Code will stock by table and printer location in table.
                '1. ส่วน Stock ตาม Printer แยก จะ Join กับ Table และ Printer เพื่อดู StockInv จาก Location ของ Printer
                strStmt = "Insert INTO SelectOrderDetailTemp" & posComID & "(" &
                      "TransactionID, ComputerID, OrderDetailID, OrderStatusID, ProductID, SaleMode, Amount, " &
                      "ProductSetType, StockInvID, SaleDate, CloseComputerID, ShopID) " &
                      "Select od.TransactionID, od.ComputerID, od.OrderDetailID, od.OrderStatusID, od.ProductID,  od.SaleMode, " &
                      "od.Amount, od.ProductSetType, pz.StockInvID, " & _
                      "ot.SaleDate, ot.CloseComputerID, ot.ShopID " & _
                      "From " & transactionTableName & " ot, " & orderDetailTableName & " od, " &
                      "TableNo t,  PrinterByTableZone pz " &
                      "Where ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND " &
                      " ot.SaleDate = " & pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate) & " AND " &
                      "ot.TransactionStatusID IN (" & transStatusID & ") AND " &
                      " od.OrderStatusID IN (" & orderStatusID & ") AND ot.ShopID = " & shopID & " AND ot.ReceiptID <> 0 AND ot.DocType = " & receiptHeaderID & " AND " &
                      "od.PrinterID = pz.PrinterID AND  od.OrderTableID = t.TableID AND t.ZoneID = pz.ZoneID AND " & _
                      "pz.StockInvID <> 0 " & strVoidOrder


                '2. เก็บ Stock สำหรับ Transaction ที่อาจจะ Sale ที่ Computer ตรงๆ แทน การ Sale by Table จะใช้ ComputerID ที่ Close ทั้ง ComputerID ของ TransactionHD และ OrderDetail 
                strStmt = strStmt & " UNION " &
                          "Select od.TransactionID, od.ComputerID, od.OrderDetailID, od.OrderStatusID, od.ProductID,  " &
                          "od.SaleMode, od.Amount, od.ProductSetType, ot.StockInvID, ot.SaleDate, " &
                          "ot.CloseComputerID, ot.ShopID From " & transactionTableName & " ot " &
                          "JOIN " & orderDetailTableName & " od " &
                          " ON ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID " &
                          " LEFT OUTER JOIN TableNo t ON od.OrderTableID = t.tableID " &
                          " LEFT OUTER JOIN PrinterByTableZone pz ON od.PrinterID = pz.PrinterID AND t.ZoneID = pz.ZoneID " &
                          "Where ot.SaleDate = " & pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate) & " AND " &
                          "ot.TransactionStatusID IN (" & transStatusID & ") AND " &
                          " od.OrderStatusID IN (" & orderStatusID & ") AND ot.ShopID = " & shopID & " AND ot.ReceiptID <> 0 AND ot.DocType = " & receiptHeaderID & " AND " &
                          " ((pz.StockInvID IS NULL) OR (pz.StockInvID = 0)) " & strVoidOrder
            End If
        Else
            'Transaction Redeem No need to gen Doc, No need to caculate stock by order detail and No need to split stock by tables.
            strStmt = "Insert INTO SelectOrderDetailTemp" & posComID & "(" &
                  "TransactionID, ComputerID, OrderDetailID, OrderStatusID, ProductID, SaleMode, Amount, " &
                  "ProductSetType, StockInvID, SaleDate, CloseComputerID, ShopID) " &
                  "Select od.TransactionID, od.ComputerID, od.OrderDetailID, " &
                  "1, od.ProductID, " &
                  "1, od.Amount, " &
                  "0, ot.StockInvID, " & _
                  "ot.RedeemDate, ot.ComputerID, ot.ShopID " &
                  "From " & transactionTableName & " ot, " & orderDetailTableName & " od " &
                  "Where ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND " &
                  " ot.RedeemDate = " & pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate) & " AND " &
                  "ot.TransactionStatusID IN (" & transStatusID & ") AND " &
                  " ot.ShopID = " & shopID & " AND " & _
                  "od.IsCreateVoucherCoupon = 0 "
            'Not order void when to redeem transaction.
            'ยังคง Field OrderStatusID คือเนื่องจาก
            '1. ไม่พบสาเหตุที่ต้อง Re-Generate OrderDetail ของ Redeem Transaction
            '2. ไม่ต้องเก็บ SubOrderID จาก Original Transaction for determine EixtVoidOrder 
            '   - SubOrderID for case any original order can be expired. 
            '   - InputMatrixID for OrderSubFree.

        End If

        ' SaleDate comes from ot.SaleDate here, which the filter makes equal to saleDate. The
        ' StockInv update below must follow this insert.
        Call dbUtil.sqlExecute(strStmt, objCnn)

        'Cal transaction for call stock when close transaction get source from selectOrderDetailTemp table.
        Call UpdateStockInvInSelectOrderDetailTempByProductStockToInvSettingAndSaleModeProductLevelProperty(dbUtil, objCnn, posComID)

        Return 0
    End Function

    ''' <summary>
    ''' Same fill across all shops for one sale date, for headers with AlreadyCalculateStock = 0.
    ''' There is no ReceiptID filter, shop filter or redeem branch here. transStatusID and
    ''' orderStatusID must be non-empty comma-separated lists.
    ''' </summary>
    Private Shared Function CreateTransactionDetailForCalculateStockForNotCalculateStockYetForDocument(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal transactionTableName As String, ByVal orderDetailTableName As String, ByVal receiptHeaderID As Integer, ByVal posComID As Integer, ByVal transStatusID As String, ByVal orderStatusID As String, ByVal saleDate As Date, ByVal usingInvFromPrinter As Boolean) As Integer
        Call CreateSelectOrderDetailTempTable(dbUtil, objCnn, posComID, False)

        Dim strStmt As String
        Dim strVoidOrder As String = " AND od.OrderStatusID <> 3 "

        If usingInvFromPrinter = False Then
            'ใช้สูตรเดิม เก็บ Stock By Printer แยกต่างหาก คือใช้ StockInvID จาก TransactionHD แล้วนำค่านั้นไปคำนวณ Stock Product ใน StockInvID นั้น 
            'This code is old. Stock By Printer selling by tableNo is separated from sale computer.
            'New Code will stock by table and printer location in table.
            'Take StockInvID property from Transaction HD to OrderDetail.
            strStmt = "Insert INTO SelectOrderDetailTemp" & posComID & "(" &
                      "TransactionID, ComputerID, OrderDetailID, OrderStatusID, ProductID, SaleMode, Amount, " &
                      "ProductSetType, StockInvID, SaleDate, CloseComputerID, ShopID) " &
                      "Select od.TransactionID, od.ComputerID, od.OrderDetailID, " &
                      "od.OrderStatusID, od.ProductID, " &
                      " od.SaleMode, od.Amount, od.ProductSetType, ot.StockInvID, ot.SaleDate, " & _
                      "ot.CloseComputerID, ot.ShopID " &
                      "From " & transactionTableName & " ot, " & orderDetailTableName & " od " &
                      "Where ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND " &
                      " ot.AlreadyCalculateStock = 0 AND " &
                      "ot.TransactionStatusID IN (" & transStatusID & ") AND " &
                      " od.OrderStatusID IN (" & orderStatusID & ") AND ot.DocType = " & receiptHeaderID & " AND  " &
                      "ot.SaleDate = " & pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate) & strVoidOrder
        Else
            'Stock By Printer selling by tableNo is separated from sale computer.
            'New Code will stock by table and printer location in table.
            '1. ส่วน Stock ตาม Printer แยก จะ Join กับ Table และ Printer เพื่อดู StockInv จาก Location ของ Printer
            strStmt = "Insert INTO SelectOrderDetailTemp" & posComID & "(" &
                  "TransactionID, ComputerID, OrderDetailID, OrderStatusID, ProductID, SaleMode, Amount, " &
                  "ProductSetType, StockInvID, SaleDate, CloseComputerID, ShopID) " &
                  "Select od.TransactionID, od.ComputerID, od.OrderDetailID, od.OrderStatusID, od.ProductID,  od.SaleMode, " &
                  "od.Amount, od.ProductSetType, pz.StockInvID, " & _
                  "ot.SaleDate, ot.CloseComputerID, ot.ShopID " & _
                  "From " & transactionTableName & " ot, " & orderDetailTableName & " od, " &
                  "TableNo t,  PrinterByTableZone pz " &
                  "Where ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND " &
                  " ot.AlreadyCalculateStock = 0 AND " &
                  "ot.TransactionStatusID IN (" & transStatusID & ") AND " &
                  " od.OrderStatusID IN (" & orderStatusID & ") AND ot.DocType = " & receiptHeaderID & " AND  " &
                  "ot.SaleDate = " & pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate) & " AND " & _
                  "od.PrinterID = pz.PrinterID AND  od.OrderTableID = t.TableID AND t.ZoneID = pz.ZoneID AND " & _
                  "pz.StockInvID <> 0 " & strVoidOrder

            '2. เก็บ Stock สำหรับ Transaction ที่อาจจะ Sale ที่ Computer ตรงๆ แทน การ Sale by Table จะใช้ ComputerID ที่ Close ทั้ง ComputerID ของ TransactionHD และ OrderDetail 
            strStmt = strStmt & " UNION " &
                  "Select od.TransactionID, od.ComputerID, od.OrderDetailID, od.OrderStatusID, od.ProductID,  " &
                  "od.SaleMode, od.Amount, od.ProductSetType, ot.StockInvID, ot.SaleDate, " &
                  "ot.CloseComputerID, ot.ShopID " &
                  "From " & transactionTableName & " ot " &
                  "JOIN " & orderDetailTableName & " od " &
                  " ON ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID " &
                  " LEFT OUTER JOIN TableNo t ON t.TableID = od.OrderTableID " &
                  " LEFT OUTER JOIN PrinterByTableZone pz ON od.PrinterID = pz.PrinterID AND t.ZoneID = pz.ZoneID " &
                  "Where ot.AlreadyCalculateStock = 0 AND " &
                  "ot.TransactionStatusID IN (" & transStatusID & ") AND " &
                  " od.OrderStatusID IN (" & orderStatusID & ") AND ot.DocType = " & receiptHeaderID & " AND  " &
                  "ot.SaleDate = " & pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate) & " AND  " &
                  "((pz.PrinterID IS NULL) OR (pz.StockInvID = 0)) " & strVoidOrder
        End If

        ' Runs the single INSERT, or the INSERT ... UNION in printer mode. The StockInv update
        ' below reads the filled table, so it must come after.
        Call dbUtil.sqlExecute(strStmt, objCnn)

        'Cal transaction for call stock when close transaction get source from selectOrderDetailTemp table.
        Call UpdateStockInvInSelectOrderDetailTempByProductStockToInvSettingAndSaleModeProductLevelProperty(dbUtil, objCnn, posComID)

        Return 0
    End Function

    ''' <summary>
    ''' Builds ProductTempForValidSaleMode&lt;posComID&gt; from the rows already in
    ''' SelectOrderDetailTemp&lt;posComID&gt;, so one of the fill methods above must run first. For
    ''' each sold product, and for each material of its sets, it records the sale mode its
    ''' components are defined under, falling back to the minimum sale mode.
    ''' </summary>
    Private Shared Function CheckValidSaleModeForGenerateMaterialUseInSale(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal programPropertyList As List(Of pRoMiSeProgramProperty.ProgramPropertyFunction.ProgramProperty_Data), ByVal posComID As Integer) As Integer

        Dim strStmt As String
        ' The table name carries posComID, so each computer keeps its own copy. Dropping it first
        ' means the table always starts empty for this run.
        Dim strDelTable As String = "Drop Table If Exists ProductTempForValidSaleMode" & posComID & "; "

        Call dbUtil.sqlExecute(strDelTable, objCnn)
        ' BaseAmount defaults to 1. The seed insert also sets it to 1 explicitly.
        strDelTable = "Create Table If Not Exists ProductTempForValidSaleMode" & posComID & " " &
                        "(MainProductID int NOT NULL, MainSaleMode int NOT NULL, ProductSet int NOT NULL, SaleDate date, " &
                        "ValidProductID int NOT NULL, ValidSaleMode int NOT NULL, BaseAmount decimal(18,4) NOT NULL DEFAULT '1' ); "

        Call dbUtil.sqlExecute(strDelTable, objCnn)
        ' Seeds one row per distinct product, sale mode, set type and date, with each product
        ' valid for its own sale mode and BaseAmount 1. Amount is not carried, so repeated order
        ' lines collapse into one row. Only the listed ProductSetType values enter, and others get
        ' no row. Redeem rows are stored with type 0 and sale mode 1, so they are always seeded.
        strStmt = "INSERT INTO ProductTempForValidSaleMode" & posComID & "(MainProductID, MainSaleMode, ProductSet, SaleDate, " &
                    " ValidProductID, ValidSaleMode, BaseAmount) " &
                    "Select Distinct ProductID, SaleMode, ProductSetType, SaleDate, " &
                    "ProductID ,SaleMode, 1 " & _
                    "From SelectOrderDetailTemp" & posComID & " " &
                    "Where ProductSetType IN (0,3,7,12,14,15,16,-4,-6,-16,-17,1,-2) "

        Call dbUtil.sqlExecute(strStmt, objCnn)

        'สำหรับ Product ที่มี PGroup - Material เช่น พวก Beverage
        Dim intMinSaleMode As Integer

        intMinSaleMode = GetProgramPropertyValue(programPropertyList, 98, 0)   '98 = gnProperty_IDMinimumSaleMode
        ' A missing or zero setting falls back to sale mode 1. Rows already at this value are
        ' never reset.
        If intMinSaleMode = 0 Then intMinSaleMode = 1

        ' Cheap check first. When every row already uses the minimum sale mode, the component
        ' joins are skipped.
        strStmt = "Select * From ProductTempForValidSaleMode" & posComID & " " &
                    "Where ValidSaleMode <> " & intMinSaleMode
        Dim dt As DataTable

        dt = dbUtil.List(strStmt, objCnn)
        If dt.Rows.Count > 0 Then
            ' Finds seeded rows whose product has no ProductComponent for its own MainSaleMode
            ' under a component group active on that SaleDate. Groups are always looked up under
            ' sale mode 1. Set type 7 only matches group -1, and other types only match groups 0
            ' and up. A product with no active group at all also comes back here, since pc is then
            ' NULL.
            strStmt = "Select od.*, pg.SetGroupNo From ProductTempForValidSaleMode" & posComID & " od " &
                      "LEFT OUTER JOIN PComponentGroup pg " &
                      " ON od.ValidProductID = pg.ProductID AND pg.SaleMode = 1 AND pg.StartDate <= od.SaleDate AND " &
                      " (pg.EndDate Is NULL OR pg.EndDate >= od.SaleDate) AND " &
                      " ((od.ProductSet = 7 AND pg.SetGroupNo = -1) OR " &
                      " (od.ProductSet <> 7 AND pg.SetGroupNo >= 0)) LEFT OUTER JOIN ProductComponent pc " &
                      " ON pc.ProductID = pg.ProductID AND pc.SaleMode = od.MainSaleMode AND pc.PGroupID = pg.PGroupID " &
                      "Where pc.PGroupID IS NULL AND od.ValidSaleMode <> " & intMinSaleMode
            dt = dbUtil.List(strStmt, objCnn)

            For index As Integer = 0 To dt.Rows.Count - 1
                ' The update keys on ValidProductID, ValidSaleMode and SaleDate only, so every row
                ' sharing those three values moves to the minimum sale mode, whatever its
                ' MainProductID. A repeated row in dt finds nothing left to change. Example:
                ' product 10 sold in sale mode 2, with components stored only for sale mode 1,
                ' gets ValidSaleMode 1 when the minimum is 1.
                strStmt = "Update ProductTempForValidSaleMode" & posComID & " Set ValidSaleMode = " & intMinSaleMode &
                            " Where ValidProductID = " & dt.Rows(index).Item("ValidProductID") & " AND" &
                            " ValidSaleMode = " & dt.Rows(index).Item("ValidSaleMode") & " AND " &
                            " SaleDate = " & pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(dt.Rows(index).Item("SaleDate"))

                Call dbUtil.sqlExecute(strStmt, objCnn)
            Next
        End If

        'สำหรับ Product ที่มี PG และ เป็น Set
        'ประกอบด้วย Subcomponent ที่เป็น Materials, and Products (แบ่งเป็น component ตัวที่กลายเป็น Main ที่อยู่ใน PGroup และตัวที่กลายเป็น SubComponent ที่ไม่มี PGroup Term)
        'Materials
        strStmt = "INSERT INTO ProductTempForValidSaleMode" & posComID & "(MainProductID, MainSaleMode, ProductSet, SaleDate, " &
            " ValidProductID, ValidSaleMode, BaseAmount) " &
            "Select od.MainProductID, od.MainSaleMode, -1, od.SaleDate, pc.MaterialID, od.MainSaleMode, pc.MaterialAmount " &
            "From ProductTempForValidSaleMode" & posComID & " od, " &
                  "PComponentGroup pg, ProductComponent pc " &
            "Where od.MainProductID = pg.ProductID AND pg.SaleMode = 1 AND " &
            " pg.StartDate <= od.SaleDate AND (pg.EndDate Is NULL OR pg.EndDate >= od.SaleDate) AND " &
            " pg.PGroupID = pc.PGroupID AND pg.ProductID = pc.ProductID AND od.ValidSaleMode = pc.SaleMode AND " &
            "od.ProductSet IN (1,-2) "

        ' Expands set types 1 and -2 into their materials as new rows with ProductSet -1.
        ' ValidSaleMode is taken from MainSaleMode and BaseAmount from MaterialAmount. Example:
        ' set 5 in sale mode 2 with material 20 at 0.25 adds (5, 2, -1, date, 20, 2, 0.25). The
        ' join uses ValidSaleMode, so a set whose components are stored only under the minimum
        ' sale mode is expanded from those. The new rows carry -1, which is outside (1,-2), so
        ' they are never expanded again.
        Call dbUtil.sqlExecute(strStmt, objCnn)

        'Products that have set and component status is complete product
        strStmt = "Select * From ProductTempForValidSaleMode" & posComID & " " &
                  "Where ValidSaleMode <> " & intMinSaleMode & " AND ProductSet = -1 "

        dt = dbUtil.List(strStmt, objCnn)
        ' Only material rows still off the minimum sale mode are checked. If there are none, the
        ' join is skipped.
        If dt.Rows.Count > 0 Then
            'ส่วน SubProduct สำหรับที่ไม่ได้เป็น PG Term ไม่ต้อง Check SaleMode : SaleMode คนดูจะใช้ตามตัว Main ซึ่ง Insert ไว้จะเป็น SaleMode ของ parent อยู่แล้ว
            strStmt = "Select od.* From ProductTempForValidSaleMode" & posComID & " od " &
                        "LEFT OUTER JOIN PComponentGroup pg " &
                        " ON od.ValidProductID = pg.ProductID AND pg.SaleMode = 1 AND pg.StartDate <= od.SaleDate AND " &
                        " (pg.EndDate Is NULL OR pg.EndDate >= od.SaleDate) LEFT OUTER JOIN ProductComponent pc " &
                        " ON pc.ProductID = pg.ProductID AND pc.SaleMode = od.MainSaleMode AND pc.PGroupID = pg.PGroupID " &
                        "Where pc.PGroupID IS NULL AND od.ProductSet = -1 AND od.ValidSaleMode <> " & intMinSaleMode
            ' Second pass over the material rows only, with no SetGroupNo condition. A material
            ' with no component row for its parent's sale mode falls back to the minimum sale
            ' mode.
            dt = dbUtil.List(strStmt, objCnn)

            For index As Integer = 0 To dt.Rows.Count - 1
                ' ProductSet = -1 keeps this update off the seeded rows from the first pass, which
                ' may share product, mode and date.
                strStmt = "Update ProductTempForValidSaleMode" & posComID & " Set ValidSaleMode = " & intMinSaleMode &
                            " Where ValidProductID = " & dt.Rows(index).Item("ValidProductID") & " AND" &
                            " ValidSaleMode = " & dt.Rows(index).Item("ValidSaleMode") & " AND " &
                            " SaleDate = " & pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(dt.Rows(index).Item("SaleDate")) &
                            " AND ProductSet = -1 "

                Call dbUtil.sqlExecute(strStmt, objCnn)
            Next
        End If

        Return 0
    End Function


End Class
