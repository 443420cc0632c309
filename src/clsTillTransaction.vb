' Reads, writes and totals TillTransaction rows through the dbcConnector and chlHandler in the
' clsConnectionVars passed to each method. The GetSQL_ functions only build SQL text from a
' cls_TillTransaction. UpdateTillTransaction and InsertTillTransaction execute that text, and
' GetTillTransaction runs the select and hands the DataSet to Populate_TillTransaction, which maps
' one row back into an object. InsertTillTransaction opens its own database transaction unless
' told one is open, and for tender type 1 also moves the till balance through
' clsTill.UpdateTillBalance before committing. Failures go to Err_Handler instead of being thrown,
' so callers get a default object, False, zero or a LogCriticalError statement.
Imports CentralHandlerLibrary
Imports DBConnector
Public Class clsTillTransaction
    ''' <summary>
    ''' Populates a typTillTransaction from a dataset
    ''' </summary>
    ''' <param name="dtsDataset"></param>
    ''' <param name="typConnection"></param>
    ''' <param name="lRow"></param>
    ''' <returns>cls_TillTransaction</returns>
    Public Shared Function Populate_TillTransaction(ByVal dtsDataset As DataSet, _
                                  ByVal typConnection As clsConnectionVars, _
                                  Optional ByVal lRow As Long = 0) As cls_TillTransaction
        '************************************************************************************
        ' Populates a typTillTransaction from a dataset
        '
        ' Params:   dtsDataset      - dataset containing database fields
        '           typConnection   - connection to database
        '           lRow (Optional) - row in dataset to extract, default is first
        '
        ' Returns:  Populated cls_TillTransaction type
        '************************************************************************************
        Dim typTillTransaction As New cls_TillTransaction
        ' A new cls_TillTransaction is returned in every branch. When the dataset is empty, the
        ' connector reports an error, or a conversion throws, the fields stay at their defaults or
        ' are only partly filled, so an empty result has ID 0.
        Try
            ' DatasetIsEmpty has three outcomes: True when there are no rows (nothing is copied),
            ' False when rows are present, and Error when the connector itself failed.
            Dim yesNoDataset As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case yesNoDataset
                Case TrueFalseErrorType.True
                    '*************************************************************************************
                    ' Nothing to do 
                    '*************************************************************************************
                Case TrueFalseErrorType.False

                    '*************************************************************************************
                    ' Populate the data type with the requested row of the dataset
                    '*************************************************************************************
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' Columns are read by name, so they must match the select list in
                        ' GetSQL_TillTransaction. An lRow past the row count, or a missing column,
                        ' throws into the Catch. Only TxnDateTime is checked for DBNull. A null in
                        ' any other column makes its CLng, CInt or CDbl conversion throw, which
                        ' leaves that field and every field after it unset.
                        typTillTransaction.ID = CLng(.Item("ID"))
                        typTillTransaction.TillID = CLng(.Item("TillID"))
                        typTillTransaction.TillRegisterID = CLng(.Item("TillRegisterID"))
                        typTillTransaction.TransactionType = CInt(.Item("TransactionType"))
                        typTillTransaction.TypeID = CLng(.Item("TypeID"))
                        typTillTransaction.TenderType = CInt(.Item("TenderType"))
                        typTillTransaction.Amount = CDbl(.Item("Amount"))
                        ' A null date leaves TxnDateTime at the default Date value instead of
                        ' failing the whole populate.
                        If Not IsDBNull(.Item("TxnDateTime")) Then typTillTransaction.TxnDateTime = CDate(.Item("TxnDateTime"))
                        typTillTransaction.UserID = CLng(.Item("UserID"))
                        typTillTransaction.EmployeeID = CLng(.Item("EmployeeID"))
                        typTillTransaction.SalesOrderID = CLng(.Item("SalesOrderID"))
                        typTillTransaction.DepositID = CLng(.Item("DepositID"))
                    End With

                ' The connector's stored exception is reported, and the object is returned with
                ' every field at its default.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            ' Exceptions, including failed conversions above, are reported and not rethrown, and
            ' whatever was filled so far is still returned.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTillTransaction
    End Function

    ''' <summary>
    ''' Executes a single UPDATE through ExecSQL, outside any transaction opened here. It overwrites
    ''' every column of the row whose ID equals typTillTransaction.ID with the object's current
    ''' values. An object built from scratch therefore replaces stored values with its defaults;
    ''' load the record first (for example with GetTillTransaction) to keep fields you do not
    ''' change.
    ''' </summary>
    Public Shared Function UpdateTillTransaction(ByVal typTillTransaction As cls_TillTransaction, _
                                      ByVal typConnection As clsConnectionVars) As Boolean
        '************************************************************************************************
        ' Params:   typTillTransaction  - TillTransaction to update
        '           typConnection       - database connection details
        '
        ' Returns: Boolean - Success of function
        '
        '************************************************************************************************
        Dim bRtn As Boolean = False
        Try
            Dim sSQL As String = ""

            '****************************************************************************************
            ' Get SQL to update TillTransaction
            '****************************************************************************************
            sSQL = GetSQL_Update_TillTransaction(typTillTransaction, typConnection)

            '****************************************************************************************
            ' Execute the SQL
            '****************************************************************************************
            bRtn = typConnection.dbcConnector.ExecSQL(sSQL)
            ' ExecSQL signals failure by returning False, so the connector's last error is fetched
            ' and reported here and False goes back to the caller.
            If Not bRtn Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bRtn
    End Function

    ''' <summary>
    ''' The steps run in a fixed order: begin a transaction unless the caller holds one, insert the
    ''' row, adjust the till balance for cash, then commit or roll back. With bWithinTxn True the
    ''' caller owns the transaction. This method then never commits, rolls back or reports a
    ''' failure; it only returns False and leaves the outcome to the caller. The insert uses
    ''' ExecTransaction in both modes, so an open transaction is expected either way.
    ''' </summary>
    Public Shared Function InsertTillTransaction(ByVal typTillTransaction As cls_TillTransaction, ByVal bWithinTxn As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        '************************************************************************************************
        ' Params:   typTillTransaction  - TillTransaction to Insert
        '           typConnection       - database connection details
        '               boolean bWithinTxn  - If true then txn had already been created
        ' Returns: Boolean - Success of function
        '
        '************************************************************************************************
        Dim bRtn As Boolean = False
        Try
            Dim sSQL As String = ""
            ' Only a standalone call starts its own transaction. This lets the insert and the
            ' balance change below be committed or rolled back as one unit.
            If Not bWithinTxn Then typConnection.dbcConnector.BeginTransaction()

            '****************************************************************************************
            ' Get SQL to insert TillTransaction
            '****************************************************************************************
            sSQL = GetSQL_Insert_TillTransaction(typTillTransaction, typConnection)

            '****************************************************************************************
            ' Execute the SQL
            '****************************************************************************************
            bRtn = typConnection.dbcConnector.ExecTransaction(sSQL)

            '****************************************************************************************
            ' Update the till balance
            ' If this is a cash tender type then update the balance (drawer cash up-to-date)
            '****************************************************************************************
            If bRtn And typTillTransaction.TenderType = 1 Then
                ' Reached only when the insert succeeded and TenderType is 1, which is cash.
                ' Amount is converted from Double to Decimal, so a cash row of 25.5 passes 25.5D
                ' for its TillID. If the balance update returns False, bRtn becomes False and a
                ' standalone call rolls back the insert as well.
                With typTillTransaction
                    bRtn = clsTill.UpdateTillBalance(.TillID, CDec(.Amount), True, typConnection)
                End With
            End If

            '****************************************************************************************
            ' If this is a single insert transaction (i.e. not part of another txn) then
            ' commit the transaction
            '****************************************************************************************
            If Not bWithinTxn Then
                If bRtn Then
                    ' The commit result replaces bRtn, so a failed commit also falls through to
                    ' the rollback below.
                    bRtn = typConnection.dbcConnector.CommitTransaction()
                End If
                If Not bRtn Then
                    ' Reached when the insert, the balance update or the commit failed. It undoes
                    ' the insert and any balance change, and the connector's last error is
                    ' reported afterwards.
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bRtn
    End Function

    ''' <summary>
    ''' Builds an INSERT listing eleven columns in the same order as the values that follow. ID is
    ''' not listed, so the database has to supply it. Every value is turned into text and
    ''' concatenated in place.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TillTransaction(ByVal typTillTransaction As cls_TillTransaction,
                               ByVal typConnection As clsConnectionVars) As String
        '************************************************************************************************
        ' Params:   typTillTransaction - TillTransaction to insert
        '           typConnection         - database connection details
        '
        ' Returns:  String - SQL to insert TillTransaction
        '
        '************************************************************************************************
        Dim sSQL As String = ""
        Try

            With typTillTransaction

                '****************************************************************************************
                ' Build SQL
                '****************************************************************************************
                sSQL = " INSERT INTO [TillTransaction] "
                sSQL &= " ( "
                sSQL &= "  [TillID] "
                sSQL &= ", [TillRegisterID] "
                sSQL &= ", [TransactionType] "
                sSQL &= ", [TypeID] "
                sSQL &= ", [TenderType] "
                sSQL &= ", [Amount] "
                sSQL &= ", [TxnDateTime] "
                sSQL &= ", [UserID] "
                sSQL &= ", [EmployeeID] "
                sSQL &= ", [SalesOrderID] "
                sSQL &= ", [DepositID] "

                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .TillID
                sSQL &= ", " & .TillRegisterID
                sSQL &= ", " & .TransactionType
                sSQL &= ", " & .TypeID
                sSQL &= ", " & .TenderType
                ' The invariant culture keeps '.' as the decimal separator whatever the machine's
                ' locale. So 12.5 is written as 12.5, not as 12,5, which would read as two
                ' separate values in the list.
                sSQL &= ", " & .Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)

                ' The date text comes from the connector's Date2SQL instead of being formatted
                ' here.
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.TxnDateTime)
                sSQL &= ", " & .UserID
                sSQL &= ", " & .EmployeeID
                sSQL &= ", " & .SalesOrderID
                sSQL &= ", " & .DepositID
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' On failure the returned text is a call to LogCriticalError with this method's name.
            ' A caller that executes the result, as InsertTillTransaction does, then runs that
            ' procedure instead of an insert and receives no exception.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        '************************************************************************************************
        ' Return the SQL
        '************************************************************************************************
        Return sSQL
    End Function

    ''' <summary>
    ''' Sets the same eleven columns as the insert, in the same order and with the same value
    ''' formats: invariant Amount and Date2SQL for the date. It targets a single row by ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_TillTransaction(ByVal typTillTransaction As cls_TillTransaction, _
                               ByVal typConnection As clsConnectionVars) As String
        '************************************************************************************************
        ' Params:   typTillTransaction - TillTransaction to Update
        '           typConnection         - database connection details
        '
        ' Returns:  String - SQL to update TillTransaction
        '
        '************************************************************************************************
        Dim sSQL As String = ""
        Try

            With typTillTransaction

                '****************************************************************************************
                ' Build SQL
                '****************************************************************************************
                sSQL = " UPDATE [TillTransaction] "
                sSQL &= " SET "
                sSQL &= "  [TillID] = " & .TillID
                sSQL &= ", [TillRegisterID] = " & .TillRegisterID
                sSQL &= ", [TransactionType] = " & .TransactionType
                sSQL &= ", [TypeID] = " & .TypeID
                sSQL &= ", [TenderType] = " & .TenderType
                sSQL &= ", [Amount] = " & .Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [TxnDateTime] = " & typConnection.dbcConnector.Date2SQL(.TxnDateTime)
                sSQL &= ", [UserID] = " & .UserID
                sSQL &= ", [EmployeeID] = " & .EmployeeID
                sSQL &= ", [SalesOrderID] = " & .SalesOrderID
                sSQL &= ", [DepositID]= " & .DepositID

                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' ID is appended unquoted, so ID 42 produces "WHERE  [ID]  = 42".
                sSQL &= .ID
            End With
        Catch ex As Exception
            ' Same LogCriticalError fallback as the insert builder; UpdateTillTransaction executes
            ' it through ExecSQL.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        '************************************************************************************************
        ' Return the SQL
        '************************************************************************************************
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns the text only; the caller executes it, inside a transaction if needed. Only
    ''' typTillTransaction.ID is used, so ID 42 produces a delete of the row with [ID] = 42.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TillTransaction(ByVal typTillTransaction As cls_TillTransaction, _
                               ByVal typConnection As clsConnectionVars) As String
        '************************************************************************************************
        ' Params:   typTillTransaction - TillTransaction to delete
        '           typConnection      - database connection details
        '
        ' Returns:  String - SQL to delete TillTransaction
        '
        '************************************************************************************************
        Dim sSQL As String
        Try

            ' T-SQL accepts DELETE without FROM, so this statement targets the TillTransaction
            ' table directly.
            sSQL = " DELETE [TillTransaction] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typTillTransaction.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        '************************************************************************************************
        ' Return the SQL
        '************************************************************************************************
        Return sSQL

    End Function

    ''' <summary>
    ''' Returns the full column list, ID included, that Populate_TillTransaction reads by name.
    ''' sCondition is appended verbatim after the FROM clause, which already ends in a space. It
    ''' must therefore begin with its own keyword, such as " WHERE [TillID] = 3". With the default
    ''' empty condition, every row is selected.
    ''' </summary>
    Public Shared Function GetSQL_TillTransaction(ByVal typConnection As clsConnectionVars, _
                                   Optional ByVal sCondition As String = "") As String
        '************************************************************************************************
        ' Params:   sCondition   Condition
        '           typConnection  - database connection details
        '
        ' Returns:  String - SQL to select TillTransaction fields
        '
        '************************************************************************************************
        Dim sSQL As String
        Try

            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [TillID] "
            sSQL &= ", [TillRegisterID] "
            sSQL &= ", [TransactionType] "
            sSQL &= ", [TypeID] "
            sSQL &= ", [TenderType] "
            sSQL &= ", [Amount] "
            sSQL &= ", [TxnDateTime] "
            sSQL &= ", [UserID] "
            sSQL &= ", [EmployeeID] "
            sSQL &= ", [SalesOrderID] "
            sSQL &= ", [DepositID] "

            sSQL &= " FROM [TillTransaction] "
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        '************************************************************************************************
        ' Return the SQL
        '************************************************************************************************
        Return sSQL

    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and delegates to the String overload, so 7 becomes " WHERE
    ''' [ID] = 7". An ID with no matching row gives back an object with default fields.
    ''' </summary>
    Public Shared Function GetTillTransaction(ByVal lTillTransactionID As Long, ByVal typConnection As clsConnectionVars) As cls_TillTransaction
        '************************************************************************************************
        ' Get a TillTransaction record for the given ID
        '
        ' Params:   lTillTransactionID  - TillTransaction ID
        '           typConnection            - database connection details
        '
        ' Returns:  cls_TillTransaction
        '************************************************************************************************
        Dim typReturn As New cls_TillTransaction
        Try
            typReturn = GetTillTransaction(" WHERE [ID] = " & lTillTransactionID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Runs the select and maps only row 0 of the result. When several rows match, the one returned
    ''' depends on any ORDER BY in the clause, or otherwise on the database.
    ''' </summary>
    Public Shared Function GetTillTransaction(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TillTransaction
        '************************************************************************************************
        ' Get a TillTransaction record for the given search criteria
        '
        ' Params:   sSearchClause       - Condition
        '           typConnection            - database connection details
        '
        ' Returns:  cls_TillTransaction
        '************************************************************************************************
        Dim typReturn As New cls_TillTransaction
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TillTransaction(typConnection, sSearchClause)
            typReturn = Populate_TillTransaction(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' The new row takes TillID, the register's ID, RegisterDateTime and UserID from the opened
    ''' register, with TransactionType 1 and a zero amount. TenderType, SalesOrderID and DepositID
    ''' are not set, so they stay 0. With TenderType 0, the cash balance step in
    ''' InsertTillTransaction is skipped. Passing False makes the insert commit in its own
    ''' transaction.
    ''' </summary>
    Public Shared Function InsertRegisterTransaction(ByVal typTillRegister As cls_TillRegister, _
                                       ByVal typConnection As clsConnectionVars) As Boolean
        '*******************************************************************************
        ' Creates a 'start register' txn in the tillTransaction table
        ' Params:   typTillRegister - Register that has been opened
        '           typConnection   - database connection details
        ' Returns: Boolean Success
        '*******************************************************************************
        Dim bReturn As Boolean = False
        Try
            '*************************************************************************
            '   write the transaction to the till transaction table.
            '*************************************************************************
            bReturn = InsertTillTransaction(New cls_TillTransaction With {.TillID = typTillRegister.TillID, .TillRegisterID = typTillRegister.ID, .TransactionType = 1, .TxnDateTime = typTillRegister.RegisterDateTime, .UserID = typTillRegister.UserID, .TypeID = 0, .Amount = 0, .EmployeeID = 0}, False, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Adds up Amount over every row of one register with the given tender type. ISNULL turns the
    ''' NULL sum of an empty set into 0, and rows of 50 and -20 give a balance of 30. The empty,
    ''' error and exception cases also return 0, so a zero result does not show whether the query
    ''' succeeded.
    ''' </summary>
    Public Shared Function GetTillBalance_Register_TenderType(ByVal lTillRegisterID As Long, _
                                                               ByVal eTenderType As EnumPOSPaymentType, _
                                                               ByVal typConnection As clsConnectionVars) As Decimal
        ' *******************************************************************************
        '   Function returns till balance for a given Register in a Till. It does this
        '       by adding the total of transactions while at that register and accounting
        '       for the type of tender taken.
        '
        ' *******************************************************************************
        Dim dReturn As Decimal = 0.0
        Try
            Dim sSQL As String = " SELECT ISNULL(SUM([TillTransaction].[Amount]), 0) AS Balance "
            sSQL &= " FROM [TillTransaction] "
            sSQL &= " WHERE [TillTransaction].[TillRegisterID] = " & lTillRegisterID
            sSQL &= " AND [TillTransaction].[TenderType] = " & Val(eTenderType)

            Dim dtsCount As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsCount)
                Case TrueFalseErrorType.False
                    ' The aggregate always comes back as a single row, so row 0 is read and
                    ' converted to Decimal.
                    dReturn = CDec(dtsCount.Tables(0).Rows(0).Item("Balance"))
                Case TrueFalseErrorType.Error, TrueFalseErrorType.True
                    dReturn = 0.0
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dReturn
    End Function

End Class
