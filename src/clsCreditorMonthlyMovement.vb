''' <summary>
''' Builds SQL text that keeps month-to-date totals in FMS_CreditorMonthlyMovement for each
''' creditor, GL period and currency. GetUpdateMonthlyMovementAmount turns one amount and movement
''' type into a movement object with a single total set. GetSQL_Save_MonthlyMovement then produces
''' an IF EXISTS batch: it runs the additive UPDATE when the row exists and the INSERT otherwise.
''' Nothing here executes SQL, so the caller runs the returned text. Each SQL builder reports
''' exceptions through the connection's error handler and returns an EXEC LogCriticalError line in
''' place of its SQL.
''' </summary>
Public Class clsCreditorMonthlyMovement

  ''' <summary>
  ''' Builds an INSERT for a new creditor, period and currency row, using the six MTD totals shown.
  ''' On error, it returns an EXEC LogCriticalError batch, so the caller always gets runnable SQL.
  ''' </summary>
  Public Shared Function GetSQL_Insert_MonthlyMovement(ByVal typMonthlyMovement As cls_CreditorMonthlyMovement, ByVal typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""

    Try

      sSQL = ""

      With typMonthlyMovement

        sSQL = " INSERT INTO [FMS_CreditorMonthlyMovement] "
        sSQL += " ( "
        sSQL += "  [CreditorID] "
        sSQL += ", [GLPeriodID] "
        sSQL += ", [MTDInvoices] "
        sSQL += ", [MTDCredits] "
        sSQL += ", [MTDPayments] "
        sSQL += ", [MTDJournals] "
        sSQL += ", [MTDWithholdingTax] "
        sSQL += ", [MTDAdjustments] "
        sSQL += ", [CurrencyID] "
        sSQL += " ) "
        sSQL += " VALUES "
        sSQL += " ( "
        sSQL += "  " & .CreditorID
        sSQL += ", " & .GLPeriodID
        ' InvariantCulture keeps the decimal point as ".", so 1234.5 stays one SQL literal even
        ' where the machine culture writes a comma, which would otherwise split it into two
        ' values.
        sSQL += ", " & .MTDInvoices.ToString(System.Globalization.CultureInfo.InvariantCulture)
        sSQL += ", " & .MTDCredits.ToString(System.Globalization.CultureInfo.InvariantCulture)
        sSQL += ", " & .MTDPayments.ToString(System.Globalization.CultureInfo.InvariantCulture)
        sSQL += ", " & .MTDJournals.ToString(System.Globalization.CultureInfo.InvariantCulture)
        sSQL += ", " & .MTDWithholdingTax.ToString(System.Globalization.CultureInfo.InvariantCulture)
        sSQL += ", " & .MTDAdjustments.ToString(System.Globalization.CultureInfo.InvariantCulture)
        sSQL += ", " & .CurrencyID
        sSQL += " ) "

      End With

      Return sSQL

    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & CStr(System.Reflection.MethodBase.GetCurrentMethod.Name) & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return sSQL

  End Function

  ''' <summary>
  ''' Adds each of the six amounts to the stored totals and does not replace them, so the object
  ''' carries changes, not new totals; running the same batch twice counts the amounts twice.
  ''' </summary>
  Public Shared Function GetSQL_UpdateMonthlyMovement(ByVal typMonthlyMovement As cls_CreditorMonthlyMovement, ByVal typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""

    Try

      sSQL = ""

      With typMonthlyMovement

        sSQL = " UPDATE [FMS_CreditorMonthlyMovement] "
        sSQL += " SET "
        sSQL += "    [MTDCredits] = [MTDCredits] + " & .MTDCredits.ToString(System.Globalization.CultureInfo.InvariantCulture)
        sSQL += "   ,[MTDInvoices] = [MTDInvoices] + " & .MTDInvoices.ToString(System.Globalization.CultureInfo.InvariantCulture)
        sSQL += "   ,[MTDJournals] = [MTDJournals] + " & .MTDJournals.ToString(System.Globalization.CultureInfo.InvariantCulture)
        sSQL += "   ,[MTDPayments] = [MTDPayments] + " & .MTDPayments.ToString(System.Globalization.CultureInfo.InvariantCulture)
        sSQL += "   ,[MTDWithholdingTax] = [MTDWithholdingTax] + " & .MTDWithholdingTax.ToString(System.Globalization.CultureInfo.InvariantCulture)
        sSQL += "   ,[MTDAdjustments] = [MTDAdjustments] + " & .MTDAdjustments.ToString(System.Globalization.CultureInfo.InvariantCulture)
        ' The row is found by creditor, GL period and currency together, the same three keys
        ' GetSQL_GetMonthlyMovementID checks.
        sSQL += " WHERE [CreditorID] = " & .CreditorID
        sSQL += " AND [GLPeriodID] = " & .GLPeriodID
        sSQL += " AND [CurrencyID] = " & .CurrencyID

      End With

      Return sSQL

    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & CStr(System.Reflection.MethodBase.GetCurrentMethod.Name) & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return sSQL

  End Function

  ''' <summary>
  ''' Returns the SELECT used inside the IF EXISTS test. lCurrencyID defaults to 0, so leaving it
  ''' out matches only rows stored with currency 0.
  ''' </summary>
  Private Shared Function GetSQL_GetMonthlyMovementID(ByVal lCreditorID As Long, ByVal lGLPeriodID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal lCurrencyID As Long = 0) As String
    Dim sSQL As String = ""

    Try

      sSQL = ""
      sSQL += " SELECT [ID] FROM [FMS_CreditorMonthlyMovement] "
      sSQL += " WHERE [CreditorID] = " & lCreditorID
      sSQL += " AND [GLPeriodID] = " & lGLPeriodID
      sSQL += " AND [CurrencyID] = " & lCurrencyID

      Return sSQL

    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & CStr(System.Reflection.MethodBase.GetCurrentMethod.Name) & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return sSQL

  End Function

  ''' <summary>
  ''' Combines lookup, update and insert into one batch. Example: a payment of 250 for creditor 7 in
  ''' period 12 either raises that row's MTDPayments by 250 or inserts a new row whose MTDPayments
  ''' is 250.
  ''' </summary>
  Public Shared Function GetSQL_Save_MonthlyMovement(ByVal typMonthlyMovement As cls_CreditorMonthlyMovement, ByVal typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""

    Try

      sSQL = ""

      With typMonthlyMovement

        sSQL += " IF EXISTS( " & GetSQL_GetMonthlyMovementID(.CreditorID, .GLPeriodID, typConnection, .CurrencyID) & " ) " & vbNewLine
        sSQL += "   BEGIN " & vbNewLine
        sSQL += GetSQL_UpdateMonthlyMovement(typMonthlyMovement, typConnection) & vbNewLine
        sSQL += "   END " & vbNewLine
        sSQL += " ELSE " & vbNewLine
        sSQL += "   BEGIN " & vbNewLine
        sSQL += GetSQL_Insert_MonthlyMovement(typMonthlyMovement, typConnection) & vbNewLine
        sSQL += "   END " & vbNewLine

      End With

      Return sSQL

    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & CStr(System.Reflection.MethodBase.GetCurrentMethod.Name) & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return sSQL

  End Function

  ''' <summary>
  ''' Builds a movement for one creditor, period and currency with only the total chosen by eType
  ''' set to decAmount; the other totals keep what a new instance holds. The result feeds
  ''' GetSQL_Save_MonthlyMovement.
  ''' </summary>
  Public Shared Function GetUpdateMonthlyMovementAmount(ByVal lCreditorID As Long, ByVal lGLPeriodID As Long, ByVal decAmount As Decimal, ByVal eType As eCreditorUpdateMovementTypes, ByVal typConnection As clsConnectionVars, Optional ByVal lCurrencyID As Long = 0) As cls_CreditorMonthlyMovement

    Dim typMonthlyMovement As New cls_CreditorMonthlyMovement

    Try

      With typMonthlyMovement

        'Setting up all the ids
        .CreditorID = lCreditorID
        .GLPeriodID = lGLPeriodID
        .CurrencyID = lCurrencyID
        ' ID is set to 0; none of the SQL builders in this class read it.
        .ID = 0
        Select Case eType
          Case eCreditorUpdateMovementTypes.Credits
            .MTDCredits = decAmount
          Case eCreditorUpdateMovementTypes.Invoices
            .MTDInvoices = decAmount
          Case eCreditorUpdateMovementTypes.Journals
            .MTDJournals = decAmount
          Case eCreditorUpdateMovementTypes.Payments
            .MTDPayments = decAmount
          Case eCreditorUpdateMovementTypes.WithholdingTax
            .MTDWithholdingTax = decAmount
          Case eCreditorUpdateMovementTypes.Adjustments
            .MTDAdjustments = decAmount
          Case Else
            ' An unrecognised type returns Nothing, so callers must check before passing the
            ' result on. The SQL builders would otherwise fail inside their Try and return the
            ' LogCriticalError text.
            typMonthlyMovement = Nothing
        End Select

      End With

      Return typMonthlyMovement

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return typMonthlyMovement

  End Function

End Class
