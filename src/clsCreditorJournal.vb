' Maps rows of the FMS_CreditorJournal table to cls_FMS_CreditorJournal objects and builds the SQL
' text that reads, inserts, updates and deletes them. Reads go through GetFMS_CreditorJournal,
' which runs a SELECT with a caller-supplied clause, fills the object from one row, then attaches
' the linked creditor and its two addresses. Inserts and updates run on the shared connector held
' in typConnection inside one transaction that also saves the journal's distribution rows,
' committing only when every step succeeds and rolling back otherwise. Every method catches
' exceptions and reports them through typConnection's handler, so callers get an empty object,
' empty string or False rather than an exception.
Imports DBConnector
Imports CommonLibrary

Public Class clsCreditorJournal

    ''' <summary>
    ''' Copies row lRow (the first by default) of the first table into a new object. DatasetIsEmpty
    ''' gives three outcomes: False fills the object, True returns it with no fields set, and Error
    ''' reports the connector's stored exception. JournalDate and DueDate are skipped when NULL so
    ''' they keep the object's defaults; the other columns get no such check.
    ''' </summary>
    Public Shared Function Populate_FMS_CreditorJournal(ByVal dtsDataset As DataSet, _
                                           ByVal typConnection As clsConnectionVars, _
                                           Optional ByVal lRow As Long = 0) As cls_FMS_CreditorJournal
        Dim typFMS_CreditorJournal As New cls_FMS_CreditorJournal
        Try
            Dim rwRow As DataRow = Nothing
            Dim lResult As TrueFalseErrorType
            lResult = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If lResult <> TrueFalseErrorType.Error Then
                If lResult = TrueFalseErrorType.False Then
                    ' lRow is not bounds-checked; an index past the last row throws before any
                    ' field is set, so the catch reports it and a blank object is returned.
                    rwRow = dtsDataset.Tables(0).Rows(lRow)
                    typFMS_CreditorJournal.ID = rwRow("ID")
                    ' ToString turns a NULL JournalNo into an empty string instead of assigning
                    ' DBNull.
                    typFMS_CreditorJournal.JournalNo = rwRow("JournalNo").ToString()
                    typFMS_CreditorJournal.InvoiceID = rwRow("InvoiceID")
                    typFMS_CreditorJournal.ReasonID = rwRow("ReasonID")
                    typFMS_CreditorJournal.JournalUpdated = rwRow("JournalUpdated")
                    typFMS_CreditorJournal.IsDistributed = rwRow("IsDistributed")
                    typFMS_CreditorJournal.CreditorID = rwRow("CreditorID")
                    typFMS_CreditorJournal.Amount = rwRow("Amount")
                    If Not IsDBNull(rwRow("JournalDate")) Then _
                        typFMS_CreditorJournal.JournalDate = rwRow("JournalDate")
                    If Not IsDBNull(rwRow("DueDate")) Then _
                        typFMS_CreditorJournal.DueDate = rwRow("DueDate")
                    typFMS_CreditorJournal.GLPeriodID = rwRow("GLPeriodID")
                    typFMS_CreditorJournal.StatusID = rwRow("StatusID")
                    typFMS_CreditorJournal.CurrencyID = rwRow("CurrencyID")
                    typFMS_CreditorJournal.ExchangeRate = rwRow("ExchangeRate")
                End If
            Else
                ' The emptiness check itself failed, so the error comes from the connector rather
                ' than from an exception, and the blank object is still returned.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_CreditorJournal
    End Function

    ''' <summary>
    ''' Loads the creditor named by the journal's CreditorID, hands its postal and operational
    ''' address IDs with the matching address members to clsAddress.GetAddress, and only then stores
    ''' it in _Creditor. If any step throws, _Creditor keeps its previous value.
    ''' </summary>
    Friend Shared Sub PopulateCreditor(ByVal typCreditorJournal As cls_FMS_CreditorJournal, _
                                   ByVal typConnection As clsConnectionVars)
        Try
            Dim typCreditor As cls_Creditor
            Dim sSQL As String = ""
            ' The numeric CreditorID is concatenated straight into the WHERE clause.
            sSQL = clsCreditor.GetSQL_Creditor(" WHERE ID = " & typCreditorJournal.CreditorID, typConnection)
            typCreditor = clsCreditor.Populate_Creditor(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            Call clsAddress.GetAddress(typConnection, typCreditor.PostalAddressID, typCreditor.PostalAddress)
            Call clsAddress.GetAddress(typConnection, typCreditor.OperationalAddressID, typCreditor.OperationalAddress)
            typCreditorJournal._Creditor = typCreditor
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Steps run in a fixed order: begin, execute the UPDATE, save distributions, commit. Each step
    ''' runs only if the previous returned True, so the first False skips the rest, rolls back and
    ''' reports the connector's last error. Returns True only when the commit succeeded.
    ''' </summary>
    Public Shared Function UpdateFMS_CreditorJournal(ByVal typFMS_CreditorJournal As cls_FMS_CreditorJournal, _
                                   ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_FMS_CreditorJournal(typFMS_CreditorJournal, typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' Distributions are saved inside the same transaction, so the journal row and its
            ' distribution rows are committed or rolled back together.
            If bResult Then _
                bResult = clsCreditorJournalDistribution.SaveJournalDistributions(typFMS_CreditorJournal, typConnection)
            If bResult Then _
                bResult = typConnection.dbcConnector.CommitTransaction()

            If Not bResult Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' An exception at any step also rolls back, so a half-written journal is never
            ' committed from this path.
            typConnection.dbcConnector.RollbackTransaction()
            bResult = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    Public Shared Function InsertFMS_CreditorJournal(ByVal typFMS_CreditorJournal As cls_FMS_CreditorJournal, _
                                   ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()
            sSQL = "DECLARE @JournalNo AS nvarchar(20) "
            ' The text returned by GenerateNumber is embedded as a parenthesised SQL expression,
            ' so the number is produced when the batch executes, inside the open transaction.
            sSQL &= " SET @JournalNo = (" & clsCommonFunctions.GenerateNumber("CREDITOR_JOURNAL", typConnection) & " ) " & vbNewLine

            sSQL &= GetSQL_Insert_FMS_CreditorJournal(typFMS_CreditorJournal, typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bResult Then _
                typFMS_CreditorJournal.ID = typConnection.dbcConnector.Identity()
            If bResult Then _
                bResult = clsCreditorJournalDistribution.SaveJournalDistributions(typFMS_CreditorJournal, typConnection)
            If bResult Then _
                bResult = typConnection.dbcConnector.CommitTransaction()

            If Not bResult Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            bResult = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    Friend Shared Function GetSQL_Insert_FMS_CreditorJournal(ByVal typFMS_CreditorJournal As cls_FMS_CreditorJournal, _
                                   ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFMS_CreditorJournal
                sSQL = " INSERT INTO [FMS_CreditorJournal] "
                sSQL &= " ( "
                sSQL &= "  [JournalNo] "
                sSQL &= ", [InvoiceID] "
                sSQL &= ", [ReasonID] "
                sSQL &= ", [JournalUpdated] "
                sSQL &= ", [IsDistributed] "
                sSQL &= ", [CreditorID] "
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
                sSQL &= "  @JournalNo "
                sSQL &= ", " & .InvoiceID
                sSQL &= ", " & .ReasonID
                sSQL &= ", " & .JournalUpdated
                sSQL &= ", " & .IsDistributed
                sSQL &= ", " & .CreditorID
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
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Overwrites every column except ID with the object's values, matching the row by .ID. Unlike
    ''' the insert, JournalNo is written from the object through Str2SQL. ExchangeRate is the last
    ''' assignment and carries no trailing comma, so any column added after it needs one.
    ''' </summary>
    Friend Shared Function GetSQL_Update_FMS_CreditorJournal(ByVal typFMS_CreditorJournal As cls_FMS_CreditorJournal, _
                                   ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFMS_CreditorJournal
                sSQL = " UPDATE [FMS_CreditorJournal] "
                sSQL &= " SET "
                sSQL &= " [JournalNo] = " & typConnection.dbcConnector.Str2SQL(.JournalNo) & ", "
                sSQL &= " [InvoiceID] = " & .InvoiceID & ", "
                sSQL &= " [ReasonID] = " & .ReasonID & ", "
                sSQL &= " [JournalUpdated] = " & .JournalUpdated & ", "
                sSQL &= " [IsDistributed] = " & .IsDistributed & ", "
                sSQL &= " [CreditorID] = " & .CreditorID & ", "
                sSQL &= " [Amount] = " & .Amount & ", "
                sSQL &= " [JournalDate] = " & typConnection.dbcConnector.Date2SQL(.JournalDate) & ", "
                sSQL &= " [DueDate] = " & typConnection.dbcConnector.Date2SQL(.DueDate) & ", "
                sSQL &= " [StatusID] = " & .StatusID & ", "
                sSQL &= " [GLPeriodID] = " & .GLPeriodID & ", "
                sSQL &= " [CurrencyID] = " & .CurrencyID & ", "
                sSQL &= " [ExchangeRate] = " & .ExchangeRate
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Only builds the statement; nothing is executed here. Only the object's ID is read, and it
    ''' removes at most the one row with that ID.
    ''' </summary>
    Friend Shared Function GetSQL_Delete_FMS_CreditorJournal(ByVal typFMS_CreditorJournal As cls_FMS_CreditorJournal, _
                                   ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [FMS_CreditorJournal] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typFMS_CreditorJournal.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' The column names here must match those read in Populate_FMS_CreditorJournal. sCondition is
    ''' appended as-is after the FROM, so it must carry its own keyword, e.g. " WHERE [ID] = 5"; the
    ''' empty default selects every row.
    ''' </summary>
    Public Shared Function GetSQL_FMS_CreditorJournal(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [JournalNo] "
            sSQL &= ", [InvoiceID] "
            sSQL &= ", [ReasonID] "
            sSQL &= ", [JournalUpdated] "
            sSQL &= ", [IsDistributed] "
            sSQL &= ", [CreditorID] "
            sSQL &= ", [Amount] "
            sSQL &= ", [JournalDate] "
            sSQL &= ", [DueDate] "
            sSQL &= ", [GLPeriodID] "
            sSQL &= ", [StatusID] "
            sSQL &= ", [CurrencyID] "
            sSQL &= ", [ExchangeRate] "
            sSQL &= " FROM [FMS_CreditorJournal] "
            sSQL &= sCondition
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Normally sets StatusID to Updated and GLPeriodID to lGLPeriodID. With bIsReverse, StatusID
    ''' becomes Imported and GLPeriodID becomes 0, e.g. lGLPeriodID 12 still writes 0. ynValue is
    ''' written unchanged in both cases. The trailing newline lets callers chain several statements
    ''' into one batch.
    ''' </summary>
    Public Shared Function GetSQL_UpdateJournalUpdatedFlag(ByVal lJournalID As Long, ByVal ynValue As DBConnector.YesNoType, _
                                                          ByVal lGLPeriodID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bIsReverse As Boolean = False) As String
        Dim sSQL As String = ""
        Try
            sSQL = " UPDATE [FMS_CreditorJournal] "
            sSQL &= " SET "
            sSQL &= " [JournalUpdated] = " & ynValue & ", "
            ' The status ID is looked up when the SQL is built, not when it executes.
            sSQL &= " [StatusID] = " & clsJournalStatus.JournalStatusID(If(bIsReverse = False, eJournalStatus.Updated, eJournalStatus.Imported), typConnection) & ", "
            sSQL &= " [GLPeriodID] = " & If(bIsReverse = True, 0, lGLPeriodID)
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & lJournalID & " " & vbNewLine
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Yes sets the status to Distributed; any other value sets it back to Updated. IsDistributed
    ''' always receives ynValue as given.
    ''' </summary>
    Friend Shared Function GetSQL_UpdateJournalDistributedFlag(ByVal lJournalID As Long, ByVal ynValue As DBConnector.YesNoType, _
                                                          ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " UPDATE [FMS_CreditorJournal] "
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
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and delegates to the string overload. An ID with no row
    ''' yields a blank object.
    ''' </summary>
    Public Shared Function GetFMS_CreditorJournal(ByVal lFMS_CreditorJournalID As Long, _
                                           ByVal typConnection As clsConnectionVars) As cls_FMS_CreditorJournal
        Dim typFMS_CreditorJournal As New cls_FMS_CreditorJournal
        Try
            typFMS_CreditorJournal = GetFMS_CreditorJournal(" WHERE [ID] = " & lFMS_CreditorJournalID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_CreditorJournal
    End Function

    ''' <summary>
    ''' Runs the SELECT, fills the object from the first row, then loads its creditor.
    ''' PopulateCreditor runs even when no row matched, using the blank object's default CreditorID.
    ''' </summary>
    Friend Shared Function GetFMS_CreditorJournal(ByVal sSearchClause As String, _
                                                    ByVal typConnection As clsConnectionVars) As cls_FMS_CreditorJournal
        Dim sSQL As String = ""
        Dim typCreditorJournal As New cls_FMS_CreditorJournal
        Try
            sSQL = GetSQL_FMS_CreditorJournal(typConnection, sSearchClause)
            typCreditorJournal = Populate_FMS_CreditorJournal(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            PopulateCreditor(typCreditorJournal, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCreditorJournal
    End Function


    ''' <summary>
    ''' Reloads the journal and proceeds only if its stored StatusID still equals lCurrentJnlStatus,
    ''' which is a status ID rather than an enum value. On a mismatch it shows a message naming the
    ''' journal number and returns False without writing anything.
    ''' </summary>
    Public Shared Function UpdateJournalStatus(ByVal lJournalID As Long, ByVal eJnlStatus As eJournalStatus, _
                                               ByVal lCurrentJnlStatus As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim typCreditorJournal As cls_FMS_CreditorJournal
            typCreditorJournal = GetFMS_CreditorJournal(lJournalID, typConnection)
            If typCreditorJournal.StatusID <> lCurrentJnlStatus Then
                typConnection.chlHandler.MLMsg_Handler("clsCreditorJournal_1", MsgBoxStyle.Exclamation, {typCreditorJournal.JournalNo})
                Return False
            End If
            Dim sSQL As String = ""
            sSQL = " UPDATE [FMS_CreditorJournal] "
            sSQL &= " SET [StatusID] = " & clsJournalStatus.JournalStatusID(eJnlStatus, typConnection)
            sSQL &= " WHERE [ID] = " & lJournalID
            ' The single UPDATE is handed to CompleteTransaction, and its result becomes the
            ' return value.
            bResult = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function
End Class
