' Reads and writes rows of the FMS_BankDeposit table as cls_FMS_BankDeposit objects, building the
' SQL text that the connector in clsConnectionVars runs. A read by ID passes through the clause
' overload of GetFMS_BankDeposit, which uses GetSQL_FMS_BankDeposit for the SELECT and
' Populate_FMS_BankDeposit to map the first row. An insert runs in one transaction: it generates a
' deposit number into @DepositNo, inserts the row, takes the new identity, links each cash receipt
' to it, and reads the number back before it commits. Exceptions are caught and passed to
' typConnection.chlHandler.Err_Handler, and the SQL builders return an EXEC LogCriticalError
' statement in place of broken SQL.
Option Explicit On

Imports AdvancedTextBox
Imports PrintPreview.PrintPreview
Imports CentralHandlerLibrary.Handler
Imports DBConnector.clsDBConnector
Imports ICS_Enums
Imports System.Security.Claims
Imports ICS_Security.Security
Imports AdvancedSearch
Imports DebtorInvoice
Imports ManageParameters.clsFmsMyParameters
Imports ICSGrid
Imports ManageParameters
Imports CommonLibrary
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.UI
Imports StdGrid.clsStdGrid
Imports Winsock.clsWinsockComm
Imports clsICSMessage
Imports InventoryItemDef
Imports icsSync
Imports LogSystem
Imports CashReceiptsHeader
Imports System.Web

