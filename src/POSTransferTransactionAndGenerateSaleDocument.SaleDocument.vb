Imports pRoMiSeUtil.pRoMiSeUtil
Imports pRoMiSeProgramProperty.ProgramPropertyFunction.ProgramProperty_Data
Imports POSMySQL.POSControl.CDBUtil
Imports POSMySQL
Imports System.Data.SqlClient
Imports System.Data
Imports MySql.Data
Imports MySql.Data.MySqlClient

Partial Public Class POSTransferTransactionAndGenerateSaleDocument

    ''' <summary>
    ''' Create Stock material for Sale document
    ''' ========================================
    ''' Calculate only for transaction which Sale or Void in this close computer date
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="objTrans"></param>
    ''' <param name="headOrBranch"></param>
    ''' <param name="transactionTableName"></param>
    ''' <param name="staffID"></param>
    ''' <param name="posComID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateSaleStockMaterialForSaleDocument(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal headOrBranch As Integer, ByVal transactionTableName As String, ByVal staffID As Integer, ByVal posComID As Integer, ByVal updateDateTime As String, ByVal isCalSaleMaterial As Boolean, ByVal isCalVoidMaterial As Boolean) As Integer
        Dim sql As String
        Dim rsMaterialData As DataTable
        Dim iPos As Integer
        Dim jPos As Integer
        Dim transactionStatusWhere As String
        Dim orderStatusWhere As String
        Dim saleMaterialOriginalDocumentTypeID As Integer
        Dim voidMaterialOriginalDocumentTypeID As Integer
        Dim isNormalReceipt As Boolean
        Dim rsTrans As DataTable

        'Calculate SaleMaterial
        If isCalSaleMaterial Then
            ' Each distinct sale date, receipt type, StockInvID and CloseComputerID becomes one
            ' call below, which adds lines to one stock document.
            sql = "Select Distinct SaleDate, ReceiptDocType, StockInvID, CloseComputerID From MaterialUseInSale" & posComID & " Order by SaleDate, StockInvID, CloseComputerID "
            rsMaterialData = dbUtil.List(sql, objCnn, objTrans)
            For iPos = 0 To rsMaterialData.Rows.Count - 1
                ' Receipt type 8 maps to document type 20 and 37 maps to 37. Any other type asks
                ' the lookup with True, the sale side, and is handled as an other receipt.
                Select Case rsMaterialData.Rows(iPos)("ReceiptDocType")
                    Case 8
                        saleMaterialOriginalDocumentTypeID = 20
                        isNormalReceipt = True
                    Case 37
                        saleMaterialOriginalDocumentTypeID = 37
                        isNormalReceipt = True
                    Case Else
                        saleMaterialOriginalDocumentTypeID = GetSaleAndVoidDocumentTypeForOtherReceipt(dbUtil, objCnn, objTrans, rsMaterialData.Rows(iPos)("ReceiptDocType"), True)
                        isNormalReceipt = False
                End Select

                'Parameter for InsertSaleMaterialFromDataTableToDatabase
                If isNormalReceipt Then
                    ' Normal and other receipts use different transaction status lists; the order
                    ' status list is the same for both.
                    transactionStatusWhere = "2, 5, 8"
                    orderStatusWhere = "1, 5, 3, 4"
                Else
                    transactionStatusWhere = "11, 12, 13"
                    orderStatusWhere = "1, 5, 3, 4"
                End If

                InsertSaleMaterialFromDataTableToDatabase(dbUtil, objCnn, objTrans, headOrBranch, staffID, posComID, updateDateTime, rsMaterialData.Rows(iPos)("ReceiptDocType"), saleMaterialOriginalDocumentTypeID, rsMaterialData.Rows(iPos)("StockInvID"), rsMaterialData.Rows(iPos)("CloseComputerID"), rsMaterialData.Rows(iPos)("SaleDate"), transactionStatusWhere, orderStatusWhere, isNormalReceipt, False)
            Next iPos
        End If

        'Calculate VoidMaterial
        If isCalVoidMaterial Then
            ' Must run before the query below. It cuts every VoidDate down to a date, so the
            ' Distinct gives one row per day and the date-only comparison on VoidDate further down
            ' matches the stored values.
            UpdateVoidDateInMaterialUseInSaleTempTable(dbUtil, objCnn, objTrans, posComID)

            ' Only rows with a VoidDate take part. Each distinct date, receipt type, stock
            ' inventory and close computer becomes one void group.
            sql = "Select Distinct VoidDate, ReceiptDocType, StockInvID, CloseComputerID From MaterialUseInSale" & posComID & " Where NOT (VoidDate IS NULL) Order by VoidDate, StockInvID, CloseComputerID "
            rsMaterialData = dbUtil.List(sql, objCnn, objTrans)

            For iPos = 0 To rsMaterialData.Rows.Count - 1
                Select Case rsMaterialData.Rows(iPos)("ReceiptDocType")
                    Case 8
                        voidMaterialOriginalDocumentTypeID = 21
                        isNormalReceipt = True
                    Case 37
                        voidMaterialOriginalDocumentTypeID = 43
                        isNormalReceipt = True
                    ' Other receipts get no void document from this loop; their void lines are
                    ' copied per transaction from the sale document below.
                    Case Else
                        isNormalReceipt = False
                End Select

                If isNormalReceipt Then
                    'Need to create Void stock document
                    transactionStatusWhere = "2, 8"
                    ' The void pass is narrower than the sale pass: transaction status 2 or 8 and
                    ' order status 4 only.
                    orderStatusWhere = 4

                    InsertSaleMaterialFromDataTableToDatabase(dbUtil, objCnn, objTrans, headOrBranch, staffID, posComID, updateDateTime, rsMaterialData.Rows(iPos)("ReceiptDocType"), voidMaterialOriginalDocumentTypeID, rsMaterialData.Rows(iPos)("StockInvID"), rsMaterialData.Rows(iPos)("CloseComputerID"), rsMaterialData.Rows(iPos)("VoidDate"), transactionStatusWhere, orderStatusWhere, isNormalReceipt, True)
                Else
                    'No need to create Void stock document (Update VoidAmount and VoidPricePerUnit in Try to Stock document)
                    Dim rsTmp As DataTable
                    Dim voidDate As Date

                    voidDate = rsMaterialData.Rows(iPos)("VoidDate")

                    sql = "Select Distinct TransactionID, ComputerID From MaterialUseInSale" & posComID & " " & _
                          "Where VoidDate = " & pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(voidDate) & " AND " & _
                                " ReceiptDocType = " & rsMaterialData.Rows(iPos)("ReceiptDocType") & " AND " & _
                                " StockInvID = " & rsMaterialData.Rows(iPos)("StockInvID") & " AND " & _
                                " CloseComputerID = " & rsMaterialData.Rows(iPos)("CloseComputerID")
                    rsTmp = dbUtil.List(sql, objCnn, objTrans)

                    For jPos = 0 To rsTmp.Rows.Count - 1
                        ' Each transaction in the group is voided separately, using the date
                        ' already shifted by the update above.
                        CreateVoidAmountAndPriceForStockDocumentOtherReceiptForSaleDocument(dbUtil, objCnn, objTrans, headOrBranch, rsTmp.Rows(jPos)("TransactionID"), rsTmp.Rows(jPos)("ComputerID"), voidDate, staffID, posComID, updateDateTime)
                    Next jPos
                End If
            Next iPos
        End If

        'Set AlreadyCalculateStockBit to 1 for all transactions
        sql = "Select Distinct TransactionID, ComputerID From SelectOrderDetailTemp" & posComID
        rsTrans = dbUtil.List(sql, objCnn, objTrans)

        For jPos = 0 To rsTrans.Rows.Count - 1
            SetAlreadyCalculateStockBit(dbUtil, objCnn, objTrans, rsTrans.Rows(jPos)("TransactionID"), rsTrans.Rows(jPos)("ComputerID"), transactionTableName)
        Next jPos

    End Function

    ''' <summary>
    ''' Insert material from datatable to database
    ''' ==========================================
    ''' Logic -    1. Get transaction which have material (Only normal receipt don't need to re-get material)
    '''             2. Clear SaleDocumentID and SaleOrderDetailID information in OrderDetailTemp or PickOrderDetailTemp
    '''             3. Insert material
    '''                 a. Insert into DocDetail
    '''                 b. Insert into DocDetailFront
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="saleDate"></param>
    ''' <param name="headOrBranch"></param>
    ''' <param name="materialDocTypeID">The DocType which selected by user</param>
    ''' <param name="receiptDocTypeID">The Trans DocType which actually calculate material</param>
    ''' <param name="stockInvID">StockInventoryID from POS transaction</param>
    ''' <param name="closeComID">CloseComputerID from POS transaction</param>
    ''' <param name="isNormalReceipt">Is this ReceiptDocType normal receipt</param>
    ''' <remarks></remarks>
    Private Shared Sub InsertSaleMaterialFromDataTableToDatabase(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal headOrBranch As Integer, ByVal staffID As Integer, ByVal posComID As Integer, ByVal updateDateTime As String, ByVal receiptDocTypeID As Integer, ByVal materialDocTypeID As Integer, ByVal stockInvID As Integer, ByVal closeComID As Integer, ByVal saleDate As Date, ByVal transStatus As String, ByVal orderStatus As String, ByVal isNormalReceipt As Boolean, ByVal isForVoidDocument As Boolean)
        Dim rsTransData As DataTable
        Dim tmpPos As Integer
        Dim docID As Integer
        Dim docDetailID As Integer
        Dim shopID As Integer
        Dim rtDocDetailID As String
        Dim rtMaterialID As String
        Dim sql As String
        Dim saleDateStr As String
        Dim saleDateWhere As String

        'Get parameter(s)
        saleDateStr = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(saleDate)

        If isForVoidDocument = False Then
            saleDateWhere = " SaleDate "
        Else
            saleDateWhere = " VoidDate "
        End If

        ' Links of other receipts are cleared before new lines are added, so a repeat run does not
        ' keep links to earlier detail lines.
        If Not isNormalReceipt Then
            'Clear SaleOrderLink (Only for TaxiInvoice and TaxiCashBill [Normal receipt already clear in InsertSaleMaterialIntoDatabase function])
            sql = "Select Distinct TransactionID, ComputerID From MaterialUseInSale" & posComID & _
                  " Where ReceiptDocType = " & receiptDocTypeID & " AND " & saleDateWhere & " = " & saleDateStr & " AND StockInvID = " & stockInvID & " AND  CloseComputerID = " & closeComID
            rsTransData = dbUtil.List(sql, objCnn, objTrans)

            For tmpPos = 0 To rsTransData.Rows.Count - 1
                ClearExistSaleVoidOrderDetailLinkForThisTransaction(dbUtil, objCnn, objTrans, rsTransData.Rows(tmpPos)("TransactionID"), rsTransData.Rows(tmpPos)("ComputerID"), True)
            Next tmpPos
        End If

        'Get the parameter(s)
        Call ManageSaleDocument.AddOrRetrieveDocumentIDDocShopID(dbUtil, objCnn, objTrans, headOrBranch, stockInvID, materialDocTypeID, saleDate, closeComID, staffID, updateDateTime, docID, shopID, True, "")

        'Get material from MaterialUseInSale
        sql = "Select * From MaterialUseInSale" & posComID & " mus Where mus.StockInvID = " & stockInvID & " AND " & saleDateWhere & " = " & saleDateStr & " AND  mus.CloseComputerID = " & closeComID & " AND mus.UseAmount <> 0 AND  mus.TransactionStatusID IN (" & transStatus & ") AND  mus.OrderStatusID IN (" & orderStatus & ") "
        sql &= " AND mus.ReceiptDocType = " & receiptDocTypeID & " "
        ' This ordering fixes the sequence in which docDetailIDs are handed out.
        sql &= "Order by mus.TransactionID, mus.ComputerID, mus.OrderDetailID, mus.MaterialID "
        rsTransData = dbUtil.List(sql, objCnn, objTrans)

        'Insert material
        rtDocDetailID = ""
        rtMaterialID = ""
        ' Each material row gets a fresh docDetailID, one DocDetail and one DocDetailFront.
        For tmpPos = 0 To rsTransData.Rows.Count - 1
            'Get docDetailID
            docDetailID = ManageSaleDocument.GetSaleDocDetailID(dbUtil, objCnn, objTrans, docID, shopID, True)

            'Insert docDetail
            ManageSaleDocument.InsertSaleDocDetail(dbUtil, objCnn, objTrans, docID, shopID, docDetailID, rsTransData.Rows(tmpPos)("MaterialID"), rsTransData.Rows(tmpPos)("UnitSmallID"), rsTransData.Rows(tmpPos)("UseAmount"), rsTransData.Rows(tmpPos)("UnitSmallName"), rsTransData.Rows(tmpPos)("UseAmount"), rsTransData.Rows(tmpPos)("UnitSmallID"), 0, 0)

            'Insert docDetailFront
            ManageSaleDocument.InsertSaleDocDetailFront(dbUtil, objCnn, objTrans, docID, shopID, docDetailID, rsTransData.Rows(tmpPos)("TransactionID"), rsTransData.Rows(tmpPos)("ComputerID"), rsTransData.Rows(tmpPos)("OrderDetailID"), rsTransData.Rows(tmpPos)("MaterialID"), rsTransData.Rows(tmpPos)("UnitSmallID"), rsTransData.Rows(tmpPos)("UnitSmallName"), rsTransData.Rows(tmpPos)("UseAmount"), 0, 0)

            If Not isNormalReceipt Then
                Call InsertSaleOrderDetailLink(dbUtil, objCnn, objTrans, rsTransData.Rows(tmpPos)("TransactionID"), rsTransData.Rows(tmpPos)("ComputerID"), rsTransData.Rows(tmpPos)("OrderDetailID"), docID, shopID, docDetailID)

                'Keep string to insert ProductPricePerUnit for Taxi Receipt
                rtDocDetailID &= docDetailID & ", "
                rtMaterialID = rtMaterialID & rsTransData.Rows(tmpPos)("MaterialID") & ", "
            End If

        Next tmpPos

        If Not isNormalReceipt Then
            ' Skipped when no rows were read, so the price call never gets empty lists.
            If Trim(rtDocDetailID) <> "" Then
                ' Removes the trailing ", " from both lists: "3, 4, " becomes "3, 4" and "101,
                ' 205, " becomes "101, 205".
                rtDocDetailID = Mid(rtDocDetailID, 1, Len(rtDocDetailID) - 2)
                rtMaterialID = Mid(rtMaterialID, 1, Len(rtMaterialID) - 2)

                Call InsertProductPricePerUnitIntoMaterialDocument(dbUtil, objCnn, objTrans, docID, shopID, rtDocDetailID, stockInvID, rtMaterialID, saleDate, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Create void amount and void price for stock document other receipt
    ''' =================================================================
    ''' This function will create void amount and void price only because don't need to create void stock document for actual void receipt
    ''' Logic - void amount and void price is create only for stock document which re-get material
    '''             because void for normal receipt, we only change transaction status to void (Transaction type reserve, Ingredient type reserve or normal).
    '''                 and remove transaction ingredient in stock inventory format 2 in daily close computer process
    '''         * When void other receipt, we have to create new stock document for void
    '''             1. Insert VoidAmount and VoidPricePerUnit for negative stock document in DocDetail
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="transID"></param>
    ''' <param name="comID"></param>
    ''' <param name="posComID"></param>
    ''' <param name="voidDate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateVoidAmountAndPriceForStockDocumentOtherReceiptForSaleDocument(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal transID As Integer, ByVal comID As Integer, ByVal voidDate As Date, ByVal staffID As Integer, ByVal posComID As Integer, ByVal updateDateTime As String) As Integer
        Dim rsData As DataTable
        Dim sql As String
        Dim headOrBranch As Integer

        sql = "Select * From Property "
        rsData = dbUtil.List(sql, objCnn, objTrans)
        ' Without a Property row nothing is done and 0 is returned. Otherwise HeadOrBranch comes
        ' from the first row only.
        If rsData.Rows.Count = 0 Then
            CreateVoidAmountAndPriceForStockDocumentOtherReceiptForSaleDocument = 0
            Exit Function
        End If

        headOrBranch = rsData.Rows(0)("HeadOrBranch")

        CreateVoidAmountAndPriceForStockDocumentOtherReceiptForSaleDocument = CreateVoidAmountAndPriceForStockDocumentOtherReceiptForSaleDocument(dbUtil, objCnn, objTrans, headOrBranch, transID, comID, voidDate, staffID, posComID, updateDateTime)

    End Function

    ''' <summary>
    ''' Create Void amount and Void price for stock document in Other receipt.
    ''' ======================================================================
    ''' if user sale other receipt and void that receipt,
    '''     then this function will be call for void that receipt after re-get material
    '''     because we have to create material stock document for new DocType
    '''     and in this document will have to create void amount for new DocType document in other receipt
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="objTrans"></param>
    ''' <param name="transID"></param>
    ''' <param name="comID"></param>
    ''' <param name="voidDate"></param>
    ''' <param name="staffID"></param>
    ''' <param name="posComID"></param>
    ''' <param name="updateDateTime"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateVoidAmountAndPriceForStockDocumentOtherReceiptForSaleDocument(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal headOrBranch As Integer, ByVal transID As Integer, ByVal comID As Integer, ByVal voidDate As Date, ByVal staffID As Integer, ByVal posComID As Integer, ByVal updateDateTime As String) As Integer
        Dim sql As String
        Dim iPos As Integer
        Dim docID As Integer
        Dim docDetailID As Integer
        Dim shopID As Integer
        Dim voidDateStr As String
        Dim rsTrans As DataTable
        Dim rsOrder As DataTable
        Dim voidDocumentTypeID As Integer

        'Get parameter(s)
        voidDateStr = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(voidDate)

        'Get transaction information
        sql = " Select TransactionID, ComputerID, DocType, ShopID, StockInvID, CloseComputerID  From OrderTransaction " & _
              " Where TransactionID = " & transID & " And ComputerID = " & comID
        ' The transaction must exist in OrderTransaction; Rows(0) below fails on an empty result.
        rsTrans = dbUtil.List(sql, objCnn, objTrans)

        'Create parameter(s)
        voidDocumentTypeID = GetSaleAndVoidDocumentTypeForOtherReceipt(dbUtil, objCnn, objTrans, rsTrans.Rows(0)("DocType"), False)

        'Clear VoidOrderDetailLink
        Call DeleteExistVoidOrderDetailLinkForThisTransaction(dbUtil, objCnn, objTrans, transID, comID, True)

        'Get parameter(s)
        Call ManageSaleDocument.AddOrRetrieveDocumentIDDocShopID(dbUtil, objCnn, objTrans, headOrBranch, rsTrans.Rows(0)("StockInvID"), voidDocumentTypeID, voidDate, rsTrans.Rows(0)("CloseComputerID"), staffID, updateDateTime, docID, shopID, True, "")

        'Copy item from SaleDocumentOrderLink (SaleDocID and SaleDetailID)
        sql = "Select svo.TransactionID, svo.ComputerID, svo.OrderDetailID, svo.SaleDocID, svo.SaleDocShopID, svo.SaleDocDetailID, " & _
                    "dd.ProductID as MaterialID, " & _
                    " dd.ProductAmount as MaterialAmount, dd.ProductUnit, dd.UnitName, dd.UnitSmallAmount, dd.UnitID, " & _
                    " dd.ProductPricePerUnit as PricePerUnit, dd.ProductNetPrice as NetPrice " & _
                    "From SaleVoidDocumentOrderDetailLink svo, DocDetail dd " & _
                    "Where svo.TransactionID = " & transID & " AND svo.ComputerID = " & comID & " AND " & _
                        " dd.DocumentID = svo.SaleDocID AND dd.ShopID = svo.SaleDocShopID AND " & _
                        " dd.DocDetailID = svo.SaleDocDetailID "

        rsOrder = dbUtil.List(sql, objCnn, objTrans)
        For iPos = 0 To rsOrder.Rows.Count - 1
            'Get docDetailID
            docDetailID = ManageSaleDocument.GetSaleDocDetailID(dbUtil, objCnn, objTrans, docID, shopID, True)

            'Insert docDetail
            ManageSaleDocument.InsertSaleDocDetail(dbUtil, objCnn, objTrans, docID, shopID, docDetailID, rsOrder.Rows(iPos)("MaterialID"), rsOrder.Rows(iPos)("ProductUnit"), rsOrder.Rows(iPos)("MaterialAmount"), rsOrder.Rows(iPos)("UnitName"), rsOrder.Rows(iPos)("UnitSmallAmount"), rsOrder.Rows(iPos)("UnitID"), rsOrder.Rows(iPos)("PricePerUnit"), rsOrder.Rows(iPos)("NetPrice"))

            'Insert docDetailFront
            ManageSaleDocument.InsertSaleDocDetailFront(dbUtil, objCnn, objTrans, docID, shopID, docDetailID, rsOrder.Rows(iPos)("TransactionID"), rsOrder.Rows(iPos)("ComputerID"), rsOrder.Rows(iPos)("OrderDetailID"), rsOrder.Rows(iPos)("MaterialID"), rsOrder.Rows(iPos)("ProductUnit"), rsOrder.Rows(iPos)("UnitName"), rsOrder.Rows(iPos)("UnitSmallAmount"), rsOrder.Rows(iPos)("PricePerUnit"), rsOrder.Rows(iPos)("NetPrice"))

            ' Each new void line is linked back to its order detail.
            UpdateVoidOrderDetailLink(dbUtil, objCnn, objTrans, transID, comID, rsOrder.Rows(iPos)("OrderDetailID"), docID, shopID, docDetailID, _
                                      rsOrder.Rows(iPos)("SaleDocID"), rsOrder.Rows(iPos)("SaleDocShopID"), rsOrder.Rows(iPos)("SaleDocDetailID"))
        Next iPos

        CreateVoidAmountAndPriceForStockDocumentOtherReceiptForSaleDocument = 0
        Exit Function

    End Function

    ''' <summary>
    ''' Create Void stock document for normal receipt
    ''' ============================================
    ''' Logic -    Under normal receipt all void has only one transaction to void
    '''             1. Update data in SaleDocumentOrderLink
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="objTrans"></param>
    ''' <param name="transID"></param>
    ''' <param name="transComID"></param>
    ''' <param name="staffID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateVoidStockDocumentNormalReceiptForSaleDocument(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal transID As Integer, ByVal transComID As Integer, ByVal transactionTableName As String, ByVal staffID As Integer, ByVal posComID As Integer, ByVal voidDateTime As String) As Integer
        Dim rsData As DataTable
        Dim sql As String
        Dim headOrBranch As Integer

        sql = "Select * From Property "
        rsData = dbUtil.List(sql, objCnn, objTrans)
        ' Without a Property row nothing is done and 0 is returned. Otherwise HeadOrBranch comes
        ' from the first row only.
        If rsData.Rows.Count = 0 Then
            CreateVoidStockDocumentNormalReceiptForSaleDocument = 0
            Exit Function
        End If

        headOrBranch = rsData.Rows(0)("HeadOrBranch")

        CreateVoidStockDocumentNormalReceiptForSaleDocument = CreateVoidStockDocumentNormalReceiptForSaleDocument(dbUtil, objCnn, objTrans, headOrBranch, transID, transComID, transactionTableName, staffID, posComID, voidDateTime)

    End Function

    ''' <summary>
    ''' Create Void stock document for normal receipt
    ''' ============================================
    ''' Logic -    Under normal receipt all void has only one transaction to void
    '''             1. Update data in SaleDocumentOrderLink
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="objTrans"></param>
    ''' <param name="headOrBranch"></param>
    ''' <param name="transID"></param>
    ''' <param name="transComID"></param>
    ''' <param name="staffID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateVoidStockDocumentNormalReceiptForSaleDocument(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal headOrBranch As Integer, ByVal transID As Integer, ByVal transComID As Integer, ByVal transactionTableName As String, ByVal staffID As Integer, ByVal posComID As Integer, ByVal voidDateTime As String) As Integer
        Dim sql As String
        Dim orderStatusVoid As Integer
        ' Status 8 and order status 4 are values the void pass filters on for normal receipts
        ' (transaction status 2 or 8, order status 4), so rows updated here are picked up there.
        Dim transStatusVoid As Integer = 8
        orderStatusVoid = 4

        'Set transaction type to void and order status to void
        sql = "Update MaterialUseInSale" & posComID & " " & _
                "Set TransactionStatusID = " & transStatusVoid & ", " & _
                    "OrderStatusID = " & orderStatusVoid & ",  " & _
                    "VoidDate = " & voidDateTime & _
                    "Where TransactionID = " & transID & " AND ComputerID = " & transComID
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        'Get material which actual use from Material1 to return 
        Call CreateSaleStockMaterialForSaleDocument(dbUtil, objCnn, objTrans, headOrBranch, transactionTableName, staffID, posComID, voidDateTime, False, True)
    End Function

    ''' <summary>
    ''' Update VoidDate in MaterialUseInSale table.
    ''' ==========================================
    ''' Logic - 1. Get OpenHour and CloseHour
    '''         2. Update voidDate in MaterialUseInSale
    '''             a. Calculate para need to add or minus
    '''             b. Update VoidDate
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="objTrans"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function UpdateVoidDateInMaterialUseInSaleTempTable(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal posComID As Integer) As Integer
        Dim sql As String
        Dim rsTrans As DataTable
        Dim rsShop As DataTable
        Dim i As Integer
        Dim compareShopID As Integer
        Dim openHour As Date
        Dim closeHour As Date
        Dim itemVoidDate As Date
        Dim isBeforeOpenHour As Boolean

        'Get VoidDate
        sql = "Select Distinct TransactionID, ComputerID, VoidDate, ShopID From MaterialUseInSale" & posComID & " Where NOT (VoidDate IS NULL) Order by ShopID "
        rsTrans = dbUtil.List(sql, objCnn, objTrans)

        compareShopID = -1
        For i = 0 To rsTrans.Rows.Count - 1
            If compareShopID <> rsTrans.Rows(i)("ShopID") Then
                sql = "Select OpenHour, CloseHour From ProductLevel Where ProductLevelID = " & rsTrans.Rows(i)("ShopID")
                rsShop = dbUtil.List(sql, objCnn, objTrans)

                ' A missing shop row or null hours fall back to 08:00 and 22:00. Only hour and
                ' minute are compared, so today's date on these values does not matter.
                If rsShop.Rows.Count = 0 Then
                    openHour = New Date(Now.Year, Now.Month, Now.Day, 8, 0, 0)
                    closeHour = New Date(Now.Year, Now.Month, Now.Day, 22, 0, 0)
                Else
                    'Get open hour
                    If Not IsDBNull(rsShop.Rows(0)("OpenHour")) Then
                        openHour = rsShop.Rows(0)("OpenHour")
                    Else
                        openHour = New Date(Now.Year, Now.Month, Now.Day, 8, 0, 0)
                    End If

                    'Get close hour
                    If Not IsDBNull(rsShop.Rows(0)("CloseHour")) Then
                        closeHour = rsShop.Rows(0)("CloseHour")
                    Else
                        closeHour = New Date(Now.Year, Now.Month, Now.Day, 22, 0, 0)
                    End If
                End If

                compareShopID = rsTrans.Rows(i)("ShopID")
            End If

            itemVoidDate = rsTrans.Rows(i)("VoidDate")

            'If voidDateTime is before open hour and not later than close hour then itemVoidDate = itemVoidDate -1 day else itemVoidDate = itemVoidDate
            If openHour.Hour < itemVoidDate.Hour Then
                ' A void after the open hour keeps its calendar date; every branch here sets
                ' False.
                If closeHour.Hour > itemVoidDate.Hour Then
                    'Same date (itemVoidDate = itemVoidDate)
                    isBeforeOpenHour = False
                ElseIf closeHour.Hour = itemVoidDate.Hour And closeHour.Minute >= itemVoidDate.Minute Then
                    'Same date (itemVoidDate = itemVoidDate)
                    isBeforeOpenHour = False
                Else
                    isBeforeOpenHour = False
                End If
            Else
                If itemVoidDate.Hour = openHour.Hour And itemVoidDate.Minute >= openHour.Minute Then
                    'Same date (itemVoidDate = itemVoidDate)
                    isBeforeOpenHour = False
                ElseIf openHour.Hour >= closeHour.Hour And openHour.Hour > itemVoidDate.Hour Then
                    If closeHour.Hour > itemVoidDate.Hour Then
                        'Previous date (itemVoidDate = itemVoidDate -1 day)
                        isBeforeOpenHour = True
                    ElseIf closeHour.Hour = itemVoidDate.Hour And closeHour.Minute >= itemVoidDate.Minute Then
                        'Previous date (itemVoidDate = itemVoidDate -1 day)
                        isBeforeOpenHour = True
                    Else
                        isBeforeOpenHour = False
                    End If
                Else
                    isBeforeOpenHour = False

                End If
            End If

            If isBeforeOpenHour Then
                ' Both branches drop the time, so every VoidDate in the table ends at midnight.
                ' The void grouping and the VoidDate equality in the other-receipt void path
                ' depend on that.
                itemVoidDate = itemVoidDate.AddDays(-1).Date
            Else
                itemVoidDate = itemVoidDate.Date
            End If

            'Update VoidDate
            sql = "Update MaterialUseInSale" & posComID & " Set VoidDate = " & pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(itemVoidDate) & " " & _
                  "Where TransactionID = " & rsTrans.Rows(i)("TransactionID") & " AND  ComputerID = " & rsTrans.Rows(i)("ComputerID")
            dbUtil.sqlExecute(sql, objCnn, objTrans)

        Next i

    End Function

    ''' <summary>
    ''' Prepare data for create Sale document for one transaction
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="programPropertyList"></param>
    ''' <param name="transID"></param>
    ''' <param name="comID"></param>
    ''' <param name="transactionTableName"></param>
    ''' <param name="orderDetailTableName"></param>
    ''' <param name="posComID"></param>
    ''' <param name="usingInvFromPrinter"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function PrepareDataForCreateSaleDocumentForOneTransactionForSaleDocument(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal programPropertyList As System.Collections.Generic.List(Of pRoMiSeProgramProperty.ProgramPropertyFunction.ProgramProperty_Data), ByVal transID As Integer, ByVal comID As Integer, ByVal transactionTableName As String, ByVal orderDetailTableName As String, ByVal posComID As Integer, ByVal usingInvFromPrinter As Boolean) As Integer
        PrepareDataForCreateSaleDocumentForOneTransactionForSaleDocument = PrepareDataForCreateSaleDocumentForOneTransactionForSaleDocument(dbUtil, objCnn, programPropertyList, transID, comID, transactionTableName, orderDetailTableName, "", posComID, usingInvFromPrinter)
    End Function

End Class
