' Saves general journals, creates their reverse journals, assigns their numbers and review
' statuses, and fills the tax line of a GL distribution grid. SaveJournal is the main entry point.
' It can open a transaction on the shared connector in typConnection, builds one distribution
' record per journal line, and saves the main journal through SaveSingleJournal. It then either
' saves a negated reverse journal in the following GL period and links it to the main one, or
' deletes a reverse journal that was linked before. SaveSingleJournal writes the header, then the
' lines, then the distributions, because lines need the header identity and distributions need
' each line's identity. Most methods pass exceptions to typConnection.chlHandler and return a
' failure value instead of throwing.
Imports DBConnector

Public Class clsJournalFunction

    Public Shared Function GetJournalNo(ByVal typConnection As clsConnectionVars) As String
        GetJournalNo = ""
        Try

            GetJournalNo = clsCommonFunctions.GenerateNumber("JOURNAL", typConnection)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Same as GetJournalNo, but uses the "PRE_JOURNAL" counter.
    ''' </summary>
    Public Shared Function GetFolioNo(ByVal typConnection As clsConnectionVars) As String
        GetFolioNo = ""
        Try

            GetFolioNo = clsCommonFunctions.GenerateNumber("PRE_JOURNAL", typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds one UPDATE that stores the reverse journal's ID on the main journal header. For
    ''' example, main 10 and reverse 11 give an update that sets [ReverseJournalReferenceID] = 11
    ''' where [ID] = 10. SaveJournal runs it inside its transaction once both journals have IDs.
    ''' </summary>
    Public Shared Function GetSQL_SetReverseJournalIDToMainJournal(ByVal lMainJournalID As Long, ByVal lReverseJournalID As Long, ByVal typConnection As clsConnectionVars) As String
        GetSQL_SetReverseJournalIDToMainJournal = ""
        Try

            GetSQL_SetReverseJournalIDToMainJournal = " UPDATE [FMS_JournalHeader] "

            GetSQL_SetReverseJournalIDToMainJournal &= " SET "

            GetSQL_SetReverseJournalIDToMainJournal &= " [ReverseJournalReferenceID] = " & lReverseJournalID

            GetSQL_SetReverseJournalIDToMainJournal &= " WHERE "

            GetSQL_SetReverseJournalIDToMainJournal &= " [ID] = " & lMainJournalID

        Catch ex As Exception
            ' On failure the partial text is replaced by a call to LogCriticalError, so a caller
            ' that runs the returned SQL records the failure rather than running half a statement.
            GetSQL_SetReverseJournalIDToMainJournal = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    Public Shared Function GetSQL_CreateJournal(ByVal lPreviewJournalHeaderID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal eJournalStatus As eJournalReviewProcessStatus = eJournalReviewProcessStatus.Approved) As String
        GetSQL_CreateJournal = ""
        Try

            ' Maps the enum value to the parameter row ID that the header's ReviewProcessStatusID
            ' column stores. The value is resolved once and written into the SQL as a literal.
            Dim lJournalApprovedStatusID As Long = typConnection.prmParameters.GetParamID("JOURNAL_REVIEW_PROCESS_STATUS", ManageParameters.SearchParam_Types.NumField1, eJournalStatus, ManageParameters.SearchParam_SortByTypes.Code)

            GetSQL_CreateJournal &= " DECLARE  @JournalNo  AS NVARCHAR(50) "
            ' The number is produced while the SQL runs, not while it is built, so it is taken
            ' only when the batch actually executes.
            GetSQL_CreateJournal &= " SET  @JournalNo  = (" & clsJournalFunction.GetJournalNo(typConnection) & ") " & vbNewLine


            GetSQL_CreateJournal &= " UPDATE "
            GetSQL_CreateJournal &= " [FMS_JournalHeader] "

            GetSQL_CreateJournal &= " SET "

            GetSQL_CreateJournal &= "    [JournalNo] =  @JournalNo  "

            GetSQL_CreateJournal &= "  , [FolioNo] = '' "

            GetSQL_CreateJournal &= "  , [ReviewProcessStatusID] = " & lJournalApprovedStatusID

            GetSQL_CreateJournal &= " WHERE "
            GetSQL_CreateJournal &= " [ID] = " & lPreviewJournalHeaderID
        Catch ex As Exception
            GetSQL_CreateJournal = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Runs the GetSQL_CreateJournal batch with the default Approved status through
    ''' CompleteTransaction and returns that call's result. It returns False if building or running
    ''' the batch throws.
    ''' </summary>
    Public Shared Function CreateJournal(ByVal lPreviewJournalHeaderID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        CreateJournal = False
        Try


            Dim strQuery As String = clsJournalFunction.GetSQL_CreateJournal(lPreviewJournalHeaderID, typConnection)


            CreateJournal = clsCommonFunctions.CompleteTransaction(typConnection, strQuery)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function
    ''' <summary>
    ''' Returns a Hashtable keyed by each bank account's GL_AccountID, with the ID stored as the
    ''' value as well, so IsBankRec can test membership with one lookup. Duplicate accounts collapse
    ''' to one key: rows 12, 12 and 40 give keys 12 and 40. An empty result set leaves the table
    ''' empty. A data error is logged and also returns whatever was gathered so far.
    ''' </summary>
    Public Shared Function GetBankGLAccountID(ByVal typConnection As clsConnectionVars) As Hashtable
        GetBankGLAccountID = New Hashtable
        Try


            Dim strQuery As String = ""
            Dim lGL_AccountID As Long = 0
            strQuery = clsBankAccount.GetSQL_FMS_BankAccount(typConnection)
            Dim oConnection As iDatabaseInterface
            oConnection = typConnection.dbcConnector
            Dim dtsBankAccount As DataSet = oConnection.GetDataSet(strQuery)
            Select Case oConnection.DatasetIsEmpty(dtsBankAccount)
                Case TrueFalseErrorType.False
                    With dtsBankAccount.Tables(0)
                        For i As Integer = 0 To .Rows.Count - 1
                            ' Val turns a blank or non-numeric cell into 0, so such rows add key
                            ' 0.
                            lGL_AccountID = Val(.Rows(i).Item("GL_AccountID").ToString)
                            GetBankGLAccountID.Item(lGL_AccountID) = lGL_AccountID
                        Next
                    End With

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, oConnection.GetErrorException)

            End Select
            oConnection = Nothing

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function
    ''' <summary>
    ''' Returns 1 as soon as any journal line posts to a bank GL account, and 0 otherwise. It also
    ''' returns 0 for an empty line array or after an exception.
    ''' </summary>
    Public Shared Function IsBankRec(ByVal typJournalDetail As cls_FMS_JournalDetail(), ByVal typConnection As clsConnectionVars) As YesNoType
        IsBankRec = 0
        Try
            Dim h_GL_AccountID As New Hashtable
            Dim lGL_AccountID As Long = 0
            h_GL_AccountID = GetBankGLAccountID(typConnection)
            For Each line As cls_FMS_JournalDetail In typJournalDetail
                ' Hashtable.Item gives Nothing for a missing key, so a non-Nothing value means the
                ' line's account is a bank account. Exiting on the first hit skips the remaining
                ' lines.
                If Not IsNothing(h_GL_AccountID.Item(line.GL_AccountID)) Then IsBankRec = 1 : Exit Function
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function


    ''' <summary>
    ''' Rebuilds typJournal._DistributionDetail from scratch with exactly one entry per
    ''' JournalDetail line, at the same index. SaveSingleJournal depends on that pairing when it
    ''' links each distribution to its line's new ID. An empty detail array gives an empty
    ''' distribution array and True.
    ''' </summary>
    Public Shared Function SetJournalDistributionForSaving(ByRef typJournal As cls_FMS_JournalHeader, ByVal typConnection As clsConnectionVars) As Boolean
        SetJournalDistributionForSaving = False
        Try

            ' Clearing first means a failed parameter lookup leaves no stale distributions from an
            ' earlier save.
            typJournal._DistributionDetail = New cls_FMS_DistributionDetail() {}

            Dim lDocumentTypeID_Journal As Long = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", ManageParameters.SearchParam_Types.NumField1, eDocumentReferenceType.Journal, ManageParameters.SearchParam_SortByTypes.Code)

            ' A missing "journal" document type parameter makes the method return False, which
            ' stops SaveJournal before anything is written.
            If lDocumentTypeID_Journal < 1 Then Exit Function

            With typJournal

                For i As Integer = 0 To .JournalDetail.Length - 1
                    With .JournalDetail(i)
                        ' ReDim Preserve grows the array by one slot each pass and keeps the
                        ' entries already built.
                        ReDim Preserve typJournal._DistributionDetail(i)
                        typJournal._DistributionDetail(i) = New cls_FMS_DistributionDetail
                        typJournal._DistributionDetail(i).Amount = .Amount
                        typJournal._DistributionDetail(i).DocumentDate = typJournal.JournalDate
                        ' For a new journal typJournal.ID is still 0 here. SaveSingleJournal later
                        ' overwrites DocumentRefID and JournalHeaderID with the real header ID.
                        typJournal._DistributionDetail(i).DocumentRefID = typJournal.ID
                        typJournal._DistributionDetail(i).DocumentTypeID = lDocumentTypeID_Journal
                        typJournal._DistributionDetail(i).GL_AccountID = .GL_AccountID
                        typJournal._DistributionDetail(i).GL_LocationID = .GL_LocationID
                        typJournal._DistributionDetail(i).GL_PeriodID = typJournal.GL_PeriodID
                        ' ID 0 marks each distribution as a new row; saving always deletes and
                        ' re-inserts distributions rather than updating them.
                        typJournal._DistributionDetail(i).ID = 0
                        typJournal._DistributionDetail(i).JournalHeaderID = typJournal.ID
                        typJournal._DistributionDetail(i).CurrencyID = .CurrencyID
                        typJournal._DistributionDetail(i).ExchangeRate = .ExchangeRate
                    End With
                Next i

            End With

            SetJournalDistributionForSaving = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Saves one journal header with its lines and distributions on the current connector and puts
    ''' the header ID in lJournalID. An existing header (ID &gt; 0) is updated, then its lines and
    ''' distributions are deleted so they can be inserted again from the object. A new header is
    ''' inserted and its identity is read back. It returns False as soon as any statement fails.
    ''' Later steps are skipped, and it is the caller's transaction that must roll back.
    ''' </summary>
    Public Shared Function SaveSingleJournal(ByVal typJournal As cls_FMS_JournalHeader, ByRef lJournalID As Long, ByVal eMode As ICS_Enums.enumFormOpeningMode, ByVal typConnection As clsConnectionVars) As Boolean
        SaveSingleJournal = False
        Try

            Dim strQuery As String = ""
            Dim blnResult As Boolean = False
            Dim oConnection As iDatabaseInterface = typConnection.dbcConnector

            If typJournal.ID > 0 Then
                strQuery = clsJournalHeader.GetSQL_Update_FMS_JournalHeader(typJournal, typConnection) & vbNewLine & vbNewLine
                blnResult = oConnection.ExecTransaction(strQuery)
                If blnResult = True Then
                    lJournalID = typJournal.ID

                    '===========================================================
                    'clean journal detail, distrbution detail
                    strQuery = clsJournalDetail.GetSQL_Delete_FMS_JournalDetail(lJournalID, typConnection)
                    blnResult = oConnection.ExecTransaction(strQuery)


                    '-----------------------------------------------------------
                    If blnResult = True Then
                        strQuery = clsDistributionDetailFunction.GetSQL_Delete_FMS_DistributionDetail(lJournalID, typConnection)
                        blnResult = oConnection.ExecTransaction(strQuery)
                    End If

                End If

            Else
                ' The connector's Identity is read right after the insert, before any other
                ' statement runs, so it refers to the new header.
                strQuery = clsJournalHeader.GetSQL_Insert_FMS_JournalHeader(typJournal, True, typConnection) & vbNewLine & vbNewLine
                blnResult = oConnection.ExecTransaction(strQuery)
                If blnResult = True Then
                    lJournalID = oConnection.Identity
                End If
            End If

            ' If the header step failed, the method returns its initial False.
            If blnResult = True Then

                With typJournal
                    If .ID < 1 Then
                        ' Only new headers read back their number here; an updated header keeps
                        ' the JournalNo already on the object.
                        .JournalNo = clsJournalFunction.GetJournalNo(lJournalID, typConnection)
                    End If


                    For i As Integer = 0 To .JournalDetail.Length - 1
                        typJournal.JournalDetail(i).JournalHeaderID = lJournalID
                        'create journal detail item
                        strQuery = clsJournalDetail.GetSQL_Insert_FMS_JournalDetail(.JournalDetail(i), typConnection)
                        ' Lines are inserted one at a time so that each line's identity can be
                        ' captured straight after its own insert.
                        blnResult = typConnection.dbcConnector.ExecTransaction(strQuery)
                        If blnResult = False Then Exit For
                        typJournal.JournalDetail(i).ID = typConnection.dbcConnector.Identity

                    Next
                    '=====
                    If blnResult = True Then
                        strQuery = ""
                        For i As Integer = 0 To .JournalDetail.Length - 1
                            ' Distributions are matched to lines by array index, so
                            ' _DistributionDetail must have at least as many entries as
                            ' JournalDetail. SetJournalDistributionForSaving guarantees this.
                            With typJournal._DistributionDetail(i)
                                .JournalHeaderID = lJournalID
                                .DocumentRefID = lJournalID
                                .JournalLineID = typJournal.JournalDetail(i).ID

                                strQuery &= clsDistributionDetailFunction.GetSQL_Insert_FMS_DistributionDetail(typJournal._DistributionDetail(i), typConnection) & vbNewLine
                            End With
                        Next

                        ' With no detail lines the batch is empty, nothing runs and blnResult
                        ' stays True.
                        If strQuery.Trim <> "" Then
                            blnResult = typConnection.dbcConnector.ExecTransaction(strQuery)
                        End If
                    End If
                End With


                ' New journals, or a header still holding ID 0, get a generated journal number and
                ' the Entered status. The number stored by the database is then read back into
                ' JournalNo.
                If eMode = ICS_Enums.enumFormOpeningMode.New_Mode Or typJournal.ID = 0 Then

                    If blnResult = True Then
                        strQuery = clsJournalFunction.GetSQL_CreateJournal(lJournalID, typConnection, eJournalReviewProcessStatus.Entered)
                        blnResult = oConnection.ExecTransaction(strQuery)
                        If blnResult = True Then typJournal.JournalNo = clsJournalFunction.GetJournalNo(lJournalID, typConnection)
                    End If
                End If

                SaveSingleJournal = blnResult
            End If
            oConnection = Nothing
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Turns a copy of the main journal into its reverse. The reverse is dated on the first day of
    ''' the GL period after the one that contains dteJournalDate. Every amount is negated, and the
    ''' reverse records the main journal's ID and the given reverse journal type. Example: a journal
    ''' dated in a period running from 1 to 31 January is looked up again at 1 February, so the
    ''' reverse gets that period's ID and its start date, and 250 becomes -250. It returns False if
    ''' either period lookup fails.
    ''' </summary>
    Private Shared Function SetReverseJournalValue(ByRef typReverseJournal As cls_FMS_JournalHeader, ByVal lReverseJournalReferenceID As Long, ByVal dteJournalDate As Date, ByVal eMode As ICS_Enums.enumFormOpeningMode, ByVal lJournalType_ReverseJournal As Long, ByVal typConnection As clsConnectionVars) As Boolean
        SetReverseJournalValue = False
        Try

            Dim typGLPeriod As cls_FMS_GL_Calendar = Nothing
            If Not clsGL_CalendarFunction.GetGLPeriodID(dteJournalDate, _
                                                        typGLPeriod, _
                                                        True, _
                                                        typConnection, _
                                                        eGLPeriodStatusField.PeriodStatus) _
                            Then Exit Function

            'by default the reverse journal will be created in the next period.
            If Not clsGL_CalendarFunction.GetGLPeriodID(typGLPeriod.PeriodEndDate.AddDays(1), _
                                                        typGLPeriod, _
                                                        True, _
                                                        typConnection, _
                                                        eGLPeriodStatusField.PeriodStatus) _
                            Then Exit Function

            With typReverseJournal
                .ReverseJournalReferenceID = lReverseJournalReferenceID
                'get journal type ID for reverse journal from parameter
                .JournalTypeID = lJournalType_ReverseJournal
                .Amount *= -1
                .GL_PeriodID = typGLPeriod.ID
                .JournalDate = typGLPeriod.PeriodStartDate

                For i As Integer = 0 To .JournalDetail.Length - 1
                    .JournalDetail(i).Amount *= -1
                Next
            End With


            SetReverseJournalValue = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Saves a journal and, when bReverseJournal is True, its reverse journal, as one unit of work.
    ''' With bWithinTxn False the method opens, commits or rolls back its own transaction. With True
    ''' the caller owns the transaction and no commit, rollback or error logging happens here on a
    ''' False result. IDs are copied back to typJournal and typReverseJournal only after everything
    ''' succeeded.
    ''' </summary>
    Public Shared Function SaveJournal(ByRef typJournal As cls_FMS_JournalHeader, ByRef typReverseJournal As cls_FMS_JournalHeader, ByVal bReverseJournal As Boolean, ByVal eMode As ICS_Enums.enumFormOpeningMode, ByVal dteJournalDate As Date, ByVal lJournalType_ReverseJournal As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        SaveJournal = False
        Try
            Dim lMainJournalID As Long = 0
            Dim lReverseJournalID As Long = 0
            Dim strQuery As String = ""
            Dim blnResult As Boolean = False
            Dim oConnection As iDatabaseInterface = typConnection.dbcConnector

            If Not bWithinTxn Then
                blnResult = oConnection.BeginTransaction()
            Else
                blnResult = True
            End If

            If blnResult = True Then
                ' Distributions must be built before SaveSingleJournal, which links each one to
                ' its line by index.
                blnResult = SetJournalDistributionForSaving(typJournal, typConnection)
            End If

            If blnResult = True Then
                blnResult = SaveSingleJournal(typJournal, lMainJournalID, eMode, typConnection)
            End If


            If blnResult = True Then
                If bReverseJournal = True Then

                    'set data to creating reverse journal
                    typReverseJournal = typJournal.Clone(typConnection)
                    typReverseJournal.ID = typJournal.ReverseJournalReferenceID
                    blnResult = SetReverseJournalValue(typReverseJournal, lMainJournalID, dteJournalDate, eMode, lJournalType_ReverseJournal, typConnection)

                    If blnResult = True Then
                        blnResult = SetJournalDistributionForSaving(typReverseJournal, typConnection)
                    End If

                    'save reverse journal
                    If blnResult = True Then
                        blnResult = SaveSingleJournal(typReverseJournal, lReverseJournalID, eMode, typConnection)
                    End If

                    'set the Reverse ID to main journal
                    If blnResult = True Then
                        strQuery = GetSQL_SetReverseJournalIDToMainJournal(lMainJournalID, lReverseJournalID, typConnection)
                        blnResult = oConnection.ExecTransaction(strQuery)
                    End If
                Else
                    ' Saving without a reverse journal removes one that was linked earlier: its
                    ' lines, distributions and header are deleted in that order, then the link on
                    ' the main journal is cleared. New-mode saves skip this, since they have no
                    ' earlier reverse journal.
                    If typJournal.ReverseJournalReferenceID > 0 And eMode <> ICS_Enums.enumFormOpeningMode.New_Mode Then
                        '===========================================================
                        'clean journal detail, distrbution detail
                        strQuery = clsJournalDetail.GetSQL_Delete_FMS_JournalDetail(typJournal.ReverseJournalReferenceID, typConnection)
                        blnResult = oConnection.ExecTransaction(strQuery)

                        If blnResult Then
                            strQuery = clsDistributionDetailFunction.GetSQL_Delete_FMS_DistributionDetail(typJournal.ReverseJournalReferenceID, typConnection)
                            blnResult = oConnection.ExecTransaction(strQuery)
                        End If

                        If blnResult Then
                            strQuery = "DELETE [FMS_JournalHeader] WHERE ID = " & typJournal.ReverseJournalReferenceID
                            blnResult = oConnection.ExecTransaction(strQuery)
                        End If

                        ' This runs only when all the deletes above succeeded.
                        If blnResult Then
                            strQuery = "UPDATE FMS_JournalHeader SET ReverseJournalReferenceID = 0 WHERE ID = " & lMainJournalID
                            blnResult = oConnection.ExecTransaction(strQuery)
                        End If
                    End If
                End If
            End If

            ' Commit is tried only if every step succeeded. A failed step or a failed commit rolls
            ' back and logs the connector's last error.
            If Not bWithinTxn Then
                If blnResult Then
                    blnResult = oConnection.CommitTransaction
                End If

                If blnResult = False Then
                    oConnection.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                End If
            End If


            ' IDs are written back only on success, so on failure the objects keep the IDs they
            ' had before this save.
            If blnResult Then
                typJournal.ID = lMainJournalID
                If bReverseJournal Then
                    typReverseJournal.ID = lReverseJournalID
                End If


                SaveJournal = True
            End If
            oConnection = Nothing
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Moves the journal, and the reverse journal when its ID is given, to the Approved status in
    ''' one batch. lExistStatusID is passed to both statement builders unchanged. The batch runs in
    ''' the caller's transaction when bWithinTransaction is True, otherwise through
    ''' CompleteTransaction.
    ''' </summary>
    Public Shared Function ApproveJournal(ByVal lJournalID As Long, lExistStatusID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal lReverseJournalID As Long = 0, Optional ByVal bWithinTransaction As Boolean = False) As Boolean
        ApproveJournal = False
        Try
            Dim lApproveStatusID As Long
            lApproveStatusID = typConnection.prmParameters.GetParamID("JOURNAL_REVIEW_PROCESS_STATUS", ManageParameters.SearchParam_Types.NumField1, eJournalReviewProcessStatus.Approved, ManageParameters.SearchParam_SortByTypes.Code)
            Dim strQuery As String = ""

            strQuery = clsJournalHeader.GetSQL_ApproveJournal(lJournalID, lApproveStatusID, lExistStatusID, typConnection)
            If lReverseJournalID > 0 Then
                strQuery &= clsJournalHeader.GetSQL_ApproveJournal(lReverseJournalID, lApproveStatusID, lExistStatusID, typConnection)
            End If

            If bWithinTransaction Then
                ApproveJournal = typConnection.dbcConnector.ExecTransaction(strQuery)
            Else
                ApproveJournal = clsCommonFunctions.CompleteTransaction(typConnection, strQuery)
            End If


            ' The audit entry is written only after a successful update and names the main journal
            ' ID only, with the Approved status description as its text.
            If ApproveJournal Then
                Dim typParam As ManageParameters.cls_Param = typConnection.prmParameters.GetParamClass("JOURNAL_REVIEW_PROCESS_STATUS", ManageParameters.SearchParam_SortByTypes.NumField1, eJournalReviewProcessStatus.Approved)
                clsAuditLog.AuditLog(EnumAuditLog_SourceName.General_Journal, EnumAuditLog_Action.Edit, lJournalID, typParam.Description, typConnection)
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Resolves the Imported status ID from parameters and sets it on one journal. The transaction
    ''' handling follows the same two paths as ApproveJournal.
    ''' </summary>
    Public Shared Function UpdateJournalStatusToImported(ByVal lJournalID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTransaction As Boolean = False) As Boolean
        UpdateJournalStatusToImported = False
        Try
            Dim lImportedStatusID As Long
            lImportedStatusID = typConnection.prmParameters.GetParamID("JOURNAL_REVIEW_PROCESS_STATUS", ManageParameters.SearchParam_Types.NumField1, eJournalReviewProcessStatus.Imported, ManageParameters.SearchParam_SortByTypes.Code)
            Dim strQuery As String = ""

            strQuery = clsJournalHeader.GetSQL_UpdateJournalStatus(lJournalID, lImportedStatusID, typConnection)


            If bWithinTransaction Then
                UpdateJournalStatusToImported = typConnection.dbcConnector.ExecTransaction(strQuery)
            Else
                UpdateJournalStatusToImported = clsCommonFunctions.CompleteTransaction(typConnection, strQuery)
            End If



        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Like ApproveJournal, but the caller passes the status parameter ID directly, and no audit
    ''' entry is written.
    ''' </summary>
    Public Shared Function SetJournalStatus(ByVal lJournalID As Long, ByVal lJournalStatusID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal lReverseJournalID As Long = 0, Optional ByVal bWithinTransaction As Boolean = False) As Boolean
        SetJournalStatus = False
        Try
            Dim strQuery As String = ""

            strQuery = clsJournalHeader.GetSQL_UpdateJournalStatus(lJournalID, lJournalStatusID, typConnection)
            If lReverseJournalID > 0 Then
                strQuery &= clsJournalHeader.GetSQL_UpdateJournalStatus(lReverseJournalID, lJournalStatusID, typConnection)
            End If

            If bWithinTransaction Then
                SetJournalStatus = typConnection.dbcConnector.ExecTransaction(strQuery)
            Else
                SetJournalStatus = clsCommonFunctions.CompleteTransaction(typConnection, strQuery)
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Reads the number already stored on a saved header, unlike the overload that generates a new
    ''' one. An unknown ID gives an empty string; a data error is logged and also gives an empty
    ''' string.
    ''' </summary>
    Public Shared Function GetJournalNo(ByVal lJournalID As Long, ByVal typConnection As clsConnectionVars) As String
        GetJournalNo = ""
        Try

            Dim strQuery As String = ""

            strQuery = "SELECT JournalNo FROM FMS_JournalHeader WHERE ID = " & lJournalID
            Dim dtsData As DataSet
            Dim oConnection As iDatabaseInterface
            oConnection = typConnection.dbcConnector
            dtsData = oConnection.GetDataSet(strQuery)
            Select Case oConnection.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.False
                    GetJournalNo = dtsData.Tables(0).Rows(0).Item("JournalNo").ToString

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, oConnection.GetErrorException)

            End Select
            oConnection = Nothing
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Outside browse-only mode, the grid is read-only while the current row index is 0 or below
    ''' (no current row) and editable from row 1 on. Index 0 is the row that FindGSTRow places the
    ''' tax line on. In browse-only mode ReadOnly is left as it is.
    ''' </summary>
    Public Shared Sub SetGLDistributionEditingMode(ByVal grdGrid As ICSGrid.StdGrid, _
                                                   ByVal mode As ICS_Enums.enumFormOpeningMode, _
                                                   ByVal typConnection As clsConnectionVars)
        Try

            With grdGrid
                If mode <> ICS_Enums.enumFormOpeningMode.BrouseOnly_Mode Then
                    .ReadOnly = .CurrentRowIndex < 1
                End If


            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Makes row 0 of the grid's DataView the tax row and returns it. An empty view gets a new row.
    ''' If the first row's account differs from lGSTAccountID, a blank row is inserted at table
    ''' position 0: with a first row on account 305 and a GST account of 210, a new row is added,
    ''' and with 210 already there it is reused. On an exception the return may be Nothing.
    ''' </summary>
    Public Shared Function FindGSTRow(ByVal grdDistributions As ICSGrid.StdGrid, ByVal strAccountIDCol As String, ByVal lGSTAccountID As Long, ByVal typConnection As clsConnectionVars) As DataRowView
        Dim drvGSTRow As DataRowView = Nothing
        Try



            Dim dtvDistribs As DataView
            drvGSTRow = Nothing
            dtvDistribs = grdDistributions.DataSource
            If dtvDistribs.Count = 0 Then
                dtvDistribs.AddNew()
            ElseIf Val(dtvDistribs.Item(0)(strAccountIDCol).ToString) <> lGSTAccountID Then
                dtvDistribs.Table.Rows.InsertAt(dtvDistribs.Table.NewRow, 0)
            End If
            drvGSTRow = dtvDistribs.Item(0)

            Return drvGSTRow

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            Return drvGSTRow
        End Try
    End Function
    Public Shared Sub SetTaxToGLDistribution(ByVal grdGLDistribution As ICSGrid.StdGrid, _
                                             ByVal txtBrowseTextbox As AdvancedTextBox.AdvancedTextBox, _
                                             ByVal lTax_GLLocationID As Long, _
                                             ByVal lTax_GLAccountID As Long, _
                                             ByVal decTotalTaxAmount As Decimal, _
                                             ByVal clsAccount As AdvancedTextBox.iGetDetails, _
                                             ByVal typConnection As clsConnectionVars, _
                                             Optional ByVal decExchangeRate As Decimal = 0)
        Try

            ' A grid without a data source has no rows to fill, so nothing is done.
            If IsNothing(grdGLDistribution.DataSource) Then Exit Sub


            Dim lLocationID As Long
            Dim strCode As String = ""
            Dim strDescription As String = ""
            Dim drvTaxRow As DataRowView


            With grdGLDistribution
                Dim dtvGLDistribution As DataView = .DataSource

                'Find the row for the GST
                drvTaxRow = FindGSTRow(grdGLDistribution, "GL_AccountID", lTax_GLAccountID, typConnection)

                ' Ensures at least two rows: the tax row plus one more.
                While dtvGLDistribution.Count < 2
                    dtvGLDistribution.AddNew()
                End While


                'set account value for row
                If Val(drvTaxRow.Item("GL_LocationID").ToString) <> lTax_GLLocationID Then
                    'Set GST Location
                    With txtBrowseTextbox
                        .MenuName = "mnugl_location_listbox"
                        .ParamName = ""
                        .Text = ""
                        .ID = lTax_GLLocationID
                        .DetailsObject = New clsGL_Location
                        .AlwaysExactMatch = True
                        .PopulateDetails()
                        With txtBrowseTextbox
                            lLocationID = .ID
                            strCode = .Code
                        End With
                        If txtBrowseTextbox.ID > 0 Then
                            drvTaxRow.Item("GL_Location") = strCode
                            drvTaxRow.Item("GL_LocationID") = lLocationID
                        Else
                            drvTaxRow.Item("GL_Location") = ""
                            drvTaxRow.Item("GL_LocationID") = 0
                        End If
                    End With
                End If
                ' Same lookup for the account. The account's ID comes back through lLocationID and
                ' is written to GL_AccountID, together with its code and description.
                If Val(drvTaxRow.Item("GL_AccountID").ToString) <> lTax_GLAccountID Then
                    'Set GST Account
                    With txtBrowseTextbox
                        .MenuName = "mnuglaccount_Listbox"
                        .ParamName = ""
                        .Code = ""
                        .Text = ""
                        .ID = lTax_GLAccountID
                        .DetailsObject = clsAccount
                        .PopulateDetails()

                        With txtBrowseTextbox
                            lLocationID = .ID
                            strCode = .Code
                            strDescription = .Description
                        End With

                        With drvTaxRow
                            If txtBrowseTextbox.ID > 0 Then
                                .Item("GL_AcctNo") = strCode
                                .Item("GL_AcctName") = strDescription
                                .Item("GL_AccountID") = lLocationID
                            Else
                                .Item("GL_AcctNo") = ""
                                .Item("GL_AcctName") = ""
                                .Item("GL_AccountID") = 0
                            End If
                        End With
                    End With

                End If




                'if this is multicurrency set Local Currency Amount
                If decExchangeRate > 0 Then
                    drvTaxRow.Item("Amount") = gcmlFunction.RoundNumber(decTotalTaxAmount / decExchangeRate, -1)
                    drvTaxRow.Item("ForeignAmount") = decTotalTaxAmount
                Else
                    drvTaxRow.Item("Amount") = decTotalTaxAmount
                    ' Without a rate, ForeignAmount is zeroed only when the grid's table has that
                    ' column.
                    If dtvGLDistribution.Table.Columns.Contains("ForeignAmount") Then
                        drvTaxRow.Item("ForeignAmount") = 0
                    End If
                End If


                ' AcceptChanges marks every row in the table, including the new blank ones, as
                ' unchanged, so change tracking on the table no longer reports these edits.
                dtvGLDistribution.Table.AcceptChanges()
            End With




        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

    End Sub

End Class
