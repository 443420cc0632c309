' Builds, runs and reads SQL for debtor transactions in FMS_DebtorTransaction, and for a debtor's
' ageing, month-to-date movements and opening balance. Each method takes a clsConnectionVars and
' uses its dbcConnector to run SQL and its chlHandler to report failures, then returns a fallback
' value (a blank item, empty text, "-1", zero, False or an EXEC LogCriticalError statement)
' instead of throwing. The GetSQL_ methods only build text, so callers can join several statements
' into one batch before running it. GetSQL_UpdateForwardTransactions chains
' Populate_DebtorTransaction and GetSQL_Update_DebtorTransaction to restate running balances. The
' column names in GetSQL_DebtorTransaction, Populate_DebtorTransaction and the insert and update
' builders must change together.
Imports System.Windows.Forms
Imports CentralHandlerLibrary
Imports DBConnector
Imports strReflection = System.Reflection.MethodBase

''' <summary>
''' The class has only Shared members, so callers use it without an instance. Every method reports
''' failures through typConnection.chlHandler.Err_Handler with MsgBoxStyle.Critical.
''' </summary>
Public Class clsDebtorTransaction

    ''' <summary>
    ''' Copies row lRow of the first table into a new cls_DebtorTransaction, reading each column by
    ''' name. Any query that returns these column names can feed it, including SELECT TOP 1 *. An
    ''' empty dataset or an error from DatasetIsEmpty yields the blank item created below. When the
    ''' set has rows, lRow must be a valid index; otherwise the exception is reported and the blank
    ''' item is returned.
    ''' </summary>
    Public Shared Function Populate_DebtorTransaction(ByVal dtsDataset As DataSet, _
                                                    ByVal typConnection As clsConnectionVars, _
                                                    Optional ByVal lRow As Long = 0) As cls_DebtorTransaction
        Dim typItem As New cls_DebtorTransaction

        Try
            ' DatasetIsEmpty returns a three-way TrueFalseErrorType. The True case (no rows) has
            ' no branch, so it falls through and the blank item is returned.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(strReflection.GetCurrentMethod.Name, _
                                        typConnection.dbcConnector.GetErrorException, _
                                        MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' If the dataset isn't empty...
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' Columns without an IsDBNull guard are assigned directly. A NULL in any
                        ' of them throws, the Catch reports it, and the item comes back with only
                        ' the fields set before that column.
                        typItem.ID = .Item("ID")
                        typItem.TransactionTypeID = .Item("TransactionTypeID")
                        typItem.DocumentTypeID = .Item("DocumentTypeID")
                        typItem.DocumentReferenceID = .Item("DocumentReferenceID")
                        typItem.DebtorID = .Item("DebtorID")


                        ' Only the four date columns are checked for NULL. When one is empty, the
                        ' item keeps its own default date for that field.
                        If IsDBNull(.Item("OriginalDate")) = False Then typItem.OriginalDate = .Item("OriginalDate")
                        If IsDBNull(.Item("RecordDate")) = False Then typItem.RecordDate = .Item("RecordDate")
                        If IsDBNull(.Item("TransactionDate")) = False Then typItem.TransactionDate = .Item("TransactionDate")

                        typItem.TransactionAmount = .Item("TransactionAmount")

                        If IsDBNull(.Item("DueDate")) = False Then typItem.DueDate = .Item("DueDate")

                        typItem.GLPeriodID = .Item("GLPeriodID")
                        typItem.OriginalAmount = .Item("OriginalAmount")
                        typItem.OpeningBalanceAmount = .Item("OpeningBalanceAmount")
                        typItem.ClosingBalanceAmount = .Item("ClosingBalanceAmount")
                        typItem.PaymentTypeID = .Item("PaymentTypeID")

                        typItem.PaymentReferenceID = .Item("PaymentReferenceID")


                        typItem.GLPeriodID_FullyPaid_Allocated = .Item("GLPeriodID_FullyPaid_Allocated")
                        ' ToString lets a NULL Notes column pass as text instead of throwing like
                        ' the other unguarded columns.
                        typItem.Notes = .Item("Notes").ToString

                        typItem.AutoAllocation = .Item("AutoAllocation")
                        typItem.HideOnStatement = .Item("HideOnStatement")
                        typItem.ShownOnStatement = .Item("ShownOnStatement")
                        typItem.IsReversed = .Item("IsReversed")
                        typItem.CurrencyID = .Item("CurrencyID")


                    End With
            End Select
        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(strReflection.GetCurrentMethod.Name, _
                                   ex, _
                                   MsgBoxStyle.Critical)
        End Try

        Populate_DebtorTransaction = typItem

    End Function
    ''' <summary>
    ''' Builds the insert through GetSQL_Insert_DebtorTransaction with no reference-ID overrides and
    ''' runs it as a statement on its own. Returns True only when ExecSQL reports success.
    ''' </summary>
    Public Shared Function InsertDebtorTransaction(ByVal typDebtorTransaction As cls_DebtorTransaction, _
                                                    ByVal typConnection As clsConnectionVars) As Boolean
        Dim bInserted As Boolean = False
        Dim sSQL As String = ""

        Try
            sSQL = ""
            sSQL = GetSQL_Insert_DebtorTransaction(typDebtorTransaction, typConnection)

            ' A False from ExecSQL is reported using the connector's stored exception, since
            ' nothing is thrown in that case.
            If typConnection.dbcConnector.ExecSQL(sSQL) = True Then
                bInserted = True
            Else
                typConnection.chlHandler.Err_Handler(strReflection.GetCurrentMethod.Name, _
                                    typConnection.dbcConnector.GetErrorException, _
                                    MsgBoxStyle.Critical)
            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(strReflection.GetCurrentMethod.Name, _
                                   ex, _
                                   MsgBoxStyle.Critical)

        End Try

        InsertDebtorTransaction = bInserted

    End Function
    ''' <summary>
    ''' Returns an INSERT statement as text without running it, so it can be joined with other
    ''' statements into one batch. When sSQL_DocRefID or sSQL_PaymentRefID is non-empty, it is
    ''' placed verbatim in the VALUES list instead of the item's DocumentReferenceID or
    ''' PaymentReferenceID. This lets a caller supply an SQL expression where no number is known
    ''' yet.
    ''' </summary>
    Public Shared Function GetSQL_Insert_DebtorTransaction(ByVal typDebtorTransaction As cls_DebtorTransaction, _
                                                    ByVal typConnection As clsConnectionVars, _
                                                    Optional ByVal sSQL_PaymentRefID As String = "", _
                                                    Optional ByVal sSQL_DocRefID As String = "") As String
        Dim sSQL As String = ""
        Dim typItem As cls_DebtorTransaction

        Try
            typItem = typDebtorTransaction

            ' ID is not in the column list, so the database supplies it. The column order here
            ' must match the value order built below, one for one.
            sSQL = " INSERT INTO [FMS_DebtorTransaction] "
            sSQL += " ( "
            sSQL += "  [TransactionTypeID] "
            sSQL += ", [DocumentTypeID] "
            sSQL += ", [DocumentReferenceID] "
            sSQL += ", [DebtorID] "
            sSQL += ", [OriginalDate] "
            sSQL += ", [RecordDate] "
            sSQL += ", [TransactionDate] "
            sSQL += ", [TransactionAmount] "
            sSQL += ", [DueDate] "
            sSQL += ", [GLPeriodID] "
            sSQL += ", [OriginalAmount] "
            sSQL += ", [OpeningBalanceAmount] "
            sSQL += ", [ClosingBalanceAmount] "
            sSQL += ", [PaymentTypeID] "
            sSQL += ", [PaymentReferenceID] "
            sSQL += ", [GLPeriodID_FullyPaid_Allocated] "
            sSQL += ", [Notes] "
            sSQL += ", [AutoAllocation] "
            sSQL += ", [HideOnStatement] "
            sSQL += ", [ShownOnStatement] "
            sSQL += ", [IsReversed] "
            sSQL += ", [CurrencyID] "
            sSQL += " ) "
            sSQL += " VALUES "
            sSQL += " ( "
            ' Numbers are appended bare through VB's implicit string conversion. Only Notes goes
            ' through Str2SQL and only the dates go through Date2SQL.
            sSQL += "  " & typItem.TransactionTypeID
            sSQL += ", " & typItem.DocumentTypeID
            If sSQL_DocRefID = "" Then
                sSQL += ", " & typItem.DocumentReferenceID
            Else
                sSQL += ", " & sSQL_DocRefID
            End If
            sSQL += ", " & typItem.DebtorID
            sSQL += ", " & typConnection.dbcConnector.Date2SQL(typItem.OriginalDate)
            ' On insert, RecordDate is cut to midnight with .Date. GetSQL_Update_DebtorTransaction
            ' writes the full RecordDate, time included.
            sSQL += ", " & typConnection.dbcConnector.Date2SQL(typItem.RecordDate.Date)
            ' TransactionDate takes the database server's current time from getdate(). The item's
            ' own TransactionDate is not used on insert.
            sSQL += ", getdate() "
            sSQL += ", " & typItem.TransactionAmount
            sSQL += ", " & typConnection.dbcConnector.Date2SQL(typItem.DueDate)
            sSQL += ", " & typItem.GLPeriodID

            sSQL += ", " & typItem.OriginalAmount
            sSQL += ", " & typItem.OpeningBalanceAmount
            sSQL += ", " & typItem.ClosingBalanceAmount
            sSQL += ", " & typItem.PaymentTypeID
            If sSQL_PaymentRefID = "" Then
                sSQL += ", " & typItem.PaymentReferenceID
            Else
                sSQL += ", " & sSQL_PaymentRefID
            End If


            sSQL += ", " & typItem.GLPeriodID_FullyPaid_Allocated
            sSQL += ", " & typConnection.dbcConnector.Str2SQL(typItem.Notes)
            sSQL += ", " & CStr(typItem.AutoAllocation)
            sSQL += ", " & CStr(typItem.HideOnStatement)
            sSQL += ", " & CStr(typItem.ShownOnStatement)
            sSQL += ", " & CStr(typItem.IsReversed)
            sSQL += ", " & typItem.CurrencyID


            sSQL += " ) "
            ' Clears only the local reference; the caller's object is not affected.
            typItem = Nothing


        Catch ex As Exception
            ' On failure, the returned text becomes a call to LogCriticalError with this method's
            ' name. A caller that executes the result runs that procedure instead of a half-built
            ' statement.
            sSQL = "EXEC LogCriticalError '" & strReflection.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(strReflection.GetCurrentMethod.Name, _
                                ex, _
                                MsgBoxStyle.Critical)
        End Try
        GetSQL_Insert_DebtorTransaction = sSQL
    End Function
    ''' <summary>
    ''' Builds an UPDATE of every column except ID for the row whose ID equals typItem.ID. Unlike
    ''' the insert, it writes the item's own TransactionDate and its full RecordDate.
    ''' GetSQL_UpdateForwardTransactions calls this once per later row and joins the results.
    ''' </summary>
    Public Shared Function GetSQL_Update_DebtorTransaction(ByVal typDebtorTransaction As cls_DebtorTransaction, _
                                                        ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Dim typItem As cls_DebtorTransaction

        Try
            typItem = typDebtorTransaction

            sSQL = " UPDATE [FMS_DebtorTransaction] "
            sSQL += " SET "
            sSQL += "  [TransactionTypeID] = " & typItem.TransactionTypeID
            sSQL += ", [DocumentTypeID] = " & typItem.DocumentTypeID
            sSQL += ", [DocumentReferenceID] = " & typItem.DocumentReferenceID
            sSQL += ", [DebtorID] = " & typItem.DebtorID
            sSQL += ", [OriginalDate] = " & typConnection.dbcConnector.Date2SQL(typItem.OriginalDate)
            sSQL += ", [RecordDate] = " & typConnection.dbcConnector.Date2SQL(typItem.RecordDate)
            sSQL += ", [TransactionDate] = " & typConnection.dbcConnector.Date2SQL(typItem.TransactionDate)
            sSQL += ", [TransactionAmount] = " & typItem.TransactionAmount
            sSQL += ", [DueDate] = " & typConnection.dbcConnector.Date2SQL(typItem.DueDate)
            sSQL += ", [GLPeriodID] = " & typItem.GLPeriodID
            sSQL += ", [OriginalAmount] = " & typItem.OriginalAmount
            sSQL += ", [OpeningBalanceAmount] = " & typItem.OpeningBalanceAmount
            sSQL += ", [ClosingBalanceAmount] = " & typItem.ClosingBalanceAmount
            sSQL += ", [PaymentTypeID] = " & typItem.PaymentTypeID
            sSQL += ", [PaymentReferenceID] = " & typItem.PaymentReferenceID

            sSQL += ", [GLPeriodID_FullyPaid_Allocated] = " & typItem.GLPeriodID_FullyPaid_Allocated
            sSQL += ", [Notes] = " & typConnection.dbcConnector.Str2SQL(typItem.Notes)
            sSQL += ", [AutoAllocation] = " & CStr(typItem.AutoAllocation)
            sSQL += ", [HideOnStatement] = " & CStr(typItem.HideOnStatement)
            sSQL += ", [ShownOnStatement] = " & CStr(typItem.ShownOnStatement)
            sSQL += ", [IsReversed] = " & CStr(typItem.IsReversed)
            sSQL += ", [CurrencyID] = " & typItem.CurrencyID


            sSQL += " WHERE "
            sSQL += " [ID] "
            sSQL += " = "
            sSQL += CStr(typItem.ID)
            typItem = Nothing

        Catch ex As Exception
            ' Same fallback as the insert builder: callers that execute the text run
            ' LogCriticalError instead of a partial UPDATE.
            sSQL = "EXEC LogCriticalError '" & strReflection.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(strReflection.GetCurrentMethod.Name, _
                                ex, _
                                MsgBoxStyle.Critical)
        End Try
        GetSQL_Update_DebtorTransaction = sSQL
    End Function

    ''' <summary>
    ''' Builds a T-SQL block that records when a document, identified by DocumentTypeID and
    ''' DocumentReferenceID, became fully paid. If the TransactionAmount values of its rows sum to
    ''' zero, every row gets GLPeriodID_FullyPaid_Allocated set to the highest GLPeriodID among
    ''' those rows. Otherwise every row gets -1, then the latest row by RecordDate and ID gets 0.
    ''' Example: an invoice of 100 in period 5 and a receipt of -100 in period 7 sum to 0, so both
    ''' rows get 7.
    ''' </summary>
    Public Shared Function GetSQL_UpdateDebtorTxn_GLPeriodID_FullyPaid(ByVal lDocumentTypeID As Long, _
                                                                       ByVal lDocumentReferenceID As Long, _
                                                                       ByVal bDeclareVariables As Boolean, _
                                                                       ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try


            Dim sTmpConditionSQL As String = ""

            ' One document condition is reused for the SUM, the MAX subquery, the first UPDATE
            ' target, the -1 update and the TOP 1 lookup, so all five act on the same set of rows.
            sTmpConditionSQL = " WHERE DocumentTypeID = " & lDocumentTypeID
            sTmpConditionSQL += " AND DocumentReferenceID = " & lDocumentReferenceID
            ' Pass False when this text is appended to a batch that already declared @TotalAmount,
            ' because T-SQL rejects a second DECLARE of the same variable in one batch. The SET
            ' below always needs the variable to exist.
            If bDeclareVariables = True Then
                sSQL += "DECLARE @TotalAmount as Decimal(18,6)"
            End If
            sSQL += "SET @TotalAmount = (SELECT SUM(TransactionAmount) FROM FMS_DebtorTransaction"
            sSQL += sTmpConditionSQL & ")"
            ' Only an exact zero total counts as fully paid. Any remainder, positive or negative,
            ' takes the ELSE branch.
            sSQL += "IF @TotalAmount = 0" & vbCrLf
            sSQL += "BEGIN" & vbCrLf
            sSQL += vbTab & "UPDATE FMS_DebtorTransaction SET GLPeriodID_FullyPaid_Allocated = ("
            sSQL += "SELECT MAX(GLPeriodID) FROM FMS_DebtorTransaction "
            sSQL += sTmpConditionSQL & ")" & vbCrLf
            sSQL += sTmpConditionSQL & vbCrLf
            sSQL += "END" & vbCrLf
            sSQL += "ELSE" & vbCrLf
            sSQL += "BEGIN" & vbCrLf
            ' Both -1 and 0 are below 1, which UpdateStatementedFlag treats as not yet paid off,
            ' so such rows keep qualifying for statements.
            sSQL += vbTab & "UPDATE FMS_DebtorTransaction SET GLPeriodID_FullyPaid_Allocated = -1" & sTmpConditionSQL
            sSQL += vbTab & "UPDATE FMS_DebtorTransaction SET GLPeriodID_FullyPaid_Allocated = 0 WHERE ID ="
            sSQL += " (SELECT TOP 1 ID FROM FMS_DebtorTransaction " & sTmpConditionSQL
            sSQL += " ORDER BY RecordDate DESC, ID DESC)"
            sSQL += "END"

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & strReflection.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(strReflection.GetCurrentMethod.Name, _
                                ex, _
                                MsgBoxStyle.Critical)
        End Try
        GetSQL_UpdateDebtorTxn_GLPeriodID_FullyPaid = sSQL
    End Function
    ''' <summary>
    ''' Returns a batch of UPDATE statements that restate OpeningBalanceAmount and
    ''' ClosingBalanceAmount for rows of the same document recorded after typTransaction. The
    ''' running balance starts from typTransaction's closing balance. Nothing is executed here; the
    ''' caller runs the text. Returns "-1" on a query error or exception, and no text when no later
    ''' rows exist.
    ''' </summary>
    Public Shared Function GetSQL_UpdateForwardTransactions(ByVal typTransaction As cls_DebtorTransaction, _
                                                       ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Dim bTransactionsUpdated As Boolean = False
        Dim decRunningBalance As System.Decimal
        Try
            Dim sTmpConditionSQL As String = ""
            Dim sOtherConditionSQL As String = ""
            ' The filter compares against midnight of typTransaction's record day. Rows from
            ' earlier on that same day are therefore fetched too, and the loop separates them by
            ' comparing full timestamps.
            sOtherConditionSQL = " WHERE RecordDate > " & typConnection.dbcConnector.Date2SQL(typTransaction.RecordDate.Date)
            sOtherConditionSQL += " AND DocumentTypeID = " & typTransaction.DocumentTypeID
            sOtherConditionSQL += " AND DocumentReferenceID = " & typTransaction.DocumentReferenceID
            ' The running balance accumulates in this order, so the sort by RecordDate then ID
            ' decides how balances flow from row to row.
            sOtherConditionSQL += " ORDER BY RecordDate, ID "
            sTmpConditionSQL = GetSQL_DebtorTransaction(typConnection, sOtherConditionSQL)
            ' GetSQL_DebtorTransaction supplies the column list that Populate_DebtorTransaction
            ' reads, so each fetched row can be turned into an object below.
            Dim tmpDS As DataSet = typConnection.dbcConnector.GetDataSet(sTmpConditionSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(tmpDS)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(strReflection.GetCurrentMethod.Name, _
                                 typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' A "-1" result lets callers tell a failed query apart from an empty result,
                    ' which returns no text.
                    Return "-1"
                Case TrueFalseErrorType.True

                Case Else
                    Dim rowCnt As Integer
                    For rowCnt = 0 To tmpDS.Tables(0).Rows.Count - 1
                        ' Populate_DebtorTransaction reads row rowCnt and reports its own
                        ' exceptions. A bad row comes back as a blank or partly filled object
                        ' rather than raising an error here.
                        Dim typObjTransaction As cls_DebtorTransaction = Populate_DebtorTransaction(tmpDS, typConnection, rowCnt)
                        'Transaction is not to be updated
                        If typObjTransaction.RecordDate < typTransaction.RecordDate Then
                            'Get the Running balance value as is in the Txn
                            typTransaction.OpeningBalanceAmount = typObjTransaction.ClosingBalanceAmount
                            ' A same-day row recorded before typTransaction is not rewritten.
                            ' Instead, typTransaction takes that row's closing balance as its
                            ' opening balance and recomputes its closing balance, so later rows
                            ' chain from the right figure. If several such rows exist, the last
                            ' one in sort order sets the value.
                            typTransaction.ClosingBalanceAmount = typTransaction.OpeningBalanceAmount + typTransaction.TransactionAmount
                            'Transaction is to be updated
                        Else
                            ' The running balance is seeded once, from typTransaction's closing
                            ' balance after any same-day adjustment above, and each later row adds
                            ' its own amount. Example: a closing balance of 500 and later rows of
                            ' 20 and -50 give 500 to 520, then 520 to 470.
                            If bTransactionsUpdated = False Then
                                'Get the Running balance value of the transaction to be updated
                                decRunningBalance = typTransaction.ClosingBalanceAmount
                            End If
                            bTransactionsUpdated = True
                            With typObjTransaction
                                .OpeningBalanceAmount = decRunningBalance
                                .ClosingBalanceAmount = .OpeningBalanceAmount + .TransactionAmount
                                ' The UPDATE is built from the whole recomputed row, so its other
                                ' columns are written back as they were read.
                                sSQL += GetSQL_Update_DebtorTransaction(typObjTransaction, typConnection)
                                decRunningBalance = decRunningBalance + .TransactionAmount
                            End With
                        End If
                    Next
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(strReflection.GetCurrentMethod.Name, _
                                ex, _
                                MsgBoxStyle.Critical)
            Return "-1"
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Builds, but does not run, a DELETE for the single row whose ID equals the item's ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_DebtorTransaction(ByVal typDebtorTransaction As cls_DebtorTransaction, _
                                                        ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try

            sSQL = " DELETE [FMS_DebtorTransaction] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typDebtorTransaction.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & strReflection.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(strReflection.GetCurrentMethod.Name, _
                                ex, _
                                MsgBoxStyle.Critical)
        End Try
        GetSQL_Delete_DebtorTransaction = sSQL
    End Function
    ''' <summary>
    ''' Returns a SELECT of every column that Populate_DebtorTransaction reads, followed by
    ''' sCondition appended as-is. The condition must bring its own leading space and WHERE or ORDER
    ''' BY keyword, as the callers in this class do.
    ''' </summary>
    Public Shared Function GetSQL_DebtorTransaction(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try

            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [TransactionTypeID] "
            sSQL += ", [DocumentTypeID] "
            sSQL += ", [DocumentReferenceID] "
            sSQL += ", [DebtorID] "
            sSQL += ", [OriginalDate] "
            sSQL += ", [RecordDate] "
            sSQL += ", [TransactionDate] "
            sSQL += ", [TransactionAmount] "
            sSQL += ", [DueDate] "
            sSQL += ", [GLPeriodID] "
            sSQL += ", [OriginalAmount] "
            sSQL += ", [OpeningBalanceAmount] "
            sSQL += ", [ClosingBalanceAmount] "
            sSQL += ", [PaymentTypeID] "
            sSQL += ", [PaymentReferenceID] "
            sSQL += ", [GLPeriodID_FullyPaid_Allocated] "
            sSQL += ", [Notes] "
            sSQL += ", [AutoAllocation] "
            sSQL += ", [HideOnStatement] "
            sSQL += ", [ShownOnStatement] "
            sSQL += ", [IsReversed] "
            sSQL += ", [CurrencyID] "
            sSQL += " FROM [FMS_DebtorTransaction] "
            sSQL += sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & strReflection.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(strReflection.GetCurrentMethod.Name, _
                                ex, _
                                MsgBoxStyle.Critical)
        End Try
        GetSQL_DebtorTransaction = sSQL
    End Function

    ''' <summary>
    ''' Looks up one transaction by ID through the search-clause overload. An unknown ID yields a
    ''' blank item rather than Nothing.
    ''' </summary>
    Public Shared Function GetDebtorTransaction(ByVal lDebtorTransactionID As Long, ByVal typConnection As clsConnectionVars) As cls_DebtorTransaction
        Dim typTransaction As New cls_DebtorTransaction

        Try
            typTransaction = GetDebtorTransaction(" WHERE [ID] = " & lDebtorTransactionID, typConnection)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(strReflection.GetCurrentMethod.Name, _
                              ex, _
                              MsgBoxStyle.Critical)
        End Try

        GetDebtorTransaction = typTransaction
    End Function

    ''' <summary>
    ''' Finds the latest transaction of a document recorded on or before the given day. TOP 1 with
    ''' RecordDate and ID descending picks the last qualifying row. When none qualifies, a blank
    ''' item is returned.
    ''' </summary>
    Public Shared Function GetDebtorTransaction(ByVal lDocTypeID As Long, ByVal lDocRefID As Long, ByVal dteDate As DateTime, ByVal typConnection As clsConnectionVars) As cls_DebtorTransaction
        Dim typTransaction As New cls_DebtorTransaction

        Try
            Dim sSQL As String = ""

            ' The time part is replaced with 23:59:59 so every transaction from that calendar day
            ' qualifies; for example, a time of 09:00 becomes 23:59:59 on the same day.
            dteDate = New DateTime(dteDate.Year, dteDate.Month, dteDate.Day, 23, 59, 59)
            sSQL = "SELECT TOP 1 * FROM [FMS_DebtorTransaction] "
            sSQL += " WHERE " & vbCrLf
            sSQL += "[DocumentTypeID] = " & lDocTypeID & " AND [DocumentReferenceID] = " & lDocRefID
            sSQL += " AND " & vbCrLf
            sSQL += " FMS_DebtorTransaction.[RecordDate] <= " & typConnection.dbcConnector.Date2SQL(dteDate) & vbCrLf
            sSQL += " ORDER BY [RecordDate] DESC,[ID] DESC"
            typTransaction = Populate_DebtorTransaction(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(strReflection.GetCurrentMethod.Name, _
                              ex, _
                              MsgBoxStyle.Critical)
        End Try

        GetDebtorTransaction = typTransaction
    End Function

    ''' <summary>
    ''' Runs GetSQL_DebtorTransaction with the caller's clause and fills the item from the first
    ''' returned row. If the clause matches several rows, the rest are ignored.
    ''' </summary>
    Public Shared Function GetDebtorTransaction(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_DebtorTransaction
        Dim typTransaction As New cls_DebtorTransaction

        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_DebtorTransaction(typConnection, sSearchClause)
            typTransaction = Populate_DebtorTransaction(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(strReflection.GetCurrentMethod.Name, _
                              ex, _
                              MsgBoxStyle.Critical)
        End Try

        GetDebtorTransaction = typTransaction
    End Function

    ''' <summary>
    ''' Binds the list box to the DEBTOR_TXN_RECORD_TYPE parameter rows. Each entry shows
    ''' Description and carries NumField1 as its value, in NumField1 order. Returns False only when
    ''' fetching or binding throws.
    ''' </summary>
    Public Shared Function FillRecordTypesToCheckListbox(ByRef lstCheckListbox As ListBox, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturnValue As Boolean = False

        Try
            bReturnValue = True

            'Get the data view
            Dim dvwParam As DataView = typConnection.prmParameters.GetParamDataView("DEBTOR_TXN_RECORD_TYPE", True, False)
            dvwParam.Sort = "NumField1"

            'Fill the listbox
            With lstCheckListbox
                .DataSource = dvwParam
                .DisplayMember = "Description"
                .ValueMember = "NumField1"
            End With

            bReturnValue = True

        Catch ex As Exception
            bReturnValue = False
            typConnection.chlHandler.Err_Handler(strReflection.GetCurrentMethod.Name, _
                              ex, _
                              MsgBoxStyle.Critical)
        End Try

        Return bReturnValue

    End Function

    ''' <summary>
    ''' Produces one ageing row for a debtor, optionally folding in child debtors, from an SQL
    ''' template stored in SQL_Statements under frmDebtorATBListing. The template's placeholders are
    ''' filled with the period and with periods shifted back by GetAdjustedPeriod. A debtor filter
    ''' is appended, and the result rows are summed into the first row.
    ''' </summary>
    Public Shared Function GetAgeings(ByVal lDebtorID As Long, _
                                        ByVal sPeriod As String, _
                                        ByVal bIncludeChildDebtors As Boolean, _
                                        ByVal typConnection As clsConnectionVars) As DataSet
        Dim dtsData As New DataSet

        Try
            ' Debtor 0 or a blank period returns Nothing. Template failures further down return an
            ' empty DataSet instead, so callers see two different empty results.
            If lDebtorID = 0 Or sPeriod.Trim = "" Then Return Nothing
            ' Quotes are doubled so the period stays valid if the template places it inside an SQL
            ' string literal.
            sPeriod = sPeriod.Replace("'", "''")

            Dim sSQL As String = ""

            'Apply sQL statement
            sSQL = "SELECT SQL_Statement FROM SQL_Statements WHERE Name = 'frmDebtorATBListing'"

            Dim dtsTmp As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' A missing template row is reported with a fixed message. Both failure branches
            ' return dtsData while it is still empty.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTmp)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(strReflection.GetCurrentMethod.Name, _
                         typConnection.dbcConnector.GetErrorException, _
                         MsgBoxStyle.Critical)
                    Return dtsData
                Case TrueFalseErrorType.True
                    typConnection.chlHandler.Err_Handler(strReflection.GetCurrentMethod.Name, _
                                                "SQL Statement for Debtor ATB not found.", _
                                                MsgBoxStyle.Critical)
                    Return dtsData
                Case TrueFalseErrorType.False
                    'Assign SQL Statement
                    sSQL = dtsTmp.Tables(0).Rows(0).Item("SQL_Statement").ToString

            End Select

            'Replace Ageing Period filters
            Dim strNewSQL As New Text.StringBuilder(sSQL)
            ' StringBuilder.Replace changes every occurrence of each token, and a token missing
            ' from the template raises no error. The 30, 60, 90 and 120 tokens receive the period
            ' moved back by the matching ageing.
            strNewSQL.Replace("%Current%", sPeriod)
            strNewSQL.Replace("%30Days%", GetAdjustedPeriod(sPeriod, eDebtorAcctTxnAgeing.ThirtyDays, typConnection))
            strNewSQL.Replace("%60Days%", GetAdjustedPeriod(sPeriod, eDebtorAcctTxnAgeing.SixtyDays, typConnection))
            strNewSQL.Replace("%90Days%", GetAdjustedPeriod(sPeriod, eDebtorAcctTxnAgeing.NinetyDays, typConnection))
            strNewSQL.Replace("%120Days%", GetAdjustedPeriod(sPeriod, eDebtorAcctTxnAgeing.OneTwentyPlusDays, typConnection))
            ' The first four characters are read as the year. Replacing that year text with the
            ' year minus one gives the same month a year earlier; for example, 202403 yields 2024,
            ' and %LastYear% becomes 202303. A period shorter than four characters throws here,
            ' and the Catch reports it.
            Dim iCurrentYear As Integer = Val(sPeriod.Substring(0, 4))
            strNewSQL.Replace("%LastYear%", sPeriod.Replace(iCurrentYear, iCurrentYear - 1))
            ' %LangID% takes the handler's current language and %ExchangeRateDate% takes today
            ' through Date2SQL, so the output depends on when and in which language the report
            ' runs.
            strNewSQL.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)
            strNewSQL.Replace("%ExchangeRateDate%", typConnection.dbcConnector.Date2SQL(Today))

            strNewSQL.Append(vbCrLf)
            ' The template must end where a WHERE clause can follow and must expose the alias
            ' DbtrAgedBalance. With child debtors, the OR on ParentID adds rows whose parent is
            ' this debtor.
            strNewSQL.Append(" WHERE [DbtrAgedBalance].[DebtorID] = " & lDebtorID)

            If bIncludeChildDebtors = True Then
                strNewSQL.Append(" OR ParentID = " & lDebtorID)
            End If

            sSQL = strNewSQL.ToString

            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

            ' When the query returns no rows (the True case), dtsData is returned as the query
            ' produced it.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(strReflection.GetCurrentMethod.Name, _
                        typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False

                    Dim dtbData As DataTable = dtsData.Tables(0)

                    'sum all debtor rows columns
                    For rowCount As Integer = 1 To dtbData.Rows.Count - 1

                        For colCount As Integer = 1 To dtbData.Columns.Count - 1

                            Select Case dtbData.Columns(colCount).DataType.Name
                                Case "Decimal", "Double", "Single"
                                    dtbData.Rows(0).Item(colCount) = dtbData.Rows(0).Item(colCount) + dtbData.Rows(rowCount).Item(colCount)
                            End Select

                        Next
                        ' Each folded row is deleted, and AcceptChanges below commits the
                        ' deletions, so the table ends with the single totals row.
                        dtbData.Rows(rowCount).Delete()
                    Next
                    dtbData.AcceptChanges()
                    dtbData = Nothing

            End Select


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(strReflection.GetCurrentMethod.Name, _
                                ex, _
                                MsgBoxStyle.Critical)
        End Try

        Return dtsData

    End Function


    ''' <summary>
    ''' Runs the frmDebtorATBListingDetailed template with the same period placeholders as
    ''' GetAgeings. It has no debtor filter, no %ExchangeRateDate% replacement and no summing, so
    ''' every row the template returns is passed back. Returns Nothing for a blank period.
    ''' </summary>
    Public Shared Function GetAgeingsFull(ByVal sPeriod As String, _
                                          ByVal bIncludeChildDebtors As Boolean, _
                                          ByVal typConnection As clsConnectionVars) As DataSet
        Dim dtsData As New DataSet

        Try
            If sPeriod.Trim = "" Then Return Nothing
            sPeriod = sPeriod.Replace("'", "''")

            Dim sSQL As String = ""

            'Apply SQL statement
            sSQL = "SELECT SQL_Statement FROM SQL_Statements WHERE Name = 'frmDebtorATBListingDetailed'"

            Dim dtsTmp As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTmp)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(strReflection.GetCurrentMethod.Name, _
                         typConnection.dbcConnector.GetErrorException, _
                         MsgBoxStyle.Critical)
                    Return dtsData
                Case TrueFalseErrorType.True
                    typConnection.chlHandler.Err_Handler(strReflection.GetCurrentMethod.Name, _
                                                "SQL Statement for Debtor ATB not found.", _
                                                MsgBoxStyle.Critical)
                    Return dtsData
                Case TrueFalseErrorType.False
                    'SQL Statement
                    sSQL = dtsTmp.Tables(0).Rows(0).Item("SQL_Statement").ToString

            End Select

            'Replace Ageing Period filters
            Dim strNewSQL As New Text.StringBuilder(sSQL)
            strNewSQL.Replace("%Current%", sPeriod)
            strNewSQL.Replace("%30Days%", GetAdjustedPeriod(sPeriod, eDebtorAcctTxnAgeing.ThirtyDays, typConnection))
            strNewSQL.Replace("%60Days%", GetAdjustedPeriod(sPeriod, eDebtorAcctTxnAgeing.SixtyDays, typConnection))
            strNewSQL.Replace("%90Days%", GetAdjustedPeriod(sPeriod, eDebtorAcctTxnAgeing.NinetyDays, typConnection))
            strNewSQL.Replace("%120Days%", GetAdjustedPeriod(sPeriod, eDebtorAcctTxnAgeing.OneTwentyPlusDays, typConnection))
            ' %LastYear% is derived exactly as in GetAgeings, by swapping the leading year text
            ' for the year before.
            Dim iCurrentYear As Integer = Val(sPeriod.Substring(0, 4))
            strNewSQL.Replace("%LastYear%", sPeriod.Replace(iCurrentYear, iCurrentYear - 1))
            strNewSQL.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)
            strNewSQL.Append(vbCrLf)
            sSQL = strNewSQL.ToString

            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(strReflection.GetCurrentMethod.Name, _
                                ex, _
                                MsgBoxStyle.Critical)
        End Try

        Return dtsData

    End Function

    ''' <summary>
    ''' Moves a six-character period (four-digit year, then two-digit month) back by the ageing's
    ''' numeric enum value in months, borrowing a year when needed. Current and AccountBalance
    ''' return the period unchanged. Any other length after trimming returns the empty result
    ''' assigned above.
    ''' </summary>
    Public Shared Function GetAdjustedPeriod(ByVal sPeriod As String, ByVal eAgeing As eDebtorAcctTxnAgeing, ByVal typConnection As clsConnectionVars) As String
        GetAdjustedPeriod = ""
        Try
            Dim sTmpPeriod As String = sPeriod.Trim
            Dim bPrevYear As Boolean = False
            Dim iYear As Integer
            Dim iMonth As Integer
            If sPeriod.Trim.Length = 6 Then
                Select Case eAgeing
                    Case eDebtorAcctTxnAgeing.Current, eDebtorAcctTxnAgeing.AccountBalance
                        ' This branch returns sPeriod exactly as passed, untrimmed, while the
                        ' shifting branch works from the trimmed copy.
                        Return sPeriod
                    Case Else
                        iYear = Val(Mid(sTmpPeriod, 1, 4))
                        iMonth = Val(Mid(sTmpPeriod, 5, 2))
                        ' The test is <=, so a month equal to the shift also borrows. For an
                        ' ageing whose value is 3 and the period 202403, month 3 becomes 15, then
                        ' 12 after the shift, and the year drops to 2023, giving 202312 rather
                        ' than month 00.
                        If iMonth <= eAgeing Then
                            iMonth = iMonth + 12
                            bPrevYear = True
                        End If
                        iMonth = iMonth - eAgeing
                        If bPrevYear = True Then
                            iYear = iYear - 1
                        End If
                        ' Format pads the year to four digits and the month to two, so the result
                        ' keeps the six-character shape other period strings use.
                        Return Format(iYear, "0000") & Format(iMonth, "00")
                End Select
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(strReflection.GetCurrentMethod.Name, _
                ex, _
                MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Fills a cls_DebtorMonthlyMovement with the seven month-to-date totals that
    ''' GetSQL_MTDMovements returns for a debtor and period. On a query error, the movement is
    ''' returned with its default values.
    ''' </summary>
    Public Shared Function GetMTDMovements(ByVal lDebtorID As Long, _
                                            ByVal sPeriod As String, _
                                            ByVal bInclChildDebtors As Boolean, _
                                            ByVal typConnection As clsConnectionVars, _
                                            Optional ByVal lRow As Long = 0) As cls_DebtorMonthlyMovement
        Dim typMovement As New cls_DebtorMonthlyMovement
        Dim dtsData As DataSet

        Try
            With typConnection.dbcConnector
                'Get the latest debtor account information
                dtsData = .GetDataSet(GetSQL_MTDMovements(lDebtorID, sPeriod, bInclChildDebtors, typConnection))

                'Ensure that there are results in the dataset.
                Select Case .DatasetIsEmpty(dtsData)
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(strReflection.GetCurrentMethod.Name, _
                             .GetErrorException, MsgBoxStyle.Critical)
                    ' The query is an ungrouped SUM, so it returns one row even when nothing
                    ' matches, with NULL sums. Val over ToString turns those NULLs into 0.
                    Case TrueFalseErrorType.False
                        'POPULATE MTDINVOICES
                        With dtsData.Tables(0).Rows(lRow)

                            typMovement.MTDCredits = Val(.Item("MTDCredits").ToString)
                            typMovement.MTDInvoices = Val(.Item("MTDInvoices").ToString)
                            typMovement.MTDJournals = Val(.Item("MTDJournals").ToString)
                            typMovement.MTDReceipts = Val(.Item("MTDReceipts").ToString)
                            typMovement.MTDSettlementDiscounts = Val(.Item("MTDSettlementDiscounts").ToString)
                            typMovement.MTDAdjustments = Val(.Item("MTDAdjustments").ToString)
                            typMovement.MTDWithholdingTax = Val(.Item("MTDWithholdingTax").ToString)
                        End With

                End Select
            End With


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(strReflection.GetCurrentMethod.Name, _
                              ex, _
                              MsgBoxStyle.Critical)
        End Try

        GetMTDMovements = typMovement
    End Function


    ''' <summary>
    ''' Builds a T-SQL batch that sums the FMS_DebtorMonthlyMovement columns for one GL period,
    ''' matched on the calendar's GLPeriod text. It covers the debtor and, when bInclChildDebtors is
    ''' set, every debtor whose ParentID is that debtor.
    ''' </summary>
    Public Shared Function GetSQL_MTDMovements(ByVal lDebtorID As Long, _
                                            ByVal sPeriod As String, _
                                            ByVal bInclChildDebtors As Boolean, _
                                            ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DECLARE @DebtorID AS BIGINT "
            sSQL += vbCrLf & " DECLARE @Period AS VARCHAR(10) "
            sSQL += vbCrLf & " DECLARE @IncludeChildDebtors AS INT "

            ' The period is text and goes through Str2SQL; the debtor ID is numeric and is
            ' appended bare.
            sSQL += vbCrLf & " SET @Period   " & vbTab & vbTab & vbTab & "= " & typConnection.dbcConnector.Str2SQL(sPeriod)
            sSQL += vbCrLf & " SET @DebtorID " & vbTab & vbTab & vbTab & "= " & lDebtorID
            If bInclChildDebtors Then
                sSQL += vbCrLf & " SET @IncludeChildDebtors = 1 "
            Else
                sSQL += vbCrLf & " SET @IncludeChildDebtors = 0 "
            End If
            sSQL += vbCrLf & " SELECT  "
            sSQL += vbCrLf & " " & vbTab & " SUM(MTDInvoices) AS [MTDInvoices] "
            sSQL += vbCrLf & " " & vbTab & ",SUM(MTDCredits) AS [MTDCredits]  "
            sSQL += vbCrLf & " " & vbTab & ",SUM(MTDSettlementDiscounts) AS [MTDSettlementDiscounts]  "
            sSQL += vbCrLf & " " & vbTab & ",SUM(MTDReceipts) AS [MTDReceipts]  "
            sSQL += vbCrLf & " " & vbTab & ",SUM(MTDJournals) AS [MTDJournals]  "
            sSQL += vbCrLf & " " & vbTab & ",SUM(MTDAdjustments) AS [MTDAdjustments]  "
            sSQL += vbCrLf & " " & vbTab & ",SUM(MTDWithholdingTax) AS [MTDWithholdingTax]  "
            sSQL += vbCrLf & " FROM  "
            sSQL += vbCrLf & " " & vbTab & "[FMS_DebtorMonthlyMovement] AS [DbtrMthMvt]  "
            sSQL += vbCrLf & " " & vbTab & "LEFT JOIN [FMS_GL_Calendar] AS [GLCalendar] ON [DbtrMthMvt].[GLPeriodID] = [GLCalendar].[ID]  "
            sSQL += vbCrLf & " " & vbTab & "LEFT JOIN [Debtor] AS [D] ON [DbtrMthMvt].[DebtorID] = [D].[ID]  "
            sSQL += vbCrLf & " WHERE  "
            ' When @IncludeChildDebtors is 0, the CASE compares ParentID with -1 instead of the
            ' debtor ID. This switches the child branch off within the same statement.
            sSQL += vbCrLf & " " & vbTab & "([DebtorID] = @DebtorID OR D.ParentID = (CASE WHEN @IncludeChildDebtors = 1 THEN @DebtorID ELSE -1 END)) "
            sSQL += vbCrLf & " " & vbTab & "AND [GLCalendar].[GLPeriod] = @Period  "
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & strReflection.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(strReflection.GetCurrentMethod.Name, _
                                ex, _
                                MsgBoxStyle.Critical)
        End Try
        GetSQL_MTDMovements = sSQL
    End Function


    ''' <summary>
    ''' Returns the debtor's opening balance for a period from GetSQL_OpeningBalance. Returns 0 when
    ''' the debtor ID is below 1, the query fails, no row comes back or the value is NULL.
    ''' </summary>
    Public Shared Function GetOpeningBalance(ByVal lDebtorID As Long, _
                                                ByVal sPeriod As String, _
                                                ByVal bInclChildDebtors As Boolean, _
                                                ByVal typConnection As clsConnectionVars) As Decimal
        GetOpeningBalance = 0
        Try

            If lDebtorID < 1 Then Exit Function

            Dim dtsData As New DataSet()

            With typConnection.dbcConnector

                dtsData = .GetDataSet(GetSQL_OpeningBalance(lDebtorID, _
                                           sPeriod, _
                                           bInclChildDebtors, _
                                           typConnection))

                'Ensure that there are results in the dataset.
                Select Case .DatasetIsEmpty(dtsData)
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(strReflection.GetCurrentMethod.Name, _
                             .GetErrorException, MsgBoxStyle.Critical)
                    Case TrueFalseErrorType.False
                        If IsDBNull(dtsData.Tables(0).Rows(0).Item("OpeningBalance")) = False Then
                            GetOpeningBalance = Val(dtsData.Tables(0).Rows(0).Item("OpeningBalance").ToString)
                        End If
                End Select
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(strReflection.GetCurrentMethod.Name, _
                                ex, _
                                MsgBoxStyle.Critical)
        End Try


    End Function

    ''' <summary>
    ''' Builds a query for the balance at the start of a period: the latest yearly current balance
    ''' minus all monthly movements from that period onward within the period's GL year. Example: a
    ''' current balance of 1000 with 300 of movements from the period onward gives an opening
    ''' balance of 700.
    ''' </summary>
    Public Shared Function GetSQL_OpeningBalance(ByVal lDebtorID As Long, _
                                                    ByVal sPeriod As String, _
                                                    ByVal bInclChildDebtors As Boolean, _
                                                    ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            sSQL += vbCrLf & " DECLARE @GLPeriod AS NVarchar(20) "
            sSQL += vbCrLf & " DECLARE @GLCurrentYearID as bigint "
            sSQL += vbCrLf & " DECLARE @DebtorID AS BIGINT "
            sSQL += vbCrLf & " DECLARE @InclChildDebtors AS INT "

            sSQL += vbCrLf & " SET @GLPeriod = " & typConnection.dbcConnector.Str2SQL(sPeriod)
            sSQL += vbCrLf & " SET @DebtorID = " & lDebtorID
            If bInclChildDebtors Then
                sSQL += vbCrLf & " SET @InclChildDebtors = 1 "
            Else
                sSQL += vbCrLf & " SET @InclChildDebtors = 0 "
            End If

            ' @GLCurrentYearID is the YearID of the calendar row for the given period. If the
            ' period is not in FMS_GL_Calendar, it is NULL, both year filters match nothing, and
            ' the query returns 0.
            sSQL += vbCrLf & " SET @GLCurrentYearID = (SELECT YearID FROM FMS_GL_Calendar WHERE GLPeriod = @GLPeriod) "
            sSQL += vbCrLf & " SELECT "
            ' The CASE wrappers turn a NULL sum on either side into 0, so one missing side does
            ' not make the whole result NULL.
            sSQL += vbCrLf & " " & vbTab & "CASE WHEN YearlyMovements.CurrentBalance IS NULL THEN "
            sSQL += vbCrLf & " " & vbTab & vbTab & "0 "
            sSQL += vbCrLf & " " & vbTab & "ELSE "
            sSQL += vbCrLf & " " & vbTab & vbTab & "YearlyMovements.CurrentBalance "
            sSQL += vbCrLf & " " & vbTab & "END "
            sSQL += vbCrLf & " " & vbTab & "- "
            sSQL += vbCrLf & " " & vbTab & "CASE WHEN MonthlyMovements.TotalMovements IS NULL THEN "
            sSQL += vbCrLf & " " & vbTab & vbTab & "0 "
            sSQL += vbCrLf & " " & vbTab & "ELSE "
            sSQL += vbCrLf & " " & vbTab & vbTab & "MonthlyMovements.TotalMovements "
            sSQL += vbCrLf & " " & vbTab & "END AS [OpeningBalance] "
            sSQL += vbCrLf & " FROM "
            sSQL += vbCrLf & " ( "
            sSQL += vbCrLf & " " & vbTab & "SELECT sum(fms_debtoryearlymovement.currentbalance) AS CurrentBalance, 1 as RecordNo "
            sSQL += vbCrLf & " " & vbTab & "FROM "
            sSQL += vbCrLf & " " & vbTab & vbTab & "fms_debtoryearlymovement "
            sSQL += vbCrLf & " " & vbTab & "INNER JOIN "
            sSQL += vbCrLf & " " & vbTab & "( "
            ' For each matching debtor, the highest GL year up to the current one is taken. A
            ' debtor with no record for the current year therefore falls back to its latest
            ' earlier yearly balance.
            sSQL += vbCrLf & " " & vbTab & vbTab & "select max(fms_debtoryearlymovement.glyearid) as glyearid, fms_debtoryearlymovement.debtorid  "
            sSQL += vbCrLf & " " & vbTab & vbTab & "from fms_debtoryearlymovement "
            sSQL += vbCrLf & " " & vbTab & vbTab & "inner join debtor on debtor.id = fms_debtoryearlymovement.debtorid "
            sSQL += vbCrLf & " " & vbTab & vbTab & "where (debtor.id = @DebtorID OR Debtor.ParentID = (CASE WHEN @InclChildDebtors = 1 THEN @DebtorID ELSE -1 END)) "
            sSQL += vbCrLf & " " & vbTab & vbTab & "and fms_debtoryearlymovement.GLyearid <= @GLCurrentYearID "
            sSQL += vbCrLf & " " & vbTab & vbTab & "group by fms_debtoryearlymovement.debtorid "
            sSQL += vbCrLf & " " & vbTab & ") as DebtorYears on DebtorYears.GLYearID = fms_debtoryearlymovement.GLYearID  "
            sSQL += vbCrLf & " " & vbTab & "and fms_debtoryearlymovement.debtorid  = debtoryears.debtorid "
            sSQL += vbCrLf & " ) AS YearlyMovements "
            sSQL += vbCrLf & " LEFT JOIN "
            sSQL += vbCrLf & " ( "
            ' All seven movement columns are added together, matching the fields
            ' GetSQL_MTDMovements reports separately.
            sSQL += vbCrLf & " " & vbTab & "select sum(mtdinvoices + mtdcredits + mtdsettlementdiscounts + mtdreceipts + mtdjournals + MTDAdjustments + MTDWithholdingTax) as TotalMovements, 1 AS RecordNo "
            sSQL += vbCrLf & " " & vbTab & "from fms_debtormonthlymovement "
            sSQL += vbCrLf & " " & vbTab & "left join fms_gl_calendar on fms_gl_calendar.id = fms_debtormonthlymovement.glperiodid "
            sSQL += vbCrLf & " " & vbTab & "inner join debtor on debtor.id = fms_debtormonthlymovement.debtorid "
            sSQL += vbCrLf & " " & vbTab & "where (debtor.id = @DebtorID OR Debtor.ParentID = (CASE WHEN @InclChildDebtors = 1 THEN @DebtorID ELSE -1 END)) "
            ' glperiod is compared as text, which orders periods chronologically only while they
            ' share one fixed-width layout, such as the six-character year-month form.
            sSQL += vbCrLf & " " & vbTab & "and fms_gl_calendar.glperiod >= @GLPeriod "
            sSQL += vbCrLf & " " & vbTab & "and fms_gl_calendar.YearID = @GLCurrentYearID "
            ' The LEFT JOIN keeps the yearly figure when the monthly side has no row. The constant
            ' RecordNo 1 on both single-row aggregates makes them pair up.
            sSQL += vbCrLf & " ) AS MonthlyMovements ON MonthlyMovements.RecordNo = YearlyMovements.RecordNo "

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & strReflection.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(strReflection.GetCurrentMethod.Name, _
                                ex, _
                                MsgBoxStyle.Critical)
        End Try
        GetSQL_OpeningBalance = sSQL
    End Function

    ''' <summary>
    ''' Sets ShownOnStatement to 1 on statement-eligible transactions of the debtor, and optionally
    ''' of its children. A row qualifies if it was posted in the given period or earlier, is not
    ''' hidden, and is either still open (GLPeriodID_FullyPaid_Allocated below 1) or paid off in
    ''' that period or later. Example: for period 10, a row posted in 8 and paid off in 9 is
    ''' skipped, while one paid off in 10 or still at -1 is flagged.
    ''' </summary>
    Public Shared Function UpdateStatementedFlag(ByVal lDebtorID As Long, _
                                                ByVal lPeriodID As Long, _
                                                ByVal bIncludeChildren As Boolean, _
                                                ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""

            ' This method only ever sets the flag to 1; it does not clear the flag on rows that no
            ' longer qualify.
            sSQL = " UPDATE FMS_DebtorTransaction SET ShownOnStatement = " & 1
            sSQL += " FROM FMS_DebtorTransaction AS DbtrTxn "
            sSQL += " INNER JOIN Debtor ON Debtor.ID = DbtrTxn.DebtorID "
            sSQL += " WHERE DbtrTxn.GLPeriodID <= " & lPeriodID
            sSQL += " AND (DbtrTxn.GLPeriodID_FullyPaid_Allocated >= " & lPeriodID & " OR DbtrTxn.GLPeriodID_FullyPaid_Allocated < 1) "
            'Only update this period/debtor transactions
            sSQL += " AND ([DbtrTxn].[DebtorID] = " & lDebtorID

            ' Child debtors are those whose Debtor.ParentID equals this debtor. The OR stays
            ' inside the parenthesis opened above and closed below, so it does not bypass the
            ' period and HideOnStatement filters.
            If bIncludeChildren Then

                'Append Child Debtors
                sSQL += " OR " & lDebtorID & " = [Debtor].[ParentID] "
            End If
            sSQL += " ) "

            sSQL += " AND HideOnStatement = " & 0

            ' Returns ExecSQL's own success flag, so False means the statement failed to run, not
            ' that no rows changed.
            Return typConnection.dbcConnector.ExecSQL(sSQL)

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(strReflection.GetCurrentMethod.Name, _
                                             Ex, _
                                             MsgBoxStyle.Critical)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' gets the balance of the parent document (the document being paid if it's a payment type of document ref type)
    ''' </summary>
    ''' <param name="eDocumentType">parent document type</param>
    ''' <param name="eDocRefType">document reference type - original or payment</param>
    ''' <param name="lDocumentID">the lid of the parent document</param>
    ''' <param name="decOriginalValue">by ref - the original value of the parent document</param>
    ''' <param name="decDocumentBalance">by ref - the sum of transactions for the parent document (outstanding balance if this is an original parent document reftype)</param>
    ''' <returns>boolean</returns>
    Public Shared Function GetDebtorDocumentBalance(ByVal eDocumentType As eDebtorTransactionRecordType, ByVal eDocRefType As eDocumentReferenceType, _
                                                    ByVal lDocumentID As Long, _
                                                    ByRef decOriginalValue As Decimal, _
                                                    ByRef decDocumentBalance As Decimal, _
                                                    ByVal typConnection As clsConnectionVars) As Boolean
        ' Returns True only after a matching row is read. An empty result, a query error or an
        ' exception returns the Function's default False.
        Try
            Dim strSQL As String = ""

            ' Zeroing the ByRef outputs first means a False result always comes with 0 in both,
            ' never with stale caller values.
            decOriginalValue = 0 : decDocumentBalance = 0

            strSQL += " SELECT "
            strSQL += "   Txn.OriginalAmount "
            strSQL += " , Totals.TxnTotal "
            strSQL += " FROM FMS_DebtorTransaction Txn"
            strSQL += " LEFT JOIN Param DocType ON DocType.ID = Txn.DocumentTypeID"
            strSQL += " LEFT JOIN Param TxnType ON TxnType.ID = Txn.TransactionTypeID"
            ' The Totals subquery sums TransactionAmount over every transaction of the document
            ' and document type, whatever its transaction type. The outer query keeps only rows
            ' whose transaction type NumField1 equals eDocRefType. The two are joined on reference
            ' ID and document type.
            strSQL += " LEFT JOIN ( "
            strSQL += "     SELECT "
            strSQL += "         DocumentReferenceID"
            strSQL += "       , DocType.NumField1 AS DocType"
            strSQL += "       , SUM( TransactionAmount) AS TxnTotal"
            strSQL += "     FROM FMS_DebtorTransaction Txn"
            strSQL += "     LEFT JOIN Param DocType ON DocType.ID = Txn.DocumentTypeID"
            strSQL += "     WHERE DocumentReferenceID = " & lDocumentID
            strSQL += "     AND   DocType.NumField1 = " & CInt(eDocumentType)
            strSQL += "     GROUP BY DocumentReferenceID, DocType.NumField1"
            strSQL += " ) AS Totals ON Totals.DocumentReferenceID = Txn.DocumentReferenceID AND Totals.DocType = DocType.NumField1"
            strSQL += " WHERE Txn.DocumentReferenceID = " & lDocumentID
            strSQL += " AND   DocType.NumField1 = " & CInt(eDocumentType)
            ' If several rows match the document and reference type, only the first returned row
            ' is read below.
            strSQL += " AND   TxnType.NumField1 = " & CInt(eDocRefType)

            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(strReflection.GetCurrentMethod.Name, _
                                                         typConnection.dbcConnector.GetErrorException, _
                                                         MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    With dtsData.Tables(0).Rows(0)
                        ' Both values are assigned straight from the row, so a NULL in either
                        ' throws. The Catch then reports it and the method returns False, keeping
                        ' any value already assigned.
                        decOriginalValue = .Item("OriginalAmount")
                        decDocumentBalance = .Item("TxnTotal")
                    End With
                    Return True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(strReflection.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

    End Function

End Class
