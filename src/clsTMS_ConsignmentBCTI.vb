''' <summary>
''' Maps rows of the TMS_ConsignmentBCTI table to and from cls_TMS_ConsignmentBCTI objects using SQL
''' text built by string concatenation. The GetSQL_* functions build SELECT, INSERT, UPDATE and
''' DELETE statements. The Get* readers run the SELECT through the connector's GetDataSet and pass
''' the result to Populate_TMS_ConsignmentBCTIList, which turns it into objects. The Insert and
''' Update writers open a transaction on the shared typConnection.dbcConnector, execute one
''' statement and commit, rolling back if either step fails. Errors go to typConnection.chlHandler
''' instead of being thrown, so callers see failure only through return values: an empty list, a new
''' blank object, Nothing or False.
''' </summary>
Public Class clsTMS_ConsignmentBCTI

    ''' <summary>
    ''' Converts the first table of the dataset into objects, reading columns by the names produced
    ''' by GetSQL_TMS_ConsignmentBCTI, so the two must stay in step when a column is added or
    ''' renamed.
    ''' </summary>
    Public Shared Function Populate_TMS_ConsignmentBCTIList(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional iRow As Integer = 0) As List(Of cls_TMS_ConsignmentBCTI)
        Dim lstReturn As New List(Of cls_TMS_ConsignmentBCTI)
        Try
            ' DatasetIsEmpty has three outcomes. Error is reported through the handler, True (no
            ' rows) silently yields an empty list, and only False leads to reading rows.
            Dim eDataset As DBConnector.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If eDataset <> DBConnector.TrueFalseErrorType.Error Then
                If eDataset = DBConnector.TrueFalseErrorType.False Then
                    For Each drRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typTMS_ConsignmentBCTI As New cls_TMS_ConsignmentBCTI()

                        ' CLng and CDbl throw on DBNull, so these columns are treated as never
                        ' null. A null jumps to the Catch, and the rows added before it are still
                        ' returned.
                        typTMS_ConsignmentBCTI.ID = CLng(drRow.Item("ID"))
                        typTMS_ConsignmentBCTI.DebtorID = CLng(drRow.Item("DebtorID"))
                        ' ToString turns DBNull into an empty string, so null text columns arrive
                        ' as "" rather than failing.
                        typTMS_ConsignmentBCTI.BCTI_Reference = drRow.Item("BCTI_Reference").ToString
                        typTMS_ConsignmentBCTI.BCTI_ProposedAmt = CDbl(drRow.Item("BCTI_ProposedAmt"))
                        typTMS_ConsignmentBCTI.BCTI_PaymentAmt = CDbl(drRow.Item("BCTI_PaymentAmt"))
                        typTMS_ConsignmentBCTI.BCTI_InvoiceNo = drRow.Item("BCTI_InvoiceNo").ToString
                        ' The date columns may be null. When they are, the property is left as the
                        ' new object created it instead of being assigned.
                        If IsDBNull(drRow.Item("BCTI_InvoiceDate")) = False Then
                            typTMS_ConsignmentBCTI.BCTI_InvoiceDate = CDate(drRow.Item("BCTI_InvoiceDate"))
                        End If
                        If IsDBNull(drRow.Item("BCTI_FileDate")) = False Then
                            typTMS_ConsignmentBCTI.BCTI_FileDate = CDate(drRow.Item("BCTI_FileDate"))
                        End If
                        typTMS_ConsignmentBCTI.ConsignmentID = CLng(drRow.Item("ConsignmentID"))
                        typTMS_ConsignmentBCTI.ConsignCreditID = CLng(drRow.Item("ConsignCreditID"))
                        ' Reconciled is stored as an integer and cast to the YesNoType enum; the
                        ' insert and update statements write it back as the same integer.
                        typTMS_ConsignmentBCTI.Reconciled = CType(CInt(drRow.Item("Reconciled")), DBConnector.YesNoType)
                        lstReturn.Add(typTMS_ConsignmentBCTI)
                    Next
                End If
            Else
                ' The connector keeps the exception behind an Error result, and GetErrorException
                ' passes it on to the handler.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstReturn
    End Function

    ''' <summary>
    ''' Runs the statement from GetSQL_Update_TMS_ConsignmentBCTI in its own transaction. The result
    ''' is True only when both the execute and the commit succeed.
    ''' </summary>
    Public Shared Function UpdateTMS_ConsignmentBCTI(typTMS_ConsignmentBCTI As cls_TMS_ConsignmentBCTI, typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""

            'BEGIN Transaction
            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_TMS_ConsignmentBCTI(typTMS_ConsignmentBCTI, typConnection)                 'Update SQL
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)                      'Update Reference record 

            ' Commit is attempted only after a successful execute. A failed commit also falls into
            ' the rollback branch below, so every False path both rolls back and reports.
            If bReturn Then bReturn = typConnection.dbcConnector.CommitTransaction()
            If Not bReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical) 'CommitTransaction failed 
            End If
        Catch ex As Exception
            ' An exception can arrive after BeginTransaction has run, so the transaction is rolled
            ' back here as well as in the failure branch.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Changes only the Reconciled column of one row and leaves every other column untouched,
    ''' unlike the full update, which rewrites all of them from an object.
    ''' </summary>
    Public Shared Function UpdateTMS_ConsignmentBCTI_Reconcile(lTMS_ConsignmentBCTI_ID As Long, bReconciled As Boolean, typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            Dim eReconciled As DBConnector.YesNoType
            If bReconciled Then
                eReconciled = DBConnector.YesNoType.Yes
            Else
                eReconciled = DBConnector.YesNoType.No
            End If

            'BEGIN Transaction
            typConnection.dbcConnector.BeginTransaction()

            sSQL = " UPDATE [TMS_ConsignmentBCTI] "
            sSQL += " SET "
            ' Concatenating the enum writes its numeric value, which Populate reads back with
            ' CInt.
            sSQL += " [Reconciled] = " & eReconciled
            sSQL += " WHERE "
            sSQL += " [ID] "
            sSQL += " = " & lTMS_ConsignmentBCTI_ID

            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)                      'Update Reference record 

            If bReturn Then bReturn = typConnection.dbcConnector.CommitTransaction()
            If Not bReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)           'CommitTransaction failed 
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Same transaction pattern as the update method. After reporting a failed execute or commit,
    ''' it also clears the connector's stored exception so a later GetErrorException does not return
    ''' this one.
    ''' </summary>
    Public Shared Function InsertTMS_ConsignmentBCTI(typTMS_ConsignmentBCTI As cls_TMS_ConsignmentBCTI, typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""

            'BEGIN Transaction
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_TMS_ConsignmentBCTI(typTMS_ConsignmentBCTI, typConnection)                 'Insert SQL
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)                      'Insert record

            If bReturn Then bReturn = typConnection.dbcConnector.CommitTransaction()
            If Not bReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)           'CommitTransaction failed
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Builds the INSERT text without executing it. ID is not in the column list, so the object's
    ''' ID is never written. An empty BCTI_Reference is reported and yields an empty string instead
    ''' of a statement.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_ConsignmentBCTI(typTMS_ConsignmentBCTI As cls_TMS_ConsignmentBCTI, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typTMS_ConsignmentBCTI

                'Mandatory properties
                If .BCTI_Reference = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[BCTI_Reference] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                'SQL Statement
                sSQL = " INSERT INTO [TMS_ConsignmentBCTI] "
                sSQL += " ( "
                sSQL += "  [DebtorID] "
                sSQL += ", [BCTI_Reference] "
                sSQL += ", [BCTI_ProposedAmt] "
                sSQL += ", [BCTI_PaymentAmt] "
                sSQL += ", [BCTI_InvoiceNo] "
                sSQL += ", [BCTI_InvoiceDate] "
                sSQL += ", [BCTI_FileDate] "
                sSQL += ", [ConsignmentID] "
                sSQL += ", [ConsignCreditID] "
                sSQL += ", [Reconciled] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & .DebtorID
                ' Text values go through Str2SQL and dates through Date2SQL to get their SQL
                ' literal form. The numeric IDs and Reconciled are concatenated directly.
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.BCTI_Reference)
                ' Invariant culture keeps the decimal point a dot on every machine. For example,
                ' 12.5 becomes "12.5"; under a culture that prints "12,5", the comma would split
                ' it into two values and misalign the VALUES list.
                sSQL += ", " & .BCTI_ProposedAmt.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", " & .BCTI_PaymentAmt.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.BCTI_InvoiceNo)
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.BCTI_InvoiceDate)
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.BCTI_FileDate)
                sSQL += ", " & .ConsignmentID
                sSQL += ", " & .ConsignCreditID
                sSQL += ", " & .Reconciled
                sSQL += " ) "
            End With
        Catch ex As Exception
            ' On an exception the returned text is an EXEC of LogCriticalError with the method
            ' name. The calling writer then executes that call in place of the insert.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every column except ID, which selects the row. An object
    ''' whose ID matches no row changes nothing. An empty BCTI_Reference yields an empty string, as
    ''' in the insert builder.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_ConsignmentBCTI(typTMS_ConsignmentBCTI As cls_TMS_ConsignmentBCTI, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typTMS_ConsignmentBCTI

                'Mandatory properties
                If .BCTI_Reference = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[BCTI_Reference] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                'SQL Statement
                sSQL = " UPDATE [TMS_ConsignmentBCTI] "
                sSQL += " SET "
                sSQL += "  [DebtorID] = " & .DebtorID
                sSQL += ", [BCTI_Reference] = " & typConnection.dbcConnector.Str2SQL(.BCTI_Reference)
                ' Invariant formatting here has the same reason as in the insert: a comma decimal
                ' separator would break the SET list.
                sSQL += ", [BCTI_ProposedAmt] = " & .BCTI_ProposedAmt.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", [BCTI_PaymentAmt] = " & .BCTI_PaymentAmt.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", [BCTI_InvoiceNo] = " & typConnection.dbcConnector.Str2SQL(.BCTI_InvoiceNo)
                sSQL += ", [BCTI_InvoiceDate] = " & typConnection.dbcConnector.Date2SQL(.BCTI_InvoiceDate)
                sSQL += ", [BCTI_FileDate] = " & typConnection.dbcConnector.Date2SQL(.BCTI_FileDate)
                sSQL += ", [ConsignmentID] = " & .ConsignmentID
                sSQL += ", [ConsignCreditID] = " & .ConsignCreditID
                sSQL += ", [Reconciled] = " & .Reconciled
                sSQL += " WHERE "
                sSQL += " [ID] "
                ' ID is the only row selector, so an object read through Populate keeps pointing
                ' at its own row.
                sSQL += " = " & .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Only builds the DELETE text, keyed on ID alone; the caller must execute it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_ConsignmentBCTI(typTMS_ConsignmentBCTI As cls_TMS_ConsignmentBCTI, typConnection As clsConnectionVars) As String
        Dim sDeleteSQL As String = ""
        Try
            sDeleteSQL = " DELETE [TMS_ConsignmentBCTI] "
            sDeleteSQL += " WHERE "
            sDeleteSQL += " [ID] = " & typTMS_ConsignmentBCTI.ID
        Catch ex As Exception
            sDeleteSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sDeleteSQL
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after FROM, so it must begin with a space and a keyword, for
    ''' example " WHERE [ID] = 5". An empty condition selects the whole table.
    ''' </summary>
    Public Shared Function GetSQL_TMS_ConsignmentBCTI(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [DebtorID] "
            sSQL += ", [BCTI_Reference] "
            sSQL += ", [BCTI_ProposedAmt] "
            sSQL += ", [BCTI_PaymentAmt] "
            sSQL += ", [BCTI_InvoiceNo] "
            sSQL += ", [BCTI_InvoiceDate] "
            sSQL += ", [BCTI_FileDate] "
            sSQL += ", [ConsignmentID] "
            sSQL += ", [ConsignCreditID] "
            sSQL += ", [Reconciled] "
            sSQL += " FROM [TMS_ConsignmentBCTI] "
            sSQL += sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Delegates to the clause overload with " WHERE [ID] = n". The result is the matching record,
    ''' a new blank object when none matches, or Nothing if the overload caught an exception.
    ''' </summary>
    Public Shared Function GetTMS_ConsignmentBCTI(lTMS_ConsignmentBCTIID As Long, typConnection As clsConnectionVars) As cls_TMS_ConsignmentBCTI
        Dim typReturn As New cls_TMS_ConsignmentBCTI
        Try
            typReturn = GetTMS_ConsignmentBCTI(" WHERE [ID] = " & lTMS_ConsignmentBCTIID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Returns only the first row. The order is whatever the database returns unless the clause
    ''' adds an ORDER BY. A dataset error also gives a new blank object, because Populate returns an
    ''' empty list in that case.
    ''' </summary>
    Public Shared Function GetTMS_ConsignmentBCTI(sSearchClause As String, typConnection As clsConnectionVars) As cls_TMS_ConsignmentBCTI
        Dim lstItems As New List(Of cls_TMS_ConsignmentBCTI)
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_ConsignmentBCTI(typConnection, sSearchClause)
            lstItems = Populate_TMS_ConsignmentBCTIList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If lstItems.Count > 0 Then Return lstItems(0)
            ' Callers can tell "not found" from a failure only by comparing the result with
            ' Nothing.
            Return New cls_TMS_ConsignmentBCTI
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns every matching row; on any failure the list is empty, just as when nothing matches.
    ''' </summary>
    Public Shared Function GetTMS_ConsignmentBCTIList(sSearchClause As String, typConnection As clsConnectionVars) As List(Of cls_TMS_ConsignmentBCTI)
        Dim lstItems As New List(Of cls_TMS_ConsignmentBCTI)
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_ConsignmentBCTI(typConnection, sSearchClause)
            lstItems = Populate_TMS_ConsignmentBCTIList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstItems
    End Function

    ''' <summary>
    ''' Answers whether another row already uses the given BCTI_Reference. lExceptID excludes one
    ''' row: for example, when editing record 7, passing 7 stops the record from matching its own
    ''' reference. The default of 0 checks every row whose ID is not 0.
    ''' </summary>
    Public Shared Function IsExist_TMS_ConsignmentBCTI(sCode As String, typConnection As clsConnectionVars, Optional lExceptID As Long = 0) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_ConsignmentBCTI(typConnection, " WHERE [BCTI_Reference] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            Dim dtsInUse As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsInUse)
                Case DBConnector.TrueFalseErrorType.Error
                    ' A query error returns False, the same answer as "not in use", after
                    ' reporting it.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    ' False from DatasetIsEmpty means at least one row matched, so the reference
                    ' is taken.
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

End Class
