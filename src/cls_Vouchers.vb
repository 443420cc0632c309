' Builds SQL text for the VoucherTxn table, runs some of it through typConnection.dbcConnector,
' and maps result rows onto cls_VoucherTxn objects. Reads go GetVoucherTxn(ID) to
' GetVoucherTxn(clause), which appends the clause to the SELECT from GetSQL_VoucherTxn, fetches a
' DataSet and hands it to Populate_VoucherTxn. Writes go InsertVoucherTxn or UpdateVoucherTxn,
' which take SQL from the matching GetSQL_ builder and execute it. Errors are passed to
' typConnection.chlHandler.Err_Handler rather than rethrown, so callers receive a default object,
' False, or a LogCriticalError statement. Field values are concatenated straight into the SQL
' text, and dates go through Date2SQL.
Imports Pricing

Public Class clsVoucherTxn

    ''' <summary>
    ''' Copies row lRow of the first table into a new cls_VoucherTxn. lRow is narrowed with CInt, so
    ''' a value above Integer range throws and is reported below. On an empty DataSet, a fresh
    ''' object with ID 0 and default fields comes back.
    ''' </summary>
    Public Shared Function Populate_VoucherTxn(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_VoucherTxn

        Dim typOut As New cls_VoucherTxn

        Try

            ' DatasetIsEmpty answers three ways: False means there is a row to read, True means no
            ' rows, and Error means the connector itself failed.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case DBConnector.TrueFalseErrorType.False

                    Dim dtrRow As DataRow

                    dtrRow = dtsDataset.Tables(0).Rows(CInt(lRow))

                    typOut.ID = dtrRow.Item("ID")
                    typOut.VoucherID = dtrRow.Item("VoucherID")
                    typOut.TxnType = CInt(dtrRow.Item("TxnType"))
                    typOut.TxnTypeID = dtrRow.Item("TxnTypeID")
                    typOut.TxnValue = dtrRow.Item("TxnValue")
                    ' Only TxnDate is guarded against DBNull. A NULL in any other column throws,
                    ' leaving the fields already assigned in place when the error is reported.
                    If Not IsDBNull(dtrRow.Item("TxnDate")) Then typOut.TxnDate = dtrRow.Item("TxnDate")
                    typOut.UserID = dtrRow.Item("UserID")
                    typOut.EmployeeID = dtrRow.Item("EmployeeID")

                    dtrRow = Nothing

                Case DBConnector.TrueFalseErrorType.True
                    'End of file
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        ' Reached on every path, so a failed read still returns an object instead of Nothing.
        Populate_VoucherTxn = typOut

    End Function

    ''' <summary>
    ''' Executes the UPDATE with ExecSQL outside any transaction. It returns False after reporting
    ''' the connector's recorded error.
    ''' </summary>
    Public Shared Function UpdateVoucherTxn(ByVal typVoucherTxn As cls_VoucherTxn, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bOK As Boolean = False
        Dim sSQL As String = ""

        Try

            sSQL = GetSQL_Update_VoucherTxn(typVoucherTxn, typConnection)
            bOK = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bOK Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bOK

    End Function

    ''' <summary>
    ''' With bWithinTxn True, the caller has already begun the transaction and owns commit and
    ''' rollback; this method only runs ExecTransaction and returns its result. With False, it opens
    ''' its own transaction: a successful exec then a successful commit gives True, while either
    ''' step failing gives a rollback and False.
    ''' </summary>
    Public Shared Function InsertVoucherTxn(ByVal typVoucherTxn As cls_VoucherTxn, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean

        Dim bOK As Boolean = False
        Dim sSQL As String = ""

        Try

            If Not bWithinTxn Then typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_VoucherTxn(typVoucherTxn, typConnection)
            bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not bWithinTxn Then
                ' bOK takes the commit result, so a failed commit also falls into the rollback
                ' branch below.
                If bOK Then bOK = typConnection.dbcConnector.CommitTransaction()
                If Not bOK Then
                    typConnection.dbcConnector.RollbackTransaction()
                    ' Err_Handler is only called when the connector holds an exception, so a plain
                    ' False result is returned without a report.
                    If Not typConnection.dbcConnector.GetErrorException Is Nothing Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    End If
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bOK

    End Function

    ''' <summary>
    ''' The ID column is not listed, so the row's ID is not taken from the object. A non-empty
    ''' sTxnTypeIDSQL is inserted verbatim in place of the numeric TxnTypeID, letting the caller
    ''' supply any SQL expression for that value.
    ''' </summary>
    Public Shared Function GetSQL_Insert_VoucherTxn(ByVal typVoucherTxn As cls_VoucherTxn, ByVal typConnection As clsConnectionVars, Optional ByVal sTxnTypeIDSQL As String = "") As String

        Dim sSQL As String = ""

        Try

            With typVoucherTxn

                sSQL = " INSERT INTO [VoucherTxn] "
                sSQL &= " ( "
                sSQL &= "  [VoucherID] "
                sSQL &= ", [TxnType] "
                sSQL &= ", [TxnTypeID] "
                sSQL &= ", [TxnValue] "
                sSQL &= ", [TxnDate] "
                sSQL &= ", [UserID] "
                sSQL &= ", [EmployeeID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .VoucherID
                sSQL &= ", " & .TxnType
                If sTxnTypeIDSQL = "" Then
                    sSQL &= ", " & .TxnTypeID
                Else
                    sSQL &= ", " & sTxnTypeIDSQL
                End If
                sSQL &= ", " & .TxnValue
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.TxnDate)
                sSQL &= ", " & .UserID
                sSQL &= ", " & .EmployeeID
                sSQL &= " ) "

            End With

        Catch ex As Exception
            ' On failure the returned text is an EXEC of LogCriticalError naming this method, so a
            ' caller that executes the result runs that call instead of a half-built INSERT.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' VoucherID is absent from the SET list, so an update can change every other field but never
    ''' moves the transaction to another voucher. The row is matched on .ID alone.
    ''' </summary>
    Public Shared Function GetSQL_Update_VoucherTxn(ByVal typVoucherTxn As cls_VoucherTxn, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typVoucherTxn

                sSQL = " UPDATE [VoucherTxn] "
                sSQL &= " SET "
                sSQL &= "  [TxnType] = " & .TxnType
                sSQL &= ", [TxnTypeID] = " & .TxnTypeID
                sSQL &= ", [TxnValue] = " & .TxnValue
                sSQL &= ", [TxnDate] = " & typConnection.dbcConnector.Date2SQL(.TxnDate)
                sSQL &= ", [UserID] = " & .UserID
                sSQL &= ", [EmployeeID] = " & .EmployeeID
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID

            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Only builds the DELETE text for the row whose ID matches; executing it is left to the
    ''' caller.
    ''' </summary>
    Public Shared Function GetSQL_Delete_VoucherTxn(ByVal typVoucherTxn As cls_VoucherTxn, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = " DELETE [VoucherTxn] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typVoucherTxn.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' sCondition is appended directly after the FROM clause, so it must start with a space, as in
    ''' " WHERE [ID] = 5". An empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_VoucherTxn(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [VoucherID] "
            sSQL &= ", [TxnType] "
            sSQL &= ", [TxnTypeID] "
            sSQL &= ", [TxnValue] "
            sSQL &= ", [TxnDate] "
            sSQL &= ", [UserID] "
            sSQL &= ", [EmployeeID] "
            sSQL &= " FROM [VoucherTxn] "
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Builds one INSERT ... SELECT that adds a transaction for every SalesOrderLine of the order
    ''' joined to its voucher. The INNER JOIN skips lines whose VoucherID matches no Vouchers row.
    ''' Each new row stores the negated RemainingValue, so a remaining 25.00 is written as -25.00.
    ''' It also records SalesOrderID as TxnTypeID, the current time, the handler's UserID and
    ''' EmployeeID 0. The text is returned unexecuted.
    ''' </summary>
    Public Shared Function GetSQL_DeactivateVoucher_BySalesOrder(ByVal lSalesOrderID As Long, ByVal eTxnType As eVoucherTxnType, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL &= " INSERT INTO [VoucherTxn] "
            sSQL &= " ( "
            sSQL &= "  [VoucherID] "
            sSQL &= ", [TxnType] "
            sSQL &= ", [TxnTypeID] "
            sSQL &= ", [TxnValue] "
            sSQL &= ", [TxnDate] "
            sSQL &= ", [UserID] "
            sSQL &= ", [EmployeeID] "
            sSQL &= " ) "
            sSQL &= " SELECT [VoucherID]"
            ' The enum is concatenated as its underlying number.
            sSQL &= " , " & eTxnType
            sSQL &= " , [SalesOrderID] "
            sSQL &= " , - [RemainingValue] "
            sSQL &= " , " & typConnection.dbcConnector.Date2SQL(Now)
            sSQL &= " , " & typConnection.chlHandler.UserID
            sSQL &= " , 0 "
            sSQL &= " FROM [SalesOrderLine] "
            sSQL &= " INNER JOIN [Vouchers] ON Vouchers.ID = SalesOrderLine.VoucherID "
            sSQL &= " WHERE [SalesOrderID] = " & lSalesOrderID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function

#Region "Get Voucher Txn"

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and delegates to the clause-based overload.
    ''' </summary>
    Public Shared Function GetVoucherTxn(ByVal lVoucherTxnID As Long, ByVal typConnection As clsConnectionVars) As cls_VoucherTxn

        Dim typOut As New cls_VoucherTxn

        Try

            typOut = GetVoucherTxn(" WHERE [ID] = " & lVoucherTxnID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typOut

    End Function

    ''' <summary>
    ''' Only row 0 is mapped, so a clause matching several transactions returns just the first one
    ''' the database yields.
    ''' </summary>
    Public Shared Function GetVoucherTxn(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_VoucherTxn

        Dim typOut As New cls_VoucherTxn
        Dim dtsDataSet As DataSet = Nothing
        Dim sSQL As String = ""

        Try

            sSQL = GetSQL_VoucherTxn(typConnection, sSearchClause)
            dtsDataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            typOut = Populate_VoucherTxn(dtsDataSet, typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typOut

    End Function

#End Region

#Region "From other models"

    ''' <summary>
    ''' Turns a cash receipt header into an unsaved Payment transaction whose TxnTypeID points back
    ''' to the receipt. TotalAmount is negated, so a 40.00 receipt gives TxnValue -40.00. ID stays 0
    ''' until the row is inserted.
    ''' </summary>
    Public Shared Function GetVoucherTxnFromCashReceipt(ByVal typCashReceiptHeader As cls_FMS_CashReceiptsHeader, ByVal typConnection As clsConnectionVars, _
                                                         Optional ByVal sSQL_ID As String = "") As cls_VoucherTxn

        Dim typOut As New cls_VoucherTxn

        Try

            typOut.VoucherID = typCashReceiptHeader.VoucherID
            typOut.TxnType = eVoucherTxnType.Payment '3
            typOut.TxnTypeID = typCashReceiptHeader.ID
            typOut.TxnValue = CDbl(-typCashReceiptHeader.TotalAmount)
            typOut.TxnDate = typCashReceiptHeader.ReceiptDate
            typOut.UserID = typConnection.chlHandler.UserID
            typOut.EmployeeID = typCashReceiptHeader._EmployeeID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typOut

    End Function

#End Region

End Class

''' <summary>
''' Field holder for a voucher record. Active starts as No and the strings start empty rather than
''' Nothing.
''' </summary>
Public Class cls_Vouchers

    Public ID As Long
    Public VoucherNo As String = ""
    Public VoucherTypeID As Long
    Public VoucherValue As Double
    Public IssueDate As Date
    Public ExpiryDate As Date
    Public RemainingValue As Double
    Public CreatedDate As Date
    Public UserID As Long
    Public EmployeeID As Long
    Public LastUpdated As Date
    Public Active As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public _AutoNumber As Boolean = False

End Class

''' <summary>
''' Field holder mirroring the columns selected by GetSQL_VoucherTxn. TxnType is an Integer, which
''' is why Populate_VoucherTxn applies CInt to that column.
''' </summary>
Public Class cls_VoucherTxn

    Public ID As Long
    Public VoucherID As Long
    Public TxnType As Integer
    Public TxnTypeID As Long
    Public TxnValue As Double
    Public TxnDate As Date
    Public UserID As Long
    Public EmployeeID As Long

End Class

''' <summary>
''' Lets a Pricing.Consignment be built straight from a connection, passing its chlHandler to the
''' base constructor.
''' </summary>
Public Class clsPricingConsignment
    Inherits Pricing.Consignment

    Public Sub New(ByVal typConnection As clsConnectionVars)

        MyBase.New(typConnection.chlHandler)

    End Sub

End Class
