' Moves point-of-sale data from the staging "Front" tables into the real tables, and prepares the
' material-usage data that sale documents are built from. Each Prepare function first builds
' temporary order detail for stock calculation, then calls the shared material-use generator with
' the POS program properties. The summary functions walk day by day, combine each computer's sale
' document into one shop document, and then write one summary log for the range. Each Transfer
' function copies rows with INSERT ... SELECT and then deletes the same rows from the Front table.
' These statements all run on the caller's connection and transaction, so a rollback undoes the
' copy and the delete together.
Imports POSDBSQLFront
Imports POSDBSQLFront.POSGenerateDBSQL
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil.pRoMiSeUtil
Imports pRoMiSeProgramProperty.ProgramPropertyFunction

Partial Public Class POSTransferTransactionAndGenerateSaleDocument


#Region "Sale Document of Front Table"
    ''' <summary>
    ''' Limits the work to one transaction. The detail-building call runs first and the material-use
    ''' generation runs second. createOnlyOrderID and usingInvFromPrinter are passed through to the
    ''' first call only.
    ''' </summary>
    Public Shared Function PrepareDataForCreateSaleDocumentForOneTransactionForSaleDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal programPropertyList As List(Of ProgramProperty_Data), ByVal transID As Integer, _
                                                                    ByVal comID As Integer, ByVal transactionTableName As String, ByVal orderDetailTableName As String, ByVal createOnlyOrderID As String, ByVal posComID As Integer, _
                                                                    ByVal usingInvFromPrinter As Boolean) As Integer


        CreateTransactionDetailForCalculateStockForSpecificTransactionForSaleDocument(dbUtil, objCnn, transID, comID, transactionTableName, orderDetailTableName, createOnlyOrderID, posComID, usingInvFromPrinter)

        GenerateMaterialUseInSaleFromSelectOrderDetailTempForSaleDocument(dbUtil, objCnn, programPropertyList, posComID)

    End Function
    ''' <summary>
    ''' Unlike the single-transaction version, this one loads the POS program properties itself for
    ''' the given shop and computer. It also decides the printer-zone inventory flag from the shop's
    ''' zones instead of taking it as a parameter.
    ''' </summary>
    Public Shared Function PrepareDataForCreateSaleDocumentForNotCalculateStockForSaleDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transactionTableName As String, ByVal orderDetailTableName As String, ByVal posComID As Integer, ByVal transDate As Date, ByVal shopID As Integer) As Integer

        Dim programPropertyList As List(Of ProgramProperty_Data) = ListProgramPropertyIntoList(dbUtil, objCnn, PropertyProgramType.POS, shopID, posComID)
        CreateTransactionDetailForCalculateStockForNotCalculateStockYetForSaleDocument(dbUtil, objCnn, transactionTableName, orderDetailTableName, posComID, transDate, IsUsingInventoryFromPrinterByZone(dbUtil, objCnn, shopID))

        GenerateMaterialUseInSaleFromSelectOrderDetailTempForSaleDocument(dbUtil, objCnn, programPropertyList, posComID)

    End Function
    ''' <summary>
    ''' Rebuilds one day for one shop. It reads from the real OrderTransaction and OrderDetail
    ''' tables rather than from the Front tables named by the callers of the other Prepare
    ''' functions.
    ''' </summary>
    Public Shared Function PrepareDataForReCreateSaleMaterialStockDocumentForOneDayOneShopForSaleDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer, ByVal saleDate As Date, ByVal posComID As Integer) As Integer

        Dim programPropertyList As List(Of ProgramProperty_Data) = ListProgramPropertyIntoList(dbUtil, objCnn, PropertyProgramType.POS, shopID, posComID)

        Dim transactionTableName As String = "OrderTransaction"
        Dim orderDetailTableName As String = "OrderDetail"
        CreateTransactionDetailForCalculateStockForOneDayOneShopForSaleDocument(dbUtil, objCnn, transactionTableName, orderDetailTableName, shopID, saleDate, posComID, IsUsingInventoryFromPrinterByZone(dbUtil, objCnn, shopID))

        GenerateMaterialUseInSaleFromSelectOrderDetailTempForSaleDocument(dbUtil, objCnn, programPropertyList, posComID)

    End Function
#End Region

    ''' <summary>
    ''' Returns True when at least one PrinterByTableZone row is linked to a table zone of this shop
    ''' with Deleted = 0. An empty result gives False.
    ''' </summary>
    Private Shared Function IsUsingInventoryFromPrinterByZone(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer) As Boolean
        Dim sql As String = "Select pz.* From TableZone tz, PrinterByTableZone pz Where tz.ShopID = " & shopID & " AND tz.ZoneID = pz.ZoneID AND Deleted = 0 "
        Dim printerZoneData As DataTable = dbUtil.List(sql, objCnn)
        If printerZoneData.Rows.Count = 0 Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' The query filters on SaleDocumentTypeID = receiptDocType, so when a row exists the sale
    ''' branch returns receiptDocType unchanged. For example, input 5 with a matching row gives 5.
    ''' Only the void branch yields a different value, and when several distinct pairs match, only
    ''' the first row is read. No matching row gives -1 in either mode.
    ''' </summary>
    Public Shared Function GetSaleAndVoidDocumentTypeForOtherReceipt(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal receiptDocType As Integer, _
                                                        ByVal isForSaleDocType As Boolean) As Integer
        Dim sql As String = "Select Distinct SaleDocumentTypeID, VoidDocumentTypeID From PaymentTypeMaterialDocument Where SaleDocumentTypeID = " & receiptDocType
        Dim paymentTypeDocument As DataTable = dbUtil.List(sql, objCnn, objTrans)
        If paymentTypeDocument.Rows.Count = 0 Then Return -1

        If isForSaleDocType Then
            Return paymentTypeDocument.Rows(0)("SaleDocumentTypeID")
        End If
        Return paymentTypeDocument.Rows(0)("VoidDocumentTypeID")
    End Function
    Public Shared Function GenerateSummarySaleDocumentFromBetweenDate(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                    ByVal headOrBranch As Integer, ByVal stockInvID As Integer, ByVal startDate As Date, ByVal endDate As Date, _
                                    ByVal staffID As Integer, ByVal posComID As Integer, ByVal updateDateTime As String) As Integer

        ' Swaps a reversed range so the loop still runs. A range from day 5 back to day 3 is
        ' processed as days 3, 4 and 5.
        If startDate > endDate Then
            Dim dateTemp As Date = endDate
            endDate = startDate
            startDate = dateTemp
        End If

        Dim loopStartDate As Date = startDate
        ' Both ends are inclusive. Each calendar day is combined once, even a day that may have no
        ' sale documents.
        Do Until loopStartDate > endDate

            ManageSaleDocument.CombineEachComputerSaleDocumentIntoOneShopSaleDocument(dbUtil, objCnn, objTrans, headOrBranch, stockInvID, loopStartDate, staffID, posComID, updateDateTime)

            loopStartDate = loopStartDate.AddDays(1)
        Loop

        ' Logs with type 0 and the requested range after the swap, not just the days that held
        ' data.
        ManageSaleDocument.InsertSaleDocumentSummaryLog(dbUtil, objCnn, objTrans, stockInvID, updateDateTime, 0, startDate, endDate, staffID)

    End Function

    Public Shared Function GenerateSummarySaleDocumentFromLastSaleDate(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                      ByVal headOrBranch As Integer, ByVal stockInvID As Integer, _
                                      ByVal staffID As Integer, ByVal posComID As Integer, ByVal updateDateTime As String) As Integer

        ' Starts from the date returned for the last summary. Because the query below uses >=,
        ' that date itself is combined again.
        Dim saleDate As Date = ManageSaleDocument.GetLastDocumentDateForGenerateSummarySaleDocument(dbUtil, objCnn, objTrans, stockInvID)

        Dim sql As String = " Select Distinct DocumentDate " & _
        " From SaleDocumentFront " & _
        " Where ProductLevelID = " & stockInvID & _
        " AND DocumentDate >= " & FormatDateForMySQL(saleDate) & _
        " Order by DocumentDate "
        Dim dataList As DataTable = dbUtil.List(sql, objCnn, objTrans)

        ' Only dates that actually have rows in SaleDocumentFront for this stock level are
        ' combined, in ascending order.
        For index As Integer = 0 To dataList.Rows.Count - 1

            ManageSaleDocument.CombineEachComputerSaleDocumentIntoOneShopSaleDocument(dbUtil, objCnn, objTrans, headOrBranch, stockInvID, dataList.Rows(index)("DocumentDate"), staffID, posComID, updateDateTime)

        Next

        ' Writes a type 1 log only when at least one date was combined. The logged range runs from
        ' the first to the last date found. When there is no data, nothing is logged.
        If dataList.Rows.Count > 0 Then
            saleDate = dataList.Rows(0)("DocumentDate")
            Dim toDate As Date = dataList.Rows(dataList.Rows.Count - 1)("DocumentDate")
            ManageSaleDocument.InsertSaleDocumentSummaryLog(dbUtil, objCnn, objTrans, stockInvID, updateDateTime, 1, saleDate, toDate, staffID)
        End If


    End Function

#Region "Order Process Detail"
    Public Shared Function TransferOrderProcessFromOneTransactionFromFrontToRealTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                        ByVal transID As Integer, ByVal transComID As Integer, ByVal transferTransID As Integer, ByVal transferTransComID As Integer, ByVal transferOnlyOrderID As String) As Integer


        ' Passes an empty sale date and -1 for shop, so the private worker takes the
        ' per-transaction branch. transID and transComID select the Front rows, and
        ' transferTransID and transferTransComID become the keys written into OrderProcessDetail.
        Return CInt(TransferOrderProcessFromFrontToRealTable(dbUtil, objCnn, objTrans, transID, transComID, transferTransID, transferTransComID, transferOnlyOrderID, "", -1))


    End Function
    Public Shared Function TransferOrderProcessFromOneDayFromFrontToRealTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal saleDate As String, ByVal shopID As Integer) As Integer

        ' Passing -1 for all transaction keys makes the worker take the shop-and-day branch.
        ' saleDate is concatenated into the SQL as it is, so it must already be a SQL date
        ' literal.
        Return CInt(TransferOrderProcessFromFrontToRealTable(dbUtil, objCnn, objTrans, -1, -1, -1, -1, "", saleDate, shopID))

    End Function
    Private Shared Function TransferOrderProcessFromFrontToRealTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                        ByVal transID As Integer, ByVal transComID As Integer, ByVal transferTransID As Integer, ByVal transferTransComID As Integer, ByVal transferOnlyOrderID As String, ByVal saleDate As String, ByVal shopID As Integer) As Boolean

        Dim primaryKeyArr As String()
        ' Both keys must be other than -1 to select one transaction. If only one of them is -1,
        ' the shop-and-day branch is used instead.
        If transID <> -1 And transComID <> -1 Then
            ' TransactionID and ComputerID are passed as the key array, and the insert below
            ' appends them after the generated column list. They must therefore be left out of
            ' that list, so their values can be replaced by the transfer keys.
            ReDim primaryKeyArr(1)
            primaryKeyArr(0) = "TransactionID"
            primaryKeyArr(1) = "ComputerID"
        Else
            ' An empty key array copies every column unchanged, which keeps the Front row's own
            ' TransactionID and ComputerID.
            ReDim primaryKeyArr(-1)
        End If
        Dim columnList As String = POSGenerateDBSQL.GenerateAllColumnSQL(dbUtil, objCnn, objTrans, "OrderProcessDetail", primaryKeyArr)

        Dim sql As String
        If transID <> -1 And transComID <> -1 Then
            sql = "INSERT INTO OrderProcessDetail(" & columnList & ", TransactionID, ComputerID) " & _
               "SELECT " & columnList & ", " & transferTransID & ", " & transferTransComID & _
               " FROM OrderProcessDetailFront " & _
               "Where TransactionID = " & transID & " AND ComputerID = " & transComID & " "
            ' transferOnlyOrderID is a ready-made comma-separated list placed inside IN (...). An
            ' empty string transfers every order detail of the transaction.
            If transferOnlyOrderID <> "" Then
                sql &= " AND OrderDetailID IN (" & transferOnlyOrderID & ") "
            End If
        Else
            sql = "INSERT INTO OrderProcessDetail(" & columnList & ") " & _
               "SELECT " & columnList & " FROM OrderProcessDetailFront Where ProductLevelID = " & shopID & " AND OrderDate = " & saleDate
        End If
        dbUtil.sqlExecute(sql, objCnn, objTrans)
        ' The delete repeats exactly the filters of the insert, so only the rows just copied leave
        ' the Front table. It runs after the insert so that no row is removed before it is copied.
        sql = "Delete From OrderProcessDetailFront "
        If transID <> -1 And transComID <> -1 Then
            sql &= "Where TransactionID = " & transID & " AND ComputerID = " & transComID

            If transferOnlyOrderID <> "" Then
                sql &= " AND OrderDetailID IN (" & transferOnlyOrderID & ") "
            End If
        Else
            sql &= "Where ProductLevelID = " & shopID & " AND OrderDate = " & saleDate
        End If
        dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function
    ''' <summary>
    ''' Runs three copy-then-delete passes: voucher use, voucher purchase detail, and voucher sync
    ''' log. The first two take every Front row up to and including saleDate, not just that day.
    ''' </summary>
    Public Shared Function TransferEVoucherUseInfoFromFrontToRealTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal saleDate As String, ByVal shopID As Integer) As Boolean
        Dim primaryKeyArr As String()
        ReDim primaryKeyArr(-1)

        '===== EVoucherUseInfo

        Dim columnList As String = POSGenerateDBSQL.GenerateAllColumnSQL(dbUtil, objCnn, objTrans, "EVoucher_UseInfoFront", primaryKeyArr)
        ' The prefixed column list is used in the SELECT because the Front table is joined to the
        ' real table, and the unprefixed names would be ambiguous.
        Dim columnListWithPrefix As String = POSGenerateDBSQL.GenerateAllColumnSQL(dbUtil, objCnn, objTrans, "EVoucher_UseInfoFront", "evf.", primaryKeyArr)

        ' The left join with the "IS NULL" test inserts only rows whose TransactionID, ComputerID
        ' and VoucherSerialNumber are not already in EVoucher_UseInfo, so a rerun adds no
        ' duplicates.
        Dim sql As String = "INSERT INTO EVoucher_UseInfo(" & columnList & ") " & _
               "SELECT " & columnListWithPrefix & " FROM EVoucher_UseInfoFront evf LEFT OUTER JOIN EVoucher_UseInfo ev ON evf.TransactionID = ev.TransactionID AND  evf.ComputerID = ev.ComputerID AND evf.VoucherSerialNumber = ev.VoucherSerialNumber " & _
               "Where evf.POS_ShopID = " & shopID & " AND evf.SaleDate <= " & saleDate & " AND ev.ComputerID IS NULL "
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        ' Deletes all matching Front rows, including any that the insert skipped because they
        ' already existed in the real table.
        sql = "Delete From EVoucher_UseInfoFront  Where POS_ShopID = " & shopID & " AND SaleDate <= " & saleDate
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        '===== EVoucherPurchaseVoucherDetail

        columnList = POSGenerateDBSQL.GenerateAllColumnSQL(dbUtil, objCnn, objTrans, "EVoucher_PurchaseVoucherDetail", primaryKeyArr)
        columnListWithPrefix = POSGenerateDBSQL.GenerateAllColumnSQL(dbUtil, objCnn, objTrans, "EVoucher_PurchaseVoucherDetail", "epf.", primaryKeyArr)

        ' Uses the same anti-join pattern as above, matched on four columns including
        ' OrderDetailID.
        sql = "INSERT INTO EVoucher_PurchaseVoucherDetail(" & columnList & ") " & _
               "SELECT " & columnListWithPrefix & " FROM EVoucher_PurchaseVoucherDetailFront epf LEFT OUTER JOIN EVoucher_PurchaseVoucherDetail ep ON  epf.TransactionID = ep.TransactionID AND epf.ComputerID = ep.ComputerID AND epf.OrderDetailID = ep.OrderDetailID AND  epf.VoucherSerialNumber = ep.VoucherSerialNumber " & _
               "Where epf.POS_ShopID = " & shopID & " AND epf.SaleDate <= " & saleDate & " AND ep.TransactionID IS NULL "
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        sql = "Delete From EVoucher_PurchaseVoucherDetailFront Where POS_ShopID = " & shopID & " AND SaleDate <= " & saleDate
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        '===== Voucher_SyncLog
        columnList = POSGenerateDBSQL.GenerateAllColumnSQL(dbUtil, objCnn, objTrans, "Voucher_SyncLog", primaryKeyArr)
        columnListWithPrefix = POSGenerateDBSQL.GenerateAllColumnSQL(dbUtil, objCnn, objTrans, "Voucher_SyncLog", "vf.", primaryKeyArr)


        ' BrandID comes from the first Property row. It falls back to 0 when the table is empty or
        ' has no BrandID column, and then the renumbering below is skipped.
        sql = "Select * From Property "
        Dim propertyTable As DataTable = dbUtil.List(sql, objCnn, objTrans)
        Dim brandID As Integer
        If propertyTable.Rows.Count = 0 Then
            brandID = 0
        ElseIf propertyTable.Columns.Contains("BrandID") Then
            brandID = propertyTable.Rows(0)("BrandID")
        Else
            brandID = 0
        End If
        ' Shifts synced log rows whose ShopID equals an offset plus shopID back to the plain
        ' shopID, subtracting the same offset from ShopID, TransactionID and ComputerID. With
        ' brandID 3 and shopID 12, the first offset is 30000000, so a row with ShopID 30000012
        ' becomes ShopID 12. The second offset is 30000, which matches ShopID 30012.
        If brandID > 0 Then
            Dim unUsedBrandStartOrderID As Integer = brandID * 10000000

            sql = "Update Voucher_SyncLogFront Set ShopID = ShopID - " & unUsedBrandStartOrderID & ", TransactionID = TransactionID - " & unUsedBrandStartOrderID & ", ComputerID = ComputerID - " & unUsedBrandStartOrderID & " Where SyncStatus = 1 AND ShopID = " & unUsedBrandStartOrderID + shopID
            dbUtil.sqlExecute(sql, objCnn, objTrans)

            unUsedBrandStartOrderID = brandID * 10000

            sql = "Update Voucher_SyncLogFront Set ShopID = ShopID - " & unUsedBrandStartOrderID & ", TransactionID = TransactionID - " & unUsedBrandStartOrderID & ", ComputerID = ComputerID - " & unUsedBrandStartOrderID & " Where SyncStatus = 1 AND ShopID = " & unUsedBrandStartOrderID + shopID
            dbUtil.sqlExecute(sql, objCnn, objTrans)
        End If

        ' Runs after the renumbering, so rows that were just shifted back to shopID are included.
        ' Only rows with SyncStatus 1 and a LogUDID not already present in Voucher_SyncLog are
        ' inserted.
        sql = "INSERT INTO Voucher_SyncLog(" & columnList & ") " & _
               "SELECT " & columnListWithPrefix & " FROM Voucher_SyncLogFront vf LEFT OUTER JOIN Voucher_SyncLog v ON vf.LogUDID = v.LogUDID Where vf.ShopID = " & shopID & " AND vf.SyncStatus = 1 AND v.LogUDID Is NULL "
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        ' Only rows with SyncStatus 1 are removed. Rows with any other status stay in the Front
        ' table for a later run.
        sql = "Delete From Voucher_SyncLogFront  Where ShopID = " & shopID & " AND SyncStatus = 1 "
        dbUtil.sqlExecute(sql, objCnn, objTrans)


    End Function
#End Region

#Region "Kitchen Display Order Process Detail"
    ''' <summary>
    ''' Copies three KDS tables for one shop and one day, then clears them from the Front tables.
    ''' Header and detail rows are filtered on OrderDate, and transaction detail rows on SaleDate.
    ''' There is no existence check here, unlike the voucher transfer.
    ''' </summary>
    Public Shared Function TransferKDSOrderProcessHeaderAndDetailFromFrontToRealTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal saleDate As String, ByVal shopID As Integer) As Boolean
        Dim primaryKeyArr As String()
        ReDim primaryKeyArr(-1)

        '===== KDS_OrderProcessHeader
        Dim columnList As String = POSGenerateDBSQL.GenerateAllColumnSQL(dbUtil, objCnn, objTrans, "KDS_OrderProcessHeader", primaryKeyArr)

        Dim sql As String
        sql = "INSERT INTO KDS_OrderProcessHeader(" & columnList & ") " & _
               "SELECT " & columnList & " FROM KDS_OrderProcessHeaderFront " & _
               "Where ShopID = " & shopID & " AND OrderDate = " & saleDate
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        '===== KDS_OrderProcessDetail
        columnList = POSGenerateDBSQL.GenerateAllColumnSQL(dbUtil, objCnn, objTrans, "KDS_OrderProcessDetail", primaryKeyArr)

        sql = "INSERT INTO KDS_OrderProcessDetail(" & columnList & ") " & _
               "SELECT " & columnList & " FROM KDS_OrderProcessDetailFront Where ShopID = " & shopID & " AND OrderDate = " & saleDate
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        '===== KDSTransactionDetail
        columnList = POSGenerateDBSQL.GenerateAllColumnSQL(dbUtil, objCnn, objTrans, "KDSTransactionDetail", primaryKeyArr)

        sql = "INSERT INTO KDSTransactionDetail(" & columnList & ") " & _
               "SELECT " & columnList & " FROM KDSTransactionDetailFront Where ShopID = " & shopID & " AND SaleDate = " & saleDate
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        '---------------------------------------------------------
        'Clear from front

        sql = "Delete From KDS_OrderProcessHeaderFront Where ShopID = " & shopID & " AND OrderDate = " & saleDate
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        sql = "Delete From KDS_OrderProcessDetailFront Where ShopID = " & shopID & " AND OrderDate = " & saleDate
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        sql = "Delete From KDSTransactionDetailFront Where ShopID = " & shopID & " AND SaleDate = " & saleDate
        dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function
