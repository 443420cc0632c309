' Reads, writes and cancels put-away header records in the WMS_PutAway table through the shared
' connection object that every method receives. The GetSQL_ functions only build SQL text.
' GetWMS_PutAway runs the select and hands the dataset to Populate_WMS_PutAway, which copies one
' row into a cls_WMS_PutAway. InsertWMS_PutAway and UpdateWMS_PutAway open a transaction on the
' connector, write the header, then save lines and batch bins through other classes. When issuing
' against a manufacturing job or batch card, they release that record's commitments before those
' saves and reapply them after, and any step that returns False skips the later steps and rolls
' the whole transaction back.
Imports DBConnector
Imports CentralHandlerLibrary.CentralHandler

Public Class clsPutAway

    ''' <summary>
    ''' Copies row lRow (the first row by default) of the dataset's first table into a new record.
    ''' If the dataset is empty, the connector reports an error, or a column read throws, the record
    ''' is still returned as constructed or partly filled, so callers can only tell a missing row
    ''' from a real one by inspecting its fields.
    ''' </summary>
    Public Shared Function Populate_WMS_PutAway(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_WMS_PutAway

        Dim typRecord As New cls_WMS_PutAway

        Try

            Dim typRow As DataRow

            ' DatasetIsEmpty gives a three-way result, and the True branch does nothing, which
            ' leaves the new record unfilled.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True

                Case TrueFalseErrorType.False

                    typRow = dtsDataset.Tables(0).Rows(lRow)

                    typRecord.ID = typRow("ID")
                    typRecord.PutAwayNo = typRow("PutAwayNo").ToString
                    ' Only the three date columns are tested for DBNull; when one is null the
                    ' record's date field keeps its default value.
                    If Not IsDBNull(typRow("PutAwayDate")) Then typRecord.PutAwayDate = typRow("PutAwayDate")
                    typRecord.StatusID = typRow("StatusID")
                    typRecord.WarehouseID = typRow("WarehouseID")
                    typRecord.BinLocationID = typRow("BinLocationID")
                    typRecord.PrincipalID = typRow("PrincipalID")
                    typRecord.ProductID = typRow("ProductID")
                    typRecord.ProductGroupID = typRow("ProductGroupID")
                    typRecord.MfgJobID = typRow("MfgJobID")
                    typRecord.BatchCardID = typRow("BatchCardID")
                    typRecord.StockOrderID = typRow("StockOrderID")
                    typRecord.PurchaseOrderID = typRow("PurchaseOrderID")
                    typRecord.SystemType = typRow("SystemType")
                    typRecord.Instructions = typRow("Instructions").ToString
                    If Not IsDBNull(typRow("LastUpdated")) Then typRecord.LastUpdated = typRow("LastUpdated")
                    typRecord.LastUserID = typRow("LastUserID")
                    If Not IsDBNull(typRow("DateEntered")) Then typRecord.DateEntered = typRow("DateEntered")
                    typRecord.EnteredByID = typRow("EnteredByID")
                    typRecord.PrintedFlag = typRow("PrintedFlag")

                    typRow = Nothing

                Case TrueFalseErrorType.Error

                    ' In the Error branch the connector's stored exception is reported rather than
                    ' raised, and the method still returns the unfilled record.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typRecord

    End Function
    ''' <summary>
    ''' Saves an edited header plus its lines and batch bins as one transaction. When bIsIssue is
    ''' True and the header points at a manufacturing job or batch card, that record's commitments
    ''' are rolled back before the lines and bins are saved and reapplied after, so the order of the
    ''' steps below must be kept. Returns True only if every step and the commit succeed.
    ''' </summary>
    Public Shared Function UpdateWMS_PutAway(ByVal typWMS_PutAway As cls_WMS_PutAway, ByVal bIsIssue As Boolean, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bReturnValue As Boolean = False

        Try

            Dim strSQL As String = ""
            Dim typMfgJob As New cls_MFG_Job
            Dim typBatchCard As New cls_FML_BatchCard
            Dim clsMFGJob As New clsMFGJob(typConnection)

            ' If the transaction cannot be started, nothing has been written, and the method
            ' returns at once without calling the error handler.
            If Not typConnection.dbcConnector.BeginTransaction() Then
                Return False
            End If

            strSQL = GetSQL_Update_WMS_PutAway(typWMS_PutAway, typConnection)

            bReturnValue = typConnection.dbcConnector.ExecTransaction(strSQL)

            ' Each step from here runs only while bReturnValue is still True, so the first failure
            ' skips all later writes and falls through to the rollback.
            If bReturnValue And typWMS_PutAway.MfgJobID > 0 And bIsIssue Then
                ' The job is read once here, and the same object is passed to ReApplyCommittments
                ' after the saves; without this block that later call would get the empty job
                ' created above.
                typMfgJob = clsMFGJob.GetMFG_Job(typWMS_PutAway.MfgJobID, False, True)

                strSQL = clsMFGJob.GetSQL_RollbackLinesCommit(typMfgJob, False)

                bReturnValue = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            ' The batch card is likewise loaded here, and its ID and WarehouseID are reused for
            ' ReApplyCommittments further down.
            If bReturnValue And typWMS_PutAway.BatchCardID > 0 And bIsIssue Then
                typBatchCard = clsBatchCard.GetFML_BatchCard(typWMS_PutAway.BatchCardID, typConnection)
                bReturnValue = clsBatchCard.RollbackCommitments(typBatchCard.ID, typBatchCard.WarehouseID, False, typConnection)
            End If

            ' Lines are saved before batch bins, and both are saved before commitments are
            ' reapplied.
            If bReturnValue Then bReturnValue = clsPutAwayLine.SavePutAwayLines(typWMS_PutAway, typConnection)

            If bReturnValue Then bReturnValue = clsPutAwayBatchBin.SaveBatchBins(typWMS_PutAway, bIsIssue, typConnection)

            If bReturnValue And typWMS_PutAway.MfgJobID > 0 And bIsIssue Then
                bReturnValue = clsMFGJob.ReApplyCommittments(typMfgJob, False)
            End If

            If bReturnValue And typWMS_PutAway.BatchCardID > 0 And bIsIssue Then
                bReturnValue = clsBatchCard.ReApplyCommittments(typBatchCard.ID, False, typBatchCard.WarehouseID, typConnection)
            End If

            If bReturnValue Then bReturnValue = typConnection.dbcConnector.CommitTransaction()

            ' On failure the transaction is rolled back, and the connector's exception is reported
            ' and then cleared only when one is set, so a step that returned False without an
            ' exception rolls back with no message.
            If Not bReturnValue Then
                Call typConnection.dbcConnector.RollbackTransaction()
                If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()
                End If
            End If

        Catch ex As Exception

            ' An unexpected exception also rolls the transaction back before the exception is
            ' reported.
            Call typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        UpdateWMS_PutAway = bReturnValue

    End Function
    ''' <summary>
    ''' Inserts a new header and its lines and batch bins in one transaction, following the same
    ''' commitment rollback and reapply sequence as UpdateWMS_PutAway. On success the passed record
    ''' is updated in place with the new ID and the server-generated PutAwayNo before it is handed
    ''' to the line and batch-bin saves.
    ''' </summary>
    Public Shared Function InsertWMS_PutAway(ByVal typWMS_PutAway As cls_WMS_PutAway, ByVal bIsIssue As Boolean, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bReturnValue As Boolean = False

        Try

            Dim strSQL As String = ""
            Dim typMfgJob As New cls_MFG_Job
            Dim typBatchCard As New cls_FML_BatchCard
            Dim clsMFGJob As New clsMFGJob(typConnection)

            ' The insert is sent as one batch: a T-SQL variable is declared, then set from the SQL
            ' expression text that GenerateNumber returns for the key STOCK_PUTAWAY, and
            ' GetSQL_Insert_WMS_PutAway then uses it as the PutAwayNo value. This way the number
            ' is produced by the same batch that inserts the row.
            strSQL = " DECLARE @PutawayNo AS NVarchar(20) "
            strSQL = strSQL & "SET @PutAwayNo = (" & clsCommonFunctions.GenerateNumber("STOCK_PUTAWAY", typConnection) & ") "
            strSQL = strSQL & GetSQL_Insert_WMS_PutAway(typWMS_PutAway, typConnection)

            ' The SQL text is built before the transaction begins, and only its execution happens
            ' inside the transaction.
            If Not typConnection.dbcConnector.BeginTransaction() Then
                Return False
            End If

            bReturnValue = typConnection.dbcConnector.ExecTransaction(strSQL)

            If bReturnValue Then
                Dim dsDataset As DataSet
                ' Identity() is read straight after the insert to learn the new row's ID; an ID of
                ' 0 is treated below as a failed insert.
                typWMS_PutAway.ID = typConnection.dbcConnector.Identity()

                ' Retrieve the generated Putaway no.
                strSQL = "SELECT PutAwayNo FROM WMS_PutAway WHERE ID = " & typWMS_PutAway.ID

                ' The number was generated on the server, so it is read back into the record; if
                ' the select returns no row, the record keeps the PutAwayNo it came in with.
                dsDataset = typConnection.dbcConnector.GetDataSet(strSQL)

                If typConnection.dbcConnector.DatasetIsEmpty(dsDataset) = TrueFalseErrorType.False Then
                    typWMS_PutAway.PutAwayNo = dsDataset.Tables(0).Rows(0).Item("PutAwayNo").ToString
                End If

                If typWMS_PutAway.ID = 0 Then bReturnValue = False

            End If

            ' The remaining steps mirror UpdateWMS_PutAway and receive the record with its new ID
            ' and number already set.
            If bReturnValue And typWMS_PutAway.MfgJobID > 0 And bIsIssue Then
                typMfgJob = clsMFGJob.GetMFG_Job(typWMS_PutAway.MfgJobID, False, True)
                strSQL = clsMFGJob.GetSQL_RollbackLinesCommit(typMfgJob, False)

                bReturnValue = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            If bReturnValue And typWMS_PutAway.BatchCardID > 0 And bIsIssue Then
                typBatchCard = clsBatchCard.GetFML_BatchCard(typWMS_PutAway.BatchCardID, typConnection)
                bReturnValue = clsBatchCard.RollbackCommitments(typBatchCard.ID, typBatchCard.WarehouseID, False, typConnection)
            End If

            If bReturnValue Then bReturnValue = clsPutAwayLine.SavePutAwayLines(typWMS_PutAway, typConnection)

            If bReturnValue Then bReturnValue = clsPutAwayBatchBin.SaveBatchBins(typWMS_PutAway, bIsIssue, typConnection)

            If bReturnValue And typWMS_PutAway.MfgJobID > 0 And bIsIssue Then
                bReturnValue = clsMFGJob.ReApplyCommittments(typMfgJob, False)
            End If

            If bReturnValue And typWMS_PutAway.BatchCardID > 0 And bIsIssue Then
                bReturnValue = clsBatchCard.ReApplyCommittments(typBatchCard.ID, False, typBatchCard.WarehouseID, typConnection)
            End If

            If bReturnValue Then bReturnValue = typConnection.dbcConnector.CommitTransaction()

            ' Any failure rolls the transaction back and reports the connector's current
            ' exception; here it is passed on without a Nothing check and is not cleared
            ' afterwards, unlike in the update path.
            If Not bReturnValue Then
                Call typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            Call typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        InsertWMS_PutAway = bReturnValue

    End Function

    ''' <summary>
    ''' Cancels a put-away by setting its status to Cancelled and rolling back its batch bins in one
    ''' batch. Put-aways that are issued or already cancelled are refused with a message, and so is
    ''' any put-away for which the record-lock check does not return False. Returns False on every
    ''' refusal and on any exception.
    ''' </summary>
    Public Shared Function CancelPutaway(ByVal lPutAwayID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Try

            Dim strSQL As String = ""
            Dim strError As String = ""

            ' If no row has this ID, the unfilled record from GetWMS_PutAway is used, and its
            ' StatusID decides the branch.
            Dim typPutAway As cls_WMS_PutAway = GetWMS_PutAway(lPutAwayID, typConnection)
            Dim intPutAwayStatus = clsPutAwayStatusVar.GetEnumValue(typPutAway.StatusID, typConnection)

            Select Case intPutAwayStatus
                Case ePutawayStatus.Issued
                    Call typConnection.chlHandler.MLMsg_Handler("clsPutAway_1", MsgBoxStyle.Exclamation)
                    Return False

                Case ePutawayStatus.Cancelled
                    Call typConnection.chlHandler.MLMsg_Handler("clsPutAway_2", MsgBoxStyle.Exclamation)
                    Return False

                Case Else

                    ' The lock type ID is looked up from the RECORD_LOCK_TYPE parameters by
                    ' matching 142 in NumField1. A CheckLock result of either True or Error blocks
                    ' the cancel, and strError is passed into the message.
                    If clsRecordLock.CheckLock(CLng(typConnection.prmParameters.GetParamID( _
                                               "RECORD_LOCK_TYPE", _
                                               ManageParameters.SearchParam_Types.NumField1, _
                                               142, _
                                               ManageParameters.SearchParam_SortByTypes.Code)), _
                                               lPutAwayID, _
                                               False, _
                                               typConnection, _
                                               strError) <> TrueFalseErrorType.False Then
                        Call typConnection.chlHandler.MLMsg_Handler("stdRecordLocked", MsgBoxStyle.Exclamation, New String() {strError})
                        Return False
                    End If

                    ' Only the status changes in memory, but GetSQL_Update_WMS_PutAway rewrites
                    ' every other editable column from the loaded values and sets LastUpdated to
                    ' the server time.
                    typPutAway.StatusID = clsPutAwayStatusVar.GetStatusID(ePutawayStatus.Cancelled, typConnection)

                    strSQL = GetSQL_Update_WMS_PutAway(typPutAway, typConnection)
                    ' The batch-bin rollback SQL is appended to the update so that
                    ' CompleteTransaction runs both statements together, and its result is
                    ' returned directly.
                    strSQL = strSQL & clsPutAwayBatchBin.GetSQL_RollbackPutAwayBatchBins(typPutAway.ID, _
                                                                        typPutAway.BinLocationID, _
                                                                        typPutAway.WarehouseID, _
                                                                        True, _
                                                                        typConnection)
                    Return clsCommonFunctions.CompleteTransaction(typConnection, strSQL)

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached only after an exception, since every branch of the Select returns.
        Return False

    End Function

    Public Shared Function GetSQL_Insert_WMS_PutAway(ByVal typWMS_PutAway As cls_WMS_PutAway, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            With typWMS_PutAway

                strSQL = " INSERT INTO [WMS_PutAway] "
                strSQL = strSQL & " ( "
                strSQL = strSQL & "  [PutAwayNo] "
                strSQL = strSQL & ", [PutAwayDate] "
                strSQL = strSQL & ", [StatusID] "
                strSQL = strSQL & ", [WarehouseID] "
                strSQL = strSQL & ", [BinLocationID] "
                strSQL = strSQL & ", [PrincipalID] "
                strSQL = strSQL & ", [ProductID] "
                strSQL = strSQL & ", [ProductGroupID] "
                strSQL = strSQL & ", [MfgJobID] "
                strSQL = strSQL & ", [BatchCardID] "
                strSQL = strSQL & ", [StockOrderID] "
                strSQL = strSQL & ", [PurchaseOrderID] "
                strSQL = strSQL & ", [SystemType] "
                strSQL = strSQL & ", [Instructions] "
                strSQL = strSQL & ", [LastUpdated] "
                strSQL = strSQL & ", [LastUserID] "
                strSQL = strSQL & ", [DateEntered] "
                strSQL = strSQL & ", [EnteredByID] "
                strSQL = strSQL & ", [PrintedFlag] "
                strSQL = strSQL & " ) "
                strSQL = strSQL & " VALUES "
                strSQL = strSQL & " ( "
                strSQL = strSQL & "  @PutawayNo "
                ' Numeric and flag fields are concatenated as plain numbers, while dates and text
                ' go through the connector's Date2SQL and Str2SQL.
                strSQL = strSQL & ", " & typConnection.dbcConnector.Date2SQL(.PutAwayDate)
                strSQL = strSQL & ", " & .StatusID
                strSQL = strSQL & ", " & .WarehouseID
                strSQL = strSQL & ", " & .BinLocationID
                strSQL = strSQL & ", " & .PrincipalID
                strSQL = strSQL & ", " & .ProductID
                strSQL = strSQL & ", " & .ProductGroupID
                strSQL = strSQL & ", " & .MfgJobID
                strSQL = strSQL & ", " & .BatchCardID
                strSQL = strSQL & ", " & .StockOrderID
                strSQL = strSQL & ", " & .PurchaseOrderID
                strSQL = strSQL & ", " & .SystemType
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.Instructions)
                ' LastUpdated and DateEntered both come from the server's getdate(), so any values
                ' set on the record for them are ignored.
                strSQL = strSQL & ", getdate() "
                strSQL = strSQL & ", " & .LastUserID
                strSQL = strSQL & ", getdate() "
                strSQL = strSQL & ", " & .EnteredByID
                strSQL = strSQL & ", " & .PrintedFlag
                strSQL = strSQL & " ) "

            End With

        Catch ex As Exception

            ' On an exception the returned text becomes a call to the LogCriticalError procedure
            ' with this method's name. A caller that executes the result therefore logs the
            ' failure instead of running a partial statement.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Builds an UPDATE of one header keyed by ID. DateEntered, EnteredByID and PrintedFlag are not
    ''' in the SET list, so saving a record never changes them; in this class PrintedFlag is changed
    ''' only through UpdatePrintedFlag.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_PutAway(ByVal typWMS_PutAway As cls_WMS_PutAway, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            With typWMS_PutAway

                strSQL = " UPDATE [WMS_PutAway] "
                strSQL = strSQL & " SET "
                strSQL = strSQL & "  [PutAwayNo] = " & typConnection.dbcConnector.Str2SQL(.PutAwayNo)
                strSQL = strSQL & ", [PutAwayDate] = " & typConnection.dbcConnector.Date2SQL(.PutAwayDate)
                strSQL = strSQL & ", [StatusID] = " & .StatusID
                strSQL = strSQL & ", [WarehouseID] = " & .WarehouseID
                strSQL = strSQL & ", [BinLocationID] = " & .BinLocationID
                strSQL = strSQL & ", [PrincipalID] = " & .PrincipalID
                strSQL = strSQL & ", [ProductID] = " & .ProductID
                strSQL = strSQL & ", [ProductGroupID] = " & .ProductGroupID
                strSQL = strSQL & ", [MfgJobID] = " & .MfgJobID
                strSQL = strSQL & ", [BatchCardID] = " & .BatchCardID
                strSQL = strSQL & ", [StockOrderID] = " & .StockOrderID
                strSQL = strSQL & ", [PurchaseOrderID] = " & .PurchaseOrderID
                strSQL = strSQL & ", [SystemType] = " & .SystemType
                strSQL = strSQL & ", [Instructions] = " & typConnection.dbcConnector.Str2SQL(.Instructions)
                strSQL = strSQL & ", [LastUpdated] = getdate() "
                strSQL = strSQL & ", [LastUserID] = " & .LastUserID
                strSQL = strSQL & " WHERE "
                strSQL = strSQL & " [ID] "
                strSQL = strSQL & " = "
                ' The row is matched on ID alone, so an ID that matches no row updates nothing.
                strSQL = strSQL & .ID

            End With

        Catch ex As Exception

            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Builds a DELETE for the header with the record's ID; the statement touches no lines or batch
    ''' bins.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_PutAway(ByVal typWMS_PutAway As cls_WMS_PutAway, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            strSQL = " DELETE [WMS_PutAway] "
            strSQL = strSQL & " WHERE "
            strSQL = strSQL & " [ID] = " & typWMS_PutAway.ID

        Catch ex As Exception

            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' sCondition is appended directly after the FROM clause, so it must begin with a space and a
    ''' clause keyword such as WHERE; the default empty string selects every row. The column list
    ''' matches the columns Populate_WMS_PutAway reads, so a column added here must also be read
    ''' there.
    ''' </summary>
    Public Shared Function GetSQL_WMS_PutAway(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim strSQL As String = ""

        Try

            strSQL = " SELECT "
            strSQL = strSQL & "  [ID] "
            strSQL = strSQL & ", [PutAwayNo] "
            strSQL = strSQL & ", [PutAwayDate] "
            strSQL = strSQL & ", [StatusID] "
            strSQL = strSQL & ", [WarehouseID] "
            strSQL = strSQL & ", [BinLocationID] "
            strSQL = strSQL & ", [PrincipalID] "
            strSQL = strSQL & ", [ProductID] "
            strSQL = strSQL & ", [ProductGroupID] "
            strSQL = strSQL & ", [MfgJobID] "
            strSQL = strSQL & " ,[BatchCardID] "
            strSQL = strSQL & ", [StockOrderID] "
            strSQL = strSQL & ", [PurchaseOrderID] "
            strSQL = strSQL & ", [SystemType] "
            strSQL = strSQL & ", [Instructions] "
            strSQL = strSQL & ", [LastUpdated] "
            strSQL = strSQL & ", [LastUserID] "
            strSQL = strSQL & ", [DateEntered] "
            strSQL = strSQL & ", [EnteredByID] "
            strSQL = strSQL & ", [PrintedFlag] "
            strSQL = strSQL & " FROM [WMS_PutAway] "
            strSQL = strSQL & sCondition

        Catch ex As Exception

            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Turns the ID into a WHERE clause and delegates to the string overload.
    ''' </summary>
    Public Shared Function GetWMS_PutAway(ByVal lWMS_PutAwayID As Long, ByVal typConnection As clsConnectionVars) As cls_WMS_PutAway

        Dim typRecord As New cls_WMS_PutAway

        Try

            typRecord = GetWMS_PutAway(" WHERE [ID] = " & lWMS_PutAwayID, typConnection)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typRecord

    End Function

    ''' <summary>
    ''' Only the first row of the result is copied. A search clause that matches several rows
    ''' therefore returns whichever comes first in the server's order, and one that matches none
    ''' returns an unfilled record.
    ''' </summary>
    Public Shared Function GetWMS_PutAway(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_WMS_PutAway

        Dim typRecord As New cls_WMS_PutAway

        Try

            Dim strSQL As String = ""

            strSQL = GetSQL_WMS_PutAway(typConnection, sSearchClause)

            typRecord = Populate_WMS_PutAway(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typRecord

    End Function


    ''' <summary>
    ''' Sets PrintedFlag to YesNoType.Yes with a single statement run through ExecSQL outside any
    ''' transaction. It returns ExecSQL's result, or False after reporting an exception.
    ''' </summary>
    Public Shared Function UpdatePrintedFlag(ByVal lPutawayID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Try

            Dim strSQL As String = ""
            '   Mark the putaway as printed.
            strSQL = "UPDATE WMS_PutAway SET PrintedFlag = " & YesNoType.Yes & " WHERE ID = " & lPutawayID
            Return typConnection.dbcConnector.ExecSQL(strSQL)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False

        End Try

    End Function

End Class
