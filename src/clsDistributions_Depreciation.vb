' Posts depreciation rows from a grid as one journal and can later clear their distributed mark.
' GenerateDistributions opens a single database transaction, inserts a journal header built by
' GetSaveJournalHeader, then for each row asks the general ledger server module for distribution
' detail lines, inserts them and flags the depreciation row as distributed. It then derives
' journal details from those lines, writes the summed amount and a date onto the header, and
' commits only when at least one row was written. CancelJournal reads the distribution lines of a
' journal and sets each referenced depreciation row back to not distributed.
Imports ICS_Enums
Public Class clsDistributions_Depreciation
#Region "Public"

    ''' <summary>
    ''' Generate Distributions based on journal type of distribution
    ''' </summary>
    Public Shared Function GenerateDistributions(dtvDataView As DataView, _
                                                 ByRef lPreviewJournalHeaderID As Long, _
                                                 lGLPeriodID As Long, _
                                                 prgProgress As ProgressBar, _
                                                 lblProgress As Label, _
                                                 typConnection As clsConnectionVars, _
                                                 Optional bHasSummary As Boolean = False, _
                                                 Optional ByVal sCategoryDesc As String = "") As Boolean

        ' Stays False on every early exit.
        Dim bolRetValue As Boolean = False
        Try
            Dim typAMSDistribution As New cls_AMSDistribution
            Dim lstDistributionDetail As New List(Of cls_FMS_DistributionDetail)
            Dim typJournalHeader As cls_FMS_JournalHeader
            Dim typGL_Calendar As New cls_FMS_GL_Calendar
            Dim sSQL As String = ""
            Dim i As Integer
            Dim j As Integer
            Dim iRowCount As Integer
            Dim lAssetDeprID As Long
            Dim dblDistrAmount As Double = 0
            Dim lUpdatedRowCount As Long = 0
            Dim lDocTypeID As Long
            Dim dtDate As DateTime = Nothing
            Dim dtMaxDate As DateTime = Nothing

            lPreviewJournalHeaderID = 0

            ' Looked up once and passed both to the header builder and to every server call, so
            ' all rows of one run share the same document reference type.
            lDocTypeID = CLng(typConnection.prmParameters.GetParamID("DOCUMENT_REF_TYPE", SearchParam_Types.NumField1, CStr(17), SearchParam_SortByTypes.ID))

            ' With bHasSummary one row is left out of the progress total, so a 5-row view gives a
            ' bar maximum of 4. The loop below still visits every row and skips only those whose
            ' ID is null.
            If (bHasSummary) Then
                iRowCount = dtvDataView.Count - 1
            Else
                iRowCount = dtvDataView.Count
            End If
            prgProgress.Value = 0
            prgProgress.Maximum = iRowCount
            prgProgress.Visible = True
            lblProgress.Visible = True
            lblProgress.Text = "0 / " & iRowCount
            ' DoEvents lets the form repaint the bar and label before the first database work
            ' starts.
            System.Windows.Forms.Application.DoEvents()
            ' An empty view returns True without opening a transaction, and the bar stays visible
            ' at 0 / 0.
            If dtvDataView.Count > 0 Then
                typJournalHeader = GetSaveJournalHeader(lDocTypeID, typConnection, sCategoryDesc)

                bolRetValue = typConnection.dbcConnector.BeginTransaction()

                'first save journal into preview mode only
                If bolRetValue Then
                    ' GetSaveJournalHeader returns its header unfilled when the current period or
                    ' a parameter is missing. A JournalTypeID below 1 stops the run here, and the
                    ' open transaction is rolled back further down.
                    bolRetValue = typJournalHeader.JournalTypeID > 0
                End If
                If bolRetValue Then
                    sSQL = sSQL & clsJournalHeader.GetSQL_Insert_FMS_JournalHeader(typJournalHeader, True, typConnection) & ControlChars.NewLine & ControlChars.NewLine
                    bolRetValue = typConnection.dbcConnector.ExecTransaction(sSQL)
                    'get the preview journal header id
                    lPreviewJournalHeaderID = typConnection.dbcConnector.Identity()
                End If
                ' Identity should return the key of the header just inserted. Every distribution
                ' line and the final header update refer to this key, so a key below 1 fails the
                ' run.
                If lPreviewJournalHeaderID < 1 Then
                    bolRetValue = False
                End If
                If bolRetValue Then
                    For i = 0 To dtvDataView.Count - 1
                        If Not IsDBNull(dtvDataView.Item(i).Item("ID")) Then
                            With dtvDataView.Item(i).Row
                                typAMSDistribution.AssetDeprID = CLng(.Item("ID"))
                                typAMSDistribution.AssetID = CLng(.Item("AssetID"))
                                typAMSDistribution.Amount = CDbl(.Item("BookDepr"))
                                typAMSDistribution.CategoryID = CLng(.Item("CategoryID"))
                                typAMSDistribution.GLAccountID = CLng(.Item("GLAccountID"))
                                typAMSDistribution.GLLocationID = CLng(.Item("GLLocationID"))
                                ' dtDate is not reset for each row, so a row with a null DeprDate
                                ' reuses the previous row's date.
                                If Not IsDBNull(.Item("DeprDate")) Then
                                    dtDate = CDate(.Item("DeprDate"))
                                End If
                                ' dtMaxDate holds the latest date seen so far. That running value,
                                ' not the row's own date, goes to the server call for this row.
                                If dtDate > dtMaxDate Then
                                    dtMaxDate = dtDate
                                End If
                            End With

                            'call the server module to get distribution detail based on AMS-specific settings
                            lstDistributionDetail = gcsiClient.GeneralLedger.GetDistributionDetail_Depreciation(lDocTypeID, lPreviewJournalHeaderID, lGLPeriodID, dtMaxDate, typAMSDistribution)

                            ' A Nothing result stops the whole run, rolls back the journal and
                            ' the function returns False.
                            If lstDistributionDetail Is Nothing Then
                                bolRetValue = False
                                Exit For
                            End If
                            sSQL = ""
                            For j = 0 To lstDistributionDetail.Count - 1
                                ' Only positive amounts are summed. A row with lines of +100 and
                                ' -100 adds 100, and the total over all rows becomes the journal
                                ' amount.
                                If lstDistributionDetail.Item(j).Amount > 0 Then
                                    dblDistrAmount += lstDistributionDetail.Item(j).Amount
                                End If
                                ' The row's detail inserts and its distributed-flag update are
                                ' sent as one batch inside the open transaction. A failure in
                                ' either therefore ends the run for the whole journal.
                                sSQL = sSQL & clsDistributionDetailFunction.GetSQL_Insert_FMS_DistributionDetail(lstDistributionDetail.Item(j), typConnection) & ControlChars.NewLine
                            Next
                            lAssetDeprID = CLng(dtvDataView.Item(i).Item("ID"))
                            sSQL = sSQL & clsAssetDepreciation.GetSQL_UpdateDepreciationDistributedFlag(lAssetDeprID, DBConnector.YesNoType.Yes, typConnection) & ControlChars.NewLine & ControlChars.NewLine
                            bolRetValue = typConnection.dbcConnector.ExecTransaction(sSQL)
                            ' A failed row stops the run, so the journal is rolled back below.
                            If Not bolRetValue Then
                                Exit For
                            End If
                            ' Counts only rows actually written. If this stays 0, nothing is
                            ' committed.
                            lUpdatedRowCount = lUpdatedRowCount + 1

                            prgProgress.Increment(1)
                            ' The label shows the view index plus one, so skipped null-ID rows
                            ' still advance its number. The bar moves only for rows that were
                            ' written.
                            lblProgress.Text = CStr(i + 1) & " / " & CStr(iRowCount)
                            System.Windows.Forms.Application.DoEvents()
                        End If
                    Next
                End If

                typGL_Calendar = clsGL_Calendar.GetFMS_GL_Calendar(lGLPeriodID, typConnection)
                ' A date outside the chosen period is replaced by the period end date, so the
                ' header date falls inside lGLPeriodID. This includes the DateTime default that
                ' remains when no DeprDate was read, because it lies before any period start.
                If dtMaxDate < typGL_Calendar.PeriodStartDate Or dtMaxDate > typGL_Calendar.PeriodEndDate Then
                    dtMaxDate = typGL_Calendar.PeriodEndDate
                End If
                If bolRetValue Then
                    ' Journal details are derived from the distribution lines already saved under
                    ' this header, so this step must come after the row loop.
                    sSQL = clsJournalDetail.GetSQL_SaveJournalDetailFromDistribution(lPreviewJournalHeaderID, typConnection) & ControlChars.NewLine & ControlChars.NewLine
                    bolRetValue = typConnection.dbcConnector.ExecTransaction(sSQL)
                End If

                If bolRetValue Then
                    sSQL = clsJournalHeader.GetSQL_UpdateAmountAndDate(CDec(dblDistrAmount), lPreviewJournalHeaderID, dtMaxDate, lGLPeriodID, typConnection) & ControlChars.NewLine & ControlChars.NewLine
                    bolRetValue = typConnection.dbcConnector.ExecTransaction(sSQL)
                End If

                If bolRetValue Then
                    ' If every row had a null ID, the run counts as a success with nothing saved:
                    ' the transaction is rolled back and True is returned.
                    If lUpdatedRowCount > 0 Then
                        bolRetValue = typConnection.dbcConnector.CommitTransaction
                    Else
                        typConnection.dbcConnector.RollbackTransaction()
                    End If
                Else
                    typConnection.dbcConnector.RollbackTransaction()
                    ' The handler is called only when the connector recorded an exception. A
                    ' failed header check or a missing identity rolls back without a message.
                    If typConnection.dbcConnector.GetErrorException() IsNot Nothing Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                End If
            Else
                bolRetValue = True
            End If
            ' On success the progress controls stay visible with their final count. The caller is
            ' left to hide them.
            If Not bolRetValue Then
                prgProgress.Visible = False
                lblProgress.Visible = False
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Rolled back after the handler has reported the exception, and the function then
            ' returns False.
            typConnection.dbcConnector.RollbackTransaction()
            bolRetValue = False
        End Try
        Return bolRetValue
    End Function


    ''' <summary>
    ''' Clears the distributed flag on every depreciation row referenced by the journal's
    ''' distribution lines. It returns False on an empty result, a failed batch or an exception; the
    ''' exception case falls through with bolRetValue still at its default.
    ''' </summary>
    Public Shared Function CancelJournal(typJournal As cls_FMS_JournalHeader, _
                                        typConnection As clsConnectionVars) As Boolean
        Dim bolRetValue As Boolean
        Try
            Dim sSQL As String = ""
            Dim dsDistr As DataSet
            Dim i As Integer
            Dim lAssetDeprID As Long

            ' DISTINCT makes each referenced row appear once, even when several distribution lines
            ' share it.
            sSQL = " SELECT Distinct DocumentRefID FROM FMS_DistributionDetail "
            sSQL = sSQL & " WHERE JournalHeaderID = " & typJournal.ID
            dsDistr = typConnection.dbcConnector.GetDataSet(sSQL)

            ' A journal with no distribution lines is treated as an error. It is reported with
            ' whatever exception the connector last held.
            If typConnection.dbcConnector.DatasetIsEmpty(dsDistr) = True Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Return False
            End If
            sSQL = ""
            For i = 0 To dsDistr.Tables(0).Rows.Count - 1
                ' Each DocumentRefID is used as an asset depreciation ID for the flag reset.
                lAssetDeprID = CLng(dsDistr.Tables(0).Rows(i).Item("DocumentRefID"))
                sSQL = sSQL & clsAssetDepreciation.GetSQL_UpdateDepreciationDistributedFlag(lAssetDeprID, DBConnector.YesNoType.No, typConnection) & ControlChars.NewLine & ControlChars.NewLine
            Next
            ' All resets run as one batch, so they succeed or fail together.
            bolRetValue = typConnection.dbcConnector.ExecTransaction(sSQL)
            If Not bolRetValue Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bolRetValue
    End Function
