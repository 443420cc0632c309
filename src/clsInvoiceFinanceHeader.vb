''' <summary>
''' Reads, inserts and updates invoice finance header rows in the FMS_InvoiceFinance table by
''' building SQL text and running it through the connection's dbcConnector. The GetSQL_ builders
''' produce statement strings, and the Insert and Update wrappers execute them either on their own
''' or inside a transaction the caller has already opened. The overloads that take a line list open
''' the transaction themselves, write the header, write its lines through clsInvoiceFinanceLine,
''' then commit or roll back. Reads go from GetFMS_InvoiceFinance through the select builder and
''' GetDataSet into Populate_FMS_InvoiceFinance, which maps one row onto a
''' cls_FMS_InvoiceFinanceHeader. Failures are passed to typConnection.chlHandler.Err_Handler
''' instead of being thrown, so callers get a default object, False, or a LogCriticalError statement
''' back.
''' </summary>
Public Class clsInvoiceFinanceHeader

#Region "DAL Code"

#Region "Populate"

    ''' <summary>
    ''' Maps row lRow of the dataset's first table onto a new header object. An empty dataset
    ''' returns the object with its default values, and a connector error is reported. Non-date
    ''' columns are converted directly, so a NULL in any of them raises inside the Try; the Catch
    ''' reports it and the partly filled object is still returned. lRow goes through CInt, so it
    ''' must fit an Int32 and be an existing row index.
    ''' </summary>
    Public Shared Function Populate_FMS_InvoiceFinance(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_InvoiceFinanceHeader
        Dim typFMS_InvoiceFinance As New cls_FMS_InvoiceFinanceHeader
        Try
            Dim dbcErr As DBConnector.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            ' Comparisons evaluate left to right, so this reads as (dbcErr <> Error) = True. Only
            ' a False result, meaning the dataset has rows, leads to mapping. A True result,
            ' meaning empty, skips mapping without reporting anything.
            If dbcErr <> DBConnector.TrueFalseErrorType.Error = True Then
                If dbcErr = DBConnector.TrueFalseErrorType.False = True Then
                    Dim w_dttTable As DataTable = dtsDataset.Tables(0)
                    Dim dtrRow As DataRow = w_dttTable.Rows(CInt(lRow))
                    typFMS_InvoiceFinance.ID = CLng(dtrRow.Item("ID"))
                    typFMS_InvoiceFinance.StatusID = CLng(dtrRow.Item("StatusID"))
                    typFMS_InvoiceFinance.FolioNo = CStr(dtrRow.Item("FolioNo"))
                    typFMS_InvoiceFinance.Number = CStr(dtrRow.Item("Number"))
                    typFMS_InvoiceFinance.SentBy = CLng(dtrRow.Item("SentBy"))
                    ' The three date columns may hold NULL. In that case the property keeps
                    ' whatever default the object had.
                    If Not IsDBNull(dtrRow.Item("SentDate")) Then
                        typFMS_InvoiceFinance.SentDate = CDate(dtrRow.Item("SentDate"))
                    End If
                    typFMS_InvoiceFinance.CreatedBy = CLng(dtrRow.Item("CreatedBy"))
                    If Not IsDBNull(dtrRow.Item("CreatedDate")) Then
                        typFMS_InvoiceFinance.CreatedDate = CDate(dtrRow.Item("CreatedDate"))
                    End If
                    typFMS_InvoiceFinance.LastUpdatedBy = CLng(dtrRow.Item("LastUpdatedBy"))
                    If Not IsDBNull(dtrRow.Item("LastUpdatedDate")) Then
                        typFMS_InvoiceFinance.LastUpdatedDate = CDate(dtrRow.Item("LastUpdatedDate"))
                    End If
                    dtrRow = Nothing
                    w_dttTable = Nothing
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch w_exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, w_exError, MsgBoxStyle.Critical)
        End Try
        Return typFMS_InvoiceFinance
    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Runs the update statement for one header. With bWithinTxn True it goes through
    ''' ExecTransaction so it joins the transaction the caller began, as the list overload below
    ''' does. Otherwise it runs on its own through ExecSQL. On a False result the connector's stored
    ''' error is reported and False is returned.
    ''' </summary>
    Public Shared Function UpdateFMS_InvoiceFinance(ByVal typFMS_InvoiceFinance As cls_FMS_InvoiceFinanceHeader, _
                                        ByVal bCommit As Boolean, _
                                        ByVal typConnection As clsConnectionVars, _
                                        Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Dim bReturnValue As Boolean = False
        Try
            Dim w_sSQL As String = ""
            ' If the builder fails, it returns an EXEC LogCriticalError statement. That statement
            ' is what gets executed here, so bReturnValue then reflects the logging call and not
            ' an update.
            w_sSQL = GetSQL_Update_FMS_InvoiceFinance(typFMS_InvoiceFinance, bCommit, typConnection)
            If Not bWithinTxn Then
                bReturnValue = typConnection.dbcConnector.ExecSQL(w_sSQL)
            Else
                bReturnValue = typConnection.dbcConnector.ExecTransaction(w_sSQL)
            End If
            If Not bReturnValue Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch w_exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, w_exError, MsgBoxStyle.Critical)
        End Try
        Return bReturnValue
    End Function

    ''' <summary>
    ''' Updates the header and replaces its lines in one transaction. It commits only if the header
    ''' update and every line insert succeeded. The results of the line deletes do not affect the commit.
    ''' </summary>
    Public Shared Function UpdateFMS_InvoiceFinance(ByVal typFMS_InvoiceFinance As cls_FMS_InvoiceFinanceHeader, _
                                        ByVal bCommit As Boolean, _
                                        ByVal lstFMS_InvoiceFinanceLines As List(Of cls_FMS_InvoiceFinanceLine), _
                                        ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturnValue As Boolean = False
        Try
            ' When no transaction can be started, False is returned without calling the error
            ' handler.
            If Not typConnection.dbcConnector.BeginTransaction Then
                Return False
            End If
            bReturnValue = UpdateFMS_InvoiceFinance(typFMS_InvoiceFinance, bCommit, typConnection, True)
            ' Each line is stamped with the existing header ID and its delete statement is run
            ' first. It is then reinserted only when InvoiceHeaderID is above zero. For example,
            ' lines with InvoiceHeaderID 5 and 0 are both deleted, but only the first is written
            ' back. A failed insert marks the whole call as failed, yet the loop still continues.
            For Each lineItem As cls_FMS_InvoiceFinanceLine In lstFMS_InvoiceFinanceLines
                lineItem.HeaderID = typFMS_InvoiceFinance.ID
                Dim delqry As String = clsInvoiceFinanceLine.GetSQL_Delete_FMS_InvoiceFinanceLine(lineItem, typConnection)
                typConnection.dbcConnector.ExecTransaction(delqry)
                If lineItem.InvoiceHeaderID > 0 Then
                    If Not clsInvoiceFinanceLine.InsertFMS_InvoiceFinanceLine(lineItem, typConnection, True) Then bReturnValue = False
                End If

            Next

            ' Commit only when the header update and every line insert succeeded. A failed commit also falls through to
            ' the rollback below.
            If bReturnValue Then
                bReturnValue = typConnection.dbcConnector.CommitTransaction
            End If
            ' After any failure, including a failed commit, the transaction is rolled back. The
            ' connector's stored error, if any, is reported once and then cleared, so it does not
            ' surface again on a later call.
            If Not bReturnValue Then
                typConnection.dbcConnector.RollbackTransaction()
                If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()
                End If
            End If
        Catch w_exError As Exception
            ' An exception anywhere after BeginTransaction rolls the transaction back and returns
            ' False.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, w_exError, MsgBoxStyle.Critical)
            bReturnValue = False
        End Try
        Return bReturnValue
    End Function

#End Region


#Region "Insert"

    ''' <summary>
    ''' Runs the insert statement for one header, directly or inside the caller's transaction
    ''' depending on bWithinTxn. bCommit is passed to the builder, where it picks which number
    ''' series the new row draws from.
    ''' </summary>
    Public Shared Function InsertFMS_InvoiceFinance(ByVal typFMS_InvoiceFinance As cls_FMS_InvoiceFinanceHeader, _
                                        ByVal bCommit As Boolean, _
                                        ByVal typConnection As clsConnectionVars, _
                                        Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Dim bReturnValue As Boolean = False
        Try
            Dim w_sSQL As String = ""
            w_sSQL = GetSQL_Insert_FMS_InvoiceFinance(typFMS_InvoiceFinance, bCommit, typConnection)
            If Not bWithinTxn Then
                bReturnValue = typConnection.dbcConnector.ExecSQL(w_sSQL)
            Else
                bReturnValue = typConnection.dbcConnector.ExecTransaction(w_sSQL)
            End If
            If Not bReturnValue Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch w_exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, w_exError, MsgBoxStyle.Critical)
        End Try
        Return bReturnValue
    End Function

    ''' <summary>
    ''' Inserts a header and all its lines in one transaction. The commit happens only if the header
    ''' insert and every line insert return True; otherwise everything is rolled back. An empty line
    ''' list commits the header alone.
    ''' </summary>
    Public Shared Function InsertFMS_InvoiceFinance(ByVal typFMS_InvoiceFinance As cls_FMS_InvoiceFinanceHeader, _
                                        ByVal bCommit As Boolean, _
                                        ByVal lstFMS_InvoiceFinanceLines As List(Of cls_FMS_InvoiceFinanceLine), _
                                        ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturnValue As Boolean = False
        Try
            If Not typConnection.dbcConnector.BeginTransaction Then
                Return False
            End If
            bReturnValue = InsertFMS_InvoiceFinance(typFMS_InvoiceFinance, bCommit, typConnection, True)
            ' This is read straight after the header insert and before any line insert, on the
            ' same connection and transaction, so the value taken comes from the header statement.
            ' If the header insert failed, the lines are still attempted, but bReturnValue is
            ' already False and the transaction ends in rollback.
            Dim lNewID As Long = typConnection.dbcConnector.Identity()
            For Each lineItem As cls_FMS_InvoiceFinanceLine In lstFMS_InvoiceFinanceLines
                lineItem.HeaderID = lNewID
                If Not clsInvoiceFinanceLine.InsertFMS_InvoiceFinanceLine(lineItem, typConnection, True) Then bReturnValue = False
            Next

            If bReturnValue Then
                bReturnValue = typConnection.dbcConnector.CommitTransaction
            End If
            If Not bReturnValue Then
                typConnection.dbcConnector.RollbackTransaction()
                If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()
                End If
            End If
        Catch w_exError As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, w_exError, MsgBoxStyle.Critical)
            bReturnValue = False
        End Try
        Return bReturnValue
    End Function

#End Region

#Region "SQL"

#Region "Insert"

    ''' <summary>
    ''' Builds a batch that declares two T-SQL variables and fills them from bCommit. It then
    ''' inserts the row using those variables for FolioNo and Number, so the object's own FolioNo
    ''' and Number are not used. CreatedDate comes from the server clock. LastUpdatedBy is set to 0
    ''' and LastUpdatedDate to NULL, whatever the object holds. StatusID, SentBy and CreatedBy are
    ''' concatenated as numbers.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_InvoiceFinance(ByVal typFMS_InvoiceFinance As cls_FMS_InvoiceFinanceHeader, _
                                                  ByVal bCommit As Boolean, _
                                                  ByVal typConnection As clsConnectionVars) As String
        Dim w_sSQL As String = ""
        Try
            With typFMS_InvoiceFinance
                w_sSQL += " DECLARE  @Number  AS NVARCHAR(50) "
                w_sSQL += " DECLARE  @FolioNo  AS NVARCHAR(50) "

                ' Example: with bCommit True, FolioNo becomes '' and Number is drawn from the
                ' INVOICE_FINANCE series. With bCommit False, FolioNo is drawn from
                ' PRE_INVOICE_FINANCE and Number becomes ''.
                If bCommit Then
                    w_sSQL += " SET  @FolioNo  = '' " & vbNewLine
                    ' GenerateNumber's text is wrapped in parentheses and assigned inside the
                    ' batch. It must therefore be a SQL expression or scalar subquery that the
                    ' server evaluates when the batch runs.
                    w_sSQL += " SET  @Number  = (" & clsCommonFunctions.GenerateNumber("INVOICE_FINANCE", typConnection, "", "", False, "", 0, False) & ") " & vbNewLine

                Else
                    w_sSQL += " SET  @FolioNo  = (" & clsCommonFunctions.GenerateNumber("PRE_INVOICE_FINANCE", typConnection, "", "", False, "", 0, False) & ") " & vbNewLine
                    w_sSQL += " SET  @Number  = '' " & vbNewLine
                End If
                w_sSQL += " INSERT INTO [FMS_InvoiceFinance] "
                w_sSQL += " ( "
                w_sSQL += "  [StatusID] "
                w_sSQL += ", [FolioNo] "
                w_sSQL += ", [Number] "
                w_sSQL += ", [SentBy] "
                w_sSQL += ", [SentDate] "
                w_sSQL += ", [CreatedBy] "
                w_sSQL += ", [CreatedDate] "
                w_sSQL += ", [LastUpdatedBy] "
                w_sSQL += ", [LastUpdatedDate] "
                w_sSQL += " ) "
                w_sSQL += " VALUES "
                w_sSQL += " ( "
                w_sSQL += "  " & .StatusID
                w_sSQL += ",  @FolioNo "
                w_sSQL += ",  @Number "
                w_sSQL += ", " & .SentBy
                ' SentDate is formatted by the connector's Date2SQL. How an unset date is rendered
                ' is decided there.
                w_sSQL += ", " & typConnection.dbcConnector.Date2SQL(.SentDate)
                w_sSQL += ", " & .CreatedBy
                w_sSQL += ", getdate() "
                w_sSQL += ", 0 "
                w_sSQL += ", NULL "
                w_sSQL += " ) "

            End With
        Catch w_exError As Exception
            ' On failure the builder returns a LogCriticalError call naming this method. The
            ' wrapper that runs the text therefore logs the failure in the database instead of
            ' inserting.
            w_sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, w_exError, MsgBoxStyle.Critical)
        End Try
        Return w_sSQL
    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Builds an UPDATE for the row whose ID equals the object's ID. CreatedBy and CreatedDate are
    ''' never touched, and LastUpdatedDate comes from the server clock. An ID that matches no row
    ''' produces a statement that changes nothing.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_InvoiceFinance(ByVal typFMS_InvoiceFinance As cls_FMS_InvoiceFinanceHeader, _
                                                  ByVal bCommit As Boolean, _
                                                  ByVal typConnection As clsConnectionVars) As String
        Dim w_sSQL As String = ""
        Try

            With typFMS_InvoiceFinance
                w_sSQL = " UPDATE [FMS_InvoiceFinance] "
                w_sSQL += " SET "

                ' Committing blanks FolioNo and draws a new Number from INVOICE_FINANCE every time
                ' this runs. A draft updated with bCommit True therefore loses its folio number
                ' and gains an invoice number. Without commit, the object's FolioNo and Number are
                ' written back through Str2SQL.
                If bCommit Then
                    w_sSQL += "  [FolioNo] = '' "
                    w_sSQL += ", [Number] = (" & clsCommonFunctions.GenerateNumber("INVOICE_FINANCE", typConnection, "", "", False, "", 0, False) & ") " & vbNewLine
                Else
                    w_sSQL += "  [FolioNo] = " & typConnection.dbcConnector.Str2SQL(.FolioNo)
                    w_sSQL += ", [Number] = " & typConnection.dbcConnector.Str2SQL(.Number)

                End If
                w_sSQL += ", [StatusID] = " & .StatusID
                w_sSQL += ", [SentBy] = " & .SentBy
                w_sSQL += ", [SentDate] = " & typConnection.dbcConnector.Date2SQL(.SentDate)
                w_sSQL += ", [LastUpdatedBy] = " & .LastUpdatedBy
                w_sSQL += ", [LastUpdatedDate] = getdate() "
                w_sSQL += " WHERE "
                w_sSQL += " [ID] "
                w_sSQL += " = "
                w_sSQL &= .ID
            End With
        Catch w_exError As Exception
            w_sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, w_exError, MsgBoxStyle.Critical)
        End Try
        Return w_sSQL
    End Function

#End Region

#Region "Delete"

    ''' <summary>
    ''' Builds a DELETE for the single row whose ID equals the object's ID. It only returns the
    ''' text; the caller decides where and how it runs.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_InvoiceFinance(ByVal typFMS_InvoiceFinance As cls_FMS_InvoiceFinanceHeader, _
                                                ByVal typConnection As clsConnectionVars) As String
        Dim w_sSQL As String = ""
        Try
            w_sSQL = " DELETE [FMS_InvoiceFinance] "
            w_sSQL += " WHERE "
            w_sSQL += " [ID] = " & typFMS_InvoiceFinance.ID
        Catch w_exError As Exception
            w_sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, w_exError, MsgBoxStyle.Critical)
        End Try
        Return w_sSQL
    End Function

