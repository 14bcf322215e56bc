' Builds a per-computer scratch table, MaterialUseInSale plus posComID, of the material quantities
' consumed by the order lines in SelectOrderDetailTemp plus posComID, then turns those quantities
' into material documents. GenerateMaterialUseInSaleFromSelectOrderDetailTempForDocument must run
' first, and the two document builders then read the scratch table. Each builder opens one
' document per stock inventory and sale date and writes its detail rows. The summary builder
' merges one row per material into the document. The amount-and-price builder writes one row per
' order line and material, links it to its order line and prices it. Both then mark the
' transactions as stock-calculated, and the void overloads only fill in arguments before
' delegating.
Imports POSMySQL.POSControl
Imports pRoMiSeProgramProperty.ProgramPropertyFunction
Imports pRoMiSeUtil.pRoMiSeUtil
Imports MySql.Data.MySqlClient

Partial Public Class POSTransferTransactionAndGenerateSaleDocument

    ''' <summary>
    ''' Rebuilds the scratch table and fills it with component usage minus unselected components.
    ''' With isSummaryAmount False it keeps TransactionID, ComputerID and OrderDetailID per row,
    ''' which CreateAmountAndPriceMaterialDocDetailFromSale needs. With True it keeps only material,
    ''' stock inventory, sale date and close computer.
    ''' </summary>
    Private Shared Function GenerateMaterialUseInSaleFromSelectOrderDetailTempForDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal programPropertyList As List(Of ProgramProperty_Data), ByVal posComID As Integer, ByVal isSummaryAmount As Boolean, ByVal isForRedeemTransaction As Boolean) As Integer

        ' Runs before the table is built, and the insert below joins ProductTempForValidSaleMode
        ' plus posComID.
        CheckValidSaleModeForGenerateMaterialUseInSale(dbUtil, objCnn, programPropertyList, posComID)

        ' Dropping first matters because the column set depends on isSummaryAmount. Create If Not
        ' Exists alone would keep a table left in the other shape by an earlier call with the same
        ' posComID.
        Dim sqlStr_CreateTable As String = "Drop Table If Exists MaterialUseInSale" & posComID & "; "
        dbUtil.sqlExecute(sqlStr_CreateTable, objCnn)

        sqlStr_CreateTable = "Create Table If Not Exists MaterialUseInSale" & posComID & " ("
        ' Order-line key columns come first so they line up with sqlStr_SelectKeys in the
        ' positional Insert ... Select below.
        If isSummaryAmount = False Then
            sqlStr_CreateTable = sqlStr_CreateTable & "TransactionID int NOT NULL, ComputerID int NOT NULL, OrderDetailID int NOT NULL, "
        End If
        sqlStr_CreateTable = sqlStr_CreateTable & "MaterialID int NOT NULL, UseAmount decimal(18,4), StockInvID int NOT NULL, SaleDate date NULL, CloseComputerID int NOT NULL); "
        dbUtil.sqlExecute(sqlStr_CreateTable, objCnn)


        Dim sqlStr_GroupKeys As String
        Dim sqlStr_SelectKeys As String

        ' The select keys and the group keys must stay identical and in table-column order,
        ' because both inserts rely on position rather than column names.
        If isSummaryAmount = False Then
            sqlStr_SelectKeys = " od.TransactionID, od.ComputerID, od.OrderDetailID, "
            sqlStr_GroupKeys = " od.TransactionID, od.ComputerID, od.OrderDetailID, "
        Else
            ' In summary mode the key text is blank, so rows are grouped only by material, stock
            ' inventory, sale date and close computer.
            sqlStr_SelectKeys = " "
            sqlStr_GroupKeys = " "
        End If

        Dim sqlStr_General As String

        ' Usage is recipe quantity times quantity sold. For example, a component using 0.25 of a
        ' material on a line with Amount 3 gives 0.75. In summary mode, a second line of Amount 2
        ' on the same day and stock inventory adds 0.5, giving 1.25.
        sqlStr_General = "Insert INTO MaterialUseInSale" & posComID & " Select " & sqlStr_SelectKeys &
                         "pc.MaterialID, Sum(pc.MaterialAmount * od.Amount), od.StockInvID,  od.SaleDate, od.CloseComputerID " &
                         "From SelectOrderDetailTemp" & posComID & " od, ProductTempForValidSaleMode" & posComID & " p, PComponentGroup pg, ProductComponent pc,  Materials m " &
                         "Where od.ProductID = p.MainProductID AND od.SaleMode = p.MainSaleMode AND  " &
                               "((od.ProductSetType = p.ProductSet AND od.ProductSetType <> 1) OR (od.ProductSetType = - p.ProductSet AND od.ProductSetType = 1)) AND  " &
                               "od.SaleDate = p.SaleDate AND p.ValidProductID = pg.ProductID AND pg.SaleMode = 1 AND  " &
                               "pg.PGroupID = pc.PGroupID AND pg.ProductID = pc.ProductID AND p.ValidSaleMode = pc.SaleMode AND  " &
                               "pc.MaterialID = m.MaterialID AND m.Deleted = 0 AND  " &
                               "pg.StartDate <= od.SaleDate AND ((pg.EndDate IS NULL) OR (pg.EndDate >= od.SaleDate)) AND  " &
                               "((p.ProductSet IN (0,3,12,14,15,16,-4,-6,-16,-17, -1)) OR (p.ProductSet = 7 AND pg.SetGroupNo = -1)) " & _
                         "Group by " & sqlStr_GroupKeys & "pc.MaterialID, od.StockInvID, od.SaleDate, od.CloseComputerID "
        ' The product-set match treats set type 1 specially: such a line matches a p row whose
        ' ProductSet is -1, because of od.ProductSetType = - p.ProductSet. Other types must match
        ' ProductSet exactly. Component groups count only when they use sale mode 1 and their
        ' StartDate/EndDate range covers the sale date; an open EndDate is null.
        dbUtil.sqlExecute(sqlStr_General, objCnn)

        ' Redeem transactions skip the deduction of unselected components, so they book the full
        ' recipe usage.
        If isForRedeemTransaction = True Then
        Else
            ' Adds negative rows for components the customer removed. This amount is summed as
            ' stored and is not multiplied by od.Amount. The builders later sum all rows per key,
            ' so 0.75 of recipe usage and a removed 0.25 net to 0.5.
            sqlStr_General = "Insert INTO MaterialUseInSale" & posComID & " Select " & sqlStr_SelectKeys &
                             "ou.MaterialID, - Sum(ou.MaterialAmount), od.StockInvID, od.SaleDate, od.CloseComputerID " &
                             "From SelectOrderDetailTemp" & posComID & " od, OrderUnSelectComponent ou, Materials m " &
                             "Where od.OrderDetailID = ou.OrderDetailID AND od.TransactionID = ou.TransactionID AND  " &
                                   "od.ComputerID = ou.ComputerID AND ou.MaterialID = m.MaterialID AND m.Deleted = 0 " &
                             "Group by " & sqlStr_GroupKeys & "ou.MaterialID, od.StockInvID, od.SaleDate, od.CloseComputerID "
            dbUtil.sqlExecute(sqlStr_General, objCnn)

        End If

    End Function

    ''' <summary>
    ''' Marks one transaction as stock-calculated inside the caller's transaction. The table name is
    ''' concatenated into the SQL, so callers choose which transaction table is flagged.
    ''' </summary>
    Private Shared Function SetAlreadyCalculateStockBit(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal transID As Integer, ByVal comID As Integer, ByVal orderTransTableName As String) As Integer
        Dim sqlStr As String = "Update " & orderTransTableName & " Set AlreadyCalculateStock = 1 " &
                               "Where TransactionID = " & transID & " AND ComputerID = " & comID
        dbUtil.sqlExecute(sqlStr, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Writes one detail row per material into each document, updating rows the document already
    ''' holds rather than adding duplicates. It works with a scratch table built in either mode,
    ''' because it never reads the order-line key columns.
    ''' </summary>
    Private Shared Function CreateSummaryAmountMaterialDocDetailFromSale(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal headOrBranch As Integer, ByVal transactionUDDID As String,
                                                       ByVal transactionTableName As String, ByVal materialDocTypeID As Integer, ByVal staffID As Integer, ByVal posComID As Integer,
                                                       ByVal updateDateTime As String) As Integer
        Dim sqlStr As String

        'Create Material Document For Each Shop (1 Stock Inventory = 1 Document) AND 1 Receipt Header = 1 Doc
        '--------------------------------------------------------------------------
        sqlStr = "Select Distinct SaleDate, StockInvID, CloseComputerID From MaterialUseInSale" & posComID & " Order by SaleDate, StockInvID, CloseComputerID "
        Dim existDate As Date
        ' The -1 and Nothing starting values make the first row always fail the comparison below,
        ' so a document is fetched before any detail is written.
        Dim existStockInvID As Integer = -1
        existDate = Nothing

        Dim dtb As DataTable = dbUtil.List(sqlStr, objCnn, objTrans)
        Dim docID As Integer
        Dim docDocShopID As Integer
        Dim createNewItem As Boolean

        For k As Integer = 0 To dtb.Rows.Count - 1
            Dim sqlStr_SaleDate As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(dtb.Rows(k)("SaleDate"))

            ' A document is fetched only when StockInvID or SaleDate changes. Rows that differ
            ' only in CloseComputerID keep the current docID, so a second close computer on the
            ' same day and inventory writes into the document opened for the first one. The call
            ' fills docID and docDocShopID, and the queries below use them.
            If existStockInvID <> dtb.Rows(k)("StockInvID") Or existDate <> dtb.Rows(k)("SaleDate") Then
                ManageSaleDocument.AddOrRetrieveDocumentIDDocShopID(dbUtil, objCnn, objTrans, headOrBranch, dtb.Rows(k)("StockInvID"), materialDocTypeID, dtb.Rows(k)("SaleDate"),
                                                 dtb.Rows(k)("CloseComputerID"), staffID, updateDateTime, docID, docDocShopID, False, transactionUDDID)
                existStockInvID = dtb.Rows(k)("StockInvID")
                existDate = dtb.Rows(k)("SaleDate")
            End If
            ' Totals usage per material for this inventory, date and close computer. Having drops
            ' materials whose positive and negative rows cancel out, such as +0.5 and -0.5, so no
            ' zero-quantity detail is written.
            sqlStr = "Select mus.MaterialID, Sum(mus.UseAmount) as UseAmount, us.UnitSmallID, us.UnitSmallName " &
                     "From MaterialUseInSale" & posComID & " mus, Materials m, UnitSmall us " &
                     "Where m.MaterialID = mus.MaterialID AND m.UnitSmallID = us.UnitSmallID AND " &
                           " mus.StockInvID = " & dtb.Rows(k)("StockInvID") & " AND " &
                           " mus.SaleDate = " & sqlStr_SaleDate & " AND mus.CloseComputerID = " & dtb.Rows(k)("CloseComputerID") & " " &
                     "Group by mus.MaterialID, us.UnitSmallID, us.UnitSmallName " &
                     "Having Sum(mus.UseAmount) <> 0 " &
                     "Order by mus.MaterialID "
            Dim dtb_MutipleMaterial As DataTable = dbUtil.List(sqlStr, objCnn, objTrans)

            ' Finds materials that already have a detail row in the current document. This lookup
            ' is not filtered by CloseComputerID, so a row written for an earlier close computer
            ' in the same loop counts as existing.
            sqlStr = " Select Distinct mus.MaterialID, dd.DocDetailID " &
                     " From DocDetail dd, MaterialUseInSale" & posComID & " mus " &
                     " Where dd.ProductID = mus.MaterialID AND dd.DocumentID = " & docID & " AND " &
                     "  dd.ShopID = " & docDocShopID & " AND mus.StockInvID = " & dtb.Rows(k)("StockInvID") & " AND " &
                     "  mus.SaleDate = " & sqlStr_SaleDate & " " &
                     " Order by mus.MaterialID "
            Dim dtb_ExistListMaterial As DataTable = dbUtil.List(sqlStr, objCnn, objTrans)

            For j As Integer = 0 To dtb_MutipleMaterial.Rows.Count - 1
                ' DataTable.Select filters in memory, so the database is queried only once per
                ' group rather than once per material.
                Dim drArr() As DataRow = dtb_ExistListMaterial.Select("MaterialID = " & dtb_MutipleMaterial.Rows(j)("MaterialID"))
                If drArr.Length <> 0 Then
                    'duplicate But data might be changed
                    createNewItem = False
                Else
                    'new Material
                    createNewItem = True
                End If
                If createNewItem = True Then
                    'Doesn't have this Item
                    Dim docDetailID As Integer = ManageSaleDocument.GetSaleDocDetailID(dbUtil, objCnn, objTrans, docID, docDocShopID, False)
                    ManageSaleDocument.InsertSaleDocDetail(dbUtil, objCnn, objTrans, docID, docDocShopID, docDetailID,
                                            dtb_MutipleMaterial.Rows(j)("MaterialID"), dtb_MutipleMaterial.Rows(j)("UnitSmallID"), dtb_MutipleMaterial.Rows(j)("UseAmount"), dtb_MutipleMaterial.Rows(j)("UnitSmallName"), dtb_MutipleMaterial.Rows(j)("UseAmount"), dtb_MutipleMaterial.Rows(j)("UnitSmallID"), 0, 0)

                Else

                    ' An existing row is updated with the newly summed amount instead of having
                    ' another row inserted, which keeps one row per material per document.
                    ManageSaleDocument.UpdateSaleMaterialDocDetail(dbUtil, objCnn, objTrans, docID, docDocShopID, dtb_MutipleMaterial.Rows(j)("MaterialID"), dtb_MutipleMaterial.Rows(j)("UseAmount"), dtb_MutipleMaterial.Rows(j)("UseAmount"))
                End If
            Next

        Next

        ' An empty table name skips the stock-calculated flagging entirely.
        If transactionTableName = "" Then
        Else
            ' Flags every transaction in the order-detail temp table, including those whose lines
            ' produced no material rows.
            sqlStr = "Select Distinct TransactionID, ComputerID From SelectOrderDetailTemp" & posComID
            dtb = dbUtil.List(sqlStr, objCnn, objTrans)
            For k As Integer = 0 To dtb.Rows.Count - 1
                SetAlreadyCalculateStockBit(dbUtil, objCnn, objTrans, dtb.Rows(k)("TransactionID"), dtb.Rows(k)("ComputerID"), transactionTableName)

            Next
        End If
    End Function

    ''' <summary>
    ''' Writes a separate detail row for every order line and material, links each row back to its
    ''' order line, then prices the new rows. It reads TransactionID from the scratch table, so that
    ''' table must have been built with isSummaryAmount False.
    ''' </summary>
    Private Shared Function CreateAmountAndPriceMaterialDocDetailFromSale(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal headOrBranch As Integer, ByVal transactionUDDID As String,
                                                       ByVal transactionTableName As String, ByVal materialDocTypeID As Integer, ByVal staffID As Integer, ByVal posComID As Integer,
                                                       ByVal updateDateTime As String) As Integer
        Dim sqlStr As String

        sqlStr = "Select Distinct TransactionID, ComputerID From MaterialUseInSale" & posComID
        Dim dtb_T As DataTable = dbUtil.List(sqlStr, objCnn, objTrans)

        For r As Integer = 0 To dtb_T.Rows.Count - 1
            ' Each transaction's existing order-detail links are cleared before any new detail
            ' rows are linked to it.
            ClearExistSaleVoidOrderDetailLinkForThisTransaction(dbUtil, objCnn, objTrans, dtb_T.Rows(r)("TransactionID"), dtb_T.Rows(r)("ComputerID"), False)

        Next

        'Create Material Document For Each Shop (1 Stock Inventory = 1 Document) AND 1 Receipt Header = 1 Doc
        '--------------------------------------------------------------------------
        sqlStr = "Select Distinct SaleDate, StockInvID, CloseComputerID From MaterialUseInSale" & posComID & " Order by SaleDate, StockInvID, CloseComputerID "
        Dim dtb_Order As DataTable = dbUtil.List(sqlStr, objCnn, objTrans)

        Dim existDate As Date
        Dim existStockInvID As Integer = -1
        existDate = Nothing

        Dim docID As Integer
        Dim docDocShopID As Integer

        For k As Integer = 0 To dtb_Order.Rows.Count - 1
            Dim sqlStr_SaleDate As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(dtb_Order.Rows(k)("SaleDate"))

            ' Uses the same document-switching rule as the summary builder: a change in
            ' CloseComputerID alone keeps the current document.
            If existStockInvID <> dtb_Order.Rows(k)("StockInvID") Or existDate <> dtb_Order.Rows(k)("SaleDate") Then
                ManageSaleDocument.AddOrRetrieveDocumentIDDocShopID(dbUtil, objCnn, objTrans, headOrBranch, dtb_Order.Rows(k)("StockInvID"), materialDocTypeID, dtb_Order.Rows(k)("SaleDate"),
                                                 dtb_Order.Rows(k)("CloseComputerID"), staffID, updateDateTime, docID, docDocShopID, False, transactionUDDID)
                existStockInvID = dtb_Order.Rows(k)("StockInvID")
                existDate = dtb_Order.Rows(k)("SaleDate")

            End If
            ' Grouping by order line and material keeps a separate amount per line. The Having
            ' clause again drops net-zero pairs.
            sqlStr = "Select mus.TransactionID, mus.ComputerID, mus.OrderDetailID, mus.MaterialID, " &
                     "   Sum(mus.UseAmount) as UseAmount, us.UnitSmallID, us.UnitSmallName " &
                     "From MaterialUseInSale" & posComID & " mus, Materials m, UnitSmall us " &
                     "Where m.MaterialID = mus.MaterialID AND m.UnitSmallID = us.UnitSmallID AND " &
                           " mus.StockInvID = " & dtb_Order.Rows(k)("StockInvID") & " AND mus.SaleDate = " & sqlStr_SaleDate & " AND " &
                           " mus.CloseComputerID = " & dtb_Order.Rows(k)("CloseComputerID") & " " &
                     "Group by mus.TransactionID, mus.ComputerID, mus.OrderDetailID, mus.MaterialID, " &
                     "   us.UnitSmallID, us.UnitSmallName " &
                     "Having Sum(mus.UseAmount) <> 0 " &
                     "Order by mus.TransactionID, mus.ComputerID, mus.OrderDetailID, mus.MaterialID "
            Dim dtb_MutipleMaterial As DataTable = dbUtil.List(sqlStr, objCnn, objTrans)

            Dim allDocDetailList As String = ""
            Dim allOrderMaterialList As String = ""

            For j As Integer = 0 To dtb_MutipleMaterial.Rows.Count - 1
                ' A fresh DocDetailID is taken for every row, with no check for an existing row
                ' for the material, so repeated materials from different order lines become
                ' separate rows.
                Dim docDetailID As Integer = ManageSaleDocument.GetSaleDocDetailID(dbUtil, objCnn, objTrans, docID, docDocShopID, False)
                ManageSaleDocument.InsertSaleDocDetail(dbUtil, objCnn, objTrans, docID, docDocShopID, docDetailID,
                                        dtb_MutipleMaterial.Rows(j)("MaterialID"), dtb_MutipleMaterial.Rows(j)("UnitSmallID"), dtb_MutipleMaterial.Rows(j)("UseAmount"), dtb_MutipleMaterial.Rows(j)("UnitSmallName"),
                                        dtb_MutipleMaterial.Rows(j)("UseAmount"), dtb_MutipleMaterial.Rows(j)("UnitSmallID"), 0, 0)

                ' Ties the new detail row to the order line that consumed the material, using the
                ' IDs just created.
                InsertSaleOrderDetailLink(dbUtil, objCnn, objTrans, dtb_MutipleMaterial.Rows(j)("TransactionID"), dtb_MutipleMaterial.Rows(j)("ComputerID"), dtb_MutipleMaterial.Rows(j)("OrderDetailID"), docID, docDocShopID, docDetailID)

                ' Both lists grow in step, one entry per inserted row, so positions in the detail
                ' list match positions in the material list.
                allDocDetailList = allDocDetailList & docDetailID & ", "
                allOrderMaterialList &= dtb_MutipleMaterial.Rows(j)("MaterialID") & ", "
            Next
            ' The lists stay empty when no row survived the Having clause, and in that case
            ' pricing is skipped. Otherwise the trailing comma and space are cut off, so "12, 13,
            ' " becomes "12, 13".
            If Trim(allDocDetailList) <> "" Then
                allDocDetailList = Mid(allDocDetailList, 1, Len(allDocDetailList) - 2)
                allOrderMaterialList = Mid(allOrderMaterialList, 1, Len(allOrderMaterialList) - 2)


                ' Prices only the detail rows created for this document group in this pass, using
                ' the stock inventory and sale date of the group.
                InsertProductPricePerUnitIntoMaterialDocument(dbUtil, objCnn, objTrans, docID, docDocShopID,
                                                                  allDocDetailList, dtb_Order.Rows(k)("StockInvID"), allOrderMaterialList, dtb_Order.Rows(k)("SaleDate"), False)
            End If
        Next

        ' Unlike the summary builder, this flags transactions without checking
        ' transactionTableName for an empty value.
        sqlStr = "Select Distinct TransactionID, ComputerID From SelectOrderDetailTemp" & posComID
        Dim dtb As DataTable = dbUtil.List(sqlStr, objCnn, objTrans)
        For k As Integer = 0 To dtb.Rows.Count - 1
            SetAlreadyCalculateStockBit(dbUtil, objCnn, objTrans, dtb.Rows(k)("TransactionID"), dtb.Rows(k)("ComputerID"), transactionTableName)

        Next
    End Function

    ''' <summary>
    ''' Reads HeadOrBranch from the first Property row so callers need not supply it. If Property
    ''' has no rows, it returns 0 without building anything.
    ''' </summary>
    Public Shared Function CreateAmountAndPriceMaterialDocDetailFromVoid(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction,
                                                       ByVal transID As Integer, ByVal comID As Integer,
                                                       ByVal saleFromProductLevelID As Integer, ByVal materialToInventoryID As Integer,
                                                       ByVal transactionTableName As String, ByVal orderDetailTableName As String,
                                                       ByVal receiptHeaderID As Integer, ByVal materialDocTypeID As Integer, ByVal saleDate As Date,
                                                       ByVal staffID As Integer, ByVal posComID As Integer, ByVal transStatusID As String, ByVal orderStatusID As String, ByVal updateDateTime As String) As Integer

        Dim headOrBranch As Integer
        Dim sqlStr As String

        sqlStr = "Select * From Property "
        Dim dtb As DataTable = dbUtil.List(sqlStr, objCnn, objTrans)
        If dtb.Rows.Count = 0 Then
            Return 0
        Else
            headOrBranch = dtb.Rows(0)("HeadOrBranch")
            ' Delegates to the overload that takes headOrBranch explicitly, passing every other
            ' argument through unchanged.
            Return CreateAmountAndPriceMaterialDocDetailFromVoid(dbUtil, objCnn, objTrans, headOrBranch, transID, comID, saleFromProductLevelID, materialToInventoryID, transactionTableName, orderDetailTableName, receiptHeaderID, materialDocTypeID, saleDate, staffID, posComID, transStatusID, orderStatusID, updateDateTime)
        End If

    End Function

    Public Shared Function CreateAmountAndPriceMaterialDocDetailFromVoid(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal headOrBranch As Integer,
                                                       ByVal transID As Integer, ByVal comID As Integer,
                                                       ByVal saleFromProductLevelID As Integer, ByVal materialToInventoryID As Integer,
                                                       ByVal transactionTableName As String, ByVal orderDetailTableName As String,
                                                       ByVal receiptHeaderID As Integer, ByVal materialDocTypeID As Integer, ByVal saleDate As Date,
                                                       ByVal staffID As Integer, ByVal posComID As Integer, ByVal transStatusID As String, ByVal orderStatusID As String, ByVal updateDateTime As String) As Integer

        ' Forwards to a longer overload, inserting an empty string just before
        ' transactionTableName and passing the remaining arguments in their original order.
        Return CreateAmountAndPriceMaterialDocDetailFromVoid(dbUtil, objCnn, objTrans, headOrBranch, transID, comID, saleFromProductLevelID, materialToInventoryID, "", transactionTableName, orderDetailTableName, receiptHeaderID, materialDocTypeID, saleDate, staffID, posComID, transStatusID, orderStatusID, updateDateTime)

    End Function

End Class
