Imports CentralHandlerLibrary
Imports DBConnector
Imports DBStructure.clsDebtor
Imports DBStructure.clsCreditor

''' <summary>
''' Works out due dates for debtor and creditor documents. It uses the ageing method, the
''' account's trading terms and the GL calendar periods.
''' </summary>
Public Class clsDocumentAgeing

    ''' <summary>
    ''' Created on the first call with that call's connection. Every later call reuses it,
    ''' whatever connection it passes.
    ''' </summary>
    Private Shared _typDefaultValueVar As clsDefaultValueVar


    ''' <summary>
    ''' Returns dteDate unchanged when an error is caught or the method number is not 1, 2 or 3.
    ''' Terms come from iTerms when it is 1 or more. Otherwise they come from the account's
    ''' trading terms, and then from the system default terms.
    ''' </summary>
    Public Shared Function GetDueDate(ByVal lAccountID As Long, ByVal dteDate As Date, ByVal typConnection As clsConnectionVars, Optional ByVal lDebtorDocument As Long = 1, Optional ByVal iTerms As Integer = 0) As Date
        'This function calculates the due date of a document in relation to the trading terms.
        'lDebtorDocument should be 1 for debtor, 0 for creditor
        'If iTerms is supplied then it will override the terms specified on the debtor card
        Dim dteDueDate As Date = dteDate
        Try
            Dim sSQLString As String = ""
            Dim typDueDateCalcMethod, typTradingTerms As ManageParameters.cls_Param
            Dim iDueDateCalcMethod As Integer
            Dim lAgeingCalc, lTerms, lDefaultTradingTerms As Long
            Dim bStartOfDay As Integer
            Dim dsDebtor As DataSet
            Dim typGLCal As cls_FMS_GL_Calendar

            If _typDefaultValueVar Is Nothing Then
                _typDefaultValueVar = New clsDefaultValueVar(typConnection, "DEFAULT_TERMS")
            End If

            'Ageing calc is the due date calculation method for the current document
            If lDebtorDocument Then
                lAgeingCalc = Val(_typDefaultValueVar.GetValue("DEFAULT_AGEING_CALCULATIONS_FOR_DEBTORS", clsDefaultValueVar.EnumReturnValue.DefaultValue))
            Else
                lAgeingCalc = Val(_typDefaultValueVar.GetValue("DEFAULT_AGEING_CALCULATIONS_FOR_CREDITORS", clsDefaultValueVar.EnumReturnValue.DefaultValue))
            End If
            'Set the due date calc method for the current document
            typDueDateCalcMethod = typConnection.prmParameters.GetParamClass("DUE_DATE_CALC_METHODS", lAgeingCalc)
            ' An ID of 0 means no matching method parameter, so the method falls back to 1,
            ' date plus terms.
            If typDueDateCalcMethod.ID = 0 Then
                iDueDateCalcMethod = 1
            Else
                iDueDateCalcMethod = typDueDateCalcMethod.NumField1
            End If

            'Get TERMS ID of the debtor even if it is inactive
            'Get the trading terms of the customer if there is any
            If lDebtorDocument Then
                sSQLString = clsDebtor.GetSQL_Debtor(" WHERE ID = " & lAccountID, typConnection, False)
            Else
                sSQLString = clsCreditor.GetSQL_Creditor(" WHERE ID = " & lAccountID, typConnection)
            End If
            dsDebtor = typConnection.dbcConnector.GetDataSet(sSQLString)
            ' lDebtorDocument is tested as a number, so any non-zero value reads the debtor
            ' record.
            If lDebtorDocument Then
                lTerms = clsDebtor.Populate_Debtor(dsDebtor, typConnection, 0, False).TermsID
            Else
                lTerms = clsCreditor.Populate_Creditor(dsDebtor, typConnection, 0).TermsID
            End If
            'If the debtor does not have a default value, use the system default
            If lTerms = 0 Then
                If lDebtorDocument Then
                    lDefaultTradingTerms = Val(_typDefaultValueVar.GetValue("DEBTOR_DEFAULT_TRADING_TERMS", clsDefaultValueVar.EnumReturnValue.DefaultValue))
                Else
                    lDefaultTradingTerms = Val(_typDefaultValueVar.GetValue("CREDITOR_DEFAULT_TRADING_TERMS", clsDefaultValueVar.EnumReturnValue.DefaultValue))
                End If
            Else
                lDefaultTradingTerms = lTerms
            End If

            typTradingTerms = typConnection.prmParameters.GetParamClass("TRADING_TERMS", lDefaultTradingTerms)

            ' An iTerms of 0 or less cannot force zero-day terms. It always falls back to the
            ' trading terms' NumField1.
            If iTerms < 1 Then
                iTerms = typTradingTerms.NumField1
            End If

            ' A FlagField1 of 0 turns on rounding to the GL period end in methods 2 and 3.
            bStartOfDay = typTradingTerms.FlagField1

            ' A trading-terms NumField3 above 1 replaces the method chosen above. If that
            ' parameter is not found, the earlier method stays.
            If typTradingTerms.NumField3 > 1 Then
                typDueDateCalcMethod = typConnection.prmParameters.GetParamClass("DUE_DATE_CALC_METHODS", typTradingTerms.NumField3)
                If typDueDateCalcMethod.ID > 0 Then
                    iDueDateCalcMethod = typDueDateCalcMethod.NumField1
                End If
            End If

            'Due date based on invoice/payment date + terms - "Trading Terms"
            'January documents whose terms run past February are limited to the last day of February
            If dteDate.Month = 1 And iTerms <= 30 Then
                ' Example: 31 Jan 2023 plus 30 days lands on 1 Mar, so terms drop to 28 and
                ' the due date becomes 28 Feb. The cap runs before the Select, so method 3
                ' also adds the capped terms.
                If dteDate.AddDays(iTerms).Month = 3 Then
                    Dim iMaxInvoiceDays As Integer
                    iMaxInvoiceDays = New Date(dteDate.Year, 2, Date.DaysInMonth(dteDate.Year, 2)).Subtract(dteDate.Date).Days
                    iTerms = Math.Min(iTerms, iMaxInvoiceDays)
                End If
            End If

            ' There is no Case Else, so an unknown method number leaves the due date equal to
            ' the document date.
            Select Case iDueDateCalcMethod
                Case 1 'Date + Terms
                    dteDueDate = dteDate.AddDays(iTerms)
                Case 2 'Date + Terms for current doc and then end of that period if start of day = 0
                    dteDueDate = dteDate.AddDays(iTerms)
                    If bStartOfDay = 0 Then
                        ' Looks up the GL period that contains date plus terms. If none is
                        ' found, the user is warned and the due date falls back to the
                        ' document date, not to date plus terms.
                        typGLCal = clsGL_Calendar.GetFMS_GL_Calendar(" WHERE [PeriodStartDate] <= " & typConnection.dbcConnector.Date2SQL(dteDueDate) & " AND [PeriodEndDate] >= " & typConnection.dbcConnector.Date2SQL(dteDueDate), typConnection)
                        If typGLCal.ID = 0 Then
                            typConnection.chlHandler.MLMsg_Handler("clsDocumentAgeing_1", vbExclamation, typConnection.mlpProcessor.FormatDate(dteDueDate, "DATE_Short"))
                            dteDueDate = dteDate
                        Else
                            dteDueDate = typGLCal.PeriodEndDate
                        End If
                    End If
                Case 3 'End of the period of the current document then Terms
                    If bStartOfDay = 0 Then
                        typGLCal = clsGL_Calendar.GetFMS_GL_Calendar(" WHERE [PeriodStartDate] <= " & typConnection.dbcConnector.Date2SQL(dteDate) & " AND [PeriodEndDate] >= " & typConnection.dbcConnector.Date2SQL(dteDate), typConnection)
                        If typGLCal.ID = 0 Then
                            ' dteDueDate still holds the document date here, so the warning
                            ' shows the document date.
                            typConnection.chlHandler.MLMsg_Handler("clsDocumentAgeing_1", vbExclamation, typConnection.mlpProcessor.FormatDate(dteDueDate, "DATE_Short"))
                            dteDueDate = dteDate
                        Else
                            ' Example: a period ending 31 Mar with 30 days of terms gives 30
                            ' Apr.
                            dteDueDate = typGLCal.PeriodEndDate.AddDays(iTerms)
                        End If
                    Else
                        dteDueDate = dteDate.AddDays(iTerms)
                    End If
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return dteDueDate
    End Function

End Class
