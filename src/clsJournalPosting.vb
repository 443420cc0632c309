' Posts a table of journal headers to the ledger under one generated batch number, or reverses
' earlier postings. PostJournal drives the work: it loads the cached review-status IDs once and
' gets the batch number. Then, for each journal ID, it loads and checks the header and lines with
' GetJournalDetailForPosting, turns them into one guarded SQL batch with GetSQL_PostJournal and
' runs it. That batch updates the header's posting fields and saves a monthly and a yearly
' movement per line. Tax journals run in an explicit transaction together with
' CreateTaxJournalBASEntry, which writes one BAS manual entry per BAS category.
Imports DBConnector
Imports DBConnector.DBConnector
Imports LANTAVIA.LANTAVIA
Imports ManageParameters
Imports ManageParameters.ManageParameters
Imports CentralHandlerLibrary.Handler
Imports CommonLibrary.CommonLibrary_Functions
Imports DBStructure.clsCommonFunctions

''' <summary>
''' Every member is Shared, so the only state kept between calls is the three cached status IDs
''' below.
''' </summary>
Public Class clsJournalPosting

    ''' <summary>
    ''' Review-process status IDs filled by GetStatusIDs and reused by every later call in the
    ''' process because they are Shared; a zero Posted ID tells PostJournal they have not been
    ''' loaded yet.
    ''' </summary>
    Private Shared _lStatusID_Posted As Long
    ''' <summary>
    ''' A journal whose current status is Correcting moves to Correcting-Posted when posted, instead
    ''' of Posted; GetSQL_PostJournal makes that choice.
    ''' </summary>
    Private Shared _lStatusID_Correcting As Long
    Private Shared _lStatusID_CorrectingPosted As Long

#Region "Static Functions"

    ''' <summary>
    ''' Get the journal posting batch number
    ''' </summary>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetJournalPostingBatchNo(ByVal typConnection As clsConnectionVars) As String

        ' Stays empty when the query fails or returns no row; PostJournal treats an empty batch
        ' number as a reason to post nothing.
        Dim sBatchNo As String = ""

        Try
            Dim sSQL As String = ""
            ' The numbering expression comes from GenerateNumber and is evaluated by the database
            ' in a bare SELECT, so one call yields one value aliased BatchNo.
            sSQL = " SELECT (" & clsCommonFunctions.GenerateNumber("JOURNAL_POSTING_BATCHNO", typConnection) & ") AS [BatchNo] "

            Dim dstInfo As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' DatasetIsEmpty reports three states; an empty result is silent, while a database
            ' error is shown as critical.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstInfo)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    sBatchNo = CStr(dstInfo.Tables(0).Rows(0)("BatchNo"))
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sBatchNo

    End Function

    ''' <summary>
    ''' Post the journals
    ''' </summary>
    ''' <param name="dtlTable"></param>
    ''' <param name="typConnection"></param>
    ''' <param name="bWithinTransaction"></param>
    ''' <param name="bIsReverse"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function PostJournal(ByVal dtlTable As DataTable, _
                                       ByVal typConnection As clsConnectionVars, _
                                       Optional ByVal bWithinTransaction As Boolean = False, _
                                       Optional ByVal bIsReverse As Boolean = False) As Boolean

        ' Starts False, so a Nothing table, a failed status lookup or a missing batch number all
        ' return False without touching the database.
        Dim bIsOK As Boolean = False

        Try

            If IsNothing(dtlTable) Then Exit Try

            Dim sSQL As String = ""
            Dim sBatchNo As String = ""
            Dim bAllOK As Boolean = True

            ' Status IDs are loaded on the first call; if any of the three can't be resolved,
            ' nothing is posted.
            If _lStatusID_Posted = 0 Then
                If GetStatusIDs(typConnection) = False Then
                    Return False
                End If
            End If

            'Get the batch no
            sBatchNo = GetJournalPostingBatchNo(typConnection)
            ' One batch number covers every journal posted in this call; without it the loop never
            ' runs and False is returned.
            If sBatchNo = "" Then Exit Try

            ' Each row must carry an ID column and, for the audit entry, a JournalNo column;
            ' journals are posted one by one, and the loop carries on past a failed journal.
            For iCtr As Integer = 0 To dtlTable.Rows.Count - 1
                'Get journal information for posting
                Dim typJournal As cls_FMS_JournalHeader = GetJournalDetailForPosting(CLng(dtlTable.Rows(iCtr)("ID")), typConnection, bIsReverse)
                'Get the sql for posting
                sSQL = GetSQL_PostJournal(sBatchNo, typJournal, typConnection, bIsReverse)
                ' Empty SQL comes back when the journal was missing, failed a line check or didn't
                ' balance; the reason has already been shown to the user, so the loop moves on.
                If sSQL = "" Then
                    Continue For
                End If

                ' Tax journals need their ledger SQL and their BAS entries to succeed or fail
                ' together, so they run inside one transaction rather than through
                ' CompleteTransaction.
                If typJournal.JournalTypeID = clsParamVar.GetID(typConnection, _
                                                    "JOURNAL_TYPE", _
                                                    eJournalType.TaxJournal, _
                                                    ManageParameters.ReturnTypes.ID) Then

                    ' When the caller already holds a transaction, the caller owns begin, commit
                    ' and rollback, and this method only adds statements to it.
                    If bWithinTransaction = False Then
                        bIsOK = typConnection.dbcConnector.BeginTransaction()
                    End If

                    bIsOK = typConnection.dbcConnector.ExecTransaction(sSQL)

                    If bIsOK Then
                        ' BAS entries are written only after the posting SQL succeeded, inside the
                        ' same transaction.
                        bIsOK = CreateTaxJournalBASEntry(typJournal, typConnection)
                    End If

                    If bWithinTransaction = False Then
                        If bIsOK Then
                            bIsOK = typConnection.dbcConnector.CommitTransaction()
                        End If

                        ' Any failure in the SQL, the BAS entries or the commit rolls the whole
                        ' tax journal back, and the connector's pending error is reported once and
                        ' then cleared.
                        If bIsOK = False Then
                            typConnection.dbcConnector.RollbackTransaction()
                            If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                                typConnection.dbcConnector.ClearErrorException()
                            End If

                        End If
                    End If

                Else

                    ' Non-tax journals either join the caller's transaction or are handed as plain
                    ' SQL to CompleteTransaction.
                    If bWithinTransaction Then
                        bIsOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                    Else
                        bIsOK = CompleteTransaction(typConnection, sSQL)

                    End If

                End If

                ' bAllOK keeps any failure on record, because bIsOK is overwritten by the next
                ' journal.
                If bIsOK = False Then bAllOK = False

                ' An audit entry is written only for each journal that succeeded, and
                ' bWithinTransaction is passed on to the audit call as well.
                If bIsOK Then
                    clsAuditLog.AuditLog(EnumAuditLog_SourceName.Journal_Update, _
                             EnumAuditLog_Action.Edit, _
                             CStr(dtlTable.Rows(iCtr)("ID")), _
                             "Journal No : " & dtlTable.Rows(iCtr)("JournalNo"), typConnection, _
                             bWithinTransaction)
                End If

            Next

            ' Reaching the end returns True when some journals in the table were skipped, but
            ' False if any journal's SQL or transaction failed.
            bIsOK = bAllOK

        Catch ex As Exception
            ' An exception leaves bIsOK at whatever the last step set, so the return value then
            ' depends on where the exception happened.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bIsOK

    End Function

    ''' <summary>
    ''' Get the sql to update the journal posting information
    ''' </summary>
    ''' <param name="sBatchNo"></param>
    ''' <param name="lJournalID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetSQL_UpdateJournalHeaderPostingInfo(ByVal sBatchNo As String, _
                                                                  ByVal lJournalID As Long, _
                                                                  ByVal lStatusID As Long, _
                                                                  ByVal typConnection As clsConnectionVars, _
                                                                  ByVal bIsReverse As Boolean) As String

        ' Returns an empty string only if building fails; otherwise it returns one UPDATE for one
        ' header, ending in a blank line so further SQL can be appended.
        GetSQL_UpdateJournalHeaderPostingInfo = ""

        Try

            GetSQL_UpdateJournalHeaderPostingInfo = " UPDATE [FMS_JournalHeader] " & vbNewLine
            GetSQL_UpdateJournalHeaderPostingInfo &= " SET " & vbNewLine
            ' Reversing clears who posted, when and the batch number, so the header reads as
            ' unposted again and a later reversal guard in GetSQL_PostJournal will not match it.
            If bIsReverse Then
                GetSQL_UpdateJournalHeaderPostingInfo &= "   [PostedByID] = '' " & vbNewLine
                GetSQL_UpdateJournalHeaderPostingInfo &= " , [PostedDate] = NULL " & vbNewLine
                GetSQL_UpdateJournalHeaderPostingInfo &= " , [BatchNo] = '' " & vbNewLine
            Else
                ' Posting stamps the current user ID, the database server's time through getdate()
                ' and the quoted batch number.
                GetSQL_UpdateJournalHeaderPostingInfo &= "   [PostedByID] = " & typConnection.chlHandler.UserID & vbNewLine
                GetSQL_UpdateJournalHeaderPostingInfo &= " , [PostedDate] = getdate() " & vbNewLine
                GetSQL_UpdateJournalHeaderPostingInfo &= " , [BatchNo] = " & typConnection.dbcConnector.Str2SQL(sBatchNo) & vbNewLine
            End If
            ' The status is always written; GetSQL_PostJournal chooses Posted, Correcting-Posted,
            ' or the Entered value when reversing.
            GetSQL_UpdateJournalHeaderPostingInfo &= " , [ReviewProcessStatusID] = " & lStatusID & vbNewLine
            GetSQL_UpdateJournalHeaderPostingInfo &= " WHERE " & vbNewLine
            GetSQL_UpdateJournalHeaderPostingInfo &= "   [ID] = " & lJournalID & vbNewLine & vbNewLine

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Get the journal and detail informaion for posting
    ''' </summary>
    ''' <param name="lJournalHeaderID"></param>
    ''' <param name="typConnection"></param>
    ''' <param name="bIsReverse"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetJournalDetailForPosting(ByVal lJournalHeaderID As Long, _
                                                            ByVal typConnection As clsConnectionVars, _
                                                            ByVal bIsReverse As Boolean) As cls_FMS_JournalHeader

        ' Starts from an empty header with a zero-length line array, which is what callers receive
        ' when no active journal with this ID exists.
        GetJournalDetailForPosting = New cls_FMS_JournalHeader
        ReDim GetJournalDetailForPosting.JournalDetail(-1)

        Try

            Dim sSQL As String = ""
            Dim dstInfo As DataSet

            ' The company's operating currency; lines in that currency get CurrencyID 0 below.
            Dim lLocalCurrencyID As Long = clsCompanyInfo.GetCompanyInfo(typConnection).OperCurrencyID

            sSQL &= " SELECT "
            sSQL &= "     H.JournalNo "
            sSQL &= "   , H.GL_PeriodID AS [GL_PeriodID] "
            sSQL &= "   , H.ReviewProcessStatusID AS [ReviewProcessStatusID] "
            sSQL &= "   , Param.NumField1 AS [JournalTypeEnum] "
            sSQL &= "   , H.JournalTypeID AS [JournalTypeID] "
            sSQL &= "   , H.SalePurchaseFlag AS [SalePurchaseFlag] "
            sSQL &= "   , H.TaxAmount AS [TaxAmount] "
            sSQL &= "   , H.TaxOverrideFlag AS [TaxOverrideFlag] "
            sSQL &= "   , H.JournalDescription AS [JournalDescription] "
            sSQL &= "   , H.JournalDate AS [JournalDate] "
            sSQL &= "   , H.JournalReference AS [JournalReference] "
            sSQL &= "   , FMS_GL_Account.GL_AccountNo "
            sSQL &= "   , FMS_GL_Location.Code AS LocationCode"
            sSQL &= "   , ROUND(D.Amount, 2) AS RoundedAmount "
            sSQL &= "   , D.* "
            sSQL &= " FROM FMS_JournalHeader AS [H] "
            ' Because lines are left-joined, a header with no lines returns one row whose detail
            ' columns are DBNull, and the GL account check below then rejects it.
            sSQL &= " LEFT JOIN FMS_JournalDetail AS [D] ON H.ID = D.JournalHeaderID "
            sSQL &= " LEFT JOIN Param ON Param.ID = H.JournalTypeID "
            sSQL &= " LEFT JOIN FMS_GL_Account ON FMS_GL_Account.ID = D.GL_AccountID "
            sSQL &= " LEFT JOIN FMS_GL_Location ON FMS_GL_Location.ID = D.GL_LocationID "
            ' Inactive headers are treated as not found.
            sSQL &= " WHERE H.Active = " & YesNoType.Yes
            sSQL &= " AND   H.ID = " & lJournalHeaderID

            dstInfo = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstInfo)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                         typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' A query error ends here with the empty header set at the start.
                    Exit Function
                Case TrueFalseErrorType.True

                Case TrueFalseErrorType.False

                    ' Header fields are read from the first row only; the join repeats them on
                    ' every row.
                    With dstInfo.Tables(0).Rows(0)

                        GetJournalDetailForPosting.ID = lJournalHeaderID
                        GetJournalDetailForPosting.JournalNo = CStr(.Item("JournalNo"))
                        GetJournalDetailForPosting.GL_PeriodID = CLng(.Item("GL_PeriodID"))
                        GetJournalDetailForPosting.ReviewProcessStatusID = CLng(.Item("ReviewProcessStatusID"))
                        GetJournalDetailForPosting.JournalTypeID = CLng(.Item("JournalTypeID"))

                        ' Year-end journal types are flagged so their movements are booked as
                        ' end-of-year amounts rather than month-to-date and year-to-date amounts.
                        If .Item("JournalTypeEnum") = eJournalType.YearEnd Then
                            GetJournalDetailForPosting._IsEOYJournal = True
                        End If

                        GetJournalDetailForPosting.SalePurchaseFlag = CInt(.Item("SalePurchaseFlag"))
                        GetJournalDetailForPosting.TaxAmount = CDbl(.Item("TaxAmount"))
                        GetJournalDetailForPosting.TaxOverrideFlag = CInt(.Item("TaxOverrideFlag"))
                        GetJournalDetailForPosting.JournalDescription = CStr(.Item("JournalDescription"))
                        GetJournalDetailForPosting.JournalDate = CDate(.Item("JournalDate"))
                        GetJournalDetailForPosting.JournalReference = .Item("JournalReference").ToString

                    End With

                    ' One array slot per joined row, so the array length equals the number of
                    ' lines.
                    ReDim GetJournalDetailForPosting.JournalDetail(dstInfo.Tables(0).Rows.Count - 1)

                    Dim iCtr As Integer

                    For Each drwInfo As DataRow In dstInfo.Tables(0).Rows

                        ' Each line needs a GL account, a location and an amount with at most two
                        ' decimals; the first failing line shows a message and discards the whole
                        ' journal by returning a fresh header.
                        If drwInfo("GL_AccountNo").ToString = "" Then

                            'Please assign GL Account code for the Line No. <<1>> in the journal no. <<0>>.
                            Dim sMsg As String = _
                                      typConnection.chlHandler.GetMLMessage( _
                                                            "clsJournalPosting_3", _
                                                            New String() _
                                                            {GetJournalDetailForPosting.JournalNo, _
                                                             drwInfo("JournalLineNo").ToString})

                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, sMsg, MsgBoxStyle.Critical)

                            GetJournalDetailForPosting = New cls_FMS_JournalHeader
                            Exit Function

                        End If

                        If drwInfo("LocationCode").ToString = "" Then

                            'Please assign Location code for the Line No. <<1>> in the journal no. <<0>>.
                            Dim sMsg As String = _
                                      typConnection.chlHandler.GetMLMessage( _
                                                            "clsJournalPosting_4", _
                                                            New String() _
                                                            {GetJournalDetailForPosting.JournalNo, _
                                                             drwInfo("JournalLineNo").ToString})

                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, sMsg, MsgBoxStyle.Critical)

                            GetJournalDetailForPosting = New cls_FMS_JournalHeader
                            Exit Function

                        End If

                        ' The database rounds to two places, and the row values are then compared:
                        ' 10.50 equals its rounding, but 10.005 rounds to 10.01 and is rejected.
                        If drwInfo("RoundedAmount") <> drwInfo("Amount") Then

                            'Amount in line no. <<1>> in the journal no. <<0>> is not a round number.
                            Dim sMsg As String = _
                                      typConnection.chlHandler.GetMLMessage( _
                                                            "clsJournalPosting_5", _
                                                            New String() _
                                                            {GetJournalDetailForPosting.JournalNo, _
                                                             drwInfo("JournalLineNo").ToString})

                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, sMsg, MsgBoxStyle.Critical)

                            GetJournalDetailForPosting = New cls_FMS_JournalHeader
                            Exit Function

                        End If

                        Dim typDetail As New cls_FMS_JournalDetail

                        ' Val parses the amount text and CDec keeps it decimal; when reversing,
                        ' the sign flips, so 150.00 is booked as -150.00.
                        typDetail.Amount = CDec(Val(drwInfo("Amount").ToString))

                        If bIsReverse Then
                            typDetail.Amount *= -1
                        End If

                        typDetail.Description = drwInfo("Description").ToString
                        typDetail.GL_AccountID = drwInfo("GL_AccountID")
                        typDetail.GL_LocationID = drwInfo("GL_LocationID")
                        typDetail.ID = drwInfo("ID")
                        typDetail.JournalHeaderID = drwInfo("JournalHeaderID")
                        typDetail.JournalLineNo = drwInfo("JournalLineNo")
                        typDetail.BASCategoryID = drwInfo("BASCategoryID")
                        typDetail.CurrencyID = drwInfo("CurrencyID")
                        ' A line in the operating currency is stored with CurrencyID 0: if the
                        ' operating currency ID is 5, a line with 5 leaves here with 0, while a
                        ' line with 7 keeps 7.
                        If typDetail.CurrencyID = lLocalCurrencyID Then
                            typDetail.CurrencyID = 0
                        End If
                        typDetail.ExchangeRate = drwInfo("ExchangeRate")


                        ' iCtr starts at zero by default and advances in step with the rows.
                        GetJournalDetailForPosting.JournalDetail(iCtr) = typDetail
                        iCtr += 1

                    Next

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Get the gl monthly movement
    ''' </summary>
    ''' <param name="lGLPeriodID"></param>
    ''' <param name="typJournalDetail"></param>
    ''' <param name="bIsEOYJournal"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetGLMonthlyMovementFromJournal(ByVal lGLPeriodID As Long, _
                                                     ByVal typJournalDetail As cls_FMS_JournalDetail, _
                                                     ByVal bIsEOYJournal As Boolean, _
                                                     ByVal typConnection As clsConnectionVars)

        ' Builds one monthly movement for a line, and only one of its two amount fields is set,
        ' depending on bIsEOYJournal; with no declared return type the function returns Object.
        GetGLMonthlyMovementFromJournal = New cls_FMS_GL_MonthlyMovement

        Try
            With GetGLMonthlyMovementFromJournal
                .GLAccountID = typJournalDetail.GL_AccountID
                .GLLocationID = typJournalDetail.GL_LocationID
                .GLPeriodID = lGLPeriodID
                If bIsEOYJournal Then
                    .EOYMovementAmount = typJournalDetail.Amount
                Else
                    .MTDMovementAmount = typJournalDetail.Amount
                End If

                .CurrencyID = typJournalDetail.CurrencyID

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Get GL Yealy movement
    ''' </summary>
    ''' <param name="lGLPeriodID"></param>
    ''' <param name="typJournalDetail"></param>
    ''' <param name="bIsEOYJournal"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetGLYearlyMovementFromJournal(ByVal lGLPeriodID As Long, _
                                                     ByVal typJournalDetail As cls_FMS_JournalDetail, _
                                                     ByVal bIsEOYJournal As Boolean, _
                                                     ByVal typConnection As clsConnectionVars)
        Dim lGLYearID As Long

        GetGLYearlyMovementFromJournal = New cls_FMS_GL_YearlyMovement

        Try

            lGLYearID = clsGL_Calendar.GetGLYearID(lGLPeriodID, typConnection)

            ' If the period has no GL year, the movement keeps its default GLYearID, and
            ' GetSQL_PostJournal stops on any value below 1.
            If lGLYearID > 0 Then
                With GetGLYearlyMovementFromJournal
                    .GLAccountID = typJournalDetail.GL_AccountID
                    .GLLocationID = typJournalDetail.GL_LocationID
                    .GLYearID = lGLYearID
                    If bIsEOYJournal Then
                        .EOYMovementAmount = typJournalDetail.Amount
                    Else
                        .YTDMovementAmount = typJournalDetail.Amount
                    End If
                    .CurrencyID = typJournalDetail.CurrencyID

                End With

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Get the sql to post the journal
    ''' </summary>
    ''' <param name="sBatchNo"></param>
    ''' <param name="typJournal"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetSQL_PostJournal(ByVal sBatchNo As String, _
                                           ByVal typJournal As cls_FMS_JournalHeader, _
                                           ByVal typConnection As clsConnectionVars, _
                                           ByVal bIsReverse As Boolean) As String

        ' Any early exit leaves this return value empty, which PostJournal reads as skip this
        ' journal.
        GetSQL_PostJournal = ""

        Dim sSQL As String = ""

        Try

            Dim iCtr As Integer
            Dim typMonthlyMovement As New cls_FMS_GL_MonthlyMovement
            Dim typYearlyMovement As New cls_FMS_GL_YearlyMovement
            Dim decTotalAmnt As Decimal = 0
            Dim sSQLChk As String = ""
            Dim lReviewProcessStatusID As Long

            ' A header with no journal number, as returned when the journal wasn't found or a line
            ' check failed, produces no SQL.
            If typJournal.JournalNo = "" Then Exit Function

            With typJournal
                ' One pass both sums the lines for the balance check and appends each line's
                ' movement saves.
                For iCtr = 0 To .JournalDetail.Length - 1
                    ' Foreign-currency lines are divided by their exchange rate and rounded before
                    ' summing: 100.00 at rate 0.5 counts as 200.00, so a second line of -200.00 at
                    ' rate 0 balances it, because a zero rate takes the amount as it is.
                    If .JournalDetail(iCtr).ExchangeRate <> 0 Then
                        decTotalAmnt += gcmlFunction.RoundNumber(.JournalDetail(iCtr).Amount / .JournalDetail(iCtr).ExchangeRate)
                    Else
                        decTotalAmnt += .JournalDetail(iCtr).Amount
                    End If

                    'Get monthly moaventent information
                    typMonthlyMovement = GetGLMonthlyMovementFromJournal(.GL_PeriodID, _
                                                                        .JournalDetail(iCtr), _
                                                                        ._IsEOYJournal, _
                                                                        typConnection)

                    'Get yearly movement
                    typYearlyMovement = GetGLYearlyMovementFromJournal(.GL_PeriodID, _
                                                                        .JournalDetail(iCtr), _
                                                                        ._IsEOYJournal, _
                                                                        typConnection)

                    ' Without a valid GL year no yearly movement can be saved, so the whole
                    ' journal gets no SQL.
                    If typYearlyMovement.GLYearID < 1 Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                             New Exception("Error occured while getting GLYearID. GLYearID = " & typYearlyMovement.GLYearID), MsgBoxStyle.Critical)
                        GetSQL_PostJournal = ""
                        Exit Function
                    End If

                    ' Monthly and then yearly save SQL is appended for each line, so the batch
                    ' holds two saves per line, in line order.
                    sSQL &= clsGLMonthlyMovement.GetSQL_Save_MonthlyMovement(typMonthlyMovement, _
                                                                  typConnection, _
                                                                  False)

                    sSQL &= clsGLYearlyMovement.GetSQL_Save_YearlyMovement(typYearlyMovement, _
                                                                  typConnection)

                Next

            End With

            'If everything is nothing
            If sSQL = "" Then Exit Function

            ' Posting needs the converted lines to sum to exactly zero; the message shows the
            ' journal number and the imbalance, and the journal yields no SQL.
            If decTotalAmnt <> 0 Then
                'Journal no XX cannot be posted. Total Amount not 0
                typConnection.chlHandler.MLMsg_Handler("clsJournalPosting_1", _
                                                              MsgBoxStyle.Exclamation, _
                                                              New String() {typJournal.JournalNo, decTotalAmnt})

                sSQL = ""
                Exit Function
            End If

            ' The whole batch is wrapped in IF EXISTS ... BEGIN ... END, so it takes effect only
            ' when the header is unposted for posting, or posted for reversal. Running the same
            ' batch again after it succeeded therefore changes nothing.
            If bIsReverse Then
                sSQLChk = "IF EXISTS(SELECT ID FROM FMS_JournalHeader WHERE PostedDate IS NOT NULL AND ID = " & typJournal.ID & ")" & vbNewLine
            Else
                sSQLChk = "IF EXISTS(SELECT ID FROM FMS_JournalHeader WHERE PostedDate IS NULL AND ID = " & typJournal.ID & ")" & vbNewLine
            End If
            sSQLChk &= "BEGIN " & vbNewLine

            ' A reversal returns to the Entered status value, a journal under correction becomes
            ' Correcting-Posted, and any other journal becomes Posted.
            If bIsReverse Then
                lReviewProcessStatusID = clsParamVar.GetID(typConnection, "JOURNAL_REVIEW_PROCESS_STATUS", eJournalReviewProcessStatus.Entered, ManageParameters.ReturnTypes.NumField1)
            Else
                If typJournal.ReviewProcessStatusID = _lStatusID_Correcting Then
                    lReviewProcessStatusID = _lStatusID_CorrectingPosted
                Else
                    lReviewProcessStatusID = _lStatusID_Posted
                End If
            End If

            ' The header update comes first inside the guarded block, followed by the movement
            ' saves built above.
            sSQL = sSQLChk & GetSQL_UpdateJournalHeaderPostingInfo(sBatchNo, typJournal.ID, lReviewProcessStatusID, typConnection, bIsReverse) & sSQL

            sSQL &= vbNewLine & " END " & vbNewLine

        Catch ex As Exception
            ' On an exception the caller receives a batch that only executes LogCriticalError with
            ' this method's name instead of an empty string, so PostJournal does not skip it.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        GetSQL_PostJournal = sSQL

    End Function

    ''' <summary>
    ''' Create BAS entry for GST reporting when posting tax type journal
    ''' </summary>
    ''' <param name="typJournal"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function CreateTaxJournalBASEntry(ByVal typJournal As cls_FMS_JournalHeader, _
                                              ByVal typConnection As clsConnectionVars) As Boolean

        ' Totals each line's amount per BAS category, with the sign flipped for purchase journals,
        ' and saves one BAS manual entry per category in the BAS period holding the journal date.
        ' Returns False if the period can't be found, a save fails or an exception occurs.
        Try

            Dim typBASCalendar As New cls_FMS_BAS_Calendar
            Dim iCtr As Integer, lBASID As Long
            Dim decTotalBASAmount As Decimal, decTotalTaxAmount As Decimal
            Dim dctBASAmount As New Dictionary(Of Long, Decimal)
            Dim decBASAmount As Decimal

            ' Without a BAS period the entries can't be placed, so the tax journal fails, and
            ' PostJournal rolls it back when it owns the transaction.
            If clsBAS_Calendar.GetBASPeriod(typJournal.JournalDate, typBASCalendar, True, typConnection) = False Then
                'Couldn't find the BAS Period for Journal No XX in date DD/MM/YYYY.
                typConnection.chlHandler.MLMsg_Handler(
                        "clsJournalPosting_2",
                        MsgBoxStyle.Exclamation,
                        New String() {typJournal.JournalNo,
                                        typConnection.mlpProcessor.FormatDate(typJournal.JournalDate, "DATE_Short")})

                Return False
            End If

            With typJournal

                For iCtr = 0 To .JournalDetail.Length - 1
                    With .JournalDetail(iCtr)
                        decBASAmount = .Amount
                        'Now gst type
                        'We will take postive amount as sale and negative amount as purchase
                        'gst will follow the same rule
                        If typJournal.SalePurchaseFlag = TaxFlow.Purchase Then
                            decBASAmount = decBASAmount * -1
                        End If

                        'If this is tax category, add it to the total tax amount
                        If .BASCategoryID > 0 AndAlso CDbl(clsParamVar.GetValue(typConnection, _
                                                              "BAS_CATEGORY", _
                                                              ManageParameters.ReturnTypes.ID, _
                                                              .BASCategoryID)) = 1 Then
                            decTotalTaxAmount += decBASAmount
                        End If

                        ' Lines with a BAS category ID of zero or less are left out of the BAS
                        ' entries.
                        If .BASCategoryID > 0 Then
                            If dctBASAmount.ContainsKey(.BASCategoryID) = False Then
                                dctBASAmount.Add(.BASCategoryID, 0)
                            End If

                            dctBASAmount(.BASCategoryID) += decBASAmount
                        End If

                    End With

                Next

            End With

            ' The journal's own tax amount is the total that is shared out when the tax is
            ' overridden.
            decTotalBASAmount = typJournal.TaxAmount
            For iCtr = 0 To dctBASAmount.Count - 1

                ' Each distinct category collected above becomes one manual entry.
                lBASID = dctBASAmount.Keys(iCtr)
                decBASAmount = dctBASAmount(lBASID)

                Dim typBASManualEntry As New cls_FMS_BAS_ManualEntry
                With typBASManualEntry
                    .BASCategoryID = lBASID
                    .BASPeriodID = typBASCalendar.ID
                    .CreatedByUserID = typJournal.CreatedByID
                    .CreatedDate = Now
                    .Description = typJournal.JournalDescription
                    .DocDate = typJournal.JournalDate
                    .DocNo = "Journal No. " & typJournal.JournalNo
                    .DocTypeID = clsParamVar.GetID(typConnection, _
                                       "BAS_DOCUMENT_TYPE", _
                                       eBasDocumentType.ManualBAS, _
                                       ManageParameters.ReturnTypes.ID)

                    .LastUpdated = Now
                    .RefCode = typJournal.JournalNo
                    .RefName = typJournal.JournalNo
                    If typJournal.JournalReference.Trim <> "" Then
                        .RefName &= " - " & typJournal.JournalReference
                    End If

                    ' NetAmount is the category total; the gross and GST amounts follow from the
                    ' category's parameter value.
                    .NetAmount = decBASAmount

                    ' A category with value 0 carries no GST, so its gross and GST-free amounts
                    ' both equal the net.
                    If CDbl(clsParamVar.GetValue(typConnection, _
                                       "BAS_CATEGORY", _
                                       ManageParameters.ReturnTypes.ID, _
                                       lBASID)) = 0 Then

                        .GrossAmount = decBASAmount
                        .GSTFreeAmount = decBASAmount

                    Else

                        ' Example with override: tax categories total 1000.00, the journal
                        ' TaxAmount is 100.00, and this category holds 400.00, which gives GST
                        ' 40.00 and gross 440.00. Without override and a default rate of 10, the
                        ' same 400.00 also gives GST 40.00.
                        If typJournal.TaxOverrideFlag = YesNoType.Yes Then
                            'tax override. recompute the tax
                            .GSTAmount = gcmlFunction.RoundNumber(decBASAmount / decTotalTaxAmount * decTotalBASAmount)
                            .GrossAmount = .NetAmount + .GSTAmount
                        Else
                            'Not tax override. Use the system tax rate 
                            .GSTAmount = gcmlFunction.RoundNumber(decBASAmount * (clsTax.GetDefaultTaxRate(typConnection) / 100))
                            .GrossAmount = .NetAmount + .GSTAmount

                        End If


                    End If

                End With

                ' Entries saved before a failure stay in the current transaction; returning False
                ' lets PostJournal roll back when it owns that transaction.
                If clsManualBAS.SaveManualBAS(typBASManualEntry, True, typConnection) = False Then
                    Return False
                End If

            Next

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Get the journal posting related statusid
    ''' </summary>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetStatusIDs(ByVal typConnection As clsConnectionVars) As Boolean

        ' True only when all three status IDs resolve to positive values.
        GetStatusIDs = False

        Try
            ' Each status is found by its enum value in the parameter's NumField1 and stored as
            ' that parameter's ID.
            _lStatusID_Posted = _
                        typConnection.prmParameters.GetParamID("JOURNAL_REVIEW_PROCESS_STATUS", _
                                                             SearchParam_Types.NumField1, _
                                                             eJournalReviewProcessStatus.Posted, _
                                                             SearchParam_SortByTypes.ID)
            _lStatusID_Correcting = _
                        typConnection.prmParameters.GetParamID("JOURNAL_REVIEW_PROCESS_STATUS", _
                                                             SearchParam_Types.NumField1, _
                                                             eJournalReviewProcessStatus.Correcting, _
                                                             SearchParam_SortByTypes.ID)
            _lStatusID_CorrectingPosted = _
                        typConnection.prmParameters.GetParamID("JOURNAL_REVIEW_PROCESS_STATUS", _
                                                             SearchParam_Types.NumField1, _
                                                             eJournalReviewProcessStatus.Correcting_Posted, _
                                                             SearchParam_SortByTypes.ID)


            ' Any zero or negative ID fails the check and PostJournal returns False; it retries
            ' the lookup on a later call only while the Posted ID is still zero.
            If _lStatusID_Posted > 0 And _lStatusID_Correcting > 0 And _lStatusID_CorrectingPosted > 0 Then
                GetStatusIDs = True
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


#End Region

End Class
