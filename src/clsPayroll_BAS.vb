' Turns payroll journals into manual BAS entries and removes them again, using the "PAYROLL_BAS"
' parameter rows that map GL accounts (Numfield1) to BAS categories (Numfield2). The constructor
' fills a shared, language-keyed DataView, which the instance method GetValue reads by category.
' SaveManualBAS queries the mapping joined to each account's type, builds one entry per mapped
' journal line through CreateManualBAS_From_JournalInfo and saves it, stopping at the first
' failure. CancelManualBAS finds entries by the DocNo text that the create step writes, so both
' must keep the same "Payroll Journal No. " format.
Imports ManageParameters

Public Class clsPayroll_BAS
    ''' <summary>
    ''' Shared across instances; LoadData reloads it only when it is empty or when the current
    ''' language differs from lLastLanguageID.
    ''' </summary>
    Private Shared dtvDataview As DataView
    Private Shared lLastLanguageID As Long
    Private Shared _typDocumentType As clsBasDocumentTypeVar

    Public Sub New(ByVal typConnection As clsConnectionVars)
        Try
            LoadData(typConnection)
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub LoadData(ByVal typConnection As clsConnectionVars)
        Try
            ' A change of language between constructions forces a reload, while constructing again
            ' in the same language reuses the cached view.
            If dtvDataview Is Nothing Or lLastLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID Then
                lLastLanguageID = typConnection.chlHandler.Language.CurrentLanguageID
                dtvDataview = typConnection.prmParameters.GetParamDataView("PAYROLL_BAS", True, False)
            End If
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Reads the shared view filled by the constructor, so it relies on LoadData having succeeded;
    ''' if the view is Nothing, the resulting exception is reported and "" is returned.
    ''' </summary>
    Public Function GetValue(ByVal lBASCategoryID As Long, ByVal eReturnField As ReturnTypes, ByVal typConnection As clsConnectionVars) As String
        GetValue = ""

        Try
            With dtvDataview
                .RowFilter = " [Numfield2] = " & lBASCategoryID
                ' Returns "" unless exactly one row has this category; ReturnTypes.Code has no
                ' case here and also yields "".
                If .Count = 1 Then
                    Select Case eReturnField
                        Case ReturnTypes.Description : GetValue = .Item(0)("Description").ToString()
                        Case ReturnTypes.ID : GetValue = .Item(0)("ID").ToString()
                        Case ReturnTypes.NumField1 : GetValue = .Item(0)("NumField1").ToString()
                        Case ReturnTypes.NumField2 : GetValue = .Item(0)("NumField2").ToString()
                        Case ReturnTypes.NumField3 : GetValue = .Item(0)("NumField3").ToString()
                        Case ReturnTypes.NumField4 : GetValue = .Item(0)("NumField4").ToString()
                        Case ReturnTypes.NumField5 : GetValue = .Item(0)("NumField5").ToString()
                        Case ReturnTypes.FlagField1 : GetValue = .Item(0)("FlagField1").ToString()
                        Case ReturnTypes.FlagField2 : GetValue = .Item(0)("FlagField2").ToString()
                        Case ReturnTypes.FlagField3 : GetValue = .Item(0)("FlagField3").ToString()
                        Case ReturnTypes.FlagField4 : GetValue = .Item(0)("FlagField4").ToString()
                        Case ReturnTypes.FlagField5 : GetValue = .Item(0)("FlagField5").ToString()
                        Case ReturnTypes.TextField1 : GetValue = .Item(0)("TextField1").ToString()
                        Case ReturnTypes.TextField2 : GetValue = .Item(0)("TextField2").ToString()
                        Case ReturnTypes.TextField3 : GetValue = .Item(0)("TextField3").ToString()
                        Case ReturnTypes.TextField4 : GetValue = .Item(0)("TextField4").ToString()
                        Case ReturnTypes.TextField5 : GetValue = .Item(0)("TextField5").ToString()
                    End Select
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Returns True only when every mapped line produced and saved an entry. Lines whose GL account
    ''' has no PAYROLL_BAS row are skipped without changing the result, and a journal with no lines
    ''' returns True.
    ''' </summary>
    Public Shared Function SaveManualBAS(ByRef typJournal As cls_FMS_JournalHeader, ByRef excException As Exception, ByVal typConnection As clsConnectionVars) As Boolean
        SaveManualBAS = False

        Try
            Dim bSuccess As Boolean = False
            Dim typBasObj As cls_FMS_BAS_ManualEntry = Nothing
            ' A fresh query is used here rather than the cached dtvDataview, since only the query
            ' carries IsProfitAndLossAccount.
            Dim dtvBas As DataView = GetPayrollBAS(typConnection)
            Dim lBasCatID As Long

            bSuccess = True
            For i As Integer = 0 To typJournal.JournalDetail.Length - 1
                dtvBas.RowFilter = " Numfield1 = " & typJournal.JournalDetail(i).GL_AccountID

                If dtvBas.Count > 0 Then
                    lBasCatID = CLng(Val(dtvBas(0)("Numfield2").ToString()))

                    ' A zero, negative or non-numeric category fails the whole save and stops the
                    ' loop, and excException is not set in this case.
                    If lBasCatID < 1 Then
                        bSuccess = False
                        Exit For
                    End If

                    ' For account types whose Numfield1 is 2, the line amount is negated in the
                    ' caller's own detail object, because typJournal is ByRef and the line is
                    ' changed in place: 150.00 becomes -150.00 and stays so after the call.
                    If Val(dtvBas(0)("IsProfitAndLossAccount").ToString()) = 2 Then
                        typJournal.JournalDetail(i).Amount *= -1
                    End If

                    ' A returned Exception means no entry was built; Nothing means typBasObj is
                    ' ready to save.
                    excException = CreateManualBAS_From_JournalInfo(typJournal, typBasObj, lBasCatID, i, typConnection)
                    bSuccess = IsNothing(excException)

                    If bSuccess Then
                        ' Each entry is handed to clsManualBAS.SaveManualBAS as soon as it is
                        ' built, so entries for earlier lines have already gone there when a later
                        ' line fails.
                        bSuccess = clsManualBAS.SaveManualBAS(typBasObj, True, typConnection)
                    End If
                End If
                If Not bSuccess Then Exit For
            Next

            SaveManualBAS = bSuccess

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty DataView, after reporting the error, when the query fails.
    ''' </summary>
    Private Shared Function GetPayrollBAS(ByVal typConnection As clsConnectionVars) As DataView
        GetPayrollBAS = New DataView()

        Try
            Dim strSQL As String = ""

            strSQL = "SELECT " & vbNewLine
            strSQL &= "   PayrollBas.* " & vbNewLine
            strSQL &= " , AccType.Numfield1 [IsProfitAndLossAccount] " & vbNewLine
            strSQL &= " FROM " & vbNewLine
            strSQL &= "   [Param] AS [PayrollBAS] " & vbNewLine
            ' The Param filter sits in the join condition, so only PAYROLL_BAS rows whose
            ' Numfield1 names an existing GL account are kept, and the inner joins drop any row
            ' whose account or account type is missing.
            strSQL &= "   INNER JOIN [FMS_GL_Account] AS [GLA] ON (PayrollBAS.Param = " & typConnection.dbcConnector.Str2SQL("PAYROLL_BAS") & " AND PayrollBAS.Numfield1 = GLA.ID) " & vbNewLine
            strSQL &= "   INNER JOIN [FMS_Account] AS [ACC] ON GLA.AccountID = ACC.ID " & vbNewLine
            strSQL &= "   INNER JOIN [Param] AS [AccType] ON ACC.AccountTypeID = AccType.ID " & vbNewLine

            GetPayrollBAS = typConnection.dbcConnector.GetDataView(strSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Reports failure by returning the Exception instead of throwing it; Nothing means
    ''' typManualBAS now holds a filled entry.
    ''' </summary>
    Private Shared Function CreateManualBAS_From_JournalInfo(ByVal typJournal As cls_FMS_JournalHeader, ByRef typManualBAS As cls_FMS_BAS_ManualEntry, ByVal lBASCategoryID As Long, ByVal iDetailIndex As Integer, ByVal typConnection As clsConnectionVars) As Exception
        CreateManualBAS_From_JournalInfo = Nothing

        Try

            Dim typPeriod As New cls_FMS_BAS_Calendar
            If _typDocumentType Is Nothing Then _typDocumentType = New clsBasDocumentTypeVar(typConnection)

            ' When GetBASPeriod returns False, the result is a new exception naming the date, and
            ' typManualBAS is left as Nothing.
            If Not clsBAS_Calendar.GetBASPeriod(typJournal.JournalDate, typPeriod, True, typConnection) Then
                CreateManualBAS_From_JournalInfo = New Exception("BAS Period for date [" & typJournal.JournalDate & "] does not exist.")
                typManualBAS = Nothing
                Exit Function
            End If

            typManualBAS = New cls_FMS_BAS_ManualEntry()

            With typManualBAS
                .ABNNo = ""
                .BASCategoryID = lBASCategoryID
                .BASPeriodID = typPeriod.ID
                .CreatedByUserID = typJournal.CreatedByID
                .CreatedDate = Now
                .Description = typJournal.JournalDescription
                .DocDate = typJournal.JournalDate
                .DocNo = "Payroll Journal No. " & typJournal.JournalNo
                .DocTypeID = CLng(Val(_typDocumentType.GetValue(eBasDocumentType.ManualBAS, ReturnTypes.ID, typConnection)))
                ' Gross and net both take the line amount, already sign-adjusted by SaveManualBAS,
                ' with no GST split.
                .GrossAmount = typJournal.JournalDetail(iDetailIndex).Amount
                .GSTAmount = 0
                .NetAmount = .GrossAmount
                .GSTFreeAmount = 0
                .LastUpdated = Now
                .RefCode = typJournal.JournalNo
                .RefName = typJournal.JournalNo
                ' For JournalNo "J100" and reference "March wages", RefName becomes "J100 - March
                ' wages"; a blank or spaces-only reference leaves it as "J100".
                If typJournal.JournalReference.Trim() <> "" Then
                    .RefName &= " - " & typJournal.JournalReference
                End If

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            CreateManualBAS_From_JournalInfo = ex
        End Try
    End Function

    ''' <summary>
    ''' Deletes every manual BAS entry recorded for this journal, together with its detail rows, and
    ''' returns True when none exist. If any entry lies in a closed BAS period, a message is shown,
    ''' nothing is deleted and the result is False.
    ''' </summary>
    Public Shared Function CancelManualBAS(ByRef typJournal As cls_FMS_JournalHeader, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTransaction As Boolean = False) As Boolean
        CancelManualBAS = False

        Try
            Dim bSuccess As Boolean = False
            Dim typBAS As cls_FMS_BAS_ManualEntry
            Dim typBasPeriod As cls_FMS_BAS_Calendar = Nothing
            Dim strSQL As String = ""
            Dim strSelect As String = ""

            If _typDocumentType Is Nothing Then _typDocumentType = New clsBasDocumentTypeVar(typConnection)

            ' Matches on document type and on the DocNo text written by
            ' CreateManualBAS_From_JournalInfo.
            strSelect &= " WHERE DocTypeID = " & Val(_typDocumentType.GetValue(eBasDocumentType.ManualBAS, ReturnTypes.ID, typConnection))
            strSelect &= " AND   DocNo = " & typConnection.dbcConnector.Str2SQL("Payroll Journal No. " & typJournal.JournalNo)

            strSQL = clsManualBAS.GetSQL_FMS_BAS_ManualEntry(typConnection, strSelect)
            Dim dstBas As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            strSQL = ""

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstBas)
                Case DBConnector.TrueFalseErrorType.True
                    Return True
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.False

                    For iRow As Integer = 0 To dstBas.Tables(0).Rows.Count - 1
                        typBAS = clsManualBAS.Populate_FMS_BAS_ManualEntry(dstBas, typConnection, iRow)

                        ' The period is fetched again only when it differs from the previous
                        ' row's, so consecutive entries in one period cost a single lookup.
                        If typBasPeriod Is Nothing OrElse typBasPeriod.ID <> typBAS.BASPeriodID Then
                            typBasPeriod = clsBAS_Calendar.GetFMS_BAS_Calendar(typBAS.BASPeriodID, typConnection)
                        End If

                        ' Leaving through ExitFunction skips running any SQL gathered so far, and
                        ' the result stays at its initial False.
                        If typBasPeriod.PeriodStatusID = clsParamVar.GetID(typConnection, "BAS_PERIOD_STATUS", eBAS_PeriodStatus.CLOSED, ReturnTypes.NumField1, False) Then
                            typConnection.chlHandler.MLMsg_Handler("CancelManualBAS_1", vbExclamation)
                            GoTo ExitFunction
                        End If

                        ' Delete statements for each entry and its details go into one batch,
                        ' which runs only after every row has passed the period check.
                        strSQL &= clsManualBAS.GetSQL_Delete_FMS_BAS_ManualEntry(typBAS, typConnection)
                        strSQL &= clsBASDetail.GetSQL_Delete_FMS_BAS_Detail(typBAS.DocTypeID, typBAS.ID, typConnection)

                    Next
            End Select

            ' bWithinTransaction chooses which runner executes the batch: ExecTransaction when
            ' True, and clsCommonFunctions.CompleteTransaction when False, which is the default.
            If bWithinTransaction Then
                bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
            Else
                bSuccess = clsCommonFunctions.CompleteTransaction(typConnection, strSQL)
            End If

            Return bSuccess
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
ExitFunction:
    End Function
End Class
