''' <summary>
''' Builds SQL text that adds amounts to a debtor's month-to-date movement totals for one period and
''' currency. GetUpdateMonthlyMovementAmount places a single amount in the field chosen by the
''' movement type. GetSQL_Save_MonthlyMovement then wraps that record in an IF EXISTS test on
''' debtor, period and currency: it runs the additive UPDATE when a row matches and the INSERT
''' otherwise. Nothing here executes SQL; callers run the returned text. On an exception, each
''' builder returns a LogCriticalError call naming itself instead of a statement.
''' </summary>
Public Class clsDebtorMonthlyMovement
    ''' <summary>
    ''' Writes all eight month-to-date amounts exactly as the record holds them, so a new row starts
    ''' from the record's values rather than from zero. DebtorID, GLPeriodID and CurrencyID form the
    ''' key that the other builders match on. Amounts use the invariant culture so that a decimal
    ''' comma cannot enter the SQL.
    ''' </summary>
    Public Shared Function GetSQL_Insert_MonthlyMovement(ByVal typMonthlyMovement As cls_DebtorMonthlyMovement, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            Dim typDMM As cls_DebtorMonthlyMovement = typMonthlyMovement

            strSQL = " INSERT INTO [FMS_DebtorMonthlyMovement] "
            strSQL += " ( "
            strSQL += "  [DebtorID] "
            strSQL += ", [GLPeriodID] "
            strSQL += ", [MTDInvoices] "
            strSQL += ", [MTDCredits] "
            strSQL += ", [MTDSettlementDiscounts] "
            strSQL += ", [MTDReceipts] "
            strSQL += ", [MTDJournals] "
            strSQL += ", [MTDSales] "
            strSQL += ", [MTDAdjustments] "
            strSQL += ", [MTDWithholdingTax] "
            strSQL += ", [CurrencyID] "
            strSQL += " ) "
            strSQL += " VALUES "
            strSQL += " ( "
            strSQL += "  " & typDMM.DebtorID
            strSQL += ", " & typDMM.GLPeriodID
            strSQL += ", " & typDMM.MTDInvoices.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL += ", " & typDMM.MTDCredits.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL += ", " & typDMM.MTDSettlementDiscounts.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL += ", " & typDMM.MTDReceipts.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL += ", " & typDMM.MTDJournals.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL += ", " & typDMM.MTDSales.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL += ", " & typDMM.MTDAdjustments.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL += ", " & typDMM.MTDWithholdingTax.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL += ", " & typDMM.CurrencyID
            strSQL += " ) "

            typDMM = Nothing

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Adds each amount to the stored total rather than replacing it. For example, a stored
    ''' MTDInvoices of 100 and a record value of 25 give 125, and a negative value lowers the total.
    ''' Every field is added, so any field left at 0 leaves its total unchanged.
    ''' </summary>
    Public Shared Function GetSQL_UpdateMonthlyMovement(ByVal typMonthlyMovement As cls_DebtorMonthlyMovement, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            Dim typDMM As cls_DebtorMonthlyMovement = typMonthlyMovement

            strSQL = " UPDATE [FMS_DebtorMonthlyMovement] "
            strSQL += " SET "
            strSQL += "    [MTDCredits] = [MTDCredits] + " & typDMM.MTDCredits.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL += "   ,[MTDInvoices] = [MTDInvoices] + " & typDMM.MTDInvoices.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL += "   ,[MTDJournals] = [MTDJournals] + " & typDMM.MTDJournals.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL += "   ,[MTDReceipts] = [MTDReceipts] + " & typDMM.MTDReceipts.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL += "   ,[MTDSettlementDiscounts] = [MTDSettlementDiscounts] + " & typDMM.MTDSettlementDiscounts.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL += "   ,[MTDSales] = [MTDSales] + " & typDMM.MTDSales.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL += "   ,[MTDAdjustments] = [MTDAdjustments] + " & typDMM.MTDAdjustments.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL += "   ,[MTDWithholdingTax] = [MTDWithholdingTax] + " & typDMM.MTDWithholdingTax.ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSQL += " WHERE "
            strSQL += " [DebtorID] = " & typDMM.DebtorID
            strSQL += " AND "
            strSQL += " [GLPeriodID] = " & typDMM.GLPeriodID
            strSQL += " AND "
            'add new currencyid in the where clause - can be codified for correct value
            strSQL += " [CurrencyID] = " & typDMM.CurrencyID

            typDMM = Nothing

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Used only inside the EXISTS test, so all that matters is whether a row matches the three key
    ''' values, not which ID comes back. Note that lCurrencyID comes after typConnection in the
    ''' parameter list.
    ''' </summary>
    Private Shared Function GetSQL_GetMonthlyMovementID(ByVal lDebtorID As Long, ByVal lGLPeriodID As Long, ByVal typConnection As clsConnectionVars, ByVal lCurrencyID As Long) As String
        Dim strSQL As String = ""
        Try
            strSQL += " SELECT [ID] FROM [FMS_DebtorMonthlyMovement] "
            strSQL += " WHERE "
            strSQL += " [DebtorID] = " & lDebtorID
            strSQL += " AND "
            strSQL += " [GLPeriodID] = " & lGLPeriodID
            strSQL += " AND "
            strSQL += " [CurrencyID] = " & lCurrencyID

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Builds one T-SQL IF/ELSE batch, with each branch in BEGIN/END. For example, the first
    ''' posting for debtor 7 in period 12 and currency 2 inserts a row, and each later posting adds
    ''' to it. If a nested builder fails, its LogCriticalError text lands inside that branch in
    ''' place of the statement.
    ''' </summary>
    Public Shared Function GetSQL_Save_MonthlyMovement(ByVal typMonthlyMovement As cls_DebtorMonthlyMovement, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            Dim typDMM As cls_DebtorMonthlyMovement = typMonthlyMovement

            strSQL += " IF EXISTS( " & GetSQL_GetMonthlyMovementID(typDMM.DebtorID, typDMM.GLPeriodID, typConnection, typDMM.CurrencyID) & " ) " & vbNewLine
            strSQL += "   BEGIN " & vbNewLine
            strSQL += GetSQL_UpdateMonthlyMovement(typMonthlyMovement, typConnection) & vbNewLine
            strSQL += "   END " & vbNewLine
            strSQL += " ELSE " & vbNewLine
            strSQL += "   BEGIN " & vbNewLine
            strSQL += GetSQL_Insert_MonthlyMovement(typMonthlyMovement, typConnection) & vbNewLine
            strSQL += "   END " & vbNewLine

            typDMM = Nothing

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Returns a record with the key fields and ID 0 set, plus the one amount field that eType
    ''' selects. MTDSales is never set here. For a type not listed, the result is Nothing. Passed to
    ''' the SQL builders, Nothing raises inside them, and they then return their LogCriticalError
    ''' text. An omitted lCurrencyID of 0 matches only rows stored with currency 0.
    ''' </summary>
    Public Shared Function GetUpdateMonthlyMovementAmount(ByVal lDebtorID As Long, ByVal lGLPeriodID As Long, ByVal decAmount As Decimal, ByVal eType As eDebtorUpdateMovementTypes, ByVal typConnection As clsConnectionVars, Optional ByVal lCurrencyID As Long = 0) As cls_DebtorMonthlyMovement
        Dim typMonthlyMovement As New cls_DebtorMonthlyMovement
        Try
            With typMonthlyMovement
                .DebtorID = lDebtorID
                .GLPeriodID = lGLPeriodID
                .CurrencyID = lCurrencyID  'add the new currency ID
                .ID = 0
                Select Case eType
                    Case eDebtorUpdateMovementTypes.Credits
                        .MTDCredits = decAmount
                    Case eDebtorUpdateMovementTypes.Invoices
                        .MTDInvoices = decAmount
                    Case eDebtorUpdateMovementTypes.Journals
                        .MTDJournals = decAmount
                    Case eDebtorUpdateMovementTypes.Receipts
                        .MTDReceipts = decAmount
                    Case eDebtorUpdateMovementTypes.SettlementDiscounts
                        .MTDSettlementDiscounts = decAmount
                    Case eDebtorUpdateMovementTypes.Adjustments
                        .MTDAdjustments = decAmount
                    Case eDebtorUpdateMovementTypes.WithholdingTax
                        .MTDWithholdingTax = decAmount
                    Case Else
                        typMonthlyMovement = Nothing
                End Select
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typMonthlyMovement
    End Function
End Class