#End Region

#Region "Delivery Transfer Out"
    ''' <summary>
    ''' Copies the transfer-out rows of one transaction. It then also deletes that transaction's
    ''' Front delivery detail and OrderTransactionFront rows, which this method does not copy
    ''' anywhere.
    ''' </summary>
    Public Shared Function TransferDeliveryTransferOutFromFrontToRealTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                        ByVal transID As Integer, ByVal transComID As Integer) As Boolean

        Dim primaryKeyArr As String()
        ReDim primaryKeyArr(-1)

        Dim columnList As String = POSGenerateDBSQL.GenerateAllColumnSQL(dbUtil, objCnn, objTrans, "Delivery_TransferOutTransaction", primaryKeyArr)

        Dim sql As String
        sql = "INSERT INTO Delivery_TransferOutTransaction(" & columnList & ") " & _
               "SELECT " & columnList & " FROM Delivery_TransferOutTransactionFront " & _
               "Where TransactionID = " & transID & " AND ComputerID = " & transComID
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        sql = "Delete From Delivery_TransferOutTransactionFront Where TransactionID = " & transID & " AND ComputerID = " & transComID

        dbUtil.sqlExecute(sql, objCnn, objTrans)

        sql = "Delete From OrderTransactionDeliveryDetailFront Where TransactionID = " & transID & " AND ComputerID = " & transComID & " "
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        sql = "Delete From OrderTransactionFront Where TransactionID = " & transID & " AND ComputerID = " & transComID
        dbUtil.sqlExecute(sql, objCnn, objTrans)

    End Function
#End Region

End Class
