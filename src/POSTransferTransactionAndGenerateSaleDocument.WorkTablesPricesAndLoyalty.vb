' Reprices material lines of a document and prepares data for turning POS sales into sale and
' stock documents on MySQL. The repricing routine works out each material's weighted average cost
' over the sale date's calendar month and writes it to DocDetail, and also to SaleDocDetailFront
' when the sale-document feature is on. Three helpers handle a set of scratch tables whose names
' end in the POS computer ID: one creates SelectOrderDetailTemp, one sets its StockInvID from
' group-to-inventory settings and then from sale-mode overrides, and one drops all three scratch
' tables. The loyalty routine copies a transaction's front loyalty rows into the real tables under
' new keys, then deletes the front rows, all on the caller's transaction.
#Region "Imports"

Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSMySQL.POSControl
Imports POSDBSQLFront.POSGenerateDBSQL
Imports POSDBSQLFront.POSUtilSQL
#End Region

Partial Public Class POSTransferTransactionAndGenerateSaleDocument

#Region "Insert Price Per Unit Into Material Document (Open/Close Day)"

    ''' <summary>
    ''' Sets ProductPricePerUnit and ProductNetPrice on the chosen lines of one document to the
    ''' month's weighted average cost per small unit. selMaterial and selDocDetailID are pasted raw
    ''' into IN (...) lists, so each must be a non-empty comma-separated list of numbers, or the SQL
    ''' fails. Every statement runs on objTrans, so the caller's commit or rollback decides whether
    ''' the prices stay.
    ''' </summary>
    Public Shared Function InsertProductPricePerUnitIntoMaterialDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                                         ByVal objTrans As MySqlTransaction, ByVal docID As Integer, _
                                                                         ByVal docShopID As Integer, ByVal selDocDetailID As String, _
                                                                         ByVal invID As Integer, ByVal selMaterial As String, _
                                                                         ByVal saleDate As Date, ByVal isUseSaleDocumentFeature As Boolean) As Integer
        Dim dt As DataTable
        Dim cmd As String
        Dim loopCount As Integer
        ' Moves back to the first day of saleDate's month: a sale on the 17th subtracts 16 days.
        ' endDate is then one month on, minus one day, which is the last day of that month.
        Dim startDate As Date = saleDate.AddDays(-saleDate.Day + 1)
        Dim endDate As Date = startDate.AddMonths(1).AddDays(-1)
        Dim productPricePerUnit As Decimal
        ' MovementInStock weights each line, so the two sums net inflows against outflows. Only
        ' documents with DocumentStatus 2, of a type flagged CalculateStandardProfitLoss, at
        ' inventory invID and within the month are counted. Results are grouped by material and
        ' unit.
        cmd = "Select dd.ProductID as MaterialID, dd.ProductUnit as UnitSmallID, Sum(dt.MovementInStock * dd.ProductNetPrice) as TotalPrice, " & _
                " Sum(dt.MovementInStock * dd.UnitSmallAmount) as TotalAmount From Document d, DocDetail dd, DocumentType dt Where d.DocumentID = dd.DocumentID AND d.ShopId = dd.ShopID AND d.DocumentTypeID = dt.DocumentTypeID AND " & _
                " d.ShopID = dt.ShopID AND dt.LangID = 1 AND dt.ComputerID = 0 AND dt.CalculateStandardProfitLoss = 1 AND " & _
                " d.DocumentStatus = 2 AND d.DocumentDate >= " & FormatDateForMySQL(startDate) & " AND " & _
                " d.DocumentDate <= " & FormatDateForMySQL(endDate) & " AND d.ProductLevelID = " & invID & " AND " & _
                " dd.ProductID IN (" & selMaterial & ") Group by dd.ProductID, dd.ProductUnit "
        dt = dbUtil.List(cmd, objCnn, objTrans)

        For loopCount = 0 To dt.Rows.Count - 1
            ' Guards the division. For example, a line with movement 1, net price 100 and 10 small
            ' units, plus one with movement 1, net price 60 and 5 units, gives 160 / 15 = 10.6667
            ' per unit. Sums that net to zero amount give a price of 0.
            If dt.Rows(loopCount)("TotalAmount") <> 0 Then
                productPricePerUnit = dt.Rows(loopCount)("TotalPrice") / dt.Rows(loopCount)("TotalAmount")
            Else
                productPricePerUnit = 0
            End If

            ' Invariant culture keeps a dot as the decimal separator in the SQL literal whatever
            ' the machine's locale. Net price is recomputed from each line's own UnitSmallAmount,
            ' so lines of the same material keep their quantities but share one unit price.
            cmd = "Update DocDetail Set ProductPricePerUnit = " & productPricePerUnit.ToString(Globalization.CultureInfo.InvariantCulture) & ", " & _
                    "    ProductNetPrice = UnitSmallAmount * " & productPricePerUnit.ToString(Globalization.CultureInfo.InvariantCulture) & " " & _
                    "Where DocumentID = " & docID & " AND ShopID = " & docShopID & " AND " & _
                    " DocDetailID IN (" & selDocDetailID & ") AND ProductID = " & dt.Rows(loopCount)("MaterialID")

            dbUtil.List(cmd, objCnn, objTrans)

            ' The same docID and docShopID are used as the sale-document keys, and the same detail
            ' ID list as SaleDocDetailID, so the front sale-document lines get the same price
            ' computed from UseSmallAmount.
            If isUseSaleDocumentFeature = True Then
                cmd = "Update SaleDocDetailFront Set MaterialPricePerUnit = " & productPricePerUnit.ToString(Globalization.CultureInfo.InvariantCulture) & ", " & _
                    "    MaterialNetPrice = UseSmallAmount * " & productPricePerUnit.ToString(Globalization.CultureInfo.InvariantCulture) & " " & _
                    "Where SaleDocumentID = " & docID & " AND SaleDocShopID = " & docShopID & " AND " & _
                    " SaleDocDetailID IN (" & selDocDetailID & ") AND MaterialID = " & dt.Rows(loopCount)("MaterialID")

                dbUtil.List(cmd, objCnn, objTrans)
            End If
        Next
    End Function

#End Region

    ''' <summary>
    ''' Builds a fresh scratch table of order lines for one POS computer. The posComID suffix keeps
    ''' the tables of different computers apart. It runs without a transaction.
    ''' </summary>
    Private Shared Function CreateSelectOrderDetailTempTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal posComID As Integer, ByVal isUseSaleDocumentFeature As Boolean) As Integer
        CreateSelectOrderDetailTempTable = 0

        Dim cmd As String
        ' Dropping first means a table left from an earlier run, possibly with the other column
        ' layout, never survives into this one.
        cmd = "Drop Table If Exists SelectOrderDetailTemp" & posComID & "; "
        dbUtil.sqlExecute(cmd, objCnn)

        ' Without the sale-document feature the layout is the short one. The other layout adds
        ' TransactionStatusID, ReceiptDocType and VoidDate, which code filling the table for sale
        ' documents must supply.
        If isUseSaleDocumentFeature = False Then
            cmd = "Create Table If Not Exists SelectOrderDetailTemp" & posComID & " (TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL, " & _
                    "  OrderStatusID int NOT NULL, ProductID int NOT NULL, Amount Decimal(18,4), " & _
                    "  ProductSetType int NOT NULL, SaleMode int NOT NULL, StockInvID int NOT NULL, SaleDate date NULL, " & _
                    "  CloseComputerID int NOT NULL, ShopID int NOT NULL); "
            dbUtil.sqlExecute(cmd, objCnn)
        Else
            cmd = "Create Table If Not Exists SelectOrderDetailTemp" & posComID & " (TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL, " & _
                    "  TransactionStatusID int NOT NULL, OrderStatusID int NOT NULL, ReceiptDocType int NOT NULL, " & _
                    "  ProductID int NOT NULL, Amount Decimal(18,4), " & _
                    "  ProductSetType int NOT NULL, SaleMode int NOT NULL, StockInvID int NOT NULL, ShopID int NOT NULL, SaleDate date NULL, " & _
                    "  VoidDate datetime NULL, CloseComputerID int NOT NULL); "
            dbUtil.sqlExecute(cmd, objCnn)
        End If
    End Function

    ''' <summary>
    ''' Removes all three per-computer scratch tables. Because of If Exists it can be called whether
    ''' or not they were ever created.
    ''' </summary>
    Public Shared Function DropSaleDocumentTempTable(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                              ByVal posComID As Integer) As Integer
        DropSaleDocumentTempTable = 0

        Dim cmd As String
        cmd = "Drop Table If Exists ProductTempForValidSaleMode" & posComID & "; "
        dbUtil.sqlExecute(cmd, objCnn)

        cmd = "Drop Table If Exists MaterialUseInSale" & posComID & "; "
        dbUtil.sqlExecute(cmd, objCnn)

        cmd = "Drop Table If Exists SelectOrderDetailTemp" & posComID & "; "
        dbUtil.sqlExecute(cmd, objCnn)
    End Function

    ''' <summary>
    ''' Rewrites StockInvID in the scratch table in two passes. First it maps products to an
    ''' inventory level through their product group and ProductStockToInvSetting. Then it applies
    ''' SaleModeProductLevelProperty overrides. Because the overrides run second, they win over the
    ''' group mapping. The table must already exist and be filled.
    ''' </summary>
    Private Shared Function UpdateStockInvInSelectOrderDetailTempByProductStockToInvSettingAndSaleModeProductLevelProperty(ByVal dbUtil As CDBUtil, _
                                                            ByVal objCnn As MySqlConnection, _
                                                            ByVal posComID As Integer) As Integer
        UpdateStockInvInSelectOrderDetailTempByProductStockToInvSettingAndSaleModeProductLevelProperty = 0
        Dim sqlCmd As String = ""
        Dim dt As DataTable
        Dim loopCount As Integer
        Dim canCheck As Boolean = True
        Dim PLID As Integer = 0
        Dim s_productID As String = ""

        sqlCmd = "Select * From ProductStockToInvSetting"
        ' A failed query, for example when the settings table is missing, is treated the same as
        ' an empty table: the group mapping pass is skipped.
        Try
            dt = dbUtil.List(sqlCmd, objCnn)

            If dt.Rows.Count = 0 Then
                canCheck = False
            End If
        Catch ex As Exception
            canCheck = False
        End Try

        If canCheck = True Then
            ' Links each product in the scratch table to its department's group, and the group's
            ' code to a setting whose inventory code names a product level. Ordering by level
            ' makes products of the same level contiguous for the grouping loop below.
            sqlCmd = "Select Distinct od.ProductID, pl.ProductLevelID From SelectOrderDetailTemp" & posComID & " od, ProductStockToInvSetting ps, ProductGroup pg, ProductDept pd, Products p, " & _
                    " ProductLevel pl Where od.ProductID = p.ProductID AND p.ProductDeptID = pd.ProductDeptID AND pd.ProductGroupID = pg.ProductGroupID AND " & _
                    " pl.StockInventoryCode = ps.StockInventoryCode AND ps.ForGroupCode = pg.ProductGroupCode Order by pl.ProductLevelID "
            dt = dbUtil.List(sqlCmd, objCnn)

            If dt.Rows.Count > 0 Then
                PLID = 0
                s_productID = ""
                ' Control-break loop that runs one extra pass, past the last row, to flush the
                ' final group. For rows (5,L2),(7,L2),(9,L3): pass 0 only collects "5, "; pass 1
                ' adds 7; pass 2 sees the level change, sets StockInvID 2 for (5, 7) and starts
                ' "9, "; pass 3 flushes level 3 for (9) and exits. A product listed under two
                ' levels is updated twice, and the higher level is written last.
                For loopCount = 0 To dt.Rows.Count
                    If loopCount = 0 Then
                        canCheck = False
                    ElseIf loopCount = dt.Rows.Count Then
                        canCheck = True
                    Else
                        If PLID <> dt.Rows(loopCount)("ProductLevelID") Then
                            canCheck = True
                        Else
                            canCheck = False
                        End If
                    End If

                    If canCheck = True Then
                        sqlCmd = "Update SelectOrderDetailTemp" & posComID & " Set StockInvID = " & PLID & _
                                " Where ProductID IN (" & Mid(s_productID, 1, Len(s_productID) - 2) & ")"
                        dbUtil.sqlExecute(sqlCmd, objCnn)
                        s_productID = ""
                    End If

                    If loopCount = dt.Rows.Count Then
                        Exit For
                    Else
                        s_productID = s_productID & dt.Rows(loopCount)("ProductID") & ", "
                        PLID = dt.Rows(loopCount)("ProductLevelID")
                    End If
                Next
            End If
        End If

        ' Matches scratch rows whose ShopID equals the property's ProductLevelID for the same sale
        ' mode. A zero StockToInvID means no override, and rows already on the target inventory
        ' are skipped. A query error yields an empty table, so no overrides are applied.
        sqlCmd = "Select Distinct od.SaleMode, od.ShopID, s.StockToInvID From SelectOrderDetailTemp" & posComID & " od, SaleModeProductLevelProperty s " & _
                "Where od.SaleMode = s.SaleMode AND od.ShopID = s.ProductLevelID AND s.StockToInvID <> 0 AND " & _
                "s.StockToInvID <> od.StockInvID "
        Try
            dt = dbUtil.List(sqlCmd, objCnn)
        Catch ex As Exception
            dt = New DataTable
        End Try


        If dt.Rows.Count > 0 Then
            For loopCount = 0 To dt.Rows.Count - 1
                ' One update per distinct sale mode and shop pair covers every scratch row with
                ' that pair at once.
                sqlCmd = "Update SelectOrderDetailTemp" & posComID & " " _
                    & "Set StockInvID = " & dt.Rows(loopCount)("StockToInvID") _
                    & " Where SaleMode = " & dt.Rows(loopCount)("SaleMode") _
                    & " AND ShopID = " & dt.Rows(loopCount)("ShopID")
                dbUtil.sqlExecute(sqlCmd, objCnn)
            Next
        End If
    End Function

#Region "Transfer Order Data From Front To Real"

    ''' <summary>
    ''' Moves a front transaction's loyalty data to the real tables, replacing transID/transComID
    ''' with transferTransID/transferTransComID. stage is overwritten before each step, so if a
    ''' statement throws, the caller can tell which copy or delete failed. All work is on dbTrans,
    ''' so the caller's commit makes the copy-then-delete atomic.
    ''' </summary>
    Public Shared Function TransferOrderLoyaltyDataToRealTable(ByVal dbUtil As CDBUtil, _
                                                        ByVal objCnn As MySqlConnection, _
                                                        ByVal dbTrans As MySqlTransaction, _
                                                        ByVal transID As Integer, _
                                                        ByVal transComID As Integer, _
                                                        ByVal transferTransID As Integer, _
                                                        ByVal transferTransComID As Integer, _
                                                        ByRef stage As String) As Integer
        TransferOrderLoyaltyDataToRealTable = 0

        Dim sqlCmd As String
        ' The key columns are left out of the generated column list because the SELECT supplies
        ' the new key values in their place, appended after the other columns.
        Dim ignoredColumns(1) As String
        ignoredColumns(0) = "TransactionID"
        ignoredColumns(1) = "ComputerID"

        ' The check is on the existence of the discount table, but it decides whether both the
        ' payment data and the discount data are copied and deleted.
        Dim isHasDiscount As Boolean = IsTableExist(dbUtil, objCnn, "VSmart_OrderDiscountData")

        'Transfer OrderLoyaltyCardFront To OrderLoyaltyCard
        stage = " Transfer Data From OrderLoyaltyCardFront To OrderLoyaltyCard." & vbLf
        ' For this table the column list is taken from the front table, so every front column must
        ' also exist in OrderLoyaltyCard. This copy and its delete run whatever the VSmart state
        ' is.
        Dim colOrderLoyaltyCardFrontVSmartTbl As String = GenerateAllColumnSQL(dbUtil, objCnn, dbTrans, "OrderLoyaltyCardFront", ignoredColumns, False)
        sqlCmd = "Insert INTO OrderLoyaltyCard(" & colOrderLoyaltyCardFrontVSmartTbl & _
                    ", TransactionID, ComputerID) Select " & colOrderLoyaltyCardFrontVSmartTbl & _
                    ", " & transferTransID & ", " & transferTransComID & _
                    " From OrderLoyaltyCardFront Where TransactionID = " & transID & _
                    " AND ComputerID = " & transComID
        dbUtil.sqlExecute(sqlCmd, objCnn, dbTrans)

        ' Rows still marked SuccessSendToLoyalty = 0 for this transaction mean loyalty data is
        ' pending. In that case every VSmart front row is left where it is, neither copied nor
        ' deleted.
        sqlCmd = "Select * From VSmart_GenerateDataInfoFront Where TransactionID = " & transID & _
                " AND ComputerID = " & transComID & " AND SuccessSendToLoyalty = 0 "
        Dim dt_generateDataFromFront As DataTable = dbUtil.List(sqlCmd, objCnn, dbTrans)
        If dt_generateDataFromFront.Rows.Count = 0 Then
            ' The VSmart tables key on POS_TransactionID/POS_ComputerID, so a new exclusion list
            ' replaces the one used for OrderLoyaltyCard.
            ignoredColumns = New String(1) {}
            ignoredColumns(0) = "POS_TransactionID"
            ignoredColumns(1) = "POS_ComputerID"
            'Transfer VSmart_OrderDetailFront To VSmart_OrderDetail
            stage = " Transfer Data From VSmart_OrderDetailFront To VSmart_OrderDetail." & vbLf
            ' Here the column list is taken from the real target table, so every column of
            ' VSmart_OrderDetail must also exist in the front table.
            Dim colOrderDetailVSmartTbl As String = GenerateAllColumnSQL(dbUtil, objCnn, dbTrans, "VSmart_OrderDetail", ignoredColumns, False)
            sqlCmd = "Insert INTO VSmart_OrderDetail(" & colOrderDetailVSmartTbl & _
                        ", POS_TransactionID, POS_ComputerID) Select " & colOrderDetailVSmartTbl & _
                        ", " & transferTransID & ", " & transferTransComID & _
                        " From VSmart_OrderDetailFront Where POS_TransactionID = " & transID & _
                        " AND POS_ComputerID = " & transComID
            dbUtil.sqlExecute(sqlCmd, objCnn, dbTrans)

            'Transfer VSmart_OrderMasterFront To VSmart_OrderMaster
            stage = " Transfer Data From VSmart_OrderMasterFront To VSmart_OrderMaster." & vbLf
            Dim colOrderMasterVSmartTbl As String = GenerateAllColumnSQL(dbUtil, objCnn, dbTrans, "VSmart_OrderMaster", ignoredColumns, False)
            sqlCmd = "Insert INTO VSmart_OrderMaster(" & colOrderMasterVSmartTbl & _
                        ", POS_TransactionID, POS_ComputerID) Select " & colOrderMasterVSmartTbl & _
                        ", " & transferTransID & ", " & transferTransComID & _
                        " From VSmart_OrderMasterFront Where POS_TransactionID = " & transID & _
                        " AND POS_ComputerID = " & transComID
            dbUtil.sqlExecute(sqlCmd, objCnn, dbTrans)

            If isHasDiscount = True Then
                'Transfer VSmart_OrderPaymentDataFront To VSmart_OrderPaymentData
                stage = " Transfer Data From VSmart_OrderPaymentDataFront To VSmart_OrderPaymentData." & vbLf
                Dim colOrderPaymentVSmartTbl As String = GenerateAllColumnSQL(dbUtil, objCnn, dbTrans, "VSmart_OrderPaymentData", ignoredColumns, False)
                sqlCmd = "Insert INTO VSmart_OrderPaymentData(" & colOrderPaymentVSmartTbl & _
                            ", POS_TransactionID, POS_ComputerID) Select " & colOrderPaymentVSmartTbl & _
                            ", " & transferTransID & ", " & transferTransComID & _
                            " From VSmart_OrderPaymentDataFront Where POS_TransactionID = " & transID & _
                            " AND POS_ComputerID = " & transComID
                dbUtil.sqlExecute(sqlCmd, objCnn, dbTrans)

                'Transfer VSmart_OrderDiscountDataFront To VSmart_OrderDiscountData
                stage = " Transfer Data From VSmart_OrderDiscountDataFront To VSmart_OrderDiscountDataFront." & vbLf
                Dim colOrderDiscountVSmartTbl As String = GenerateAllColumnSQL(dbUtil, objCnn, dbTrans, "VSmart_OrderDiscountData", ignoredColumns, False)
                sqlCmd = "Insert INTO VSmart_OrderDiscountData(" & colOrderDiscountVSmartTbl & _
                            ", POS_TransactionID, POS_ComputerID) Select " & colOrderDiscountVSmartTbl & _
                            ", " & transferTransID & ", " & transferTransComID & _
                            " From VSmart_OrderDiscountDataFront Where POS_TransactionID = " & transID & _
                            " AND POS_ComputerID = " & transComID
                dbUtil.sqlExecute(sqlCmd, objCnn, dbTrans)
            End If

            'Transfer VSmart_RedeemDetailFront To VSmart_RedeemDetail
            stage = " Transfer Data From VSmart_RedeemDetailFront To VSmart_RedeemDetail." & vbLf
            Dim colRedeemDetailVSmartTbl As String = GenerateAllColumnSQL(dbUtil, objCnn, dbTrans, "VSmart_RedeemDetail", ignoredColumns, False)
            sqlCmd = "Insert INTO VSmart_RedeemDetail(" & colRedeemDetailVSmartTbl & _
                        ", POS_TransactionID, POS_ComputerID) Select " & colRedeemDetailVSmartTbl & _
                        ", " & transferTransID & ", " & transferTransComID & _
                        " From VSmart_RedeemDetailFront Where POS_TransactionID = " & transID & _
                        " AND POS_ComputerID = " & transComID
            dbUtil.sqlExecute(sqlCmd, objCnn, dbTrans)

            'Transfer VSmart_RedeemMasterFront To VSmart_RedeemMaster
            stage = " Transfer Data From VSmart_RedeemMasterFront To VSmart_RedeemMaster." & vbLf
            Dim colRedeemMasterVSmartTbl As String = GenerateAllColumnSQL(dbUtil, objCnn, dbTrans, "VSmart_RedeemMaster", ignoredColumns, False)
            sqlCmd = "Insert INTO VSmart_RedeemMaster(" & colRedeemMasterVSmartTbl & _
                        ", POS_TransactionID, POS_ComputerID) Select " & colRedeemMasterVSmartTbl & _
                        ", " & transferTransID & ", " & transferTransComID & _
                        " From VSmart_RedeemMasterFront Where POS_TransactionID = " & transID & _
                        " AND POS_ComputerID = " & transComID
            dbUtil.sqlExecute(sqlCmd, objCnn, dbTrans)
        End If

        'Delete Data In OrderFront Table After Transfer To Other Table
        stage = " Delete Data From OrderLoyaltyCardFront." & vbLf
        ' Deletes come only after every copy has run, so a failed insert throws before any front
        ' row is removed.
        sqlCmd = "Delete From OrderLoyaltyCardFront Where TransactionID = " & transID & _
                " AND ComputerID = " & transComID
        dbUtil.sqlExecute(sqlCmd, objCnn, dbTrans)

        ' Uses the same condition as the copy block, so front VSmart rows are deleted exactly when
        ' they were copied. Pending ones stay for a later run.
        If dt_generateDataFromFront.Rows.Count = 0 Then
            stage = " Delete Data From VSmart_OrderDetailFront." & vbLf
            sqlCmd = "Delete From VSmart_OrderDetailFront Where POS_TransactionID = " & transID & _
                    " AND POS_ComputerID = " & transComID
            dbUtil.sqlExecute(sqlCmd, objCnn, dbTrans)

            stage = " Delete Data From VSmart_OrderMasterFront." & vbLf
            sqlCmd = "Delete From VSmart_OrderMasterFront Where POS_TransactionID = " & transID & _
                    " AND POS_ComputerID = " & transComID
            dbUtil.sqlExecute(sqlCmd, objCnn, dbTrans)

            If isHasDiscount = True Then
                stage = " Delete Data From VSmart_OrderDiscountDataFront." & vbLf
                sqlCmd = "Delete From VSmart_OrderDiscountDataFront Where POS_TransactionID = " & transID & _
                        " AND POS_ComputerID = " & transComID
                dbUtil.sqlExecute(sqlCmd, objCnn, dbTrans)

                stage = " Delete Data From VSmart_OrderPaymentDataFront." & vbLf
                sqlCmd = "Delete From VSmart_OrderPaymentDataFront Where POS_TransactionID = " & transID & _
                        " AND POS_ComputerID = " & transComID
                dbUtil.sqlExecute(sqlCmd, objCnn, dbTrans)
            End If

            stage = " Delete Data From VSmart_RedeemDetailFront." & vbLf
            sqlCmd = "Delete From VSmart_RedeemDetailFront Where POS_TransactionID = " & transID & _
                    " AND POS_ComputerID = " & transComID
            dbUtil.sqlExecute(sqlCmd, objCnn, dbTrans)

            stage = " Delete Data From VSmart_RedeemMasterFront." & vbLf
            sqlCmd = "Delete From VSmart_RedeemMasterFront Where POS_TransactionID = " & transID & _
                    " AND POS_ComputerID = " & transComID
            dbUtil.sqlExecute(sqlCmd, objCnn, dbTrans)
        End If
    End Function

#End Region

End Class
