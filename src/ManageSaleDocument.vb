''' <summary>
''' Keeps sale documents in MySQL: a Document header for each date, stock level, document type and
''' source, its DocDetail lines, SaleDocumentFront and SaleDocDetailFront copies when the
''' sale-document feature is on, and a per-store summary log. Every method runs its SQL through the
''' caller's CDBUtil, connection and transaction, so commit or rollback is left to the caller. A
''' header is keyed by DocumentID and ShopID. Lines are keyed further by a detail ID from
''' GetSaleDocDetailID, and DeleteSaleDocDetailAndFront uses that same key to remove a line from
''' both detail tables. CombineEachComputerSaleDocumentIntoOneShopSaleDocument later sums the
''' per-computer front and history lines of types 20 and 21 into one document per type for a store
''' and date.
''' </summary>
Friend Class ManageSaleDocument
    ''' <summary>
    ''' Finds or creates the header for one date, stock level, type and source, and hands back its
    ''' ID pair through the ByRef docID and docShopID; the return value is 0 on every path. When
    ''' several rows match, only the first is used. docUpdateDateTime is spliced in without quotes,
    ''' so it must already be a valid SQL expression or literal.
    ''' </summary>
    Friend Shared Function AddOrRetrieveDocumentIDDocShopID(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal headOrBranch As Integer, ByVal invID As Integer, ByVal docTypeID As Integer, ByVal docDate As Date, ByVal fromComID As Integer, ByVal staffID As Integer, ByVal docUpdateDateTime As String, ByRef docID As Integer, ByRef docShopID As Integer, ByVal isUseSaleDocumentFeature As Boolean, ByVal UDDIDFromMPOS As String) As Integer
        Dim strSQL As String
        Dim objRs As DataTable
        Dim formatedDate As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(docDate)
        ' With the feature on, the lookup goes through SaleDocumentFront by computer. Otherwise it
        ' reads Document directly, matching on FromInvID, or on DocumentUDDID when a UDDID is
        ' given.
        If isUseSaleDocumentFeature = True Then
            strSQL = "Select SaleDocumentID, SaleDocShopID From SaleDocumentFront Where DocumentDate = " & formatedDate & " AND ProductLevelID = " & invID & " AND  DocumentTypeID = " & docTypeID & " AND SaleFromComputerID = " & fromComID
        Else
            If UDDIDFromMPOS = "" Then
                strSQL = "Select DocumentID as SaleDocumentID, ShopID as SaleDocShopID From Document Where DocumentDate = " & formatedDate & " AND ProductLevelID = " & invID & " AND  DocumentTypeID = " & docTypeID & " AND FromInvID = " & fromComID
            Else
                strSQL = "Select DocumentID as SaleDocumentID, ShopID as SaleDocShopID From Document Where DocumentDate = " & formatedDate & " AND ProductLevelID = " & invID & " AND  DocumentTypeID = " & docTypeID & " AND DocumentUDDID = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(UDDIDFromMPOS) & "' "
            End If
        End If
        objRs = dbUtil.List(strSQL, objCnn, objTrans)
        ' A new header always gets ShopID equal to invID, and its number comes from
        ' GetNewDocumentID. The day of the month is passed as the document number, so a document
        ' dated the 14th gets DocumentNumber 14.
        If objRs.Rows.Count = 0 Then
            docShopID = invID
            docID = POSDBSQLFront.POSDocumentIDSQL.GetNewDocumentID(dbUtil, objCnn, objTrans, headOrBranch, docShopID)
            InsertNewSaleDocument(dbUtil, objCnn, objTrans, docID, docShopID, invID, docTypeID, docDate.Year, docDate.Month, docDate.Day, formatedDate, fromComID, staffID, docUpdateDateTime, UDDIDFromMPOS)
            ' The front row is written with the same ID pair as the Document row. This is what
            ' lets later calls with the feature on find the Document through SaleDocumentFront.
            If isUseSaleDocumentFeature = True Then
                InsertNewSaleDocumentFront(dbUtil, objCnn, objTrans, docID, docShopID, invID, docTypeID, formatedDate, fromComID)
            End If
        Else
            docID = CInt(objRs.Rows(0).Item("SaleDocumentID"))
            docShopID = CInt(objRs.Rows(0).Item("SaleDocShopID"))
            ' An existing header is not inserted again. It gets the new update time and has
            ' AlreadyExportToHQ and IsUpdateDocDetail set to 1, so it is sent again along with its
            ' changed lines.
            strSQL = " Update Document Set UpdateDate = " & docUpdateDateTime & ", AlreadyExportToHQ = 1, IsUpdateDocDetail = 1  Where DocumentID = " & docID & " AND ShopID = " & docShopID
            dbUtil.sqlExecute(strSQL, objCnn, objTrans)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Writes one Document header with DocumentStatus 2 and AlreadyExportToHQ 1. InputBy, UpdateBy
    ''' and ApproveBy are all set to staffID, and InsertDate and UpdateDate are both set to
    ''' updateDateTime. docDate and updateDateTime are inserted unquoted, so they must arrive as SQL
    ''' literals.
    ''' </summary>
    Friend Shared Function InsertNewSaleDocument(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, ByVal stockInvID As Integer, ByVal docTypeID As Integer, ByVal docYear As Integer, ByVal docMonth As Integer, ByVal docNumber As Integer, ByVal docDate As String, ByVal fromComID As Integer, ByVal staffID As Integer, ByVal updateDateTime As String, ByVal uddIDFromMPOS As String) As Integer
        Dim strSQL As String
        Dim additionFieldInFirstValue As String
        Dim additionValueInSecondValue As String
        ' The DocumentUDDID column and its value are added together or not at all, which keeps the
        ' column list and the VALUES list the same length.
        If uddIDFromMPOS <> "" Then
            additionFieldInFirstValue = ", DocumentUDDID "
            additionValueInSecondValue = ", '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(uddIDFromMPOS) & "'"
        Else
            additionFieldInFirstValue = ""
            additionValueInSecondValue = ""
        End If
        strSQL = "Insert INTO Document(DocumentID, ShopID, ProductLevelID, DocumentTypeID, DocumentYear, " & " DocumentMonth, DocumentNumber, DocumentDate, DocumentStatus, FromInvID, InputBy, UpdateBy, " & " ApproveBy, InsertDate, UpdateDate, AlreadyExportToHQ" & additionFieldInFirstValue & ") VALUES(" & docID & ", " & docShopID & "," & stockInvID & ", " & docTypeID & ", " & docYear & ", " & docMonth & ", " & docNumber & ", " & docDate & ", 2, " & fromComID & ", " & staffID & "," & staffID & "," & staffID & ", " & updateDateTime & ", " & updateDateTime & ", 1" & additionValueInSecondValue & ")"

        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        Return 0
    End Function

    ''' <summary>
    ''' Mirrors a new header into SaleDocumentFront. The ID pair passed in must be the one just used
    ''' for Document, because AddOrRetrieveDocumentIDDocShopID later finds the header through this
    ''' row.
    ''' </summary>
    Friend Shared Function InsertNewSaleDocumentFront(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, ByVal stockInvID As Integer, ByVal docTypeID As Integer, ByVal docDate As String, ByVal fromComID As Integer) As Integer
        Dim strSQL As String

        strSQL = "Insert INTO SaleDocumentFront(SaleDocumentID, SaleDocShopID, ProductLevelID, DocumentTypeID, " & " DocumentDate, SaleFromComputerID) VALUES(" & docID & ", " & docShopID & "," & stockInvID & ", " & docTypeID & ", " & docDate & ", " & fromComID & " )"
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        Return 0
    End Function

    ''' <summary>
    ''' Returns the next line number for a document. With the feature on, the number comes from a
    ''' stored counter in MaxSaleDocumentDetailID, which holds the last number handed out. With the
    ''' feature off, it is read from the existing DocDetail rows.
    ''' </summary>
    Friend Shared Function GetSaleDocDetailID(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal saleDocID As Integer, ByVal saleDocShopID As Integer, ByVal isUseSaleDocumentFeature As Boolean) As Integer
        Dim strSQL As String
        Dim objRs As DataTable
        Dim docDetailID As Integer
        If isUseSaleDocumentFeature = True Then
            strSQL = "Select SaleDocDetailID From MaxSaleDocumentDetailID Where SaleDocumentID = " & saleDocID & " AND SaleDocShopID = " & saleDocShopID
            objRs = dbUtil.List(strSQL, objCnn, objTrans)

            If objRs.Rows.Count = 0 Then
                strSQL = "Select Max(SaleDocDetailID) as MaxDocDetail, Count(TransactionID) as RowCount From SaleDocDetailFront Where SaleDocumentID = " & saleDocID & " AND SaleDocShopID = " & saleDocShopID
                objRs = dbUtil.List(strSQL, objCnn, objTrans)
                If objRs.Rows(0).Item("RowCount") = 0 Then
                    docDetailID = 1
                Else
                    docDetailID = CInt(objRs.Rows(0).Item("MaxDocDetail") + 1)
                End If
                strSQL = "Insert INTO MaxSaleDocumentDetailID(SaleDocumentID, SaleDocShopID, SaleDocDetailID) VALUES(" & saleDocID & ", " & saleDocShopID & ", " & docDetailID & ")"
                dbUtil.sqlExecute(strSQL, objCnn, objTrans)
            Else
                ' Each later call adds one and writes the new value back, so the stored 6 becomes
                ' 7. Numbers are never handed out twice, even when lines are deleted.
                docDetailID = CInt(objRs.Rows(0).Item("SaleDocDetailID") + 1)
                strSQL = " Update MaxSaleDocumentDetailID Set SaleDocDetailID = " & docDetailID & " Where SaleDocumentID = " & saleDocID & " AND SaleDocShopID = " & saleDocShopID
                dbUtil.sqlExecute(strSQL, objCnn, objTrans)
            End If
        Else
            ' MAX over no rows gives NULL, so an empty document starts at 1. Nothing is stored on
            ' this path, so a line must be inserted before the next call, or the same number comes
            ' back.
            strSQL = "Select Max(DocDetailID) + 1 as NewID From DocDetail Where DocumentID = " & saleDocID & " AND ShopID = " & saleDocShopID
            objRs = dbUtil.List(strSQL, objCnn, objTrans)
            If IsDBNull(objRs.Rows(0).Item("NewID")) = False Then
                docDetailID = CInt(objRs.Rows(0).Item("NewID"))
            Else
                docDetailID = 1
            End If
        End If
        Return docDetailID
    End Function

    ''' <summary>
    ''' Text values pass through ReplaceSuitableStringForSQL. Numeric values are spliced in with a
    ''' point as the decimal separator, whatever the machine's culture.
    ''' </summary>
    Friend Shared Function InsertSaleDocDetail(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, ByVal docDetailID As Integer, ByVal materialID As Integer, ByVal materialUnitSmallID As Integer, ByVal materialAmount As Decimal, ByVal unitName As String, ByVal unitSmallAmount As Decimal, ByVal unitID As Integer, ByVal pricePerUnit As Decimal, ByVal netPrice As Decimal) As Integer
        Dim strSQL As String
        Dim reUnitName As String
        reUnitName = pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(unitName)
        ' Writes one DocDetail line for the given document and detail ID. materialUnitSmallID goes
        ' into the ProductUnit column, and unitID goes into UnitID.
        strSQL = "Insert INTO DocDetail(DocumentID, ShopID, DocDetailID, ProductID, ProductUnit, ProductAmount, " & " UnitName, UnitSmallAmount, UnitID, ProductPricePerUnit, ProductNetPrice)VALUES (" & docID & ", " & docShopID & ", " & docDetailID & ", " & materialID & ", " & materialUnitSmallID & ", " & materialAmount.ToString(Globalization.CultureInfo.InvariantCulture) & ", '" & reUnitName & "', " & unitSmallAmount.ToString(Globalization.CultureInfo.InvariantCulture) & "," & unitID & "," & pricePerUnit.ToString(Globalization.CultureInfo.InvariantCulture) & ", " & netPrice.ToString(Globalization.CultureInfo.InvariantCulture) & ") "
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)
        Return 0
    End Function

    ''' <summary>
    ''' Writes the front copy of a line, tied to its sale transaction, computer and order detail.
    ''' materialUnitSmallID is stored in the UnitID column, and unitSmallAmount is stored in
    ''' UseSmallAmount, which the summary later sums. The pricePerUnit and netPrice values are
    ''' written with a point as the decimal separator.
    ''' </summary>
    Friend Shared Function InsertSaleDocDetailFront(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, ByVal docDetailID As Integer, ByVal transID As Integer, ByVal transComID As Integer, ByVal orderDetailID As Integer, ByVal materialID As Integer, ByVal materialUnitSmallID As Integer, ByVal unitName As String, ByVal unitSmallAmount As Decimal, ByVal pricePerUnit As Decimal, ByVal netPrice As Decimal) As Integer
        Dim strSQL As String
        Dim reUnitName As String
        reUnitName = pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(unitName)
        strSQL = "Insert INTO SaleDocDetailFront(SaleDocumentID, SaleDocShopID, SaleDocDetailID,  TransactionID, ComputerID, OrderDetailID, MaterialID, UseSmallAmount, UnitName,  UnitID, MaterialPricePerUnit, MaterialNetPrice) VALUES (" & docID & ", " & docShopID & ", " & docDetailID & ", " & transID & ", " & transComID & ", " & orderDetailID & ", " & materialID & ", " & unitSmallAmount.ToString(Globalization.CultureInfo.InvariantCulture) & ", '" & reUnitName & "', " & materialUnitSmallID & ", " & pricePerUnit.ToString(Globalization.CultureInfo.InvariantCulture) & ", " & netPrice.ToString(Globalization.CultureInfo.InvariantCulture) & ")"
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        Return 0
    End Function

    ''' <summary>
    ''' strDocDetailID is a comma-separated list of detail IDs, such as "3, 4", placed straight into
    ''' IN (...). An empty list would leave "IN ()", which MySQL rejects, so the caller must pass at
    ''' least one ID.
    ''' </summary>
    Friend Shared Function DeleteSaleDocDetailAndFront(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, ByVal strDocDetailID As String, ByVal isUseSaleDocumentFeature As Boolean) As Integer
        Dim strSQL As String
        strSQL = "Delete From DocDetail Where DocumentID = " & docID & " AND ShopID = " & docShopID & " AND " & " DocDetailID IN (" & strDocDetailID & ")"
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        ' The same detail IDs are removed from SaleDocDetailFront only when the feature is on. The
        ' MaxSaleDocumentDetailID counter is left as it is.
        If isUseSaleDocumentFeature = True Then
            strSQL = "Delete From SaleDocDetailFront Where SaleDocumentID = " & docID & " AND SaleDocShopID = " & docShopID & " AND " & " SaleDocDetailID IN (" & strDocDetailID & ")"
            dbUtil.sqlExecute(strSQL, objCnn, objTrans)
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Adds the amounts to the line or lines of the document whose ProductID matches. Negative
    ''' values reduce the totals. If more than one line has that product, each line gets the full
    ''' increment. If no line matches, nothing is written and no line is created.
    ''' </summary>
    Friend Shared Function UpdateSaleMaterialDocDetail(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal docID As Integer, ByVal docShopID As Integer, ByVal materialID As Integer, ByVal materialAmount As Decimal, ByVal unitSmallAmount As Decimal) As Integer
        Dim strSQL As String
        strSQL = " Update DocDetail  Set ProductAmount = ProductAmount + " & materialAmount.ToString(Globalization.CultureInfo.InvariantCulture) & ",  " & " UnitSmallAmount = UnitSmallAmount + " & unitSmallAmount.ToString(Globalization.CultureInfo.InvariantCulture) & " Where DocumentID = " & docID & " AND ShopID = " & docShopID & " AND  " & " ProductID = " & materialID
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)
        Return 0
    End Function

    ''' <summary>
    ''' Appends one log row for a stock level. LogID is numbered separately for each StockInvID.
    ''' logDateTime is inserted unquoted, while the two dates are formatted here.
    ''' </summary>
    Friend Shared Function InsertSaleDocumentSummaryLog(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal stockInvID As Integer, ByVal logDateTime As String, ByVal isFromLastSaleDate As Integer, ByVal startDocDate As Date, ByVal endDocDate As Date, ByVal staffID As Integer) As Integer
        Dim strSQL As String
        Dim objRs As DataTable
        Dim newLogID As Integer
        ' Max(LogID) + 1 returns a single row that holds NULL when the store has no log yet. In
        ' that case the first LogID is 1. Otherwise a highest LogID of 4 gives 5.
        strSQL = "Select Max(LogID) + 1 as NewID From SaleDocumentSummaryLog Where StockInvID = " & stockInvID
        objRs = dbUtil.List(strSQL, objCnn, objTrans)
        If objRs.Rows.Count = 0 Then
            newLogID = 1
        Else
            If IsDBNull(objRs.Rows(0).Item("NewID")) = False Then
                newLogID = CInt(objRs.Rows(0).Item("NewID"))
            Else
                newLogID = 1
            End If
        End If

        strSQL = "Insert INTO SaleDocumentSummaryLog(LogID, StockInvID, LogDateTime, IsFromLastSaleDate, " & " StartDocumentDate, EndDocumentDate, StaffID) VALUES(" & newLogID & ", " & stockInvID & ", " & logDateTime & ", " & isFromLastSaleDate & ", " & pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(startDocDate) & ", " & pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(endDocDate) & ", " & staffID & " )"

        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        Return 0
    End Function

    ''' <summary>
    ''' Chooses the date from which summary generation should start for a stock level. If the store
    ''' has a log row with IsFromLastSaleDate = 1, the newest one's LogDateTime is used and then
    ''' adjusted to an operating day.
    ''' </summary>
    Friend Shared Function GetLastDocumentDateForGenerateSummarySaleDocument(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal stockInvID As Integer) As Date
        Dim strSQL As String
        Dim objRs As DataTable
        Dim startDocDate As Date
        Dim isFindInLogTable As Boolean
        Dim openHour As Date
        Dim closeHour As Date

        strSQL = "Select LogDateTime, StartDocumentDate, EndDocumentDate From SaleDocumentSummaryLog Where StockInvID = " & stockInvID & " AND IsFromLastSaleDate = 1 Order by LogDateTime DESC "
        objRs = dbUtil.List(strSQL, objCnn, objTrans)
        If objRs.Rows.Count = 0 Then
            isFindInLogTable = False
        Else
            If IsDBNull(objRs.Rows(0).Item("LogDateTime")) = False Then
                startDocDate = CDate(objRs.Rows(0).Item("LogDateTime"))
                isFindInLogTable = True
            Else
                isFindInLogTable = False
            End If
        End If

        ' With no usable log row, the earliest SaleDocumentFront date is returned at once, without
        ' the opening-hours adjustment below. If there is no such date either, the start falls
        ' back to seven days before now.
        If isFindInLogTable = False Then
            strSQL = "Select DocumentDate From SaleDocumentFront Where ProductLevelID = " & stockInvID & " Order by DocumentDate "
            objRs = dbUtil.List(strSQL, objCnn, objTrans)
            If objRs.Rows.Count = 0 Then
                startDocDate = Now.AddDays(-7)
            Else
                Return CDate(objRs.Rows(0).Item("DocumentDate"))
            End If

        End If

        ' Opening and closing hours come from the ProductLevel rows reached through
        ' ComputerAccess.StockToInvID. Only the first distinct row is used, and a missing row or a
        ' NULL hour falls back to 08:00 or 22:00 today.
        strSQL = "Select Distinct pl.OpenHour, pl.CloseHour From ComputerAccess ca, ProductLevel pl Where pl.ProductLevelID = ca.ProductLevelID AND ca.StockToInvID = " & stockInvID

        objRs = dbUtil.List(strSQL, objCnn, objTrans)
        If objRs.Rows.Count = 0 Then
            openHour = New Date(Now.Year, Now.Month, Now.Day, 8, 0, 0)
            closeHour = New Date(Now.Year, Now.Month, Now.Day, 22, 0, 0)
        Else
            If IsDBNull(objRs.Rows(0).Item("OpenHour")) = False Then
                openHour = CDate(objRs.Rows(0).Item("OpenHour"))
            Else
                openHour = New Date(Now.Year, Now.Month, Now.Day, 8, 0, 0)
            End If

            If IsDBNull(objRs.Rows(0).Item("CloseHour")) = False Then
                closeHour = CDate(objRs.Rows(0).Item("CloseHour"))
            Else
                closeHour = New Date(Now.Year, Now.Month, Now.Day, 22, 0, 0)
            End If
        End If

        ' The result is whatever GetOperateDay derives from the start time and these two hours.
        Return pRoMiSeUtil.pRoMiSeUtil.GetOperateDay(startDocDate, openHour, closeHour)
    End Function

    ''' <summary>
    ''' Rebuilds the store-level summary documents of types 20 and 21 for stockInvID and docDate. It
    ''' gathers each computer's front documents and any history documents into a temporary table. It
    ''' then clears the lines of existing Document rows of each type for that date, and writes one
    ''' new document per type whose lines total the materials across all computers.
    ''' </summary>
    Friend Shared Function CombineEachComputerSaleDocumentIntoOneShopSaleDocument(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal headOrBranch As Integer, ByVal stockInvID As Integer, ByVal docDate As Date, ByVal staffID As Integer, ByVal posComID As Integer, ByVal updateDateTime As String) As Integer

        Dim strSQL As String

        Dim objRs As DataTable
        Dim objRsSaleDocHistory As DataTable

        Dim k As Integer
        Dim saleDocumentID As Integer
        Dim oldShopID As Integer
        Dim shopID As Integer
        Dim newShop As Boolean
        Dim hasHistoryDoc As Boolean
        Dim formatedDate As String

        Dim unitAmt As Decimal
        Dim netPrice As Decimal
        Dim pricePerUnit As Decimal

        Dim docDetailID As Integer
        Dim j As Integer
        Dim docTypeID As Integer
        Dim summaryDocTypeIDs As String

        ' The list "20,21" used in the SQL filters must stay in step with the two type IDs chosen
        ' in the j loop below.
        summaryDocTypeIDs = "20,21"
        formatedDate = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(docDate)

        strSQL = "Select * From SaleDocumentHistory Where DocumentTypeID IN (" & summaryDocTypeIDs & ") AND ProductLevelID = " & stockInvID & " AND  DocumentDate = " & formatedDate
        objRsSaleDocHistory = dbUtil.List(strSQL, objCnn, objTrans)
        ' Whether history rows exist decides both the second insert into the temp table and
        ' whether the detail query unions SaleDocDetailHistory.
        If objRsSaleDocHistory.Rows.Count > 0 Then
            hasHistoryDoc = True
        Else
            hasHistoryDoc = False
        End If

        ' The temp table name carries posComID, so each terminal works in its own table. It is
        ' dropped first to clear rows left by an earlier run that stopped before the drop at the
        ' end. As a temporary table it commits nothing, so the caller's transaction stays whole.
        strSQL = "Drop Temporary Table If Exists SelectEachComputerDocTemp" & posComID & "; "
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        strSQL = "Create Temporary Table If Not Exists SelectEachComputerDocTemp" & posComID & " (DocumentID int NOT NULL, ShopID int NOT NULL, DocumentTypeID int NOT NULL, " & " ProductLevelID int NOT NULL, FromComputerID int NOT NULL, IsFromFront tinyint); "
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        ' Front documents are flagged IsFromFront = 1 and history documents 0. The detail query
        ' joins each group to its own detail table by that flag.
        strSQL = "Insert INTO SelectEachComputerDocTemp" & posComID & "(DocumentID, ShopID, DocumentTypeID, " & " ProductLevelID, FromComputerID, IsFromFront) Select SaleDocumentID, SaleDocShopID, DocumentTypeID, ProductLevelID, SaleFromComputerID, 1 From SaleDocumentFront Where DocumentTypeID IN (" & summaryDocTypeIDs & ") AND ProductLevelID = " & stockInvID & " AND  DocumentDate = " & formatedDate
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        If hasHistoryDoc = True Then
            strSQL = "Insert INTO SelectEachComputerDocTemp" & posComID & "(DocumentID, ShopID, DocumentTypeID, " & " ProductLevelID, FromComputerID, IsFromFront) Select SaleDocumentID, SaleDocShopID, DocumentTypeID, ProductLevelID, SaleFromComputerID, 0 From SaleDocumentHistory Where DocumentTypeID IN (" & summaryDocTypeIDs & ") AND ProductLevelID = " & stockInvID & " AND  DocumentDate = " & formatedDate
            dbUtil.sqlExecute(strSQL, objCnn, objTrans)
        End If

        For j = 0 To 1
            Select Case j
                Case 0    'Sale Summary Document.
                    docTypeID = 20
                Case 1    'Sale Summary Document.
                    docTypeID = 21
            End Select

            ' The rows are ordered by ShopID so that documents of one shop come together and can
            ' be deleted in one statement per shop.
            strSQL = " Select DocumentID, ShopID From Document  Where DocumentTypeID = " & docTypeID & " AND ProductLevelID = " & stockInvID & " AND  DocumentDate = " & formatedDate & " Order by ShopID "
            objRs = dbUtil.List(strSQL, objCnn, objTrans)

            Dim stringDocumentIDDeleteInClause As String
            stringDocumentIDDeleteInClause = ""
            If objRs.Rows.Count > 0 Then
                oldShopID = CInt(objRs.Rows(0).Item("ShopID"))
            End If

            ' k runs one past the last row as a sentinel, which flushes the final shop's group.
            ' For rows (D1,S5), (D2,S5), (D3,S7): k=2 sees the shop change and deletes D1 and D2
            ' for S5; k=3 deletes D3 for S7, then the loop exits.
            For k = 0 To objRs.Rows.Count
                If objRs.Rows.Count = 0 Then
                    Exit For
                End If

                If k = objRs.Rows.Count Then
                    newShop = True
                ElseIf oldShopID <> objRs.Rows(k).Item("ShopID") Then
                    newShop = True
                Else
                    newShop = False
                End If

                If newShop = True And stringDocumentIDDeleteInClause <> "" Then
                    ' The list is built with a trailing ", ". Removing the last two characters
                    ' turns "1, 2, " into "1, 2" before it goes into IN (...).
                    stringDocumentIDDeleteInClause = Mid(stringDocumentIDDeleteInClause, 1, Len(stringDocumentIDDeleteInClause) - 2)
                    strSQL = "Delete from DocDetail Where DocumentID In (" & stringDocumentIDDeleteInClause & ") AND ShopID = " & oldShopID
                    dbUtil.sqlExecute(strSQL, objCnn, objTrans)

                    ' The detail counters of these documents are deleted together with their
                    ' DocDetail lines. Only lines and counters are removed here, not the Document
                    ' headers found above.
                    strSQL = "Delete from MaxSaleDocumentDetailID Where SaleDocumentID In (" & stringDocumentIDDeleteInClause & ") AND  SaleDocShopID = " & oldShopID
                    dbUtil.sqlExecute(strSQL, objCnn, objTrans)
                End If

                If k = objRs.Rows.Count Then
                    Exit For
                End If

                If oldShopID <> objRs.Rows(k).Item("ShopID") Then
                    oldShopID = CInt(objRs.Rows(k).Item("ShopID"))
                    stringDocumentIDDeleteInClause = ""
                End If

                stringDocumentIDDeleteInClause = stringDocumentIDDeleteInClause & objRs.Rows(k).Item("DocumentID") & ", "

            Next

            'Xet document sale summary tung may part front trong truong hop hien tai, chua bi hong may nao.

            strSQL = "Select sd.MaterialID, sd.UnitID, sd.UnitName, Sum(sd.UseSmallAmount) as UseAmount,  Sum(sd.MaterialNetPrice) as NetPrice From SelectEachComputerDocTemp" & posComID & " d, SaleDocDetailFront sd Where d.DocumentID = sd.SaleDocumentID AND d.ShopID = sd.SaleDocShopID AND " & " d.DocumentTypeID = " & docTypeID & " AND d.IsFromFront = 1 Group by sd.MaterialID, sd.UnitID, sd.UnitName "

            If hasHistoryDoc = True Then
                ' Each source is grouped by material, unit ID and unit name, then the union is
                ' summed again. A material sold on front computers and also found in history
                ' therefore becomes one line, such as 2.5 + 1.5 = 4 units.
                strSQL = "Select MaterialID, UnitID, UnitName, Sum(UseAmount) as UseAmount, Sum(NetPrice) as NetPrice From (" & strSQL & " UNION ALL " & "Select sd.MaterialID, sd.UnitID, sd.UnitName, Sum(sd.UseSmallAmount) as UseAmount,  Sum(sd.MaterialNetPrice) as NetPrice From SelectEachComputerDocTemp" & posComID & " d, SaleDocDetailHistory sd Where d.DocumentID = sd.SaleDocumentID AND d.ShopID = sd.SaleDocShopID AND " & " d.DocumentTypeID = " & docTypeID & " AND d.IsFromFront = 0 Group by sd.MaterialID, sd.UnitID, sd.UnitName ) u Group by MaterialID, UnitID, UnitName "
            End If

            strSQL = strSQL & " Order by MaterialID "
            objRs = dbUtil.List(strSQL, objCnn, objTrans)

            ' A new summary document is created only when there are lines to put in it. Its ShopID
            ' is stockInvID, its FromInvID is -1 and it has no UDDID. Detail IDs are numbered from
            ' 1 without the counter table.
            If objRs.Rows.Count > 0 Then
                shopID = stockInvID
                saleDocumentID = POSDBSQLFront.POSDocumentIDSQL.GetNewDocumentID(dbUtil, objCnn, objTrans, headOrBranch, shopID)
                InsertNewSaleDocument(dbUtil, objCnn, objTrans, saleDocumentID, shopID, stockInvID, docTypeID, docDate.Year, docDate.Month, docDate.Day, formatedDate, -1, staffID, updateDateTime, "")

                docDetailID = 1

                For k = 0 To objRs.Rows.Count - 1
                    If IsDBNull(objRs.Rows(k).Item("UseAmount")) = False Then
                        unitAmt = CDec(objRs.Rows(k).Item("UseAmount"))
                    Else
                        unitAmt = 0
                    End If

                    If IsDBNull(objRs.Rows(k).Item("NetPrice")) = False Then
                        netPrice = CDec(objRs.Rows(k).Item("NetPrice"))
                    Else
                        netPrice = 0
                    End If

                    ' The unit price is derived from the sums, so 80 over 4 units gives 20. A zero
                    ' or NULL amount gives a price of 0 instead of a division by zero.
                    If unitAmt = 0 Then
                        pricePerUnit = 0
                    Else
                        pricePerUnit = netPrice / unitAmt
                    End If
                    ' The summed amount is written as both ProductAmount and UnitSmallAmount, and
                    ' UnitID is written as both ProductUnit and UnitID. The line goes only to
                    ' DocDetail, not to SaleDocDetailFront.
                    InsertSaleDocDetail(dbUtil, objCnn, objTrans, saleDocumentID, shopID, docDetailID, CInt(objRs.Rows(k).Item("MaterialID")), CInt(objRs.Rows(k).Item("UnitID")), unitAmt, CStr(objRs.Rows(k).Item("UnitName")), unitAmt, CInt(objRs.Rows(k).Item("UnitID")), pricePerUnit, netPrice)
                    docDetailID = docDetailID + 1
                Next

            End If
        Next

        ' The temp table is needed only inside the type loop, so it is dropped once both summary
        ' types have been written.
        strSQL = "Drop Temporary Table If Exists SelectEachComputerDocTemp" & posComID & "; "
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)

        Return 0
    End Function
End Class
