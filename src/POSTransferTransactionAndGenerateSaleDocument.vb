' Gives two public entry points for transferring one transaction, identified by transID and comID,
' using the given connection. Both hand the work to
' TransferTransactionFromFrontToRealTableStatement and return its Boolean result. They differ only
' in where the main property row comes from: the first overload queries it from the Property table
' itself, while the second takes it from the caller.
Imports System.Data
Imports System.Data.Common
Imports Microsoft.VisualBasic
Imports MySql.Data.MySqlClient
Imports pRoMiSeProgramProperty
Imports POSMySQL
Imports POSMySQL.POSControl

Partial Public Class POSTransferTransactionAndGenerateSaleDocument
    ''' <summary>
    ''' Integer codes for the transfer stages. Each one has a distinct value from 1 to 17, and -1
    ''' stands for no stage.
    ''' </summary>
    Private Shared TRANSFERSTAGE_NONE As Integer = -1
    Private Shared TRANSFERSTAGE_TRANSACTION As Integer = 1
    Private Shared TRANSFERSTAGE_ORDERDETAIL As Integer = 2
    Private Shared TRANSFERSTAGE_ORDERDISCOUNTDETAIL As Integer = 3
    Private Shared TRANSFERSTAGE_PAYDETAIL As Integer = 4
    Private Shared TRANSFERSTAGE_PAYBYVOUCHER As Integer = 5
    Private Shared TRANSFERSTAGE_ORDERPROMOTIONDISCOUNTDETAIL As Integer = 6
    Private Shared TRANSFERSTAGE_ORDERPRODUCTSETLINKDETAIL As Integer = 7
    Private Shared TRANSFERSTAGE_ORDERBOOKRECORD As Integer = 8
    Private Shared TRANSFERSTAGE_ORDERSTAFFDETAIL As Integer = 9
    Private Shared TRANSFERSTAGE_ORDERTRANSACTIONOTHERINCOMEDETAIL As Integer = 10
    Private Shared TRANSFERSTAGE_SPLITORDERTRANSACTION As Integer = 11
    Private Shared TRANSFERSTAGE_ORDERPRINTNORECORD As Integer = 12
    Private Shared TRANSFERSTAGE_ORDERCREATECOUPONVOUCHER As Integer = 13
    Private Shared TRANSFERSTAGE_ORDERPROCESSDETAIL As Integer = 14
    Private Shared TRANSFERSTAGE_ORDERDELIVERYDETAIL As Integer = 15
    Private Shared TRANSFERSTAGE_ORDERCOMMENT As Integer = 16
    Private Shared TRANSFERSTAGE_ORDERPREPAIDTOPUP As Integer = 17

    ''' <summary>
    ''' Use this overload when the caller has no main property row at hand, at the cost of one extra
    ''' query per call.
    ''' </summary>
    Public Shared Function TransferTransactionFromFrontToRealTable(dbUtil As CDBUtil, objCnn As MySqlConnection, transID As Integer, comID As Integer, programPropertyList As List(Of ProgramPropertyFunction.ProgramProperty_Data),
                                                                   rShopProperty As DataRow, rComputerProperty As DataRow, isSummaryStockAmountInOneDay As Boolean, staffID As Integer, posComID As Integer, lockTable As Boolean, transferDateTime As String) As Boolean
        Dim tb As DataTable
        Dim statement As String = "Select * From Property "
        tb = dbUtil.List(statement, objCnn)
        ' If the Property table is empty, this returns False without attempting any transfer.
        If tb.Rows.Count = 0 Then Return False

        ' Only the first row of Property is used, even if the table holds more than one. transID
        ' and comID are passed twice, once for each ID pair the statement routine takes.
        Return TransferTransactionFromFrontToRealTableStatement(dbUtil, objCnn, transID, comID, transID, comID, programPropertyList, tb.Rows(0), rShopProperty, rComputerProperty, isSummaryStockAmountInOneDay, staffID, posComID, lockTable, transferDateTime, True)
    End Function

    ''' <summary>
    ''' Use this overload when the main property row is already loaded, which saves the Property
    ''' query. rMainProperty is passed through unchecked.
    ''' </summary>
    Public Shared Function TransferTransactionFromFrontToRealTable(dbUtil As CDBUtil, objCnn As MySqlConnection, transID As Integer, comID As Integer, programPropertyList As List(Of ProgramPropertyFunction.ProgramProperty_Data), rMainProperty As DataRow, rShopProperty As DataRow,
                                                                   rComputerProperty As DataRow, isSummaryStockAmountInOneDay As Boolean, staffID As Integer, posComID As Integer, lockTable As Boolean, transferDateTime As String) As Boolean
        ' Passes the same arguments as the other overload, including the repeated ID pair and the
        ' trailing True, so both overloads behave the same for the same main property row.
        Return TransferTransactionFromFrontToRealTableStatement(dbUtil, objCnn, transID, comID, transID, comID, programPropertyList, rMainProperty, rShopProperty, rComputerProperty, isSummaryStockAmountInOneDay, staffID, posComID, lockTable, transferDateTime, True)
    End Function

End Class
