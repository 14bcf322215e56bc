Imports pRoMiSeProgramProperty.ProgramPropertyFunction

''' <summary>
''' The shop, computer, products, materials and components that several tests share, and a bill
''' put into the Front tables as the point-of-sale program leaves it when the bill closes.
''' Shop 1 (stock inventory 1) has computer 1. Product 10 uses 2 of material 101 and 0.5 of
''' material 102; product 11 uses 1 of material 101; set 20 is made of one each of products 10
''' and 11.
''' </summary>
Public Module ShopFixture

    Public Const SaleDay As String = "'2026-03-17'"
    Public ReadOnly SaleDate As New Date(2026, 3, 17)
    Public Const TransferTime As String = "'2026-03-17 21:00:00'"

    Public Sub AddShop(ByVal db As PosDatabase, Optional ByVal isStockAtRealTime As Integer = 0, Optional ByVal autoClose As Integer = 1)
        db.Exec("Insert INTO Property(PropertyID, AutoCloseTransactionAfterPaid, HeadOrBranch) VALUES(1, " & autoClose & ", 0); " &
                "Insert INTO ProductLevel(ProductLevelID, StockInventoryCode, IsStockAtRealTime, OpenHour, CloseHour) VALUES(1, 'S1', " & isStockAtRealTime & ", '2000-01-01 08:00:00', '2000-01-01 22:00:00'); " &
                "Insert INTO ComputerAccess(ComputerID, ProductLevelID, StockToInvID) VALUES(1, 1, 1); " &
                "Insert INTO UnitSmall(UnitSmallID, UnitSmallName) VALUES(1, 'g'); " &
                "Insert INTO Materials(MaterialID, UnitSmallID) VALUES(101, 1), (102, 1); " &
                "Insert INTO Products(ProductID, ProductDeptID) VALUES(10, 1), (11, 1), (20, 1); " &
                "Insert INTO PComponentGroup(PGroupID, ProductID, SaleMode, SetGroupNo, StartDate) VALUES(1, 10, 1, 0, '2020-01-01'), (2, 11, 1, 0, '2020-01-01'), (3, 20, 1, 0, '2020-01-01'); " &
                "Insert INTO ProductComponent(PGroupID, ProductID, SaleMode, MaterialID, MaterialAmount) VALUES(1, 10, 1, 101, 2), (1, 10, 1, 102, 0.5), (2, 11, 1, 101, 1), (3, 20, 1, 10, 1), (3, 20, 1, 11, 1); " &
                "Insert INTO DocumentType(DocumentTypeID, ShopID, LangID, ComputerID, MovementInStock, CalculateStandardProfitLoss) VALUES(1, 1, 1, 0, 1, 1)")
    End Sub

    ''' <summary>
    ''' A closed bill of shop 1 in the Front tables: line 1 sells 3 of product 10, line 2 sells
    ''' 1 of product 11.
    ''' </summary>
    Public Sub AddFrontBill(ByVal db As PosDatabase, ByVal transID As Integer, Optional ByVal docType As Integer = 2, Optional ByVal saleMode As Integer = 1, Optional ByVal statusID As Integer = 2)
        AddBill(db, transID, "Front", docType, saleMode, statusID)
    End Sub

    ''' <summary>
    ''' The same bill in the permanent tables (suffix "") or in the Front tables ("Front").
    ''' </summary>
    Public Sub AddBill(ByVal db As PosDatabase, ByVal transID As Integer, Optional ByVal suffix As String = "", Optional ByVal docType As Integer = 2, Optional ByVal saleMode As Integer = 1, Optional ByVal statusID As Integer = 2)
        db.Exec("Insert INTO OrderTransaction" & suffix & "(TransactionID, ComputerID, ShopID, StockInvID, CloseComputerID, ReceiptID, DocType, SaleMode, TransactionStatusID, OpenTime, SaleDate, TransactionNote) " &
                "VALUES(" & transID & ", 1, 1, 1, 1, 1, " & docType & ", " & saleMode & ", " & statusID & ", '2026-03-17 12:00:00', " & SaleDay & ", 'Paid'); " &
                "Insert INTO OrderDetail" & suffix & "(TransactionID, ComputerID, OrderDetailID, ProductID, Amount, SaleMode, Price) VALUES(" &
                transID & ", 1, 1, 10, 3, " & saleMode & ", 50), (" & transID & ", 1, 2, 11, 1, " & saleMode & ", 20); " &
                "Insert INTO PayDetail" & suffix & "(TransactionID, ComputerID, PayTypeID) VALUES(" & transID & ", 1, 1)")
    End Sub

    Public Function Properties(ByVal db As PosDatabase) As List(Of ProgramProperty_Data)
        Return ListProgramPropertyIntoList(db.DbUtil, db.Cnn, PropertyProgramType.POS, 1, 1)
    End Function

    Public Sub SetProperty(ByVal db As PosDatabase, ByVal propertyID As Integer, ByVal value As String)
        db.Exec("Insert INTO ProgramPropertyValue(ProgramTypeID, PropertyID, PropertyValue) VALUES(1, " & propertyID & ", '" & value & "')")
    End Sub

    Public Function Row(ByVal db As PosDatabase, ByVal sql As String) As DataRow
        Return db.Rows(sql).Rows(0)
    End Function

    ''' <summary>
    ''' Transfers bill transID of computer 1 as the point-of-sale program does when it closes.
    ''' </summary>
    Public Function Transfer(ByVal db As PosDatabase, ByVal transID As Integer, Optional ByVal lockTable As Boolean = False, Optional ByVal summary As Boolean = False) As Boolean
        Return POSTransferTransactionAndGenerateSaleDocument.TransferTransactionFromFrontToRealTable(db.DbUtil, db.Cnn, transID, 1, Properties(db),
            Row(db, "Select * From Property"), Row(db, "Select * From ProductLevel Where ProductLevelID = 1"), Row(db, "Select * From ComputerAccess Where ComputerID = 1"),
            summary, 7, 1, lockTable, TransferTime)
    End Function

End Module

Public Module CostFixture

    ''' <summary>
    ''' An approved receipt (document type 1) in the sale month: 10 small units of material 101
    ''' for 100, so its month cost is 10 a unit.
    ''' </summary>
    Public Sub AddReceipt(ByVal db As PosDatabase)
        db.Exec("Insert INTO Document(DocumentID, ShopID, ProductLevelID, DocumentTypeID, DocumentDate, DocumentStatus) VALUES(900, 1, 1, 1, '2026-03-02', 2); " &
                "Insert INTO DocDetail(DocumentID, ShopID, DocDetailID, ProductID, UnitSmallAmount, ProductNetPrice) VALUES(900, 1, 1, 101, 10, 100)")
    End Sub

End Module
