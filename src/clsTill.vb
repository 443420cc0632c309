' Reads and writes rows of the Till table through the connector held in a clsConnectionVars, and
' resolves a till's ID, code and description for lookup screens through iGetDetails. The GetSQL_
' functions only build statement text: UpdateTill and InsertTill execute it, and GetTill runs the
' GetSQL_Till select and hands the result to Populate_Till to map the first row onto a cls_Till.
' Each function catches exceptions, reports them through the handler's Err_Handler and returns an
' empty string, an unpopulated object, False or, for IsExist_Till, True. The stored cash balance
' changes only through UpdateTillBalance, since the update statement leaves CashBalance alone.
Imports AdvancedTextBox
Imports CentralHandlerLibrary.Handler
Imports DBConnector.DBConnector
Imports DBConnector.DBResult
Imports DBConnector.TrueFalseErrorType
Imports DBConnector.YesNoType
Imports Microsoft.VisualBasic.MsgBoxStyle
Public Class clsTill
    Implements iGetDetails

    ''' <summary>
    ''' Maps row lRow, the first row by default, of the first table onto a new cls_Till by column
    ''' name. When the dataset is empty or the emptiness check itself fails, the caller gets the new
    ''' object back unpopulated.
    ''' </summary>
    Public Shared Function Populate_Till(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_Till
        Dim typTill As New cls_Till

        Try
            'Make sure there are records to allow population
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                typConnection.dbcConnector.GetErrorException(), Critical)
                    Exit Try
                ' Only the not-empty result fills the object; the True (empty) case has no branch,
                ' so the fresh object is returned as it is.
                Case DBConnector.TrueFalseErrorType.False
                    'Populate the object with values straight from the datatable
                    With dtsDataset.Tables(0).Rows(lRow)
                        typTill.ID = CType(.Item("ID"), Long)
                        typTill.Code = .Item("Code").ToString
                        typTill.Description = .Item("Description").ToString
                        typTill.BankAccountID = CType(.Item("BankAccountID"), Long)
                        typTill.PrinterID = CType(.Item("PrinterID"), Long)
                        typTill.CashDrawerID = CType(.Item("CashDrawerID"), Long)
                        typTill.CashBalance = CType(.Item("CashBalance"), Double)
                        typTill.CutPaperID = CType(.Item("CutPaperID"), Long)
                        typTill.UserID = CType(.Item("UserID"), Long)
                        ' Only the two date columns are checked for DBNull. A null in any other
                        ' column makes its cast throw, the Catch reports it, and the object comes
                        ' back filled only up to that column.
                        If Not IsDBNull(.Item("LastUpdated")) Then typTill.LastUpdated = CType(.Item("LastUpdated"), Date)
                        If Not IsDBNull(.Item("Created")) Then typTill.Created = CType(.Item("Created"), Date)
                        typTill.Active = CType(.Item("Active"), DBConnector.YesNoType)
                        typTill.WarehouseID = CLng(.Item("WarehouseID"))
                        typTill.PettyCashBankAccountID = CLng(.Item("PettyCashBankAccountID"))
                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Critical)
        End Try

        Return typTill

    End Function

    ''' <summary>
    ''' Returns True only when ExecSQL succeeds; on failure the connector's last error is passed to
    ''' the handler.
    ''' </summary>
    Public Shared Function UpdateTill(ByVal typTill As cls_Till, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccess As Boolean = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Update_Till(typTill, typConnection)

            'Execute the statement
            bSuccess = typConnection.dbcConnector.ExecSQL(sSQL)

            'Make sure the update worked
            If bSuccess = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                            typConnection.dbcConnector.GetErrorException(), Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Critical)
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Same flow as UpdateTill for the insert statement. The new row's ID is not read back, so a
    ''' caller that needs it must query again, for example by Code through GetTill.
    ''' </summary>
    Public Shared Function InsertTill(ByVal typTill As cls_Till, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccess As Boolean = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_Till(typTill, typConnection)

            'Execute the statement
            bSuccess = typConnection.dbcConnector.ExecSQL(sSQL)

            'Make sure the update worked
            If bSuccess = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                            typConnection.dbcConnector.GetErrorException(), Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Critical)
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Builds an INSERT covering every column except ID, which is not in the column list.
    ''' </summary>
    Public Shared Function GetSQL_Insert_Till(ByVal typTill As cls_Till, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typTill
                ' An empty Code is refused before any SQL is built: the handler is told and an
                ' empty string goes back to the caller.
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Code] cannot be empty.", Critical)
                    Return sSQL
                End If

                sSQL = " INSERT INTO [Till] "
                sSQL += " ( "
                sSQL += "  [Code] "
                sSQL += ", [Description] "
                sSQL += ", [BankAccountID] "
                sSQL += ", [PrinterID] "
                sSQL += ", [CashDrawerID] "
                sSQL += ", [CashBalance] "
                sSQL += ", [CutPaperID] "
                sSQL += ", [UserID] "
                sSQL += ", [LastUpdated] "
                sSQL += ", [Created] "
                sSQL += ", [Active] "
                sSQL += ", [WarehouseID] "
                sSQL += ", [PettyCashBankAccountID] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL += ", " & .BankAccountID
                sSQL += ", " & .PrinterID
                sSQL += ", " & .CashDrawerID
                ' Invariant culture keeps a dot as the decimal separator whatever the machine's
                ' locale, so 12.5 is written as 12.5 and not 12,5, which SQL would read as two
                ' separate values.
                sSQL += ", " & .CashBalance.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", " & .CutPaperID
                sSQL += ", " & .UserID
                ' LastUpdated takes the database server's clock via getdate() rather than a value
                ' from the object, while Created is written from the object.
                sSQL += ", " & "getdate() "
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.Created)
                sSQL += ", " & .Active
                sSQL += ", " & .WarehouseID
                sSQL += ", " & .PettyCashBankAccountID
                sSQL += " ) "
            End With

        Catch ex As Exception
            ' On an exception the returned text becomes a call to the LogCriticalError procedure
            ' named after this function, so a caller that executes the result runs that call
            ' instead of the insert.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE keyed on ID that rewrites every column except ID and CashBalance;
    ''' LastUpdated is reset to the server time on each call.
    ''' </summary>
    Public Shared Function GetSQL_Update_Till(ByVal typTill As cls_Till, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typTill
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Code] cannot be empty.", Critical)
                    Return sSQL
                End If

                sSQL = " UPDATE [Till] "
                sSQL += " SET "
                sSQL += "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL += ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL += ", [BankAccountID] = " & .BankAccountID
                sSQL += ", [PrinterID] = " & .PrinterID
                sSQL += ", [CashDrawerID] = " & .CashDrawerID
                sSQL += ", [CutPaperID] = " & .CutPaperID
                sSQL += ", [UserID] = " & .UserID
                sSQL += ", [LastUpdated] = " & "getdate() "
                sSQL += ", [Created] = " & typConnection.dbcConnector.Date2SQL(.Created)
                sSQL += ", [Active] = " & .Active
                sSQL += ", [WarehouseID] = " & .WarehouseID
                sSQL += ", [PettyCashBankAccountID] = " & .PettyCashBankAccountID

                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                ' The row is matched on ID alone, so a changed Code renames the till rather than
                ' selecting a different one.
                sSQL += CStr(.ID)
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a DELETE for the row with the object's ID; unlike insert and update it has no Code
    ''' check, and nothing here executes it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_Till(ByVal typTill As cls_Till, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [Till] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typTill.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Returns the SELECT for the columns Populate_Till reads by name. sCondition is appended
    ''' verbatim after FROM, so it must carry its own WHERE or ORDER BY keyword, and an empty
    ''' condition selects every till.
    ''' </summary>
    Public Shared Function GetSQL_Till(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [Code] "
            sSQL += ", [Description] "
            sSQL += ", [BankAccountID] "
            sSQL += ", [PrinterID] "
            sSQL += ", [CashDrawerID] "
            sSQL += ", [CashBalance] "
            sSQL += ", [CutPaperID] "
            sSQL += ", [UserID] "
            sSQL += ", [LastUpdated] "
            sSQL += ", [Created] "
            sSQL += ", [Active] "
            sSQL += ", [WarehouseID] "
            sSQL += ", [PettyCashBankAccountID] "
            sSQL += " FROM [Till] "
            sSQL += sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Looks a till up by ID by turning it into a WHERE clause for the string overload.
    ''' </summary>
    Public Shared Function GetTill(ByVal lTillID As Long, ByVal typConnection As clsConnectionVars) As cls_Till
        Dim typTill As New cls_Till

        Try
            typTill = GetTill(" WHERE [ID] = " & lTillID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Critical)
        End Try

        Return typTill
    End Function

    ''' <summary>
    ''' sSearchClause goes straight into the SQL text. When several rows match, Populate_Till reads
    ''' only the first; when none match the result is an unpopulated cls_Till.
    ''' </summary>
    Public Shared Function GetTill(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_Till
        Dim typTill As New cls_Till

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Till(typConnection, sSearchClause)
            typTill = Populate_Till(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Critical)
        End Try

        Return typTill
    End Function

    ''' <summary>
    ''' Reports whether another till already uses sCode. lExceptID leaves one row out, so when
    ''' editing a till its own ID is passed and its existing record does not count as a clash; the
    ''' default 0 excludes only a row whose ID is 0.
    ''' </summary>
    Public Shared Function IsExist_Till(ByVal sCode As String, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Try
            Dim sSQL As String = ""
            Dim sSearchClause As String = ""

            sSearchClause = " WHERE Code = " & typConnection.dbcConnector.Str2SQL(sCode)
            sSearchClause += " AND ID <> " & lExceptID
            sSQL = GetSQL_Till(typConnection, sSearchClause)

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), Critical)
                    ' A failed query and an exception both answer True, so on any error the code
                    ' is treated as taken.
                    Return True
                Case DBConnector.TrueFalseErrorType.False
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Critical)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Adds decAmount to the stored CashBalance inside the database, which computes the new value
    ''' from the current one. A negative amount lowers it: a balance of 100 with decAmount -25.50
    ''' becomes 74.50.
    ''' </summary>
    Public Shared Function UpdateTillBalance(ByVal lTillID As Long, ByVal decAmount As Decimal, ByVal bWithinTxn As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccess As Boolean = False

        Try
            Dim sSQL As String = ""

            'Update the till balanced based on total payments received for the Tender Type and TillID
            sSQL = " UPDATE [Till] "
            sSQL += " SET "
            sSQL += "  [CashBalance] = [CashBalance] + " & decAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
            sSQL += " WHERE [ID] = " & lTillID

            'Is this already within a transaction ?
            If bWithinTxn = False Then typConnection.dbcConnector.BeginTransaction()

            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bWithinTxn = False Then
                'Commit if everything OK
                If bSuccess = True Then bSuccess = typConnection.dbcConnector.CommitTransaction()

                'Didn't work. Undo everything
                If bSuccess = False Then
                    ' A failure of either the execution or the commit leads to rollback and an
                    ' error report, but only for a transaction this function began.
                    typConnection.dbcConnector.RollbackTransaction()

                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                    typConnection.dbcConnector.GetErrorException, Critical)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Critical)
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Resolves a till for iGetDetails by ID, Code or Description through the handler's
    ''' DatabaseObject and fills all three ByRef outputs from the single matching row.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long,
                               ByRef sCode As String,
                               ByRef sDescription As String,
                               ByVal sSearch1 As String,
                               ByVal sSearch2 As String,
                               ByVal eSearch As eSearchField,
                               chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""
            ' For code or description searches the query is wrapped in SELECT TOP 2, so an
            ' ambiguous match is detected without fetching every row.
            If eSearch <> eSearchField.ID Then sSQL += " SELECT TOP 2 * FROM ("
            sSQL += " SELECT "
            sSQL += "  [Till].[ID] "
            sSQL += ", [Till].[Code] "
            sSQL += ", [Till].[Description] "
            sSQL += " FROM [Till] "
            If eSearch = eSearchField.ID Then
                sSQL += " WHERE [Till].[ID] = " & lID
            Else
                sSQL += " ) As [Till] "
                sSQL += " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        sSQL += " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case eSearchField.Description
                        sSQL += " Description = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
            End If

            Dim dtsDataset As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException(), Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    ' Two rows mean the value is not unique, so nothing is filled and False is
                    ' returned; two tills with the same description cannot be resolved by
                    ' description. The ByRef values are written only on success.
                    If dtsDataset.Tables(0).Rows.Count > 1 Then Return False
                    sCode = dtsDataset.Tables(0).Rows(0)("Code")
                    sDescription = dtsDataset.Tables(0).Rows(0)("Description")
                    lID = dtsDataset.Tables(0).Rows(0)("ID")
                    Return True
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Critical)
        End Try

        Return False
    End Function
End Class
