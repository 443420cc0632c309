' Posts debtor journals to the general ledger under one new journal inside a single database
' transaction, and can later clear their distributed flags. GenerateDistributions inserts a header
' built by GetJournalHeader and loads each listed debtor journal with its GL distributions through
' GetDebtorJournal. GetDistribution turns those into distribution-detail rows, which are inserted
' together with the distributed flag. Journal detail and the header's amount and date follow, and
' the work is committed only when all steps succeed and at least one journal was posted.
' CancelJournal resets the flag for each debtor journal that a given journal references.
Option Strict On
Option Explicit On

Public Class clsDistributions_DebtorJournal

    Implements IGLDistributionsInterface

    ''' <summary>
    ''' Returns True at once for an empty table, without opening a transaction or showing progress.
    ''' The new journal ID is added to lstPreviewJournalIDs right after the header insert and
    ''' removed again when nothing ended up posted.
    ''' </summary>
    Public Function GenerateDistributions(dtlTable As DataTable, ByRef lstPreviewJournalIDs As List(Of Long), prgProgress As ProgressBar, lblProgress As Label, typConnection As clsConnectionVars) As Boolean Implements IGLDistributionsInterface.GenerateDistributions

        Dim bolOK As Boolean
        Dim lGLPeriodID As Long

        Try

            Dim intRow As Integer
            Dim lRecID As Long
            Dim typDebtorJournal As cls_FMS_DebtorJournal
            Dim typCalendar As New cls_FMS_GL_Calendar
            Dim typDist() As cls_FMS_DistributionDetail
            Dim strSQL As String = ""
            Dim typJournal As cls_FMS_JournalHeader
            Dim dec_HeaderAmount As Decimal = CDec(0)
            Dim lDocTypeID As Long
            Dim lCount As Long = 0
            Dim dtDate As Date

            If dtlTable.Rows.Count < 1 Then

                GenerateDistributions = True

                Exit Function

            End If

            prgProgress.Value = 0
            prgProgress.Maximum = dtlTable.Rows.Count
            prgProgress.Visible = True
            lblProgress.Visible = True
            lblProgress.Text = "0 / " & CStr(dtlTable.Rows.Count)

            Application.DoEvents()

            Dim j_ID As Long = 0

            ' Document reference type written on each distribution line of this run.
            lDocTypeID = CLng(typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", , CStr(12), SearchParam_SortByTypes.ID))

            ' The transaction opens before the header is built; a header without a journal type
            ' stops the run before any insert.
            bolOK = typConnection.dbcConnector.BeginTransaction()

            typJournal = GetJournalHeader(typConnection)

            If bolOK = True Then bolOK = typJournal.JournalTypeID > 0

            If bolOK = True Then

                strSQL = clsJournalHeader.GetSQL_Insert_FMS_JournalHeader(typJournal, True, typConnection) & vbNewLine & vbNewLine

                bolOK = typConnection.dbcConnector.ExecTransaction(strSQL)

                j_ID = typConnection.dbcConnector.Identity

            End If

            If j_ID < 1 Then bolOK = False

            ' The ID is listed before any row is posted, even when the header insert yielded no
            ' identity.
            lstPreviewJournalIDs.Add(j_ID)

            If bolOK = True Then

                For intRow = 0 To dtlTable.Rows.Count - 1

                    lRecID = CLng(dtlTable.Rows(intRow)("ID"))

                    typDebtorJournal = GetDebtorJournal(lRecID, typConnection)

                    ' A debtor journal that fails to load aborts the whole run.
                    If typDebtorJournal Is Nothing Then bolOK = False : Exit For

                    ' Set only for rows still to be posted. The last posted row therefore
                    ' decides the period used for the calendar check and the header update.
                    If typDebtorJournal.IsDistributed = DBConnector.YesNoType.No Then lGLPeriodID = typDebtorJournal.GLPeriodID

                    If typDebtorJournal.IsDistributed = DBConnector.YesNoType.No Then

                        ' dtDate tracks the latest journal date among posted rows, starting from
                        ' the Date default.
                        If dtDate < typDebtorJournal.JournalDate Then
                            dtDate = typDebtorJournal.JournalDate
                        End If

                        ' Lines come from the debtor journal's own distributions, stamped with
                        ' this run's header ID and period.
                        typDist = GetDistribution(lDocTypeID, j_ID, lGLPeriodID, typDebtorJournal, typConnection)

                        strSQL = ""

                        For intLoop As Integer = 0 To typDist.Length - 1

                            ' Only positive amounts add to the header total. Example: lines of
                            ' +250 and -250 add 250.
                            If typDist(intLoop).Amount > CDec(0) Then dec_HeaderAmount += typDist(intLoop).Amount

                            strSQL = strSQL & clsDistributionDetailFunction.GetSQL_Insert_FMS_DistributionDetail(typDist(intLoop), typConnection) & vbNewLine

                        Next intLoop

                        ' Inserts and the distributed flag go out as one batch, so a journal is
                        ' either fully posted and flagged or neither.
                        strSQL = strSQL & clsDebtorJournal.GetSQL_UpdateJournalDistributedFlag(lRecID, DBConnector.YesNoType.Yes, typConnection) & vbNewLine & vbNewLine

                        bolOK = typConnection.dbcConnector.ExecTransaction(strSQL)

                        If bolOK = False Then Exit For

                        lCount = lCount + 1

                        prgProgress.Increment(1)

                        lblProgress.Text = (intRow + 1) & " / " & CStr(dtlTable.Rows.Count)

                        Application.DoEvents()

                    End If

                Next intRow

            End If

            ' Calendar of the last posted period; lGLPeriodID is zero when no row was posted.
            typCalendar = clsGL_Calendar.GetFMS_GL_Calendar(lGLPeriodID, typConnection)

            ' Dates outside the period, including the unchanged default when nothing posted, fall
            ' back to PeriodStartDate.
            If dtDate < typCalendar.PeriodStartDate Or dtDate > typCalendar.PeriodEndDate Then dtDate = typCalendar.PeriodStartDate

            If bolOK = True Then

                ' Detail is derived from the distribution lines inserted above, so it must follow
                ' the loop.
                strSQL = clsJournalDetail.GetSQL_SaveJournalDetailFromDistribution(j_ID, typConnection) & vbNewLine & vbNewLine

                bolOK = typConnection.dbcConnector.ExecTransaction(strSQL)

            End If

            If bolOK = True Then

                strSQL = clsJournalHeader.GetSQL_UpdateAmountAndDate(dec_HeaderAmount, j_ID, dtDate, lGLPeriodID, typConnection) & vbNewLine & vbNewLine

                bolOK = typConnection.dbcConnector.ExecTransaction(strSQL)

            End If

            If bolOK = True Then

                ' Nothing was posted: the header insert is undone and its ID withdrawn from the
                ' preview list, while the result stays True.
                If lCount > 0 Then

                    bolOK = typConnection.dbcConnector.CommitTransaction

                Else

                    typConnection.dbcConnector.RollbackTransaction()

                    lstPreviewJournalIDs.Remove(j_ID)

                End If

            End If

            ' Every failure path, including a failed commit, rolls back and reports the
            ' connector's stored error.
            If bolOK = False Then

                typConnection.dbcConnector.RollbackTransaction()

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If

        Catch ex As Exception

            typConnection.dbcConnector.RollbackTransaction()

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        GenerateDistributions = bolOK

    End Function

    ''' <summary>
    ''' Fills a new journal header for the open GL period containing today, with journal type and
    ''' review status from parameters and the current user as creator and approver. Unlike the
    ''' cash-receipt builder, it leaves batch number, journal number, reference, posted-by and
    ''' reversal IDs at a new header's defaults. An early exit returns the header unfilled.
    ''' </summary>
    Private Shared Function GetJournalHeader(typConnection As clsConnectionVars) As cls_FMS_JournalHeader

        GetJournalHeader = New cls_FMS_JournalHeader

        Try

            Dim typCalendar As New cls_FMS_GL_Calendar
            Dim lJournalTypeID As Long
            Dim lReviewProcessStatusID As Long

            If clsGL_CalendarFunction.GetGLPeriodID(Now, typCalendar, True, typConnection,
                    eGLPeriodStatusField.PeriodStatus) = False Then Exit Function

            lJournalTypeID = CLng(typConnection.prmParameters.GetParamID("JOURNAL_TYPE", ,
                            CStr(6), SearchParam_SortByTypes.ID))

            If lJournalTypeID < 1 Then Exit Function

            lReviewProcessStatusID = CLng(typConnection.prmParameters.GetParamID("JOURNAL_REVIEW_PROCESS_STATUS", ,
                            CStr(1), SearchParam_SortByTypes.ID))

            If lReviewProcessStatusID < 1 Then Exit Function

            With GetJournalHeader
                .Active = DBConnector.YesNoType.Yes
                .CreatedByID = typConnection.chlHandler.UserID
                .CreatedDate = Now
                .ApprovedByID = typConnection.chlHandler.UserID
                .ApprovedDate = .CreatedDate
                .JournalDate = Now
                .GL_PeriodID = typCalendar.ID
                .JournalDescription = typConnection.prmParameters.GetParamClass("JOURNAL_TYPE", lJournalTypeID).Description
                .JournalTypeID = lJournalTypeID
                .ReviewProcessStatusID = lReviewProcessStatusID
            End With

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Loads one debtor journal and its GL distributions. On error it returns Nothing.
    ''' </summary>
    Private Shared Function GetDebtorJournal(lDebtorJournalID As Long, typConnection As clsConnectionVars) As cls_FMS_DebtorJournal

        GetDebtorJournal = New cls_FMS_DebtorJournal

        Try

            Dim strSQL As String = ""
            Dim dtlDist As DataView

            ' Get debtor journal

            strSQL = clsDebtorJournal.GetSQL_FMS_DebtorJournal(typConnection, " WHERE ID = " & CStr(lDebtorJournalID))

            ' Populates from row 0 of the result, the debtor journal matched by ID.
            GetDebtorJournal = clsDebtorJournal.Populate_FMS_DebtorJournal(typConnection.dbcConnector.GetDataSet(strSQL), typConnection, 0)

            ' Get debtor journal GL DIstributions

            dtlDist = clsDebtorJournalDistribution.GetGLDistributions(GetDebtorJournal, False, gcsiClient, typConnection)

            ' Fills the journal's distributions from the view; GenerateDistributions later maps
            ' them to detail rows through GetDistribution.
            clsDebtorJournalDistribution.PopulateDistributions(GetDebtorJournal, dtlDist, typConnection)

        Catch ex As Exception

            GetDebtorJournal = Nothing

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Maps each of the debtor journal's distributions to one new distribution-detail row, keeping
    ''' count and order. If the distributions cannot be read, the empty array set at the start is
    ''' returned.
    ''' </summary>
    Private Shared Function GetDistribution(lDocTypeID As Long, lHeaderID As Long, lGLPeriodID As Long, typJournal As cls_FMS_DebtorJournal, typConnection As clsConnectionVars) As cls_FMS_DistributionDetail()

        GetDistribution = {}
        Dim typJrnlDistDet As cls_FMS_DistributionDetail

        Try

            ReDim GetDistribution(typJournal.JournalDistributions.Length - 1)

            For intLoop As Integer = 0 To typJournal.JournalDistributions.Length - 1

                With typJournal.JournalDistributions(intLoop)

                    typJrnlDistDet = New cls_FMS_DistributionDetail
                    ' The row is stored in the array before its fields are set; the array holds
                    ' the reference, so the assignments below show in it.
                    GetDistribution.SetValue(typJrnlDistDet, intLoop)

                    typJrnlDistDet.Amount = CDec(.Amount)
                    typJrnlDistDet.DocumentDate = typJournal.JournalDate
                    typJrnlDistDet.DocumentRefID = typJournal.ID
                    typJrnlDistDet.DocumentTypeID = lDocTypeID
                    typJrnlDistDet.GL_AccountID = .GL_AccountID
                    typJrnlDistDet.GL_LocationID = .GL_LocationID
                    typJrnlDistDet.GL_PeriodID = lGLPeriodID
                    ' An ID of 0 marks the row as new for the insert.
                    typJrnlDistDet.ID = 0
                    typJrnlDistDet.JournalHeaderID = lHeaderID
                    typJrnlDistDet.CurrencyID = .CurrencyID
                    ' The exchange rate is copied from the debtor journal only for lines carrying
                    ' a currency; other lines keep the default.
                    If .CurrencyID > 0 Then
                        typJrnlDistDet.ExchangeRate = CDec(typJournal.ExchangeRate)
                    End If

                End With

            Next intLoop

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Resets IsDistributed to No for each distinct debtor journal referenced by the given
    ''' journal's distribution lines. An empty result is reported and returns False. This method
    ''' begins and commits no transaction itself.
    ''' </summary>
    Public Shared Function CancelJournal(typJournal As cls_FMS_JournalHeader, typConnection As clsConnectionVars) As Boolean

        CancelJournal = False

        Try

            Dim strSQL As String = ""
            Dim dtlDist As DataSet
            Dim intLoop As Integer
            Dim lPARecID As Long

            strSQL = " SELECT Distinct DocumentRefID FROM FMS_DistributionDetail "
            strSQL += " WHERE JournalHeaderID = " & CStr(typJournal.ID)

            dtlDist = typConnection.dbcConnector.GetDataSet(strSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(dtlDist) = DBConnector.TrueFalseErrorType.True Then

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Exit Function

            End If

            strSQL = ""

            ' DISTINCT gives one reset per debtor journal however many lines it has.
            For intLoop = 0 To dtlDist.Tables(0).Rows.Count - 1

                lPARecID = CLng(dtlDist.Tables(0).Rows(intLoop)("DocumentRefID"))

                strSQL = strSQL & clsDebtorJournal.GetSQL_UpdateJournalDistributedFlag(lPARecID, DBConnector.YesNoType.No, typConnection) & vbNewLine & vbNewLine

            Next

            CancelJournal = typConnection.dbcConnector.ExecTransaction(strSQL)

            If CancelJournal = False Then

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

End Class
