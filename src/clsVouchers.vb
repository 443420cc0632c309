' Loads, saves and changes voucher rows in the [Vouchers] table by building SQL text and running
' it through the connector held in clsConnectionVars. The GetSQL_ functions only build statements;
' the Insert, Update, Activate and Cancel functions run them and then record a VoucherTxn row
' through clsVoucherTxn.InsertVoucherTxn. Reads go through GetSQL_Vouchers into Populate_Vouchers,
' which maps the first or a chosen row of the result onto a cls_Vouchers object. Failures are
' reported through chlHandler.Err_Handler and show up as a False result, an empty object or an
' empty string. The boolean named bError holds True when a step succeeded.
Imports CentralHandlerLibrary
Imports CommonLibrary
Imports DBConnector
Imports ICS_Enums

''' <summary>
''' All data work is in Shared members; GetDetails is the only instance member and answers
''' AdvancedTextBox lookups by ID or voucher number.
''' </summary>
Public Class clsVouchers
    Implements AdvancedTextBox.iGetDetails

#Region "Populate_Vouchers"
    ''' <summary>
    ''' Maps one row of the first table in the dataset onto a new cls_Vouchers; when the dataset is
    ''' empty or an error occurs, the object comes back with its default values rather than Nothing.
    ''' </summary>
    Public Shared Function Populate_Vouchers(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_Vouchers
        Dim typVouchers As New cls_Vouchers
        Try

            ' DatasetIsEmpty has three outcomes: Error is reported and exits, True (no rows) exits
            ' silently, and only False goes on to read the row.
            Dim eResult As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If eResult = TrueFalseErrorType.Error Then
                Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                GoTo Populate_Vouchers_Exit
            ElseIf eResult = TrueFalseErrorType.True Then
                GoTo Populate_Vouchers_Exit
            End If

            ' lRow picks the row within table 0, so an lRow at or past the row count raises an
            ' exception, which the Catch reports.
            With dtsDataset.Tables(0).Rows(CInt(lRow))
                typVouchers.ID = .Item("ID")
                typVouchers.VoucherNo = .Item("VoucherNo").ToString
                typVouchers.VoucherTypeID = .Item("VoucherTypeID")
                typVouchers.VoucherValue = .Item("VoucherValue")
                ' Only the four date columns are checked for DBNull and left at their defaults
                ' when null; a null in any other column raises a cast exception, which the Catch
                ' reports, and the object comes back only partly filled.
                If IsDBNull(.Item("IssueDate")) = False Then typVouchers.IssueDate = .Item("IssueDate")
                If IsDBNull(.Item("ExpiryDate")) = False Then typVouchers.ExpiryDate = .Item("ExpiryDate")
                typVouchers.RemainingValue = .Item("RemainingValue")
                If IsDBNull(.Item("CreatedDate")) = False Then typVouchers.CreatedDate = .Item("CreatedDate")
                typVouchers.UserID = .Item("UserID")
                typVouchers.EmployeeID = .Item("EmployeeID")
                If IsDBNull(.Item("LastUpdated")) = False Then typVouchers.LastUpdated = .Item("LastUpdated")
                typVouchers.Active = .Item("Active")
            End With

' The exit label sits at the end of the Try block, so each GoTo above skips the mapping and falls
' through to the Return.
Populate_Vouchers_Exit:
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typVouchers
    End Function
#End Region

#Region "UpdateVouchers"
    ''' <summary>
    ''' Runs the UPDATE built by GetSQL_Update_Vouchers and, if it succeeds, logs a Changed
    ''' transaction; no database transaction is opened here, so the UPDATE and the log insert are
    ''' run as two separate executions.
    ''' </summary>
    Public Shared Function UpdateVouchers(ByVal typVouchers As cls_Vouchers, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bError As Boolean = False
        Try

            Dim sSQL As String = ""
            Dim typVoucherTxn As New cls_VoucherTxn

            sSQL = GetSQL_Update_Vouchers(typVouchers, typConnection)
            bError = typConnection.dbcConnector.ExecSQL(sSQL)

            '** Create VoucherTxn
            If bError = True Then
                ' The Changed entry records no value movement: TxnValue and TxnTypeID are 0 and
                ' EmployeeID is 0, whatever the voucher's own EmployeeID is.
                typVoucherTxn.VoucherID = typVouchers.ID
                typVoucherTxn.TxnDate = Now()
                typVoucherTxn.TxnType = eVoucherTxnType.Changed
                typVoucherTxn.TxnTypeID = 0
                typVoucherTxn.TxnValue = 0
                typVoucherTxn.UserID = typVouchers.UserID
                typVoucherTxn.EmployeeID = 0
                ' Passes False as the third argument, whereas ActivateVoucher and CancelVoucher,
                ' which run inside a transaction, pass True.
                bError = clsVoucherTxn.InsertVoucherTxn(typVoucherTxn, typConnection, False)
            End If

            ' A False result from either the UPDATE or the log insert ends up here and reports
            ' whatever exception the connector last recorded.
            If bError = False Then
                Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                GoTo UpdateVouchers_Exit
            End If

UpdateVouchers_Exit:
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bError
    End Function
#End Region

#Region "InsertVouchers"
    ''' <summary>
    ''' Inserts a voucher, writes the new identity back into typVouchers.ID, fills VoucherNo when it
    ''' was generated, and logs a Created transaction; returns True only when every step succeeded.
    ''' </summary>
    Public Shared Function InsertVouchers(ByVal typVouchers As cls_Vouchers, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bError As Boolean = False
        Try

            Dim sSQL As String = ""
            Dim lID As Long = 0
            Dim typVoucherTxn As New cls_VoucherTxn

            ' With _AutoNumber, the batch starts with a T-SQL variable set from the expression
            ' that GenerateNumber returns, and the INSERT then refers to @VoucherNo; both must go
            ' in one ExecSQL call because a T-SQL variable lives only for its own batch.
            If typVouchers._AutoNumber = True Then
                sSQL &= " DECLARE @VoucherNo AS nvarchar(20) " & vbNewLine
                sSQL &= " SET @VoucherNo = (" & clsCommonFunctions.GenerateNumber("VOUCHER", typConnection, "", "", False, "", 0, False) & ")" & vbNewLine
            End If

            sSQL = sSQL & GetSQL_Insert_Vouchers(typVouchers, typConnection)
            bError = typConnection.dbcConnector.ExecSQL(sSQL)

            '** Get the Identity
            If bError = True Then
                ' The identity is read from the connector right after the insert, before any other
                ' statement runs on it.
                lID = typConnection.dbcConnector.Identity
                With typVouchers
                    If bError = True Then
                        .ID = lID
                        If ._AutoNumber = True Then
                            .VoucherNo = GetVoucherNo(lID, typConnection)
                        End If
                    End If
                End With
            End If

            '** Create VoucherTxn
            If bError = True Then
                ' The Created entry carries no value (TxnValue 0) but keeps the voucher's UserID
                ' and EmployeeID.
                typVoucherTxn.VoucherID = typVouchers.ID
                typVoucherTxn.TxnDate = Now()
                typVoucherTxn.TxnType = eVoucherTxnType.Created
                typVoucherTxn.TxnTypeID = 0
                typVoucherTxn.TxnValue = 0
                typVoucherTxn.UserID = typVouchers.UserID
                typVoucherTxn.EmployeeID = typVouchers.EmployeeID
                bError = clsVoucherTxn.InsertVoucherTxn(typVoucherTxn, typConnection, False)
            End If

            If bError = False Then
                Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                GoTo InsertVouchers_Exit
            End If

InsertVouchers_Exit:
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bError
    End Function
#End Region

#Region "GetSQL_Insert_Vouchers"
    ''' <summary>
    ''' Builds the INSERT text only; the eleven columns in the list and the eleven values below must
    ''' stay in the same order, and numbers are written by plain string concatenation.
    ''' </summary>
    Public Shared Function GetSQL_Insert_Vouchers(ByVal typVouchers As cls_Vouchers, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typVouchers
                sSQL = " INSERT INTO [Vouchers] "
                sSQL &= " ( "
                sSQL &= "  [VoucherNo] "
                sSQL &= ", [VoucherTypeID] "
                sSQL &= ", [VoucherValue] "
                sSQL &= ", [IssueDate] "
                sSQL &= ", [ExpiryDate] "
                sSQL &= ", [RemainingValue] "
                sSQL &= ", [CreatedDate] "
                sSQL &= ", [UserID] "
                sSQL &= ", [EmployeeID] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [Active] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' The @VoucherNo placeholder works only when the caller has prefixed the DECLARE
                ' and SET lines, as InsertVouchers does; otherwise the number is quoted through
                ' Str2SQL.
                If ._AutoNumber = True Then
                    sSQL &= "  @VoucherNo "
                Else
                    sSQL = sSQL & "  " & typConnection.dbcConnector.Str2SQL(.VoucherNo)
                End If
                sSQL = sSQL & ", " & .VoucherTypeID
                sSQL = sSQL & ", " & .VoucherValue
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.IssueDate)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.ExpiryDate)
                sSQL = sSQL & ", " & .RemainingValue
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.CreatedDate)
                sSQL = sSQL & ", " & .UserID
                sSQL = sSQL & ", " & .EmployeeID
                ' LastUpdated takes the database server's clock, not the client's.
                sSQL &= ", getdate() "
                sSQL = sSQL & ", " & .Active
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' On failure the caller gets a statement that calls LogCriticalError with this
            ' method's name, so running the returned text logs the failure instead of running a
            ' half-built INSERT.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
#End Region

#Region "GetSQL_Update_Vouchers"
    ''' <summary>
    ''' Builds the UPDATE for every stored column except ID and RemainingValue; it returns an empty
    ''' string when VoucherNo is empty.
    ''' </summary>
    Public Shared Function GetSQL_Update_Vouchers(ByVal typVouchers As cls_Vouchers, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typVouchers
                ' The check runs before any SQL is built, so an empty VoucherNo reports the error
                ' and yields "" with no SQL statement.
                If .VoucherNo = "" Then
                    Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[VoucherNo] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " UPDATE [Vouchers] "
                sSQL &= " SET "
                sSQL = sSQL & "  [VoucherNo] = " & typConnection.dbcConnector.Str2SQL(.VoucherNo)
                sSQL = sSQL & ", [VoucherTypeID] = " & .VoucherTypeID
                sSQL = sSQL & ", [VoucherValue] = " & .VoucherValue
                sSQL = sSQL & ", [IssueDate] = " & typConnection.dbcConnector.Date2SQL(.IssueDate)
                sSQL = sSQL & ", [ExpiryDate] = " & typConnection.dbcConnector.Date2SQL(.ExpiryDate)
                ' RemainingValue is not written here; in this class it changes only through
                ' GetSQL_Update_RemainingValue, ActivateVoucher, CancelVoucher and
                ' GetSQL_DeactivateVoucher_BySalesOrder.
                sSQL = sSQL & ", [CreatedDate] = " & typConnection.dbcConnector.Date2SQL(.CreatedDate)
                sSQL = sSQL & ", [UserID] = " & .UserID
                sSQL = sSQL & ", [EmployeeID] = " & .EmployeeID
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL = sSQL & ", [Active] = " & .Active
                ' The row is matched by ID alone, so with ID 12 the statement ends in WHERE [ID] =
                ' 12.
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL = sSQL & .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
#End Region

#Region "GetSQL_Delete_Vouchers"
    ''' <summary>
    ''' Builds the delete text for one voucher by ID; for ID 42 it yields DELETE [Vouchers] WHERE
    ''' [ID] = 42.
    ''' </summary>
    Public Shared Function GetSQL_Delete_Vouchers(ByVal typVouchers As cls_Vouchers, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [Vouchers] "
            sSQL &= " WHERE "
            sSQL = sSQL & " [ID] = " & typVouchers.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
#End Region

#Region "GetSQL_Vouchers"
    ''' <summary>
    ''' Returns the SELECT whose column names are exactly the ones Populate_Vouchers reads; with no
    ''' condition it selects every voucher.
    ''' </summary>
    Public Shared Function GetSQL_Vouchers(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [VoucherNo] "
            sSQL &= ", [VoucherTypeID] "
            sSQL &= ", [VoucherValue] "
            sSQL &= ", [IssueDate] "
            sSQL &= ", [ExpiryDate] "
            sSQL &= ", [RemainingValue] "
            sSQL &= ", [CreatedDate] "
            sSQL &= ", [UserID] "
            sSQL &= ", [EmployeeID] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [Active] "
            sSQL &= " FROM [Vouchers] "
            ' The condition is appended as given, so it must carry its own leading space and
            ' keyword, as in " WHERE [ID] = 5".
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
#End Region

#Region "GetSQL_Update_RemainingValue"
    ''' <summary>
    ''' Builds a relative update that adds the signed TxnValue to the stored balance, so a remaining
    ''' value of 50 with TxnValue -20 becomes 30; the sum is done in SQL on the current stored
    ''' value, not on a value read earlier.
    ''' </summary>
    Public Shared Function GetSQL_Update_RemainingValue(ByVal typVoucherTxn As cls_VoucherTxn, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typVoucherTxn
                sSQL = " UPDATE [Vouchers] "
                sSQL &= " SET "
                sSQL &= " [RemainingValue] = [RemainingValue] + " & .TxnValue
                sSQL &= " WHERE [ID] = " & .VoucherID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
#End Region

#Region "GetSQL_DeactivateVoucher_BySalesOrder"
    ''' <summary>
    ''' Builds one statement that zeroes RemainingValue and clears Active on every voucher
    ''' referenced by any line of the given sales order; it writes no VoucherTxn entry.
    ''' </summary>
    Public Shared Function GetSQL_DeactivateVoucher_BySalesOrder(ByVal lSalesOrderID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL &= " UPDATE [Vouchers]"
            sSQL &= " SET  RemainingValue = 0 "
            sSQL &= "    , Active = " & 0
            sSQL &= " WHERE  [ID]  IN"
            sSQL &= " ( "
            sSQL &= "    SELECT [VoucherID] "
            sSQL &= "    FROM   [SalesOrderLine] "
            sSQL &= "    WHERE  [SalesOrderID] = " & lSalesOrderID
            sSQL &= " ) "
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
#End Region

#Region "GetVouchers"
    ''' <summary>
    ''' Wraps the ID in a WHERE clause and defers to the String overload; if no row matches, the
    ''' result is a default cls_Vouchers.
    ''' </summary>
    Public Shared Function GetVouchers(ByVal lVouchersID As Long, ByVal typConnection As clsConnectionVars) As cls_Vouchers
        Dim oVouchers As New cls_Vouchers
        Try
            oVouchers = GetVouchers(" WHERE [ID] = " & lVouchersID, typConnection)
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return oVouchers
    End Function

    ''' <summary>
    ''' The search clause goes into GetSQL_Vouchers as given, and only row 0 of the result is
    ''' mapped, so a clause matching several vouchers returns the first one the database hands back.
    ''' </summary>
    Public Shared Function GetVouchers(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_Vouchers
        Dim oVouchers As New cls_Vouchers
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Vouchers(typConnection, sSearchClause)
            oVouchers = Populate_Vouchers(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return oVouchers
    End Function

#End Region

#Region "GetVoucherNo"
    ''' <summary>
    ''' Reads the stored VoucherNo for an ID; used after an auto-numbered insert, and returns ""
    ''' when the row is missing or the read fails.
    ''' </summary>
    Private Shared Function GetVoucherNo(ByVal lVoucherID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sVoucherNo As String = ""
        Try
            Dim sSQL As String = ""
            sSQL = "SELECT [VoucherNo] FROM [Vouchers] WHERE [ID] = " & lVoucherID
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            With typConnection.dbcConnector
                Dim iDataResult As TrueFalseErrorType = .DatasetIsEmpty(dtsData)
                If iDataResult = TrueFalseErrorType.Error Then
                    Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                    GoTo GetVoucherNo_Exit
                ElseIf iDataResult = TrueFalseErrorType.True Then
                    GoTo GetVoucherNo_Exit
                End If
                sVoucherNo = dtsData.Tables(0).Rows(0).Item("VoucherNo").ToString

GetVoucherNo_Exit:
            End With
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sVoucherNo
    End Function
#End Region

#Region "ActivateVoucher"
    ''' <summary>
    ''' Sets a voucher's RemainingValue back to its full VoucherValue, marks it active and logs an
    ''' Activated transaction tied to the sales order; returns True only if all steps, including the
    ''' commit when this method owns the transaction, succeeded.
    ''' </summary>
    Public Shared Function ActivateVoucher(lVoucherID As Long, typSalesOrder As cls_SalesOrder, bWithinTxn As Boolean, typConnection As clsConnectionVars) As Boolean
        Dim bError As Boolean = False
        Try
            Dim sSQL As String = ""
            Dim typVouchers As cls_Vouchers
            Dim typVoucherTxn As New cls_VoucherTxn

            ' The voucher is read before any transaction is opened, and its VoucherValue feeds
            ' both the UPDATE and the log entry.
            typVouchers = GetVouchers(lVoucherID, typConnection)
            ' When bWithinTxn is True the caller owns the transaction and must commit or roll back
            ' on the returned value; when False this method opens, commits and rolls back its own.
            If bWithinTxn = False Then typConnection.dbcConnector.BeginTransaction()

            sSQL = " UPDATE [Vouchers] "
            ' For a voucher with VoucherValue 100 and RemainingValue 40, the balance becomes 100,
            ' and the log entry below records 100, the full value rather than the difference.
            sSQL &= " SET [RemainingValue] = " & typVouchers.VoucherValue
            sSQL &= "   , [Active] = " & 1
            sSQL &= " WHERE [ID] = " & lVoucherID
            bError = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bError = True Then
                '** Create VoucherTxn
                typVoucherTxn.VoucherID = lVoucherID
                typVoucherTxn.TxnDate = Now()
                typVoucherTxn.TxnType = eVoucherTxnType.Activated
                ' TxnTypeID holds the sales order ID, linking the activation to the order that
                ' caused it.
                typVoucherTxn.TxnTypeID = typSalesOrder.ID
                typVoucherTxn.TxnValue = typVouchers.VoucherValue
                typVoucherTxn.UserID = typConnection.chlHandler.UserID
                typVoucherTxn.EmployeeID = typSalesOrder.EmployeeID
                bError = clsVoucherTxn.InsertVoucherTxn(typVoucherTxn, typConnection, True)
            End If

            ' A failed UPDATE, log insert or commit all lead to a rollback here, but only when
            ' this method began the transaction.
            If bWithinTxn = False Then
                If bError = True Then
                    bError = typConnection.dbcConnector.CommitTransaction()
                End If

                If bError = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    ' The error is reported only when the connector holds an exception, so a
                    ' failure without one rolls back silently.
                    If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                        Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                End If
            End If

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bError
    End Function
#End Region

#Region "CancelVoucher"
    ''' <summary>
    ''' Cancels a voucher by renaming its number, zeroing its balance and deactivating it, then logs
    ''' a Cancelled transaction; transaction handling follows the same bWithinTxn rules as
    ''' ActivateVoucher, with False as the default.
    ''' </summary>
    Public Shared Function CancelVoucher(lVoucherID As Long, typConnection As clsConnectionVars, Optional bWithinTxn As Boolean = False) As Boolean
        Dim bError As Boolean = False
        Try
            Dim sSQL As String = ""
            Dim typVouchers As cls_Vouchers
            Dim typVoucherTxn As New cls_VoucherTxn

            typVouchers = GetVouchers(lVoucherID, typConnection)
            If bWithinTxn = False Then typConnection.dbcConnector.BeginTransaction()

            sSQL = " UPDATE [Vouchers] "
            sSQL &= " SET "
            ' Prefixing X changes the stored number, for example V001 becomes XV001, so
            ' IsExist_Vouchers no longer finds the cancelled voucher under its old number.
            sSQL &= "  [VoucherNo] = 'X' + [VoucherNo] "
            sSQL &= ", [RemainingValue] = 0 "
            sSQL &= ", [Active] = " & 0
            sSQL &= " WHERE [ID] = " & lVoucherID
            bError = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bError = True Then
                '** Create VoucherTxn
                typVoucherTxn.VoucherID = lVoucherID
                typVoucherTxn.TxnDate = Now()
                typVoucherTxn.TxnType = eVoucherTxnType.Cancelled
                typVoucherTxn.TxnTypeID = 0
                ' The balance read before the UPDATE is logged as a negative amount, so a voucher
                ' holding 30 gets a -30 entry that matches it being zeroed.
                typVoucherTxn.TxnValue = -typVouchers.RemainingValue
                typVoucherTxn.UserID = typConnection.chlHandler.UserID
                typVoucherTxn.EmployeeID = 0
                bError = clsVoucherTxn.InsertVoucherTxn(typVoucherTxn, typConnection, True)
            End If

            If bWithinTxn = False Then
                If bError = True Then
                    bError = typConnection.dbcConnector.CommitTransaction()
                End If

                If bError = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                        Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                End If
            End If

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bError
    End Function
#End Region

#Region "IsExist"
    ''' <summary>
    ''' Returns True when another voucher already uses sCode; it also returns True on any error or
    ''' exception, so a failed check reads as a clash.
    ''' </summary>
    Public Shared Function IsExist_Vouchers(ByVal sCode As String, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Try
            Dim sSQL As String = ""

            Dim sCondition As String = ""
            sCondition = " WHERE VoucherNo = " & typConnection.dbcConnector.Str2SQL(sCode)
            ' lExceptID leaves out the row being edited, so saving voucher 7 unchanged does not
            ' clash with itself; with the default 0 only a row with ID 0 is skipped.
            sCondition &= " AND ID <> " & lExceptID
            sSQL = GetSQL_Vouchers(typConnection, sCondition)

            Dim dts As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            With typConnection.dbcConnector
                Dim iDataResult As TrueFalseErrorType = .DatasetIsEmpty(dts)
                If iDataResult = TrueFalseErrorType.Error Then
                    Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                    ' An error in the read is reported and counted as existing, the same as a
                    ' found row.
                    Return True
                ElseIf iDataResult = TrueFalseErrorType.True Then
                    Return False
                Else
                    Return True
                End If
            End With

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Resolves a lookup for AdvancedTextBox: it fills lID, sCode and sDescription and returns True
    ''' only when exactly one voucher matches; it uses chlHandler.DatabaseObject rather than a
    ''' clsConnectionVars.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""
            ' Searches other than by ID wrap the query as SELECT TOP 2 * FROM (...) As [Vouchers],
            ' because two rows are enough to tell a unique match from an ambiguous one.
            If eSearch <> AdvancedTextBox.eSearchField.ID Then sSQL = sSQL & " SELECT TOP 2" & " * FROM ("

            sSQL = sSQL & " SELECT "
            sSQL = sSQL & "  [Vouchers].[ID] "
            sSQL = sSQL & ", [Vouchers].[VoucherNo] "
            sSQL = sSQL & " FROM [Vouchers] "

            ' An ID search filters the inner query directly, while a Code search filters the
            ' wrapped query, for example WHERE VoucherNo = the Str2SQL form of the code.
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQL = sSQL & " WHERE [Vouchers].[ID] = " & lID
            Else
                sSQL = sSQL & " )" & " As [Vouchers] "
                sSQL = sSQL & " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQL &= " VoucherNo = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                End Select
            End If

            Dim dtsData As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)

            With chlHandler.DatabaseObject
                Dim iDataResult As TrueFalseErrorType = .DatasetIsEmpty(dtsData)
                If iDataResult = TrueFalseErrorType.Error Then
                    Call chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                    Return False
                ElseIf iDataResult = TrueFalseErrorType.True Then
                    Return False
                End If
            End With

            ' Two rows mean the code matched more than one voucher, so nothing is filled in and
            ' the lookup fails.
            If dtsData.Tables(0).Rows.Count > 1 Then
                Return False
            Else
                sCode = dtsData.Tables(0).Rows(0).Item("VoucherNo")
                ' Vouchers have no description column here, so the description is always returned
                ' empty.
                sDescription = ""
                lID = dtsData.Tables(0).Rows(0).Item("ID")
                Return True
            End If
        Catch ex As Exception
            Call chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

#End Region

End Class
