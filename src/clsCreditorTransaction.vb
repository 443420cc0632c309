' Maps rows of the FMS_CreditorTransaction table to cls_CreditorTransaction objects and builds the
' T-SQL text that reads, inserts, updates and deletes them, along with creditor ageing,
' month-to-date movement and opening-balance queries. Reads follow one path:
' GetSQL_CreditorTransaction or a similar SELECT, then GetDataSet, then
' Populate_CreditorTransaction, which reads the same column names. Most GetSQL_ functions only
' return statement text, which callers run or join into larger batches; on an exception they
' return an EXEC LogCriticalError statement instead. GetSQL_UpdateForwardTransactions keeps
' balances chained by reading later rows of a document and emitting one UPDATE per row through
' GetSQL_Update_CreditorTransaction. The class holds no state of its own; every member works
' through the passed clsConnectionVars, and caught exceptions go to its chlHandler.Err_Handler.
Imports DBConnector
Imports CentralHandlerLibrary

Public Class clsCreditorTransaction


    ''' <summary>
    ''' Builds one cls_CreditorTransaction from row lRow of the first table in the dataset. The new
    ''' object is returned in every case, so an empty or failed dataset gives an object with default
    ''' field values rather than Nothing; callers cannot tell "not found" apart from a zero-valued
    ''' record except by checking fields such as ID.
    ''' </summary>
    Public Shared Function Populate_CreditorTransaction(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional lRow As Long = 0) As cls_CreditorTransaction
        Dim typNewCreditorTransaction As New cls_CreditorTransaction
        Try
            ' DatasetIsEmpty answers in three ways: Error means the connector failed, True means
            ' no rows, and False means there is data to read.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' No rows: the default-valued object is returned unchanged.
                Case TrueFalseErrorType.True

                Case TrueFalseErrorType.False
                    ' lRow must be a valid row index; an index past the last row throws, and the
                    ' Catch below reports it and returns whatever fields were filled so far.
                    With dtsDataset.Tables(0).Rows(lRow)
                        typNewCreditorTransaction.ID = .Item("ID")
                        typNewCreditorTransaction.TransactionTypeID = .Item("TransactionTypeID")
                        typNewCreditorTransaction.DocumentTypeID = .Item("DocumentTypeID")
                        typNewCreditorTransaction.DocumentReferenceID = .Item("DocumentReferenceID")
                        typNewCreditorTransaction.CreditorID = .Item("CreditorID")
                        ' Only the four date columns are checked for DBNull, and a null date
                        ' leaves the property at its default. Any other column that holds DBNull
                        ' makes its assignment throw, which ends filling at that field.
                        If (Not IsDBNull(.Item("OriginalDate"))) Then
                            typNewCreditorTransaction.OriginalDate = .Item("OriginalDate")
                        End If
                        If (Not IsDBNull(.Item("RecordDate"))) Then
                            typNewCreditorTransaction.RecordDate = .Item("RecordDate")
                        End If
                        If (Not IsDBNull(.Item("TransactionDate"))) Then
                            typNewCreditorTransaction.TransactionDate = .Item("TransactionDate")
                        End If
                        typNewCreditorTransaction.TransactionAmount = .Item("TransactionAmount")
                        If (Not IsDBNull(.Item("DueDate"))) Then
                            typNewCreditorTransaction.DueDate = .Item("DueDate")
                        End If
                        typNewCreditorTransaction.GLPeriodID = .Item("GLPeriodID")
                        typNewCreditorTransaction.OriginalAmount = .Item("OriginalAmount")
                        typNewCreditorTransaction.OpeningBalanceAmount = .Item("OpeningBalanceAmount")
                        typNewCreditorTransaction.ClosingBalanceAmount = .Item("ClosingBalanceAmount")
                        typNewCreditorTransaction.PaymentTypeID = .Item("PaymentTypeID")
                        typNewCreditorTransaction.PaymentReferenceID = .Item("PaymentReferenceID")
                        typNewCreditorTransaction.GLPeriodID_FullyPaid_Allocated = .Item("GLPeriodID_FullyPaid_Allocated")
                        ' ToString turns a DBNull note into an empty string instead of throwing.
                        typNewCreditorTransaction.Notes = .Item("Notes").ToString
                        typNewCreditorTransaction.AutoAllocation = .Item("AutoAllocation")
                        typNewCreditorTransaction.IsReversed = .Item("IsReversed")
                        typNewCreditorTransaction.CurrencyID = .Item("CurrencyID")
                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typNewCreditorTransaction
    End Function

    ''' <summary>
    ''' Returns True only when ExecSQL reports success for the generated INSERT. A failed execution
    ''' is reported through Err_Handler using the connector's stored exception, and the function
    ''' returns False.
    ''' </summary>
    Public Shared Function InsertCreditorTransaction(typCreditorTransaction As cls_CreditorTransaction, typConnection As clsConnectionVars) As Boolean
        InsertCreditorTransaction = False
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_CreditorTransaction(typCreditorTransaction, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                InsertCreditorTransaction = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return InsertCreditorTransaction
    End Function

    ''' <summary>
    ''' Builds a single INSERT for one transaction. ID is not in the column list, so the database
    ''' supplies it. The two optional arguments, when not empty, are written verbatim as SQL text in
    ''' place of the object's DocumentReferenceID or PaymentReferenceID. A caller building a batch
    ''' can use them to pass an expression, such as a variable, instead of a fixed number.
    ''' </summary>
    Public Shared Function GetSQL_Insert_CreditorTransaction(typCreditorTransaction As cls_CreditorTransaction, typConnection As clsConnectionVars, Optional sSQL_PaymentRefID As String = "", Optional sSQL_DocRefID As String = "") As String
        GetSQL_Insert_CreditorTransaction = ""
        Try
            With typCreditorTransaction
                GetSQL_Insert_CreditorTransaction = " INSERT INTO [FMS_CreditorTransaction] "
                GetSQL_Insert_CreditorTransaction &= " ( "
                GetSQL_Insert_CreditorTransaction &= "  [TransactionTypeID] "
                GetSQL_Insert_CreditorTransaction &= ", [DocumentTypeID] "
                GetSQL_Insert_CreditorTransaction &= ", [DocumentReferenceID] "
                GetSQL_Insert_CreditorTransaction &= ", [CreditorID] "
                GetSQL_Insert_CreditorTransaction &= ", [OriginalDate] "
                GetSQL_Insert_CreditorTransaction &= ", [RecordDate] "
                GetSQL_Insert_CreditorTransaction &= ", [TransactionDate] "
                GetSQL_Insert_CreditorTransaction &= ", [TransactionAmount] "
                GetSQL_Insert_CreditorTransaction &= ", [DueDate] "
                GetSQL_Insert_CreditorTransaction &= ", [GLPeriodID] "
                GetSQL_Insert_CreditorTransaction &= ", [OriginalAmount] "
                GetSQL_Insert_CreditorTransaction &= ", [OpeningBalanceAmount] "
                GetSQL_Insert_CreditorTransaction &= ", [ClosingBalanceAmount] "
                GetSQL_Insert_CreditorTransaction &= ", [PaymentTypeID] "
                GetSQL_Insert_CreditorTransaction &= ", [PaymentReferenceID] "
                GetSQL_Insert_CreditorTransaction &= ", [GLPeriodID_FullyPaid_Allocated] "
                GetSQL_Insert_CreditorTransaction &= ", [Notes] "
                GetSQL_Insert_CreditorTransaction &= ", [AutoAllocation] "
                GetSQL_Insert_CreditorTransaction &= ", [IsReversed] "
                GetSQL_Insert_CreditorTransaction &= ", [CurrencyID] "
                GetSQL_Insert_CreditorTransaction &= " ) "
                GetSQL_Insert_CreditorTransaction &= " VALUES "
                GetSQL_Insert_CreditorTransaction &= " ( "
                GetSQL_Insert_CreditorTransaction &= "  " & .TransactionTypeID
                GetSQL_Insert_CreditorTransaction &= ", " & .DocumentTypeID
                ' An empty sSQL_DocRefID means the object's own numeric DocumentReferenceID is
                ' used.
                If sSQL_DocRefID = "" Then
                    GetSQL_Insert_CreditorTransaction &= ", " & .DocumentReferenceID
                Else
                    GetSQL_Insert_CreditorTransaction &= ", " & sSQL_DocRefID
                End If
                GetSQL_Insert_CreditorTransaction &= ", " & .CreditorID
                GetSQL_Insert_CreditorTransaction &= ", " & typConnection.dbcConnector.Date2SQL(.OriginalDate)
                GetSQL_Insert_CreditorTransaction &= ", " & typConnection.dbcConnector.Date2SQL(.RecordDate)
                ' TransactionDate is always set to the server's getdate(). Any TransactionDate
                ' held on the object is ignored on insert, but GetSQL_Update_CreditorTransaction
                ' writes the object's value.
                GetSQL_Insert_CreditorTransaction &= ", getdate() "
                GetSQL_Insert_CreditorTransaction &= ", " & .TransactionAmount
                GetSQL_Insert_CreditorTransaction &= ", " & typConnection.dbcConnector.Date2SQL(.DueDate)
                GetSQL_Insert_CreditorTransaction &= ", " & .GLPeriodID
                GetSQL_Insert_CreditorTransaction &= ", " & .OriginalAmount
                GetSQL_Insert_CreditorTransaction &= ", " & .OpeningBalanceAmount
                GetSQL_Insert_CreditorTransaction &= ", " & .ClosingBalanceAmount
                GetSQL_Insert_CreditorTransaction &= ", " & .PaymentTypeID
                ' Same substitution rule as the document reference: non-empty text replaces
                ' PaymentReferenceID verbatim.
                If sSQL_PaymentRefID = "" Then
                    GetSQL_Insert_CreditorTransaction &= ", " & .PaymentReferenceID
                Else
                    GetSQL_Insert_CreditorTransaction &= ", " & sSQL_PaymentRefID
                End If
                GetSQL_Insert_CreditorTransaction &= ", " & .GLPeriodID_FullyPaid_Allocated
                ' Notes is the only text column and goes through Str2SQL; every other value is
                ' concatenated as it stands.
                GetSQL_Insert_CreditorTransaction &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Insert_CreditorTransaction &= ", " & .AutoAllocation
                GetSQL_Insert_CreditorTransaction &= ", " & .IsReversed
                GetSQL_Insert_CreditorTransaction &= ", " & .CurrencyID
                ' The two trailing newlines keep this statement apart from the next one when
                ' several inserts are joined into one batch.
                GetSQL_Insert_CreditorTransaction &= " ) " & vbNewLine & vbNewLine
            End With

        Catch ex As Exception
            ' On error the text becomes a call to LogCriticalError with this method's name, so a
            ' batch built from the result still runs and records the failure instead of holding a
            ' half-built INSERT.
            GetSQL_Insert_CreditorTransaction = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds an UPDATE that overwrites every listed column of the row whose ID matches the object.
    ''' Used alone, or repeatedly by GetSQL_UpdateForwardTransactions, which joins the results; the
    ''' leading space on each fragment keeps the joined statements apart.
    ''' </summary>
    Public Shared Function GetSQL_Update_CreditorTransaction(typCreditorTransaction As cls_CreditorTransaction, typConnection As clsConnectionVars) As String
        GetSQL_Update_CreditorTransaction = ""
        Try
            With typCreditorTransaction
                GetSQL_Update_CreditorTransaction = " UPDATE [FMS_CreditorTransaction] "
                GetSQL_Update_CreditorTransaction &= " SET "
                GetSQL_Update_CreditorTransaction &= "  [TransactionTypeID] = " & .TransactionTypeID
                GetSQL_Update_CreditorTransaction &= ", [DocumentTypeID] = " & .DocumentTypeID
                GetSQL_Update_CreditorTransaction &= ", [DocumentReferenceID] = " & .DocumentReferenceID
                GetSQL_Update_CreditorTransaction &= ", [CreditorID] = " & .CreditorID
                GetSQL_Update_CreditorTransaction &= ", [OriginalDate] = " & typConnection.dbcConnector.Date2SQL(.OriginalDate)
                GetSQL_Update_CreditorTransaction &= ", [RecordDate] = " & typConnection.dbcConnector.Date2SQL(.RecordDate)
                GetSQL_Update_CreditorTransaction &= ", [TransactionDate] = " & typConnection.dbcConnector.Date2SQL(.TransactionDate)
                GetSQL_Update_CreditorTransaction &= ", [TransactionAmount] = " & .TransactionAmount
                GetSQL_Update_CreditorTransaction &= ", [DueDate] = " & typConnection.dbcConnector.Date2SQL(.DueDate)
                GetSQL_Update_CreditorTransaction &= ", [GLPeriodID] = " & .GLPeriodID
                GetSQL_Update_CreditorTransaction &= ", [OriginalAmount] = " & .OriginalAmount
                GetSQL_Update_CreditorTransaction &= ", [OpeningBalanceAmount] = " & .OpeningBalanceAmount
                GetSQL_Update_CreditorTransaction &= ", [ClosingBalanceAmount] = " & .ClosingBalanceAmount
                GetSQL_Update_CreditorTransaction &= ", [PaymentTypeID] = " & .PaymentTypeID
                GetSQL_Update_CreditorTransaction &= ", [PaymentReferenceID] = " & .PaymentReferenceID
                GetSQL_Update_CreditorTransaction &= ", [GLPeriodID_FullyPaid_Allocated] = " & .GLPeriodID_FullyPaid_Allocated
                ' Notes and CurrencyID are not in the SET list, so an update leaves their stored
                ' values unchanged.
                GetSQL_Update_CreditorTransaction &= ", [AutoAllocation] = " & .AutoAllocation
                GetSQL_Update_CreditorTransaction &= ", [IsReversed] = " & .IsReversed
                ' The row is found only by ID, so an object with a default ID of 0 matches
                ' whatever row has that ID, if any.
                GetSQL_Update_CreditorTransaction &= " WHERE "
                GetSQL_Update_CreditorTransaction &= " [ID] "
                GetSQL_Update_CreditorTransaction &= " = "
                GetSQL_Update_CreditorTransaction &= .ID
            End With

        Catch ex As Exception
            GetSQL_Update_CreditorTransaction = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetSQL_UpdateCreditorTxn_GLPeriodID_FullyPaid(lDocumentTypeID As Long, lDocumentReferenceID As Long, bDeclareVariables As Boolean, typConnection As clsConnectionVars) As String
        GetSQL_UpdateCreditorTxn_GLPeriodID_FullyPaid = ""
        Try
            Dim sSearch As String = ""
            ' One filter on the document, reused for the sum, the MAX subquery and both UPDATEs,
            ' so all of them work on the same set of rows.
            sSearch = " WHERE DocumentTypeID = " & lDocumentTypeID
            sSearch &= " AND DocumentReferenceID = " & lDocumentReferenceID

            ' Pass True for the first block in a batch only; T-SQL rejects declaring the same
            ' variable twice in one batch.
            If bDeclareVariables = True Then GetSQL_UpdateCreditorTxn_GLPeriodID_FullyPaid &= "DECLARE @TotalAmount as Decimal(18,6)"
            ' With no matching rows SUM yields NULL, and NULL = 0 is not true, so control goes to
            ' the ELSE branch, whose updates then touch no rows.
            GetSQL_UpdateCreditorTxn_GLPeriodID_FullyPaid &= "SET @TotalAmount = (SELECT SUM(TransactionAmount) FROM FMS_CreditorTransaction"
            GetSQL_UpdateCreditorTxn_GLPeriodID_FullyPaid &= sSearch & ")"
            GetSQL_UpdateCreditorTxn_GLPeriodID_FullyPaid &= "IF @TotalAmount = 0" & vbNewLine
            GetSQL_UpdateCreditorTxn_GLPeriodID_FullyPaid &= "BEGIN" & vbNewLine
            ' Zero total: every row of the document gets the latest GLPeriodID among its rows. For
            ' example, rows in periods 12, 14 and 15 summing to zero all get 15.
            GetSQL_UpdateCreditorTxn_GLPeriodID_FullyPaid &= vbTab & "UPDATE FMS_CreditorTransaction SET GLPeriodID_FullyPaid_Allocated = ("
            GetSQL_UpdateCreditorTxn_GLPeriodID_FullyPaid &= "SELECT MAX(GLPeriodID) FROM FMS_CreditorTransaction "
            GetSQL_UpdateCreditorTxn_GLPeriodID_FullyPaid &= sSearch & ")" & vbNewLine
            GetSQL_UpdateCreditorTxn_GLPeriodID_FullyPaid &= sSearch & vbNewLine
            GetSQL_UpdateCreditorTxn_GLPeriodID_FullyPaid &= "END" & vbNewLine
            GetSQL_UpdateCreditorTxn_GLPeriodID_FullyPaid &= "ELSE" & vbNewLine
            GetSQL_UpdateCreditorTxn_GLPeriodID_FullyPaid &= "BEGIN" & vbNewLine
            ' Non-zero total: every row of the document is first reset to -1.
            GetSQL_UpdateCreditorTxn_GLPeriodID_FullyPaid &= vbTab & "UPDATE FMS_CreditorTransaction SET GLPeriodID_FullyPaid_Allocated = -1" & sSearch
            GetSQL_UpdateCreditorTxn_GLPeriodID_FullyPaid &= vbTab & "UPDATE FMS_CreditorTransaction SET GLPeriodID_FullyPaid_Allocated = 0 WHERE ID ="
            ' Then only the most recent row is set to 0, chosen by RecordDate and, for equal
            ' dates, the higher ID.
            GetSQL_UpdateCreditorTxn_GLPeriodID_FullyPaid &= " (SELECT TOP 1 ID FROM FMS_CreditorTransaction " & sSearch
            GetSQL_UpdateCreditorTxn_GLPeriodID_FullyPaid &= " ORDER BY RecordDate DESC, ID DESC)"
            GetSQL_UpdateCreditorTxn_GLPeriodID_FullyPaid &= "END"
        Catch ex As Exception
            GetSQL_UpdateCreditorTxn_GLPeriodID_FullyPaid = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns concatenated UPDATE statements that recompute the opening and closing balances of
    ''' rows recorded after typTransaction on the same document, chaining each from the previous
    ''' closing balance. The balances are only changed in memory and in the returned text; the
    ''' caller must execute it. An empty string means there was nothing to update, and "-1" means a
    ''' read or processing error.
    ''' </summary>
    Public Shared Function GetSQL_UpdateForwardTransactions(ByVal typTransaction As cls_CreditorTransaction, ByVal typConnection As clsConnectionVars) As String
        GetSQL_UpdateForwardTransactions = ""
        Try
            Dim typTempTransactionData As cls_CreditorTransaction
            Dim sSearchClause As String = ""
            Dim sSQL As String = ""
            Dim dsDataset As DataSet
            Dim i As Integer
            Dim decRunningBalance As Decimal
            Dim bSecondTransReached As Boolean

            ' Only rows with a strictly later RecordDate on the same document are read, in
            ' RecordDate then ID order, which is the order the balances chain in.
            sSearchClause = " WHERE RecordDate > " & typConnection.dbcConnector.Date2SQL(typTransaction.RecordDate)
            sSearchClause &= " AND DocumentTypeID = " & typTransaction.DocumentTypeID
            sSearchClause &= " AND DocumentReferenceID = " & typTransaction.DocumentReferenceID
            sSearchClause &= " ORDER BY RecordDate, ID "
            sSQL = GetSQL_CreditorTransaction(typConnection, sSearchClause)
            dsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    ' "-1" is the failure marker here, not SQL; callers must test for it before
                    ' running the result.
                    GetSQL_UpdateForwardTransactions = "-1"
                Case TrueFalseErrorType.True
                    'no transactions forward of the current transaction
                Case TrueFalseErrorType.False
                    For i = 0 To dsDataset.Tables(0).Rows.Count - 1
                        typTempTransactionData = Populate_CreditorTransaction(dsDataset, typConnection, i)
                        ' A row dated earlier than the transaction sets the transaction's own
                        ' opening balance to that row's closing balance, and its closing balance
                        ' to that opening plus its amount.
                        If typTempTransactionData.RecordDate < typTransaction.RecordDate Then 'i.e. Transactions with earlier record dates than the current txn
                            With typTransaction
                                .OpeningBalanceAmount = typTempTransactionData.ClosingBalanceAmount
                                .ClosingBalanceAmount = .OpeningBalanceAmount + .TransactionAmount
                            End With
                        Else
                            ' At the first row not dated earlier, the running balance is seeded
                            ' from the transaction's closing balance. The flag then stops later
                            ' rows from reseeding it.
                            If bSecondTransReached = False Then
                                decRunningBalance = typTransaction.ClosingBalanceAmount
                            End If
                            bSecondTransReached = True
                            With typTempTransactionData
                                .OpeningBalanceAmount = decRunningBalance
                                .ClosingBalanceAmount = .OpeningBalanceAmount + .TransactionAmount
                                ' Each row's UPDATE is generated after its balances are changed,
                                ' so the statement carries the new values.
                                GetSQL_UpdateForwardTransactions &= GetSQL_Update_CreditorTransaction(typTempTransactionData, typConnection)
                                ' Example: transaction closing balance 100, later rows with
                                ' amounts 20 and -50. The first row opens at 100 and closes at
                                ' 120. The running balance becomes 120, so the second row opens at
                                ' 120 and closes at 70.
                                decRunningBalance += .TransactionAmount
                            End With
                        End If
                    Next
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Any exception drops the partly built text and returns the "-1" marker.
            GetSQL_UpdateForwardTransactions = "-1"
        End Try
    End Function

    ''' <summary>
    ''' Builds a DELETE for the single row whose ID matches the object; no other rows, including
    ''' related rows of the same document, are touched.
    ''' </summary>
    Public Shared Function GetSQL_Delete_CreditorTransaction(typCreditorTransaction As cls_CreditorTransaction, typConnection As clsConnectionVars) As String
        GetSQL_Delete_CreditorTransaction = ""
        Try
            GetSQL_Delete_CreditorTransaction = " DELETE [FMS_CreditorTransaction] "
            GetSQL_Delete_CreditorTransaction &= " WHERE "
            GetSQL_Delete_CreditorTransaction &= " [ID] = " & typCreditorTransaction.ID
        Catch ex As Exception
            GetSQL_Delete_CreditorTransaction = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds the SELECT that Populate_CreditorTransaction reads. Its column list must keep the
    ''' column names that method expects, or reading a row will throw.
    ''' </summary>
    Public Shared Function GetSQL_CreditorTransaction(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        GetSQL_CreditorTransaction = ""
        Try
            GetSQL_CreditorTransaction = " SELECT "
            GetSQL_CreditorTransaction &= "  [ID] "
            GetSQL_CreditorTransaction &= ", [TransactionTypeID] "
            GetSQL_CreditorTransaction &= ", [DocumentTypeID] "
            GetSQL_CreditorTransaction &= ", [DocumentReferenceID] "
            GetSQL_CreditorTransaction &= ", [CreditorID] "
            GetSQL_CreditorTransaction &= ", [OriginalDate] "
            GetSQL_CreditorTransaction &= ", [RecordDate] "
            GetSQL_CreditorTransaction &= ", [TransactionDate] "
            GetSQL_CreditorTransaction &= ", [TransactionAmount] "
            GetSQL_CreditorTransaction &= ", [DueDate] "
            GetSQL_CreditorTransaction &= ", [GLPeriodID] "
            GetSQL_CreditorTransaction &= ", [OriginalAmount] "
            GetSQL_CreditorTransaction &= ", [OpeningBalanceAmount] "
            GetSQL_CreditorTransaction &= ", [ClosingBalanceAmount] "
            GetSQL_CreditorTransaction &= ", [PaymentTypeID] "
            GetSQL_CreditorTransaction &= ", [PaymentReferenceID] "
            GetSQL_CreditorTransaction &= ", [GLPeriodID_FullyPaid_Allocated] "
            GetSQL_CreditorTransaction &= ", [Notes] "
            GetSQL_CreditorTransaction &= ", [AutoAllocation] "
            GetSQL_CreditorTransaction &= ", [IsReversed] "
            GetSQL_CreditorTransaction &= ", [CurrencyID] "
            GetSQL_CreditorTransaction &= " FROM [FMS_CreditorTransaction] "
            ' sCondition is appended verbatim, so it can carry a WHERE as well as an ORDER BY, as
            ' GetSQL_UpdateForwardTransactions passes.
            GetSQL_CreditorTransaction &= sCondition
        Catch ex As Exception
            GetSQL_CreditorTransaction = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Looks up one transaction by primary key through the search-clause overload; a missing ID
    ''' gives a default-valued object.
    ''' </summary>
    Public Shared Function GetCreditorTransaction(lCreditorTransactionID As Long, typConnection As clsConnectionVars) As cls_CreditorTransaction
        Dim typCreditorTransaction As New cls_CreditorTransaction
        Try
            typCreditorTransaction = GetCreditorTransaction(" WHERE [ID] = " & lCreditorTransactionID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCreditorTransaction
    End Function

    ''' <summary>
    ''' Returns the latest transaction of a document recorded on or before dteDate. SELECT * works
    ''' only because the table's column names match those Populate_CreditorTransaction reads.
    ''' </summary>
    Public Shared Function GetCreditorTransaction(lDocTypeID As Long, lDocRefID As Long, dteDate As Date, typConnection As clsConnectionVars) As cls_CreditorTransaction
        Dim typCreditorTransaction As New cls_CreditorTransaction
        Try
            Dim strSQL As String = ""
            strSQL = "SELECT TOP 1 * FROM [FMS_CreditorTransaction] "
            strSQL &= " WHERE [DocumentTypeID] = " & lDocTypeID
            strSQL &= " AND [DocumentReferenceID] = " & lDocRefID
            strSQL &= " AND " & vbNewLine
            strSQL &= " FMS_CreditorTransaction.[RecordDate] <= " & typConnection.dbcConnector.Date2SQL(dteDate) & vbNewLine
            ' Newest RecordDate first, with the higher ID breaking ties on the same date, so TOP 1
            ' picks the last entry for that date.
            strSQL &= " ORDER BY [RecordDate] DESC, [ID] DESC"
            typCreditorTransaction = Populate_CreditorTransaction(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCreditorTransaction
    End Function

    ''' <summary>
    ''' Runs the standard SELECT with the given clause and fills from the first returned row only;
    ''' any further rows are ignored.
    ''' </summary>
    Public Shared Function GetCreditorTransaction(sSearchClause As String, typConnection As clsConnectionVars) As cls_CreditorTransaction
        Dim typCreditorTransaction As New cls_CreditorTransaction
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_CreditorTransaction(typConnection, sSearchClause)
            typCreditorTransaction = Populate_CreditorTransaction(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCreditorTransaction
    End Function

    ''' <summary>
    ''' Binds the list box to the parameter entries of type CREDITOR_TXN_RECORD_TYPE, showing
    ''' Description and returning NumField1 as each item's value. Returns False only when an
    ''' exception is caught.
    ''' </summary>
    Public Shared Function FillRecordTypesToCheckListbox(ByRef lstCheckListbox As ListBox, typConnection As clsConnectionVars) As Boolean
        FillRecordTypesToCheckListbox = False
        Try
            Dim dvData As DataView
            FillRecordTypesToCheckListbox = True
            dvData = typConnection.prmParameters.GetParamDataView("CREDITOR_TXN_RECORD_TYPE", True, False)
            ' Sorting the view by NumField1 orders the list by the stored value rather than by
            ' description text.
            dvData.Sort = "NumField1"
            With lstCheckListbox
                .DataSource = dvData
                .DisplayMember = "Description"
                .ValueMember = "NumField1"
            End With
            FillRecordTypesToCheckListbox = True
        Catch ex As Exception
            FillRecordTypesToCheckListbox = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Runs the creditor aged-balance query for one creditor and period and returns its dataset. A
    ''' zero creditor or blank period returns Nothing. A missing stored statement or a failed read
    ''' returns an empty DataSet instead, so callers must handle both cases.
    ''' </summary>
    Public Shared Function GetAgeings(ByVal lCreditorID As Long, sPeriod As String, typConnection As clsConnectionVars) As DataSet
        Dim dsDataSet As New DataSet
        Try
            If lCreditorID = 0 Or sPeriod.Trim = "" Then Return Nothing

            Dim sSQL As String = ""
            Dim dsStatement As DataSet
            Dim dteExchangeRateDate As Date = Today.Date

            ' The query text itself is stored in the SQL_Statements table under this name and
            ' filled in below by replacing placeholders.
            sSQL = "SELECT SQL_Statement FROM SQL_Statements WHERE Name = 'frmCreditorATBListing'"
            dsStatement = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsStatement)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return dsDataSet
                Case TrueFalseErrorType.True
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "SQL Statement for Creditor ATB not found.", MsgBoxStyle.Critical)
                    Return dsDataSet
                Case TrueFalseErrorType.False
                    sSQL = dsStatement.Tables(0).Rows(0)("SQL_Statement").ToString
            End Select
            Dim strSB As New System.Text.StringBuilder(sSQL)
            ' Single quotes are doubled because the period is placed inside a quoted SQL literal
            ' in the stored text.
            strSB.Replace("%Current%", sPeriod.Replace("'", "''"))
            ' Each ageing bucket's placeholder gets the period shifted back by that bucket through
            ' GetAdjustedPeriod. A period that is not six characters gives an empty replacement.
            strSB.Replace("%30Days%", GetAdjustedPeriod(sPeriod, eCreditorAcctTxnAgeing.ThirtyDays, typConnection))
            strSB.Replace("%60Days%", GetAdjustedPeriod(sPeriod, eCreditorAcctTxnAgeing.SixtyDays, typConnection))
            strSB.Replace("%90Days%", GetAdjustedPeriod(sPeriod, eCreditorAcctTxnAgeing.NinetyDays, typConnection))
            strSB.Replace("%120Days%", GetAdjustedPeriod(sPeriod, eCreditorAcctTxnAgeing.OneTwentyPlusDays, typConnection))
            ' The first four characters of the period are read as the year; a period shorter than
            ' four characters throws here, and the Catch below then returns the empty dataset.
            Dim iLastYr As Integer = CInt(Val(sPeriod.Substring(0, 4)))
            ' Every occurrence of the year digits in the period is replaced by the year before it,
            ' so "202403" becomes "202303".
            strSB.Replace("%LastYear%", sPeriod.Replace(iLastYr, iLastYr - 1).Replace("'", "''"))
            ' The generic filter placeholder is cleared, because the creditor filter is appended
            ' as a WHERE clause after the stored text.
            strSB.Replace("%Generate_Where%", "")
            strSB.Replace("%LangID%", sysInfo.CurrentLanguageID)
            ' Exchange rates are always taken at today's date, not at the period's date.
            strSB.Replace("%ExchangeRateDate%", typConnection.dbcConnector.Date2SQL(dteExchangeRateDate.Date))

            strSB.Append(vbNewLine)
            ' This assumes the stored statement ends where a WHERE can follow and exposes the
            ' CreditorAgedBalance alias.
            strSB.Append(" WHERE [CreditorAgedBalance].[CreditorID] = ")
            strSB.Append(lCreditorID)

            sSQL = strSB.ToString
            dsDataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Only a read error is reported; an empty result is returned as is.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDataSet)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return dsDataSet
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dsDataSet
    End Function

    ''' <summary>
    ''' Shifts a six-character YYYYMM period back by the numeric value of the ageing enum, read as a
    ''' count of months. BBF and Current return the period unchanged. Any other length returns an
    ''' empty string.
    ''' </summary>
    Public Shared Function GetAdjustedPeriod(sPeriod As String, eAgeing As eCreditorAcctTxnAgeing, typConnection As clsConnectionVars) As String
        GetAdjustedPeriod = ""
        Try
            Dim iAdjYr As Integer
            Dim iAdjMth As Integer
            Dim sCurrentPeriod As String = sPeriod.Trim
            Dim bYearIsAdjusted As Boolean = False

            ' Periods that are not exactly six characters after trimming fall through and return
            ' "".
            If sPeriod.Trim.Length <> 6 Then

            Else
                Select Case eAgeing
                    Case eCreditorAcctTxnAgeing.BBF, eCreditorAcctTxnAgeing.Current
                        ' sPeriod is returned untrimmed here, while the other branches work from
                        ' the trimmed copy.
                        GetAdjustedPeriod = sPeriod
                    Case Else 'i.e. get adjusted period for Month and Year separately
                        iAdjYr = Val(Mid(sCurrentPeriod, 1, 4))
                        iAdjMth = Val(Mid(sCurrentPeriod, 5, 2))
                        ' Using <= also wraps when the month equals the shift, which avoids month
                        ' 00. For example, with a value of 3, 202403 gives month 15 - 3 = 12 of
                        ' 2023, that is 202312, and 202405 gives 202402 with no wrap.
                        If iAdjMth <= eAgeing Then
                            iAdjMth = iAdjMth + 12
                            bYearIsAdjusted = True
                        End If
                        iAdjMth = iAdjMth - eAgeing
                        If bYearIsAdjusted Then iAdjYr = iAdjYr - 1
                        ' Both parts are zero-padded so the result keeps the six-character YYYYMM
                        ' form.
                        GetAdjustedPeriod = Format(iAdjYr, "0000") & Format(iAdjMth, "00")
                End Select
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Reads the month-to-date movement totals for one creditor and GL period into a
    ''' cls_CreditorMonthlyMovement. No matching row, or an error, leaves every total at its default
    ''' value.
    ''' </summary>
    Public Shared Function GetMTDMovements(lCreditorID As Long, sPeriod As String, typConnection As clsConnectionVars, Optional lRow As Long = 0) As cls_CreditorMonthlyMovement
        Dim typCreditorMovement As New cls_CreditorMonthlyMovement
        Try
            Dim dsDataSet As New DataSet
            With typConnection.dbcConnector
                dsDataSet = .GetDataSet(GetSQL_MTDMovements(lCreditorID, sPeriod, typConnection))
                Select Case .DatasetIsEmpty(dsDataSet)
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                    Case TrueFalseErrorType.True
                    Case TrueFalseErrorType.False
                        ' lRow defaults to the first row; the query is expected to give at most
                        ' one row per creditor and period.
                        With dsDataSet.Tables(0).Rows(lRow)
                            typCreditorMovement.MTDCredits = .Item("MTDCredits")
                            typCreditorMovement.MTDInvoices = .Item("MTDInvoices")
                            typCreditorMovement.MTDJournals = .Item("MTDJournals")
                            typCreditorMovement.MTDPayments = .Item("MTDPayments")
                            typCreditorMovement.MTDAdjustments = .Item("MTDAdjustments")
                            typCreditorMovement.MTDWithholdingTax = .Item("MTDWithholdingTax")
                        End With
                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCreditorMovement
    End Function

    ''' <summary>
    ''' Selects the six movement columns for a creditor, matching the period through the GL
    ''' calendar's GLPeriod text rather than by period ID.
    ''' </summary>
    Public Shared Function GetSQL_MTDMovements(lCreditorID As Long, sPeriod As String, typConnection As clsConnectionVars) As String
        GetSQL_MTDMovements = ""
        Try
            GetSQL_MTDMovements = " SELECT "
            GetSQL_MTDMovements &= vbNewLine & " MTDInvoices "
            GetSQL_MTDMovements &= vbNewLine & " ,MTDCredits "
            GetSQL_MTDMovements &= vbNewLine & " ,MTDPayments "
            GetSQL_MTDMovements &= vbNewLine & " ,MTDJournals "
            GetSQL_MTDMovements &= vbNewLine & " ,MTDAdjustments "
            GetSQL_MTDMovements &= vbNewLine & " ,MTDWithholdingTax "
            GetSQL_MTDMovements &= vbNewLine & " FROM [FMS_CreditorMonthlyMovement] AS [CtrMthMvt] "
            GetSQL_MTDMovements &= vbNewLine & " LEFT JOIN [FMS_GL_Calendar] AS [GLCalendar] ON [CtrMthMvt ].[GLPeriodID] = [GLCalendar].[ID] "
            ' The period is quoted with single quotes doubled; the creditor ID is numeric and
            ' concatenated directly.
            GetSQL_MTDMovements &= vbNewLine & " WHERE [CreditorID] = " & lCreditorID & " AND [GLCalendar].[GLPeriod] = '" & Replace(sPeriod, "'", "''") & "' "
        Catch ex As Exception
            GetSQL_MTDMovements = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the creditor's balance at the start of sPeriod. It returns 0 for a creditor ID below
    ''' 1, an empty result, a NULL balance or an error, so a true zero balance looks the same as a
    ''' failure.
    ''' </summary>
    Public Shared Function GetOpeningBalance(lCreditorID As Long, sPeriod As String, typConnection As clsConnectionVars) As Decimal
        GetOpeningBalance = 0
        Try
            If lCreditorID < 1 Then Exit Function

            Dim dsDataSet As New DataSet
            With typConnection.dbcConnector
                dsDataSet = .GetDataSet(GetSQL_OpeningBalance(lCreditorID, sPeriod, typConnection))
                Select Case .DatasetIsEmpty(dsDataSet)
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                    Case TrueFalseErrorType.True
                    Case TrueFalseErrorType.False
                        ' The query always aliases its single result column as OpeningBalance; a
                        ' NULL there keeps the 0 default.
                        If Not IsDBNull(dsDataSet.Tables(0).Rows(0).Item("OpeningBalance")) Then
                            GetOpeningBalance = dsDataSet.Tables(0).Rows(0).Item("OpeningBalance")
                        End If
                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetSQL_OpeningBalance(lCreditorID As Long, sPeriod As String, typConnection As clsConnectionVars) As String
        GetSQL_OpeningBalance = ""
        Try
            GetSQL_OpeningBalance &= " DECLARE @CreditorID AS BIGINT "
            GetSQL_OpeningBalance &= vbNewLine & " SET @CreditorID = " & lCreditorID
            GetSQL_OpeningBalance &= vbNewLine & " DECLARE @Period AS NVARCHAR(50) "
            GetSQL_OpeningBalance &= vbNewLine & " SET @Period = '" & Replace(sPeriod, "'", "''") & "' "
            GetSQL_OpeningBalance &= vbNewLine & " SELECT "
            ' CASE turns a missing side into 0. If the YR subquery has no row, though, the outer
            ' query returns no rows, and the caller then returns 0.
            GetSQL_OpeningBalance &= vbNewLine & " CASE WHEN YR.YearEndBalance IS NULL THEN 0 ELSE YR.YearEndBalance END "
            GetSQL_OpeningBalance &= vbNewLine & " - "
            GetSQL_OpeningBalance &= vbNewLine & " CASE WHEN MTH.MthMvtSum IS NULL THEN 0 ELSE MTH.MthMvtSum END "
            GetSQL_OpeningBalance &= vbNewLine & " AS [OpeningBalance] "
            GetSQL_OpeningBalance &= vbNewLine & " FROM "
            GetSQL_OpeningBalance &= vbNewLine & " ( "
            ' YR takes the CurrentBalance of the creditor's yearly movement row for the year
            ' holding the latest calendar period at or before @Period.
            GetSQL_OpeningBalance &= vbNewLine & " SELECT TOP 1 "
            GetSQL_OpeningBalance &= vbNewLine & " [CtrYrMvt].[CurrentBalance] AS [YearEndBalance] "
            GetSQL_OpeningBalance &= vbNewLine & " , 0 AS [MthMvtSum] "
            GetSQL_OpeningBalance &= vbNewLine & " , [GLCalendar1].[GLPeriod] AS [MaxPeriod] "
            ' Both subqueries emit a constant ID of 1 so the LEFT JOIN pairs them into one row,
            ' keeping the year balance even when there are no monthly movements.
            GetSQL_OpeningBalance &= vbNewLine & " , 1 AS [ID] "
            GetSQL_OpeningBalance &= vbNewLine & "  FROM "
            GetSQL_OpeningBalance &= vbNewLine & " [FMS_CreditorYearlyMovement] AS [CtrYrMvt] "
            GetSQL_OpeningBalance &= vbNewLine & " LEFT JOIN [FMS_GL_Calendar] as [GLCalendar1] ON [GLCalendar1].[GLPeriod] <= @Period "
            GetSQL_OpeningBalance &= vbNewLine & " LEFT JOIN [FMS_GL_Year] as [GLYear1] ON [GLYear1].[ID] = [GLCalendar1].[YearID] "
            GetSQL_OpeningBalance &= vbNewLine & " WHERE [CtrYrMvt].[CreditorID] = @CreditorID and [CtrYrMvt].[GLYearID] = [GLYear1].[ID] "
            GetSQL_OpeningBalance &= vbNewLine & " ORDER BY [GLCalendar1].[GLPeriod] DESC "
            GetSQL_OpeningBalance &= vbNewLine & " ) AS [YR] "
            GetSQL_OpeningBalance &= vbNewLine & " Left JOIN "
            GetSQL_OpeningBalance &= vbNewLine & " ( "
            GetSQL_OpeningBalance &= vbNewLine & " SELECT "
            GetSQL_OpeningBalance &= vbNewLine & " 0 AS [YearEndBalance] "
            ' MTH adds all six movement types for the creditor into one sum.
            GetSQL_OpeningBalance &= vbNewLine & " , Sum (MTDInvoices + MTDCredits +  MTDPayments  + MTDJournals + MTDAdjustments + MTDWithholdingTax) as [MthMvtSum] "
            GetSQL_OpeningBalance &= vbNewLine & " , 0 AS [MaxPeriod] "
            GetSQL_OpeningBalance &= vbNewLine & " , 1 AS [ID] "
            GetSQL_OpeningBalance &= vbNewLine & " FROM "
            GetSQL_OpeningBalance &= vbNewLine & " [FMS_CreditorMonthlyMovement] AS [CtrMthMvt] "
            GetSQL_OpeningBalance &= vbNewLine & " LEFT JOIN [FMS_GL_Calendar] AS [GLCalendar] ON [CtrMthMvt].[GLPeriodID] = [GLCalendar].[ID] "
            GetSQL_OpeningBalance &= vbNewLine & " LEFT JOIN [FMS_GL_Calendar] AS [GLCalendar1] ON [GLCalendar1].[GLPeriod] = @Period "
            GetSQL_OpeningBalance &= vbNewLine & " LEFT JOIN [FMS_GL_Year] AS [GLYear1] ON [GLYear1].[ID] = [GLCalendar1].[YearID] "
            GetSQL_OpeningBalance &= vbNewLine & " LEFT JOIN [FMS_CreditorYearlyMovement] AS [CtrYrMvt] ON ([CtrYrMvt].[GLYearID] = [GLYear1].[ID] "
            GetSQL_OpeningBalance &= vbNewLine & " AND [CtrYrMvt].[CreditorID] = @CreditorID) "
            ' Only months from @Period onward are summed. The DATEDIFF test further limits them to
            ' periods ending on or before the end of @Period's GL year.
            GetSQL_OpeningBalance &= vbNewLine & " WHERE [CtrMthMvt].[CreditorID] = @CreditorID and [GLCalendar].[GLPeriod]>= @Period "
            GetSQL_OpeningBalance &= vbNewLine & " AND DATEDIFF(d,[GLCalendar].[PeriodEndDate],[GLYear1].[EndDate]) >= 0 "
            GetSQL_OpeningBalance &= vbNewLine & " ) AS [MTH] "
            GetSQL_OpeningBalance &= vbNewLine & " ON YR.ID = MTH.ID "
        Catch ex As Exception
            GetSQL_OpeningBalance = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