#End Region

#Region "Private"

    ''' <summary>
    ''' Builds an unsaved header in the period that contains the current date. It uses the journal
    ''' type and review status found in parameters. If the period or either parameter is missing,
    ''' the header comes back as created; only the missing period produces a message.
    ''' </summary>
    Private Shared Function GetSaveJournalHeader(lDocTypeID As Long, typConnection As clsConnectionVars, Optional ByVal sCategoryDesc As String = "") As cls_FMS_JournalHeader
        Dim typJournalHeader As New cls_FMS_JournalHeader
        Try

            Dim typGL_Calendar As New cls_FMS_GL_Calendar
            Dim lJournalType As Long = 0
            Dim lProcessStatusID As Long

            'check for current period
            If Not clsGL_CalendarFunction.GetGLPeriodID(Now, typGL_Calendar, True, typConnection, eGLPeriodStatusField.PeriodStatus) Then
                typConnection.chlHandler.MLMsg_Handler("CurrentPeriodNotFound", MsgBoxStyle.Exclamation)
                Exit Try
            End If

            lJournalType = CLng(typConnection.prmParameters.GetParamID("JOURNAL_TYPE", SearchParam_Types.NumField1, CStr(18), SearchParam_SortByTypes.ID))
            ' A missing journal type or review status exits silently. The caller then rejects the
            ' header through its JournalTypeID.
            If lJournalType < 1 Then Exit Try
            lProcessStatusID = CLng(typConnection.prmParameters.GetParamID("JOURNAL_REVIEW_PROCESS_STATUS", SearchParam_Types.NumField1, CStr(1), SearchParam_SortByTypes.ID))
            If lProcessStatusID < 1 Then Exit Try

            With typJournalHeader
                .Active = DBConnector.YesNoType.Yes
                .CreatedByID = typConnection.chlHandler.UserID
                .CreatedDate = Now
                .ApprovedByID = typConnection.chlHandler.UserID

                ' Copying CreatedDate rather than calling Now again keeps the created and approved
                ' times identical.
                .ApprovedDate = .CreatedDate

                .BatchNo = ""
                .JournalDate = Now
                .GL_PeriodID = typGL_Calendar.ID
                ' With sCategoryDesc given, the description becomes the journal type's
                ' description, then " - ", then the category text.
                If sCategoryDesc <> "" Then
                    .JournalDescription = typConnection.prmParameters.GetParamClass("JOURNAL_TYPE", lJournalType).Description & " - " & sCategoryDesc
                Else
                    .JournalDescription = typConnection.prmParameters.GetParamClass("JOURNAL_TYPE", lJournalType).Description
                End If

                .JournalNo = ""
                .JournalReference = ""
                .JournalTypeID = lJournalType
                .PostedByID = 0
                .ReverseJournalReferenceID = 0
                .ReviewProcessStatusID = lProcessStatusID

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typJournalHeader
    End Function

#End Region

End Class