Public Class clsBankDeposit
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Fills a new object from the row at index lRow of the first table. An empty dataset or a
    ''' connector error returns the object blank. An exception partway through returns it partly
    ''' filled.
    ''' </summary>
    Public Shared Function Populate_FMS_BankDeposit(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_BankDeposit
        Dim typFMS_BankDeposit As New cls_FMS_BankDeposit

        Try

            ' The tri-state result means False is "not empty", so only a dataset with rows reaches
            ' the mapping.
            Dim Result As DBConnector.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If Result = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            ElseIf Result = DBConnector.TrueFalseErrorType.False Then
                ' lRow is a Long but row indexes are Integer. A value beyond Integer range
                ' overflows here and goes to the Catch.
                With dtsDataset.Tables(0).Rows(CInt(lRow))
                    typFMS_BankDeposit.ID = .Item("ID")
                    typFMS_BankDeposit.DepositNo = .Item("DepositNo").ToString
                    typFMS_BankDeposit.BankAccountID = .Item("BankAccountID")
                    ' Only the two dates are checked for DBNull, and a null date leaves the
                    ' property at its default. A null in any other column fails its conversion and
                    ' lands in the Catch.
                    If Not IsDBNull(.Item("WhenCreated")) Then typFMS_BankDeposit.WhenCreated = .Item("WhenCreated")
                    typFMS_BankDeposit.UserID = .Item("UserID")
                    If Not IsDBNull(.Item("ReceiptDate")) Then typFMS_BankDeposit.ReceiptDate = .Item("ReceiptDate")
                    typFMS_BankDeposit.PaymentTypeID = .Item("PaymentTypeID")
                    typFMS_BankDeposit.WarehouseID = .Item("WarehouseID")
                    typFMS_BankDeposit.IsReconciled = .Item("IsReconciled")
                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFMS_BankDeposit
    End Function

    ''' <summary>
    ''' Runs the UPDATE outside any transaction and returns ExecSQL's result, or False after an
    ''' exception.
    ''' </summary>
    Public Shared Function UpdateFMS_BankDeposit(ByVal typFMS_BankDeposit As cls_FMS_BankDeposit, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bolSuccessful As Boolean = False

        Try
            Dim strSql As String = ""

            strSql = GetSQL_Update_FMS_BankDeposit(typFMS_BankDeposit, typConnection)
            bolSuccessful = typConnection.dbcConnector.ExecSQL(strSql)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bolSuccessful
    End Function

    Public Shared Function InsertFMS_BankDeposit(ByVal typFMS_BankDeposit As cls_FMS_BankDeposit, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bolSuccessful As Boolean = False
        Dim strSql As String = ""

        Try

            strSql = ""
            ' From here every path ends in CommitTransaction or RollbackTransaction, so nothing is
            ' left partly written.
            typConnection.dbcConnector.BeginTransaction()

            ' The variable and the INSERT must go in the same batch, because
            ' GetSQL_Insert_FMS_BankDeposit refers to @DepositNo instead of a literal.
            strSql = "DECLARE @DepositNo AS NVarchar(20) "
            ' The text from GenerateNumber for the "BANK_DEPOSIT" key is put in parentheses so the
            ' server evaluates it as a single value when it assigns the variable.
            strSql = strSql & "SET @DepositNo = (" & clsCommonFunctions.GenerateNumber(typConnection, "BANK_DEPOSIT", "", "", False, "", 0, False) & ")" & vbNewLine
            strSql = strSql & GetSQL_Insert_FMS_BankDeposit(typFMS_BankDeposit, typConnection)
            bolSuccessful = typConnection.dbcConnector.ExecTransaction(strSql)

            Dim newId As Long
            If bolSuccessful Then
                ' The identity is read straight after the insert, before any other statement, and
                ' is stored on the object so the caller gets the new ID.
                newId = typConnection.dbcConnector.Identity()
                typFMS_BankDeposit.ID = newId
                ' Each receipt is pointed at the new deposit. The loop stops at the first failed
                ' update, which leaves bolSuccessful False and causes a rollback. An empty array
                ' skips the loop, and a Nothing array raises an exception that is caught and
                ' rolled back.
                For lCount As Integer = 0 To typFMS_BankDeposit._CashReceiptIDs.Length - 1
                    strSql = clsCashReceiptsHeader.GetSQL_UpdateBankDepositID(newId, CLng(typFMS_BankDeposit._CashReceiptIDs.GetValue(lCount)), typConnection)
                    bolSuccessful = typConnection.dbcConnector.ExecTransaction(strSql)
                    If Not bolSuccessful Then
                        Exit For
                    End If
                Next
            End If

            If bolSuccessful Then
                ' The number was made on the server, so it is read back inside the open
                ' transaction. If no row comes back, DepositNo keeps its old value and the insert
                ' still commits.
                strSql = "SELECT DepositNo FROM FMS_BankDeposit WHERE ID = " & newId
                Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(strSql)
                If typConnection.dbcConnector.DatasetIsEmpty(ds) = False Then
                    typFMS_BankDeposit.DepositNo = ds.Tables(0).Rows(0).Item("DepositNo")
                End If
            End If
            If bolSuccessful Then
                bolSuccessful = typConnection.dbcConnector.CommitTransaction()
            End If

            ' Reached when the insert, a receipt link or the commit failed. The connector's last
            ' exception is reported after the rollback.
            If Not bolSuccessful Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' An exception at any step marks the insert as failed and rolls back whatever the
            ' transaction had done.
            bolSuccessful = False
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bolSuccessful
    End Function

    Public Shared Function GetSQL_Insert_FMS_BankDeposit(ByVal typFMS_BankDeposit As cls_FMS_BankDeposit, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLString As String = ""

        Try
            With typFMS_BankDeposit

                sSQLString = " INSERT INTO [FMS_BankDeposit] "
                sSQLString = sSQLString & " ( "
                sSQLString = sSQLString & "  [DepositNo] "
                sSQLString = sSQLString & ", [BankAccountID] "
                sSQLString = sSQLString & ", [WhenCreated] "
                sSQLString = sSQLString & ", [UserID] "
                sSQLString = sSQLString & ", [ReceiptDate] "
                sSQLString = sSQLString & ", [PaymentTypeID] "
                sSQLString = sSQLString & ", [WarehouseID] "
                sSQLString = sSQLString & ", [IsReconciled] "
                sSQLString = sSQLString & " ) "
                sSQLString = sSQLString & " VALUES "
                sSQLString = sSQLString & " ( "
                sSQLString = sSQLString & "  @DepositNo "
                sSQLString = sSQLString & ", " & .BankAccountID
                sSQLString = sSQLString & ", GetDate() "
                sSQLString = sSQLString & ", " & .UserID
                sSQLString = sSQLString & ", " & typConnection.dbcConnector.Date2SQL(.ReceiptDate)
                sSQLString = sSQLString & ", " & .PaymentTypeID
                sSQLString = sSQLString & ", " & .WarehouseID
                ' CInt(True) is -1 in VB, so a reconciled deposit is written as -1. SQL Server
                ' stores any nonzero value in a bit column as 1.
                sSQLString = sSQLString & ", " & CInt(.IsReconciled)
                sSQLString = sSQLString & " ) "
            End With
        Catch ex As Exception
            ' On failure this returns a call to a logging procedure, so the caller runs that
            ' instead of a half-built INSERT.
            sSQLString = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLString
    End Function

    ''' <summary>
    ''' Rewrites every column, including DepositNo and WhenCreated, from the object's current
    ''' values, matching on ID. A stale object therefore overwrites newer data. Only DepositNo goes
    ''' through Str2SQL; numbers are appended as they are.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_BankDeposit(ByVal typFMS_BankDeposit As cls_FMS_BankDeposit, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLString As String = ""

        Try
            With typFMS_BankDeposit

                sSQLString = " UPDATE [FMS_BankDeposit] "
                sSQLString = sSQLString & " SET "
                sSQLString = sSQLString & "  [DepositNo] = " & typConnection.dbcConnector.Str2SQL(.DepositNo)
                sSQLString = sSQLString & ", [BankAccountID] = " & .BankAccountID
                sSQLString = sSQLString & ", [WhenCreated] = " & typConnection.dbcConnector.Date2SQL(.WhenCreated)
                sSQLString = sSQLString & ", [UserID] = " & .UserID
                sSQLString = sSQLString & ", [ReceiptDate] = " & typConnection.dbcConnector.Date2SQL(.ReceiptDate)
                sSQLString = sSQLString & ", [PaymentTypeID] = " & .PaymentTypeID
                sSQLString = sSQLString & ", [WarehouseID] = " & .WarehouseID
                sSQLString = sSQLString & ", [IsReconciled] = " & CInt(.IsReconciled)
                sSQLString = sSQLString & " WHERE "
                sSQLString = sSQLString & " [ID] "
                sSQLString = sSQLString & " = "
                sSQLString = sSQLString & .ID
            End With
        Catch ex As Exception
            sSQLString = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLString
    End Function

    ''' <summary>
    ''' Deletes only the FMS_BankDeposit row whose ID matches. The SQL text is returned for the
    ''' caller to run.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_BankDeposit(ByVal typFMS_BankDeposit As cls_FMS_BankDeposit, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLString As String = ""

        Try
            sSQLString = " DELETE [FMS_BankDeposit] "
            sSQLString = sSQLString & " WHERE "
            sSQLString = sSQLString & " [ID] = " & typFMS_BankDeposit.ID
        Catch ex As Exception
            sSQLString = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLString
    End Function

    ''' <summary>
    ''' sCondition is appended right after the table name with no separator. It must begin with a
    ''' space, for example " WHERE ...". An empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_FMS_BankDeposit(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQLString As String = ""

        Try
            sSQLString = " SELECT "
            sSQLString = sSQLString & "  [ID] "
            sSQLString = sSQLString & ", [DepositNo] "
            sSQLString = sSQLString & ", [BankAccountID] "
            sSQLString = sSQLString & ", [WhenCreated] "
            sSQLString = sSQLString & ", [UserID] "
            sSQLString = sSQLString & ", [ReceiptDate] "
            sSQLString = sSQLString & ", [PaymentTypeID] "
            sSQLString = sSQLString & ", [WarehouseID] "
            sSQLString = sSQLString & ", [IsReconciled] "
            sSQLString = sSQLString & " FROM [FMS_BankDeposit] "
            sSQLString = sSQLString & sCondition
        Catch ex As Exception
            sSQLString = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLString
    End Function

    Public Shared Function GetFMS_BankDeposit(ByVal lFMS_BankDepositID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_BankDeposit
        Dim typFMS_BankDeposit As New cls_FMS_BankDeposit

        Try
            ' For ID 42 the clause is " WHERE [ID] = 42". If no row matches, the result is a blank
            ' object.
            typFMS_BankDeposit = GetFMS_BankDeposit(" WHERE [ID] = " & lFMS_BankDepositID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFMS_BankDeposit
    End Function

    Public Shared Function GetFMS_BankDeposit(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_BankDeposit
        Dim Result As New cls_FMS_BankDeposit

        Try
            Dim strSql As String = ""

            strSql = GetSQL_FMS_BankDeposit(typConnection, sSearchClause)
            ' Only row 0 is mapped, so if the clause matches several deposits the rest are
            ' ignored.
            Result = Populate_FMS_BankDeposit(typConnection.dbcConnector.GetDataSet(strSql), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Implements the lookup interface by handing the table name, and "DepositNo" for both column
    ''' arguments, to clsCommonFunctions.GetDetail. GetDetail fills lID, sCode and sDescription.
    ''' sSearch1 and sSearch2 are not used. An exception is reported and returns False.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try

            Return clsCommonFunctions.GetDetail(lID, sCode, sDescription, eSearch, "FMS_BankDeposit", "DepositNo", "DepositNo", False, "", chlHandler, "")
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

End Class
