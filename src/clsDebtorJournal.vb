''' <summary>
''' Maps rows of the FMS_DebtorJournal table to and from cls_FMS_DebtorJournal objects and builds
''' the SQL text that reads, inserts, updates and deletes them. Reads go from a WHERE clause through
''' GetSQL_FMS_DebtorJournal, then the returned dataset through Populate_FMS_DebtorJournal, then
''' PopulateDebtor attaches the debtor and its addresses. Inserts and updates run the journal
''' statement and then clsDebtorJournalDistribution.SaveJournalDistributions on the connector held
''' in typConnection, so both writes share one transaction and commit together. The GetSQL_ helpers
''' only return text and never execute it. Failures are reported through typConnection.chlHandler
''' rather than thrown, so callers must check return values.
''' </summary>
Public Class clsDebtorJournal


    ''' <summary>
    ''' Copies row lRow of the first table into a new object, using row 0 by default. An empty
    ''' dataset or a connector error leaves the object with its defaults, and it is still returned,
    ''' so a caller cannot tell "not found" from a real row by the return alone.
    ''' </summary>
    Public Shared Function Populate_FMS_DebtorJournal(ByVal dtsDataset As System.Data.DataSet, ByVal typConnection As DBStructure.clsConnectionVars, Optional ByVal lRow As Long = 0) As DBStructure.cls_FMS_DebtorJournal
        '-----------------------------------------------------------------------------------------------------------------------------
        'Populates structure with passed dataset to simplify processing
        '-----------------------------------------------------------------------------------------------------------------------------
        Dim typFMS_DebtorJournal As New DBStructure.cls_FMS_DebtorJournal
        Try
            'Validate passed dataset
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                ' Empty dataset: nothing is copied and the new, default object is returned.
                Case DBConnector.TrueFalseErrorType.True

                Case DBConnector.TrueFalseErrorType.False
                    ' lRow must index an existing row; an out-of-range value raises, is caught
                    ' below and reported.
                    With dtsDataset.Tables(0).Rows(lRow)
                        typFMS_DebtorJournal.ID = .Item("ID")
                        ' ToString turns a DBNull journal number into an empty string instead of
                        ' raising.
                        typFMS_DebtorJournal.JournalNo = .Item("JournalNo").ToString
                        typFMS_DebtorJournal.InvoiceID = .Item("InvoiceID")
                        typFMS_DebtorJournal.ReasonID = .Item("ReasonID")
                        typFMS_DebtorJournal.JournalUpdated = .Item("JournalUpdated")
                        typFMS_DebtorJournal.IsDistributed = .Item("IsDistributed")
                        typFMS_DebtorJournal.DebtorID = .Item("DebtorID")
                        typFMS_DebtorJournal.Amount = .Item("Amount")
                        ' JournalDate and DueDate are the only columns checked for DBNull; when
                        ' null they keep the object's default value.
                        If Not IsDBNull(.Item("JournalDate")) Then typFMS_DebtorJournal.JournalDate = .Item("JournalDate")
                        If Not IsDBNull(.Item("DueDate")) Then typFMS_DebtorJournal.DueDate = .Item("DueDate")
                        typFMS_DebtorJournal.GLPeriodID = .Item("GLPeriodID")
                        typFMS_DebtorJournal.StatusID = .Item("StatusID")
                        typFMS_DebtorJournal.CurrencyID = .Item("CurrencyID")
                        typFMS_DebtorJournal.ExchangeRate = .Item("ExchangeRate")
                    End With
                ' DatasetIsEmpty reported an error: the connector's stored exception is passed to
                ' the handler.
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_DebtorJournal
    End Function

    ''' <summary>
    ''' Loads the debtor named by the journal's DebtorID, fills its postal and operational
    ''' addresses, and attaches it to the journal's _Debtor. Any failure is reported, and _Debtor is
    ''' then not assigned.
    ''' </summary>
    Public Shared Sub PopulateDebtor(ByVal typDebtorJournal As DBStructure.cls_FMS_DebtorJournal, _
                                     ByVal typConnection As DBStructure.clsConnectionVars)
        Try
            Dim typDebtor As cls_Debtor
            Dim sSQL As String = ""

            ' The ID is concatenated as a number. For DebtorID 42 the condition is " WHERE ID =
            ' 42".
            sSQL = clsDebtor.GetSQL_Debtor(" WHERE ID = " & typDebtorJournal.DebtorID, typConnection, False)

            ' Only the first row of the result is used.
            typDebtor = clsDebtor.Populate_Debtor(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0, False)

            ' Each address is looked up from the ID on the debtor just loaded, so this must follow
            ' Populate_Debtor.
            clsAddress.GetAddress(typConnection, typDebtor.PostalAddressID, typDebtor.PostalAddress)
            clsAddress.GetAddress(typConnection, typDebtor.OperationalAddressID, typDebtor.OperationalAddress)

            typDebtorJournal._Debtor = typDebtor
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Saves changes to an existing journal and its distributions as one unit of work. It returns
    ''' True only when the UPDATE, the distribution save and the commit all succeed. Otherwise it
    ''' rolls back and reports the connector's last error.
    ''' </summary>
    Public Shared Function UpdateFMS_DebtorJournal(ByVal typFMS_DebtorJournal As DBStructure.cls_FMS_DebtorJournal, _
                                                   ByVal typConnection As DBStructure.clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""

            ' The transaction is always opened here. Unlike InsertFMS_DebtorJournal, this method
            ' has no option for a caller-owned transaction.
            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_FMS_DebtorJournal(typFMS_DebtorJournal, typConnection)
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            'Saves journal details
            If bReturn Then bReturn = clsDebtorJournalDistribution.SaveJournalDistributions(typFMS_DebtorJournal, typConnection)

            ' Each step runs only if the previous one returned True. For example, if
            ' ExecTransaction returns False, the distributions are not saved, no commit is tried,
            ' and the rollback below runs.
            If bReturn Then bReturn = typConnection.dbcConnector.CommitTransaction()
            If Not bReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' An exception anywhere after BeginTransaction rolls back and forces the result to
            ' False.
            typConnection.dbcConnector.RollbackTransaction()
            bReturn = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Inserts a new journal with a server-generated number, copies the new identity into ID, then
    ''' saves the distributions. When bInTransaction is True, failures are returned as False without
    ''' rollback or error report. lWarehouseID selects the number prefix.
    ''' </summary>
    Public Shared Function InsertFMS_DebtorJournal(ByVal typFMS_DebtorJournal As DBStructure.cls_FMS_DebtorJournal, _
                                                   ByVal typConnection As DBStructure.clsConnectionVars, _
                                                   Optional ByVal bInTransaction As Boolean = False, Optional ByVal lWarehouseID As Long = 0) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""

            ' The prefix is read before any transaction is opened, so this lookup is not part of
            ' the insert's transaction.
            Dim sPrefix As String = clsWarehouse.GetOrderNumberPrefix_IfUsed(lWarehouseID, typConnection)

            ' When bInTransaction is True the caller owns the transaction. This method then
            ' never begins, commits or rolls back, and the caller must
            ' settle it.
            If Not bInTransaction Then typConnection.dbcConnector.BeginTransaction()

            'Generates new journal number
            sSQL = "DECLARE @JournalNo AS nvarchar(20) "
            ' GenerateNumber returns SQL text, not a number. The journal number is computed on the
            ' server into @JournalNo in the same batch as the insert. The object's own JournalNo
            ' is not used for the insert.
            sSQL &= " SET @JournalNo = (" & clsCommonFunctions.GenerateNumber("DEBTOR_JOURNAL", typConnection, sPrefix, "", False, "", 0, False) & " ) " & vbNewLine

            ' The INSERT refers to @JournalNo, so it must follow the DECLARE and SET in this same
            ' batch. Executed alone, it would fail.
            sSQL &= GetSQL_Insert_FMS_DebtorJournal(typFMS_DebtorJournal, typConnection)

            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bReturn Then
                ' ID is set before the distributions are saved, so they are saved from an object
                ' that already carries its new key. The generated JournalNo is not copied back to
                ' the object.
                typFMS_DebtorJournal.ID = typConnection.dbcConnector.Identity
            End If

            'Saves journal details
            If bReturn Then
                bReturn = clsDebtorJournalDistribution.SaveJournalDistributions(typFMS_DebtorJournal, typConnection)
            End If

            ' With a caller-owned transaction, a False result goes straight back to the caller,
            ' who must roll back and report.
            If Not bInTransaction Then
                If bReturn Then bReturn = typConnection.dbcConnector.CommitTransaction()
                If Not bReturn Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
        Catch ex As Exception
            ' A caller-owned transaction is left open even after an exception; only the returned
            ' False signals the failure.
            If Not bInTransaction Then typConnection.dbcConnector.RollbackTransaction()
            bReturn = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    Public Shared Function GetSQL_Insert_FMS_DebtorJournal(ByVal typFMS_DebtorJournal As DBStructure.cls_FMS_DebtorJournal, _
                                                           ByVal typConnection As DBStructure.clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFMS_DebtorJournal
                sSQL = " INSERT INTO [FMS_DebtorJournal] "
                sSQL &= " ( "
                sSQL &= "  [JournalNo] "
                sSQL &= ", [InvoiceID] "
                sSQL &= ", [ReasonID] "
                sSQL &= ", [JournalUpdated] "
                sSQL &= ", [IsDistributed] "
                sSQL &= ", [DebtorID] "
                sSQL &= ", [Amount] "
                sSQL &= ", [JournalDate] "
                sSQL &= ", [DueDate] "
                sSQL &= ", [GLPeriodID] "
                sSQL &= ", [StatusID] "
                sSQL &= ", [CurrencyID] "
                sSQL &= ", [ExchangeRate] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' Placeholder for the number generated earlier in the batch; the column list and
                ' value list must stay in the same order.
                sSQL &= "  @JournalNo "
                sSQL &= ", " & .InvoiceID
                sSQL &= ", " & .ReasonID
                sSQL &= ", " & .JournalUpdated
                sSQL &= ", " & .IsDistributed
                sSQL &= ", " & .DebtorID
                sSQL &= ", " & .Amount
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.JournalDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DueDate)
                sSQL &= ", " & .GLPeriodID
                sSQL &= ", " & .StatusID
                sSQL &= ", " & .CurrencyID
                sSQL &= ", " & .ExchangeRate
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' On failure, the method returns a call to LogCriticalError named after this method. A
            ' caller that runs the text then logs instead of inserting.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE that overwrites every column, including JournalNo, which is quoted through
    ''' Str2SQL, for the row whose ID matches the object. The SET order differs from the insert,
    ''' which has no effect on the result.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_DebtorJournal(ByVal typFMS_DebtorJournal As DBStructure.cls_FMS_DebtorJournal, _
                                                           ByVal typConnection As DBStructure.clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFMS_DebtorJournal
                sSQL = " UPDATE [FMS_DebtorJournal] "
                sSQL &= " SET "
                sSQL &= " [JournalNo] = " & typConnection.dbcConnector.Str2SQL(.JournalNo) & ", "
                sSQL &= " [InvoiceID] = " & .InvoiceID & ", "
                sSQL &= " [ReasonID] = " & .ReasonID & ", "
                sSQL &= " [JournalUpdated] = " & .JournalUpdated & ", "
                sSQL &= " [IsDistributed] = " & .IsDistributed & ", "
                sSQL &= " [DebtorID] = " & .DebtorID & ", "
                sSQL &= " [Amount] = " & .Amount & ", "
                sSQL &= " [JournalDate] = " & typConnection.dbcConnector.Date2SQL(.JournalDate) & ", "
                sSQL &= " [DueDate] = " & typConnection.dbcConnector.Date2SQL(.DueDate) & ", "
                sSQL &= " [StatusID] = " & .StatusID & ", "
                sSQL &= " [GLPeriodID] = " & .GLPeriodID & ", "
                sSQL &= " [CurrencyID] = " & .CurrencyID & ", "
                ' The last assignment has no trailing comma; a new column must add its comma to
                ' the preceding line.
                sSQL &= " [ExchangeRate] = " & .ExchangeRate

                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' For ID 57 the statement ends with " WHERE  [ID]  = 57".
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns DELETE text for the object's ID; the caller must execute it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_DebtorJournal(ByVal typFMS_DebtorJournal As DBStructure.cls_FMS_DebtorJournal, _
                                                           ByVal typConnection As DBStructure.clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [FMS_DebtorJournal] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typFMS_DebtorJournal.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended exactly as given, so it must start with a space, e.g. " WHERE [ID] =
    ''' 5". An empty condition selects every row. The column list matches the columns
    ''' Populate_FMS_DebtorJournal reads.
    ''' </summary>
    Public Shared Function GetSQL_FMS_DebtorJournal(ByVal typConnection As DBStructure.clsConnectionVars, _
                                                    Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [JournalNo] "
            sSQL &= ", [InvoiceID] "
            sSQL &= ", [ReasonID] "
            sSQL &= ", [JournalUpdated] "
            sSQL &= ", [IsDistributed] "
            sSQL &= ", [DebtorID] "
            sSQL &= ", [Amount] "
            sSQL &= ", [JournalDate] "
            sSQL &= ", [DueDate] "
            sSQL &= ", [GLPeriodID] "
            sSQL &= ", [StatusID] "
            sSQL &= ", [CurrencyID] "
            sSQL &= ", [ExchangeRate] "
            sSQL &= " FROM [FMS_DebtorJournal] "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds text that sets JournalUpdated, StatusID and GLPeriodID together. When bIsReverse is
    ''' True, the status becomes Entered and the period 0, whatever lGLPeriodID holds. Otherwise,
    ''' the status becomes Updated and the period is lGLPeriodID. For example, journal 10, period 7,
    ''' not reversing gives "... [GLPeriodID] = 7 WHERE [ID] = 10". ynValue is chosen by the caller
    ''' independently of bIsReverse.
    ''' </summary>
    Public Shared Function GetSQL_UpdateJournalUpdatedFlag(ByVal lJournalID As Long, ByVal ynValue As DBConnector.YesNoType, _
                                                           ByVal lGLPeriodID As Long, _
                                                           ByVal typConnection As DBStructure.clsConnectionVars, _
                                                           Optional ByVal bIsReverse As Boolean = False) As String
        Dim sSQL As String = ""
        Try
            sSQL = " UPDATE [FMS_DebtorJournal] "
            sSQL &= " SET "
            sSQL &= " [JournalUpdated] = " & ynValue & ", " '1=updated

            sSQL &= " [StatusID] = " & clsJournalStatus.JournalStatusID(If(bIsReverse = True, eJournalStatus.Entered, eJournalStatus.Updated), typConnection) & ", "
            ' 0L keeps both branches of the If typed as Long.
            sSQL &= " [GLPeriodID] = " & If(bIsReverse = True, 0L, lGLPeriodID) & " "

            sSQL &= " WHERE "
            ' The trailing newline lets several of these statements be appended into one batch.
            sSQL &= " [ID] = " & lJournalID & " " & vbNewLine
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Sets IsDistributed to ynValue and moves the status with it: Yes gives Distributed, and any
    ''' other value gives Updated. Undistributing therefore returns the journal to the Updated
    ''' status.
    ''' </summary>
    Public Shared Function GetSQL_UpdateJournalDistributedFlag(ByVal lJournalID As Long, ByVal ynValue As DBConnector.YesNoType, _
                                                               ByVal typConnection As DBStructure.clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            sSQL = " UPDATE [FMS_DebtorJournal] "
            sSQL &= " SET "
            If ynValue = DBConnector.YesNoType.Yes Then
                sSQL &= " [StatusID] = " & clsJournalStatus.JournalStatusID(eJournalStatus.Distributed, typConnection) & ", "
            Else
                sSQL &= " [StatusID] = " & clsJournalStatus.JournalStatusID(eJournalStatus.Updated, typConnection) & ", "
            End If

            sSQL &= " [IsDistributed] = " & ynValue & " "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & lJournalID & " " & vbNewLine

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Wraps the string overload with a condition on ID, so the debtor is loaded too.
    ''' </summary>
    Public Shared Function GetFMS_DebtorJournal(ByVal lFMS_DebtorJournalID As Long, _
                                                ByVal typConnection As DBStructure.clsConnectionVars) As cls_FMS_DebtorJournal
        Dim typFMS_DebtorJournal As New cls_FMS_DebtorJournal
        Try
            typFMS_DebtorJournal = GetFMS_DebtorJournal(" WHERE [ID] = " & lFMS_DebtorJournalID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_DebtorJournal
    End Function

    ''' <summary>
    ''' Selects with the given clause, keeps only the first returned row, then attaches the debtor.
    ''' If nothing matches, the object holds its defaults, and PopulateDebtor still runs using that
    ''' object's DebtorID.
    ''' </summary>
    Public Shared Function GetFMS_DebtorJournal(ByVal sSearchClause As String, _
                                                ByVal typConnection As DBStructure.clsConnectionVars) As cls_FMS_DebtorJournal
        Dim typFMS_DebtorJournal As New cls_FMS_DebtorJournal
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_FMS_DebtorJournal(typConnection, sSearchClause)
            typFMS_DebtorJournal = Populate_FMS_DebtorJournal(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            PopulateDebtor(typFMS_DebtorJournal, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_DebtorJournal
    End Function

    ''' <summary>
    ''' Changes only StatusID, mapping the enum to its stored ID through clsJournalStatus.
    ''' </summary>
    Public Shared Function UpdateJournalStatus(ByVal lJournalID As Long, _
                                               ByVal eJnlStatus As eJournalStatus, _
                                               ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""

            sSQL = " UPDATE [FMS_DebtorJournal] "
            sSQL &= " SET [StatusID] = " & clsJournalStatus.JournalStatusID(eJnlStatus, typConnection)
            sSQL &= " WHERE [ID] = " & lJournalID

            ' Execution and commit are left to CompleteTransaction. Its result is returned, and
            ' the result stays False if an exception occurs before it.
            bReturn = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

End Class