#End Region

#Region "Select"

    ''' <summary>
    ''' Builds the SELECT with the same columns Populate_FMS_InvoiceFinance reads. sCondition is
    ''' appended verbatim after the table name, so it needs its own leading space and keyword, such
    ''' as " WHERE ...". An empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_FMS_InvoiceFinance(ByVal typConnection As clsConnectionVars, _
                                       Optional ByVal sCondition As String = "") As String
        Dim w_sSQL As String = ""
        Try

            w_sSQL = " SELECT "
            w_sSQL += "  [ID] "
            w_sSQL += ", [StatusID] "
            w_sSQL += ", [FolioNo] "
            w_sSQL += ", [Number] "
            w_sSQL += ", [SentBy] "
            w_sSQL += ", [SentDate] "
            w_sSQL += ", [CreatedBy] "
            w_sSQL += ", [CreatedDate] "
            w_sSQL += ", [LastUpdatedBy] "
            w_sSQL += ", [LastUpdatedDate] "
            w_sSQL += " FROM [FMS_InvoiceFinance] "
            w_sSQL += sCondition
        Catch w_exError As Exception
            w_sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, w_exError, MsgBoxStyle.Critical)
        End Try
        Return w_sSQL
    End Function

    ''' <summary>
    ''' Wraps the ID into a " WHERE [ID] = n" clause and delegates to the string overload. For
    ''' example, ID 42 becomes " WHERE [ID] = 42".
    ''' </summary>
    Public Shared Function GetFMS_InvoiceFinance(ByVal lFMS_InvoiceFinanceID As Long, _
                                    ByVal typConnection As clsConnectionVars) As cls_FMS_InvoiceFinanceHeader
        Dim w_typFMS_InvoiceFinance As New cls_FMS_InvoiceFinanceHeader
        Try
            w_typFMS_InvoiceFinance = GetFMS_InvoiceFinance(" WHERE [ID] = " & lFMS_InvoiceFinanceID, typConnection)
        Catch w_exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, w_exError, MsgBoxStyle.Critical)
        End Try
        Return w_typFMS_InvoiceFinance
    End Function

    ''' <summary>
    ''' Runs the select and maps row 0 only. If several rows match, the first one the server returns
    ''' is used. If none match, Populate returns an object with default values.
    ''' </summary>
    Public Shared Function GetFMS_InvoiceFinance(ByVal sSearchClause As String, _
                                        ByVal typConnection As clsConnectionVars) As cls_FMS_InvoiceFinanceHeader
        Dim w_typFMS_InvoiceFinance As New cls_FMS_InvoiceFinanceHeader
        Try
            Dim w_sSQL As String = ""
            w_sSQL = GetSQL_FMS_InvoiceFinance(typConnection, sSearchClause)
            w_typFMS_InvoiceFinance = Populate_FMS_InvoiceFinance(typConnection.dbcConnector.GetDataSet(w_sSQL), typConnection, 0)
        Catch w_exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, w_exError, MsgBoxStyle.Critical)
        End Try
        Return w_typFMS_InvoiceFinance
    End Function

#End Region

#End Region

#End Region


End Class
