' Posts creditor invoices and creditor journals to the general ledger. Each class takes a table of
' selected document IDs and opens one database transaction. It inserts a single journal header,
' writes distribution detail rows for each selected document not yet distributed, and marks that
' document as distributed. It then derives the journal details and the header's amount and posting
' date from those rows before committing. The order is fixed: the header comes first because its
' identity is stamped on every distribution row, then the documents, then the details, then the
' header totals, while CancelJournal in each class resets only the distributed flags of the
' documents a journal references.
Imports DBConnector

''' <summary>
''' Distribution generator for creditor invoices; every method here catches its own exceptions and
''' reports them through the connection's handler instead of throwing to the caller.
''' </summary>
Public Class clsDistributions_CreditorInvoice
    Implements IGLDistributionsInterface

    ''' <summary>
    ''' Returns True when the journal is committed or the table is empty. When no row needed
    ''' distributing and the later statements succeed, the work is rolled back but True is still
    ''' returned, so nothing is stored. Each row of dtlTable must carry an ID column holding an
    ''' invoice ID.
    ''' </summary>
    Public Function GenerateDistributions(ByVal dtlTable As DataTable,
                                          ByRef lstPreviewJournalIDs As List(Of Long),
                                          ByVal prgProgress As ProgressBar,
                                          ByVal lblProgress As Label,
                                          ByVal typConnection As clsConnectionVars) _
                                          As Boolean Implements IGLDistributionsInterface.GenerateDistributions

        Try
            Dim lRowIndex As Integer
            Dim lInvoiceID As Long
            Dim lGLPeriodID As Long
            Dim typInvoice As cls_FMS_CreditorInvoice

            Dim typCurrentPeriod As New cls_FMS_GL_Calendar
            Dim typDistribution() As cls_FMS_DistributionDetail
            Dim typJournal As cls_FMS_JournalHeader

            Dim strSQLstring As String = ""
            Dim lLastDistributionID As Long
            Dim lDocumentTypeID As Long
            Dim mAmount As Decimal
            Dim lIndex As Integer
            Dim lJournalHeaderID As Long = 0
            Dim dtmPostDate As DateTime = Nothing

            mAmount = 0

            ' The function's return value doubles as the running success flag: each database step
            ' below runs only while it is still True.
            GenerateDistributions = False
            ' An empty selection is not an error; it returns before any transaction is opened or
            ' any control is touched.
            If dtlTable.Rows.Count = 0 Then
                Return True
            End If

            ' Maximum is the row count, but the bar only advances for invoices actually
            ' distributed, so skipped rows leave it short of full.
            prgProgress.Value = 0
            prgProgress.Maximum = dtlTable.Rows.Count
            prgProgress.Visible = True

            lblProgress.Visible = True
            lblProgress.Text = "0 / " & dtlTable.Rows.Count
            ' Lets the form repaint the progress controls before the long loop starts.
            Application.DoEvents()

            lJournalHeaderID = 0
            ' Document type stamped on every distribution row written below; CancelJournal later
            ' reads DocumentRefID back from those rows.
            lDocumentTypeID = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE",
                                    ManageParameters.SearchParam_Types.NumField1, eDocumentReferenceType.Creditor_Invoice,
                                    ManageParameters.SearchParam_SortByTypes.ID)

            ' Every insert and update below goes through ExecTransaction on this one transaction,
            ' so a failure at any step is undone by the single rollback at the end.
            GenerateDistributions = typConnection.dbcConnector.BeginTransaction()

            ' The header is built even if the transaction did not start; a JournalTypeID of 0 or
            ' less means GetJournalHeader gave up, because it fills that field only after all its
            ' lookups succeed.
            typJournal = GetJournalHeader(typConnection)
            If GenerateDistributions = True Then
                GenerateDistributions = (typJournal.JournalTypeID > 0)
            End If

            If GenerateDistributions Then
                ' The header must exist first because its identity becomes JournalHeaderID on
                ' every distribution row; Identity is read straight after this insert, before any
                ' other statement runs.
                strSQLstring = clsJournalHeader.GetSQL_Insert_FMS_JournalHeader(typJournal, True, typConnection) & vbCrLf & vbCrLf
                GenerateDistributions = typConnection.dbcConnector.ExecTransaction(strSQLstring)
                lJournalHeaderID = typConnection.dbcConnector.Identity
            End If

            ' Catches an insert that reported success without yielding a usable identity.
            If lJournalHeaderID < 1 Then
                GenerateDistributions = False
            End If

            ' Added before any invoice is processed, so the caller receives this ID whatever
            ' happens afterwards; it is 0 when header creation failed.
            lstPreviewJournalIDs.Add(lJournalHeaderID)
            If GenerateDistributions Then
                For lRowIndex = 0 To dtlTable.Rows.Count - 1
                    ' Each invoice is reloaded from the database rather than read from the table
                    ' row, so IsDistributed reflects what is stored at this point in the
                    ' transaction.
                    lInvoiceID = dtlTable.Rows(lRowIndex)("ID")
                    typInvoice = GetInvoice(lInvoiceID, typConnection)

                    ' Invoices already distributed are skipped silently; they add nothing to the
                    ' journal and do not advance the progress bar.
                    If typInvoice.IsDistributed = YesNoType.No Then
                        ' Overwritten for each invoice, so after the loop it holds the period of
                        ' the last distributed invoice, which drives the date clamp and the header
                        ' update.
                        lGLPeriodID = typInvoice.GLPeriodID

                        ' dtmPostDate starts as Nothing, which is DateTime.MinValue, so the first
                        ' distributed invoice always sets it; afterwards it keeps the latest
                        ' invoice date seen.
                        If dtmPostDate < typInvoice.InvoiceDate Then dtmPostDate = typInvoice.InvoiceDate

                        typDistribution = GetDistribution(lDocumentTypeID, lJournalHeaderID, lGLPeriodID, typInvoice, typConnection)
                        ' An invoice with no distribution lines aborts the whole run with a
                        ' message naming its invoice number; leaving the flag False sends
                        ' everything to the rollback below.
                        If typDistribution.Length = 0 Then
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                                 typConnection.chlHandler.GetMLMessage("clsDistributions_CreditorInvoice_1", {typInvoice.InvoiceNo}), MsgBoxStyle.Critical)
                            GenerateDistributions = False
                            Exit For
                        End If
                        strSQLstring = ""
                        For lIndex = 0 To typDistribution.Length - 1
                            ' Only positive amounts are summed into the header total, so for lines
                            ' of 100, -60 and -40 the total grows by 100, not by 0.
                            If typDistribution(lIndex).Amount > 0 Then
                                mAmount = mAmount + typDistribution(lIndex).Amount
                            End If
                            strSQLstring = strSQLstring & clsDistributionDetailFunction.GetSQL_Insert_FMS_DistributionDetail(typDistribution(lIndex), typConnection) & vbCrLf
                        Next lIndex

                        ' The flag update is sent in the same batch as this invoice's detail
                        ' inserts; once committed, later runs skip the invoice at the
                        ' IsDistributed check.
                        strSQLstring = strSQLstring & clsCreditorInvoice.GetSQL_UpdateInvoiceDistributedFlag(lInvoiceID, 1, typConnection) & vbCrLf & vbCrLf
                        GenerateDistributions = typConnection.dbcConnector.ExecTransaction(strSQLstring)
                        If GenerateDistributions = False Then
                            Exit For
                        End If

                        ' Despite its name, this counts distributed invoices; it decides below
                        ' between commit and rollback.
                        lLastDistributionID = lLastDistributionID + 1
                        prgProgress.Increment(1)
                        ' Shows the row position, not the distributed count, so skipped rows make
                        ' the label run ahead of the bar.
                        lblProgress.Text = lRowIndex + 1 & " / " & dtlTable.Rows.Count
                        Application.DoEvents()
                    End If
                Next lRowIndex
            End If

            ' Runs even after a failure; lGLPeriodID is still 0 here when no invoice was
            ' distributed.
            typCurrentPeriod = clsGL_Calendar.GetFMS_GL_Calendar(lGLPeriodID, typConnection)
            ' Keeps the posting date inside the last distributed invoice's period: a latest
            ' invoice date before the period start or after its end is replaced by the period
            ' start date.
            If dtmPostDate < typCurrentPeriod.PeriodStartDate Or dtmPostDate > typCurrentPeriod.PeriodEndDate Then
                dtmPostDate = typCurrentPeriod.PeriodStartDate
            End If

            If GenerateDistributions Then
                ' Journal detail rows are derived in SQL from the distribution rows just inserted
                ' under this header, so this step must follow the loop.
                strSQLstring = clsJournalDetail.GetSQL_SaveJournalDetailFromDistribution(lJournalHeaderID, typConnection) & vbCrLf & vbCrLf
                GenerateDistributions = typConnection.dbcConnector.ExecTransaction(strSQLstring)
            End If

            If GenerateDistributions Then
                ' The total, the clamped post date and the last invoice's period overwrite the
                ' values the header was inserted with, which were the current period and the
                ' current time.
                strSQLstring = clsJournalHeader.GetSQL_UpdateAmountAndDate(mAmount, lJournalHeaderID, dtmPostDate, lGLPeriodID, typConnection) & vbCrLf & vbCrLf
                GenerateDistributions = typConnection.dbcConnector.ExecTransaction(strSQLstring)
            End If

            If GenerateDistributions Then
                ' With no invoice distributed, the header and detail statements are rolled back
                ' while the result stays True.
                If lLastDistributionID > 0 Then
                    GenerateDistributions = typConnection.dbcConnector.CommitTransaction
                Else
                    typConnection.dbcConnector.RollbackTransaction()
                End If
            End If

            ' The connector's exception is reported only if it recorded one, since some failures,
            ' such as an invoice without lines, were already reported above.
            If GenerateDistributions = False Then
                typConnection.dbcConnector.RollbackTransaction()
                If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If

                ' The controls are hidden only on failure; on success they are left showing the
                ' final count.
                prgProgress.Visible = False
                lblProgress.Visible = False
            End If

        Catch ex As Exception
            ' Any unexpected exception undoes the whole run and the result is False.
            GenerateDistributions = False
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds the unsaved header for the new journal. If any lookup fails, it returns the header
    ''' with its default values, and the caller detects this through JournalTypeID, which is set
    ''' only after every lookup has passed.
    ''' </summary>
    Private Shared Function GetJournalHeader(ByVal typConnection As clsConnectionVars) As cls_FMS_JournalHeader
        Dim typJournal As New cls_FMS_JournalHeader

        Try
            Dim typCurrentPeriod As New cls_FMS_GL_Calendar
            Dim lJournlTypeID As Long
            Dim lJournalReviewProcessStatusID As Long
            Dim lJournlDocTypeID As Long

            ' The header's period is the one containing the current time, checked on the period
            ' status field; if none is found the user is told and the blank header is returned.
            If clsGL_CalendarFunction.GetGLPeriodID(Now, typCurrentPeriod, True, typConnection, eGLPeriodStatusField.PeriodStatus) = False Then
                typConnection.chlHandler.MLMsg_Handler("CurrentPeriodNotFound", MsgBoxStyle.Exclamation)
                Return typJournal
            End If

            ' The journal type found here becomes the header's type; the one looked up next is
            ' used only for the second half of the description.
            lJournlTypeID = typConnection.prmParameters.GetParamID("JOURNAL_TYPE",
                                                                                    ManageParameters.SearchParam_Types.NumField1, CType(8, eJournalType),
                                                                                    ManageParameters.SearchParam_SortByTypes.ID)
            If lJournlTypeID < 1 Then Return typJournal

            lJournlDocTypeID = typConnection.prmParameters.GetParamID("JOURNAL_TYPE",
                                                                                    ManageParameters.SearchParam_Types.NumField1, CType(13, eJournalType),
                                                                                    ManageParameters.SearchParam_SortByTypes.ID)
            If lJournlDocTypeID < 1 Then Return typJournal

            lJournalReviewProcessStatusID = typConnection.prmParameters.GetParamID("JOURNAL_REVIEW_PROCESS_STATUS",
                                                                                    ManageParameters.SearchParam_Types.NumField1, eJournalReviewProcessStatus.Entered,
                                                                                    ManageParameters.SearchParam_SortByTypes.ID)
            If lJournalReviewProcessStatusID < 1 Then Return typJournal


            typJournal.Active = 1
            typJournal.CreatedByID = typConnection.chlHandler.UserID
            typJournal.CreatedDate = Now()
            typJournal.ApprovedByID = typConnection.chlHandler.UserID
            ' ApprovedDate copies CreatedDate so both stamps match exactly; JournalDate takes a
            ' separate reading of Now.
            typJournal.ApprovedDate = typJournal.CreatedDate
            typJournal.JournalDate = Now()
            typJournal.GL_PeriodID = typCurrentPeriod.ID
            ' The description is the two parameter descriptions joined with " / ", journal type
            ' first.
            typJournal.JournalDescription = typConnection.prmParameters.GetParamClass("JOURNAL_TYPE",
                                                                                                    lJournlTypeID).Description
            typJournal.JournalDescription &= " / " & typConnection.prmParameters.GetParamClass("JOURNAL_TYPE",
                                                                                                    lJournlDocTypeID).Description

            typJournal.JournalTypeID = lJournlTypeID
            typJournal.ReviewProcessStatusID = lJournalReviewProcessStatusID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typJournal
    End Function

    ''' <summary>
    ''' Loads one invoice by ID and attaches its distribution lines. On an exception the error is
    ''' reported and whatever object was built so far is returned, so the caller never sees the
    ''' exception.
    ''' </summary>
    Private Shared Function GetInvoice(ByVal lInvoiceID As Long,
                                       ByVal typConnection As clsConnectionVars) As cls_FMS_CreditorInvoice
        Dim typInvoice As New cls_FMS_CreditorInvoice

        Try
            Dim dv As DataView
            Dim str As String = ""
            str = clsCreditorInvoice.GetSQL_FMS_CreditorInvoice(typConnection, " WHERE ID = " & lInvoiceID)
            typInvoice = clsCreditorInvoice.Populate_FMS_CreditorInvoice(typConnection.dbcConnector.GetDataSet(str), typConnection, 0)

            ' Distribution lines are fetched separately and filled onto the invoice object;
            ' GetDistribution then reads them from InvoiceDistributions.
            dv = clsCreditorInvoiceDistribution.GetGLDistributions(lInvoiceID,
                                                                   False,
                                                                   typConnection,
                                                                   0)
            clsCreditorInvoiceDistribution.PopulateDistributions(typInvoice, dv, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typInvoice

    End Function

    ''' <summary>
    ''' Maps each invoice distribution line to one new distribution detail row for the journal, in
    ''' the same order, so three lines give a three-element array. An invoice with no lines yields
    ''' an empty array, which the caller treats as an error.
    ''' </summary>
    Private Shared Function GetDistribution(ByVal lDocTypeID As Long,
                                            ByVal lHeaderID As Long,
                                            ByVal lGLPeriodID As Long,
                                            ByVal typInvoice As cls_FMS_CreditorInvoice,
                                            ByVal typConnection As clsConnectionVars) As cls_FMS_DistributionDetail()

        Dim lIndex As Integer
        Dim typArray(-1) As cls_FMS_DistributionDetail

        Try
            ' Sized to the line count up front; if mapping throws, the array is returned with the
            ' unfilled elements left as Nothing.
            ReDim typArray(typInvoice.InvoiceDistributions.Length - 1)

            With typInvoice
                For lIndex = 0 To typInvoice.InvoiceDistributions.Length - 1
                    With typInvoice.InvoiceDistributions(lIndex)
                        typArray(lIndex) = New cls_FMS_DistributionDetail
                        typArray(lIndex).Amount = .Amount
                        ' Document date and reference come from the invoice itself; DocumentRefID
                        ' is what CancelJournal later reads to find the invoices to reset.
                        typArray(lIndex).DocumentDate = typInvoice.InvoiceDate
                        typArray(lIndex).DocumentRefID = typInvoice.ID
                        typArray(lIndex).DocumentTypeID = lDocTypeID
                        typArray(lIndex).GL_AccountID = .GL_AccountID
                        typArray(lIndex).GL_LocationID = .GL_LocationID
                        ' The period is the invoice's own period, not the journal header's current
                        ' period.
                        typArray(lIndex).GL_PeriodID = lGLPeriodID
                        ' ID 0 because the row has not been stored yet.
                        typArray(lIndex).ID = 0
                        typArray(lIndex).JournalHeaderID = lHeaderID
                        typArray(lIndex).CurrencyID = .CurrencyID
                        ' A CurrencyID of 0 converts to False, so the invoice's exchange rate is
                        ' copied only onto lines with a nonzero currency ID; other lines keep the
                        ' detail's default rate.
                        If .CurrencyID Then typArray(lIndex).ExchangeRate = typInvoice.ExchangeRate
                    End With
                Next
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typArray

    End Function

    ''' <summary>
    ''' Resets the distributed flag to No for every distinct invoice referenced by the journal's
    ''' distribution rows, in one batch; the journal and its distribution rows are left as they are.
    ''' It returns False when no rows are found, when the batch fails, or on an exception, because
    ''' the result is never set on that last path.
    ''' </summary>
    Public Shared Function CancelJournal(ByVal typJournal As cls_FMS_JournalHeader,
                                       ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim str As String = ""
            Dim ds As DataSet
            Dim dRow As DataRow
            Dim lRowIndex As Integer
            Dim lInvoiceID As Long

            str = " SELECT Distinct DocumentRefID FROM FMS_DistributionDetail "
            ' Rows are matched only by JournalHeaderID, and Distinct collapses the several lines
            ' of one invoice into a single reset statement.
            str &= " WHERE JournalHeaderID = " & typJournal.ID
            ds = typConnection.dbcConnector.GetDataSet(str)

            ' A journal without distribution rows is treated as an error and nothing is updated.
            If typConnection.dbcConnector.DatasetIsEmpty(ds) = TrueFalseErrorType.True Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If

            str = ""
            For lRowIndex = 0 To ds.Tables(0).Rows.Count - 1
                dRow = ds.Tables(0).Rows(lRowIndex)
                lInvoiceID = dRow("DocumentRefID")
                str &= clsCreditorInvoice.GetSQL_UpdateInvoiceDistributedFlag(lInvoiceID, YesNoType.No, typConnection) & vbCrLf & vbCrLf
            Next
            ' All reset statements run in one ExecTransaction call.
            CancelJournal = typConnection.dbcConnector.ExecTransaction(str)

            If CancelJournal = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

End Class

''' <summary>
''' Same flow as the invoice class, applied to creditor journals, with their own document type and
''' header description.
''' </summary>
Public Class clsDistributions_CreditorJournal
    Implements IGLDistributionsInterface

    ''' <summary>
    ''' Follows the same steps, checks and commit rule as the invoice version, with each row's ID
    ''' being a creditor journal ID. Unlike that version, a creditor journal without lines aborts
    ''' the run without a message of its own, so the final report depends on the connector having
    ''' recorded an exception.
    ''' </summary>
    Public Function GenerateDistributions(ByVal dtlTable As DataTable,
                                          ByRef lstPreviewJournalIDs As List(Of Long),
                                          ByVal prgProgress As ProgressBar,
                                          ByVal lblProgress As Label,
                                          ByVal typConnection As clsConnectionVars) _
                                          As Boolean Implements IGLDistributionsInterface.GenerateDistributions

        Try
            Dim lRowIndex As Integer
            Dim lJournalID As Long
            Dim lGLPeriodID As Long
            Dim typJournal As cls_FMS_CreditorJournal

            Dim typCurrentPeriod As New cls_FMS_GL_Calendar
            Dim typDistribution() As cls_FMS_DistributionDetail
            Dim typHeader As cls_FMS_JournalHeader

            Dim strSQLstring As String = ""
            Dim lLastDistributionID As Long
            Dim lDocumentTypeID As Long
            Dim mAmount As Decimal
            Dim lIndex As Integer
            Dim lJournalHeaderID As Long = 0
            Dim dtmPostDate As DateTime = Nothing

            mAmount = 0

            GenerateDistributions = False
            If dtlTable.Rows.Count = 0 Then
                Return True
            End If

            prgProgress.Value = 0
            prgProgress.Maximum = dtlTable.Rows.Count
            prgProgress.Visible = True

            lblProgress.Visible = True
            lblProgress.Text = "0 / " & dtlTable.Rows.Count
            Application.DoEvents()

            lJournalHeaderID = 0
            ' Document type stamped on every distribution row this class writes.
            lDocumentTypeID = typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE",
                                    ManageParameters.SearchParam_Types.NumField1, eDocumentReferenceType.Creditor_Journal,
                                    ManageParameters.SearchParam_SortByTypes.ID)

            ' One transaction covers the header, every journal's rows and the closing updates.
            GenerateDistributions = typConnection.dbcConnector.BeginTransaction()

            typHeader = GetJournalHeader(typConnection)
            If GenerateDistributions = True Then
                GenerateDistributions = (typHeader.JournalTypeID > 0)
            End If

            If GenerateDistributions Then
                strSQLstring = clsJournalHeader.GetSQL_Insert_FMS_JournalHeader(typHeader, True, typConnection) & vbCrLf & vbCrLf
                GenerateDistributions = typConnection.dbcConnector.ExecTransaction(strSQLstring)
                lJournalHeaderID = typConnection.dbcConnector.Identity
            End If

            If lJournalHeaderID < 1 Then
                GenerateDistributions = False
            End If

            ' As in the invoice version, the header ID is reported before any document is
            ' processed, and is 0 if header creation failed.
            lstPreviewJournalIDs.Add(lJournalHeaderID)
            If GenerateDistributions Then
                For lRowIndex = 0 To dtlTable.Rows.Count - 1
                    lJournalID = dtlTable.Rows(lRowIndex)("ID")
                    typJournal = GetCreditorJournal(lJournalID, typConnection)

                    ' Already distributed journals are skipped and do not advance the progress
                    ' bar.
                    If typJournal.IsDistributed = YesNoType.No Then

                        ' The latest journal date is kept; the first distributed journal always
                        ' replaces the MinValue start.
                        If dtmPostDate < typJournal.JournalDate Then dtmPostDate = typJournal.JournalDate

                        ' The last distributed journal's period is used after the loop for the
                        ' clamp and the header update.
                        lGLPeriodID = typJournal.GLPeriodID
                        typDistribution = GetDistribution(lDocumentTypeID, lJournalHeaderID, lGLPeriodID, typJournal, typConnection)
                        ' No lines: the run is aborted and rolled back, with no message naming the
                        ' journal.
                        If typDistribution.Length = 0 Then
                            GenerateDistributions = False
                            Exit For
                        End If
                        strSQLstring = ""
                        For lIndex = 0 To typDistribution.Length - 1
                            ' Only positive amounts count toward the header total.
                            If typDistribution(lIndex).Amount > 0 Then
                                mAmount = mAmount + typDistribution(lIndex).Amount
                            End If
                            strSQLstring = strSQLstring & clsDistributionDetailFunction.GetSQL_Insert_FMS_DistributionDetail(typDistribution(lIndex), typConnection) & vbCrLf
                        Next lIndex

                        ' Marking the journal in the same batch lets later runs skip it once
                        ' committed.
                        strSQLstring = strSQLstring & clsCreditorJournal.GetSQL_UpdateJournalDistributedFlag(lJournalID, 1, typConnection) & vbCrLf & vbCrLf
                        GenerateDistributions = typConnection.dbcConnector.ExecTransaction(strSQLstring)
                        If GenerateDistributions = False Then
                            Exit For
                        End If

                        lLastDistributionID = lLastDistributionID + 1
                        prgProgress.Increment(1)
                        lblProgress.Text = lRowIndex + 1 & " / " & dtlTable.Rows.Count
                        Application.DoEvents()
                    End If
                Next lRowIndex
            End If

            ' Clamps the post date into the last journal's period, falling back to the period
            ' start.
            typCurrentPeriod = clsGL_Calendar.GetFMS_GL_Calendar(lGLPeriodID, typConnection)
            If dtmPostDate < typCurrentPeriod.PeriodStartDate Or dtmPostDate > typCurrentPeriod.PeriodEndDate Then
                dtmPostDate = typCurrentPeriod.PeriodStartDate
            End If

            If GenerateDistributions Then
                ' Details are derived from the distribution rows stored under the header above.
                strSQLstring = clsJournalDetail.GetSQL_SaveJournalDetailFromDistribution(lJournalHeaderID, typConnection) & vbCrLf & vbCrLf
                GenerateDistributions = typConnection.dbcConnector.ExecTransaction(strSQLstring)
            End If

            If GenerateDistributions Then
                strSQLstring = clsJournalHeader.GetSQL_UpdateAmountAndDate(mAmount, lJournalHeaderID, dtmPostDate, lGLPeriodID, typConnection) & vbCrLf & vbCrLf
                GenerateDistributions = typConnection.dbcConnector.ExecTransaction(strSQLstring)
            End If
            If GenerateDistributions Then
                ' Commits only if at least one journal was distributed; otherwise rolls back but
                ' still returns True.
                If lLastDistributionID > 0 Then
                    GenerateDistributions = typConnection.dbcConnector.CommitTransaction
                Else
                    typConnection.dbcConnector.RollbackTransaction()
                End If
            End If

            ' Failure path: roll back, report any exception the connector recorded, and hide the
            ' progress controls.
            If GenerateDistributions = False Then
                typConnection.dbcConnector.RollbackTransaction()
                If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If

                prgProgress.Visible = False
                lblProgress.Visible = False
            End If

        Catch ex As Exception
            GenerateDistributions = False
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds the header for creditor journal postings. Unlike the invoice version, it does a
    ''' single journal type lookup and uses that type's description alone. Failed lookups leave
    ''' JournalTypeID at its default, which the caller checks.
    ''' </summary>
    Private Shared Function GetJournalHeader(ByVal typConnection As clsConnectionVars) As cls_FMS_JournalHeader
        Dim typHeader As New cls_FMS_JournalHeader

        Try
            Dim typCurrentPeriod As New cls_FMS_GL_Calendar
            Dim lJournlTypeID As Long
            Dim lJournalReviewProcessStatusID As Long

            ' The period containing the current time; if none is found, a blank header is
            ' returned.
            If clsGL_CalendarFunction.GetGLPeriodID(Now, typCurrentPeriod, True, typConnection, eGLPeriodStatusField.PeriodStatus) = False Then
                typConnection.chlHandler.MLMsg_Handler("CurrentPeriodNotFound", MsgBoxStyle.Exclamation)
                Return typHeader
            End If

            lJournlTypeID = typConnection.prmParameters.GetParamID("JOURNAL_TYPE",
                                                                                    ManageParameters.SearchParam_Types.NumField1, CType(9, eJournalType),
                                                                                    ManageParameters.SearchParam_SortByTypes.ID)

            If lJournlTypeID < 1 Then Return typHeader

            lJournalReviewProcessStatusID = typConnection.prmParameters.GetParamID("JOURNAL_REVIEW_PROCESS_STATUS",
                                                                                    ManageParameters.SearchParam_Types.NumField1, eJournalReviewProcessStatus.Entered,
                                                                                    ManageParameters.SearchParam_SortByTypes.ID)
            If lJournalReviewProcessStatusID < 1 Then Return typHeader

            typHeader.Active = 1
            typHeader.CreatedByID = typConnection.chlHandler.UserID
            typHeader.CreatedDate = Now()
            typHeader.ApprovedByID = typConnection.chlHandler.UserID
            ' ApprovedDate copies CreatedDate, so both stamps match.
            typHeader.ApprovedDate = typHeader.CreatedDate
            typHeader.JournalDate = Now()
            typHeader.GL_PeriodID = typCurrentPeriod.ID
            typHeader.JournalDescription = typConnection.prmParameters.GetParamClass("JOURNAL_TYPE",
                                                                                                    lJournlTypeID).Description
            typHeader.JournalTypeID = lJournlTypeID
            typHeader.ReviewProcessStatusID = lJournalReviewProcessStatusID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typHeader
    End Function

    ''' <summary>
    ''' Loads a creditor journal by ID together with its distribution lines; errors are reported and
    ''' the object built so far is returned. The last argument to GetGLDistributions is -1 here,
    ''' where the invoice loader passes 0.
    ''' </summary>
    Private Shared Function GetCreditorJournal(ByVal lCreditorJournalID As Long,
                                                ByVal typConnection As clsConnectionVars) As cls_FMS_CreditorJournal
        Dim typCreditorJournal As New cls_FMS_CreditorJournal

        Try
            Dim dv As DataView
            Dim str As String = ""
            str = clsCreditorJournal.GetSQL_FMS_CreditorJournal(typConnection, " WHERE ID = " & lCreditorJournalID)
            typCreditorJournal = clsCreditorJournal.Populate_FMS_CreditorJournal(typConnection.dbcConnector.GetDataSet(str), typConnection, 0)

            dv = clsCreditorJournalDistribution.GetGLDistributions(lCreditorJournalID,
                                                                   False,
                                                                   typConnection,
                                                                   -1)
            clsCreditorJournalDistribution.PopulateDistributions(typCreditorJournal, dv, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typCreditorJournal

    End Function

    ''' <summary>
    ''' Maps each creditor journal distribution line to a new detail row, as the invoice version
    ''' does, with the journal date and ID as document date and reference; no lines give an empty
    ''' array.
    ''' </summary>
    Private Shared Function GetDistribution(ByVal lDocTypeID As Long,
                                            ByVal lHeaderID As Long,
                                            ByVal lGLPeriodID As Long,
                                            ByVal typJournal As cls_FMS_CreditorJournal,
                                            ByVal typConnection As clsConnectionVars) As cls_FMS_DistributionDetail()

        Dim lIndex As Integer
        Dim typArray(-1) As cls_FMS_DistributionDetail

        Try
            ReDim typArray(typJournal.JournalDistributions.Length - 1)

            With typJournal
                For lIndex = 0 To typJournal.JournalDistributions.Length - 1
                    With typJournal.JournalDistributions(lIndex)
                        typArray(lIndex) = New cls_FMS_DistributionDetail
                        typArray(lIndex).Amount = .Amount
                        typArray(lIndex).DocumentDate = typJournal.JournalDate
                        typArray(lIndex).DocumentRefID = typJournal.ID
                        typArray(lIndex).DocumentTypeID = lDocTypeID
                        typArray(lIndex).GL_AccountID = .GL_AccountID
                        typArray(lIndex).GL_LocationID = .GL_LocationID
                        typArray(lIndex).GL_PeriodID = lGLPeriodID
                        typArray(lIndex).ID = 0
                        typArray(lIndex).JournalHeaderID = lHeaderID
                        typArray(lIndex).CurrencyID = .CurrencyID
                        ' The exchange rate is copied only when CurrencyID is nonzero.
                        If .CurrencyID Then typArray(lIndex).ExchangeRate = typJournal.ExchangeRate
                    End With
                Next
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typArray

    End Function

    ''' <summary>
    ''' Resets the distributed flag of every creditor journal referenced by the header's
    ''' distribution rows. It returns False when no rows are found, when the batch fails, or on an
    ''' exception.
    ''' </summary>
    Public Shared Function CancelJournal(ByVal typJournal As cls_FMS_JournalHeader,
                                       ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim str As String = ""
            Dim ds As DataSet
            Dim dRow As DataRow
            Dim lRowIndex As Integer
            Dim lCreditorJournalID As Long

            str = " SELECT Distinct DocumentRefID FROM FMS_DistributionDetail "
            ' Rows are matched only by JournalHeaderID, so every distinct DocumentRefID under the
            ' header is treated as a creditor journal ID.
            str &= " WHERE JournalHeaderID = " & typJournal.ID
            ds = typConnection.dbcConnector.GetDataSet(str)

            If typConnection.dbcConnector.DatasetIsEmpty(ds) = TrueFalseErrorType.True Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If

            str = ""
            For lRowIndex = 0 To ds.Tables(0).Rows.Count - 1
                dRow = ds.Tables(0).Rows(lRowIndex)
                lCreditorJournalID = dRow("DocumentRefID")
                str &= clsCreditorJournal.GetSQL_UpdateJournalDistributedFlag(lCreditorJournalID, YesNoType.No, typConnection) & vbCrLf & vbCrLf
            Next
            ' One batch carries all the resets.
            CancelJournal = typConnection.dbcConnector.ExecTransaction(str)

            If CancelJournal = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
End Class
