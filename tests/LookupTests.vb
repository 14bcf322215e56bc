''' <summary>
''' Answers from the database.
''' </summary>
Public Class LookupTests

    <Fact>
    Public Sub VoidDocumentTypeComesFromTheFirstMappedPaymentOfTheBill()
        Using db As New PosDatabase
            ' Pay types 5 and 6 are mapped and pay type 1 is not. Bill 1 of computer 1 has a
            ' type-1 payment before a type-6 one, so the lookup passes over the unmapped payment
            ' and returns 61, the void type of pay type 6. Bill 2 has only a type-5 payment and
            ' gives 51.
            db.Exec("Insert INTO PaymentTypeMaterialDocument(PayTypeID, SaleDocumentTypeID, VoidDocumentTypeID) VALUES(5, 50, 51), (6, 60, 61); " &
                    "Insert INTO PayDetail(TransactionID, ComputerID, PayTypeID) VALUES(1, 1, 1), (1, 1, 6), (2, 1, 5), (3, 1, 1)")
            Assert.Equal(61, POSTransferTransactionAndGenerateSaleDocument.GetVoidDocumentTypeFromPaymentType(db.DbUtil, db.Cnn, Nothing, 1, 1))
            Assert.Equal(51, POSTransferTransactionAndGenerateSaleDocument.GetVoidDocumentTypeFromPaymentType(db.DbUtil, db.Cnn, Nothing, 2, 1))
            ' A bill paid only by unmapped types, and a bill of another computer, give 0.
            Assert.Equal(0, POSTransferTransactionAndGenerateSaleDocument.GetVoidDocumentTypeFromPaymentType(db.DbUtil, db.Cnn, Nothing, 3, 1))
            ' Bill 2 is stored only under computer 1, so payment rows must match on both the
            ' transaction and the computer.
            Assert.Equal(0, POSTransferTransactionAndGenerateSaleDocument.GetVoidDocumentTypeFromPaymentType(db.DbUtil, db.Cnn, Nothing, 2, 2))
        End Using
    End Sub

    <Fact>
    Public Sub OtherReceiptDetailIsTheBillsHeader()
        Using db As New PosDatabase
            ' Both header rows share TransactionID 1 and differ only in ComputerID. Getting
            ' exactly one row back, with shop 4, shows that the lookup keys on the pair.
            db.Exec("Insert INTO OrderTransaction(TransactionID, ComputerID, ShopID, StockInvID, DocType) VALUES(1, 1, 3, 30, 50), (1, 2, 4, 40, 60)")
            Dim dt As DataTable = POSTransferTransactionAndGenerateSaleDocument.GetOtherReceiptTransactionDetail(db.DbUtil, db.Cnn, Nothing, 1, 2)
            Assert.Equal(1, dt.Rows.Count)
            Assert.Equal({4, 40, 60}, {CInt(dt.Rows(0)("ShopID")), CInt(dt.Rows(0)("StockInvID")), CInt(dt.Rows(0)("DocType"))})
            ' With no matching header the method still returns a table, just an empty one, so
            ' Rows.Count can be read without a null check.
            Assert.Equal(0, POSTransferTransactionAndGenerateSaleDocument.GetOtherReceiptTransactionDetail(db.DbUtil, db.Cnn, Nothing, 2, 1).Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub OtherReceiptDocumentTypesComeFromThePaymentTypeMapping()
        Using db As New PosDatabase
            ' Pay types 5 and 7 both map to sale type 50, so a lookup of 50 finds two rows that
            ' agree. The Boolean picks what is returned: True gives the sale type and False gives
            ' its paired void type, so 60 gives 61. An unmapped type such as 70 gives -1, not the
            ' 0 of the void lookup.
            db.Exec("Insert INTO PaymentTypeMaterialDocument(PayTypeID, SaleDocumentTypeID, VoidDocumentTypeID) VALUES(5, 50, 51), (7, 50, 51), (6, 60, 61)")
            Assert.Equal(50, POSTransferTransactionAndGenerateSaleDocument.GetSaleAndVoidDocumentTypeForOtherReceipt(db.DbUtil, db.Cnn, Nothing, 50, True))
            Assert.Equal(61, POSTransferTransactionAndGenerateSaleDocument.GetSaleAndVoidDocumentTypeForOtherReceipt(db.DbUtil, db.Cnn, Nothing, 60, False))
            Assert.Equal(-1, POSTransferTransactionAndGenerateSaleDocument.GetSaleAndVoidDocumentTypeForOtherReceipt(db.DbUtil, db.Cnn, Nothing, 70, False))
        End Using
    End Sub

    <Fact>
    Public Sub TableExistenceIsAskedOfTheDatabase()
        Using db As New PosDatabase
            ' The check runs against the test's own database, so both tables must come from
            ' Schema.sql.
            Assert.True(POSTransferTransactionAndGenerateSaleDocument.IsTableExist(db.DbUtil, db.Cnn, "OrderTransactionOtherIncomeDetail"))
            Assert.True(POSTransferTransactionAndGenerateSaleDocument.IsTableExist(db.DbUtil, db.Cnn, "Delivery_DispatcherTaskLink"))
            Assert.False(POSTransferTransactionAndGenerateSaleDocument.IsTableExist(db.DbUtil, db.Cnn, "NoSuchTable"))
        End Using
    End Sub

End Class
