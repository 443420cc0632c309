' Builds T-SQL text that keeps one running-total row per creditor, GL year and currency in
' FMS_CreditorYearlyMovement. GetUpdateYearlyMovementAmount turns an amount posted in a GL period
' into a movement object. GetSQL_Save_YearlyMovement turns that object into one batch: if the row
' is missing it is inserted with an opening balance taken from an earlier year, and then the
' amounts are added to the row. The insert depends on a @CurrentBalance variable that the save
' batch declares and sets first. When an exception is caught, each SQL builder returns an EXEC
' LogCriticalError statement and reports the error through the connection's handler.
Imports System.Data.SqlClient
Imports DBConnector.clsDataConnector
Imports CentralHandlerLibrary.clsCentralHandler
Public Class clsCreditorYearlyMovement
    Public Shared Function GetSQL_Insert_YearlyMovement(ByVal typYearlyMovement As cls_CreditorYearlyMovement, typConnection As clsConnectionVars) As String
        Dim sSQLCommand As String = ""
        Try
            With typYearlyMovement
                sSQLCommand = " INSERT INTO [FMS_CreditorYearlyMovement] "
                sSQLCommand += " ( "
                sSQLCommand += "  [CreditorID] "
                sSQLCommand += ", [GLYearID] "
                sSQLCommand += ", [YTDInvoices] "
                sSQLCommand += ", [YTDCredits] "
                sSQLCommand += ", [YTDReceipts] "
                sSQLCommand += ", [YTDJournals] "
                sSQLCommand += ", [YTDWithholdingTax] "
                sSQLCommand += ", [YTDAdjustments] "
                sSQLCommand += ", [CurrentBalance] "
                sSQLCommand += ", [CurrencyID] "
                sSQLCommand += " ) "
                sSQLCommand += " VALUES "
                sSQLCommand += " ( "
                sSQLCommand += "  " & .CreditorID
                sSQLCommand += ", " & .GLYearID
                sSQLCommand += ", 0 "
                sSQLCommand += ", 0 "
                sSQLCommand += ", 0 "
                sSQLCommand += ", 0 "
                sSQLCommand += ", 0 "
                sSQLCommand += ", 0 "
                sSQLCommand += ", @CurrentBalance "
                sSQLCommand += ", " & .CurrencyID
                sSQLCommand += " ) "

            End With

        Catch ex As Exception
            ' On failure the caller still receives an executable statement that logs the method
            ' name, so a batch built by concatenation remains runnable.
            sSQLCommand = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLCommand
    End Function
    ''' <summary>
    ''' Returns two statements. The first adds each delta to the matching row's columns. For
    ''' example, with YTDInvoices 100, CurrentBalance 100 and an invoice delta of 50, both columns
    ''' become 150.
    ''' </summary>
    Public Shared Function GetSQL_UpdateYearlyMovement(ByVal typYearlyMovement As cls_CreditorYearlyMovement, typConnection As clsConnectionVars) As String
        Dim sSQLCommand As String = ""
        Try
            ' The year is loaded before the SQL is built because its StartDate bounds the second
            ' statement.
            Dim typGLYear As cls_FMS_GL_Year = clsGL_Year.GetFMS_GL_Year(typYearlyMovement.GLYearID, typConnection)
            With typYearlyMovement
                sSQLCommand = " UPDATE [FMS_CreditorYearlyMovement] "
                sSQLCommand += " SET "
                ' Invariant culture always writes a period as the decimal separator, so 1234.5
                ' cannot appear as 1234,5, which SQL would read as two values.
                sSQLCommand += "    [YTDCredits] = [YTDCredits] + " & .YTDCredits.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQLCommand += "   ,[YTDInvoices] = [YTDInvoices] + " & .YTDInvoices.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQLCommand += "   ,[YTDJournals] = [YTDJournals] + " & .YTDJournals.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQLCommand += "   ,[YTDReceipts] = [YTDReceipts] + " & .YTDReceipts.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQLCommand += "   ,[YTDWithholdingTax] = [YTDWithholdingTax] + " & .YTDWithholdingTax.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQLCommand += "   ,[YTDAdjustments] = [YTDAdjustments] + " & .YTDAdjustments.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQLCommand += "   ,[CurrentBalance] = [CurrentBalance] + " & .CurrentBalance.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQLCommand += " WHERE [CreditorID] = " & .CreditorID
                sSQLCommand += " AND [CurrencyID] = " & .CurrencyID
                sSQLCommand += " AND [GLYearID] = " & typYearlyMovement.GLYearID
                sSQLCommand += vbNewLine

                '20110803 Fix for creditor motion statement report balance
                sSQLCommand += " UPDATE [FMS_CreditorYearlyMovement] "
                sSQLCommand += " SET "
                ' The second statement adds the same CurrentBalance delta to every later year of
                ' this creditor and currency, meaning years whose StartDate is after this year's
                ' start. Later balances are seeded from earlier years, so they move along with it.
                sSQLCommand += "   [CurrentBalance] = [CurrentBalance] + " & .CurrentBalance.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQLCommand += " FROM [FMS_CreditorYearlyMovement] "
                sSQLCommand += " INNER JOIN [FMS_GL_Year] ON [FMS_GL_Year].[ID] = [FMS_CreditorYearlyMovement].[GLYearID] "
                sSQLCommand += " WHERE [FMS_CreditorYearlyMovement].[CreditorID] = " & .CreditorID
                sSQLCommand += " AND [CurrencyID] = " & .CurrencyID
                sSQLCommand += " AND [StartDate]  > " & typConnection.dbcConnector.Date2SQL(typGLYear.StartDate)
                sSQLCommand += vbNewLine

            End With
        Catch ex As Exception
            sSQLCommand = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLCommand
    End Function

    ''' <summary>
    ''' Supplies the subquery for the IF NOT EXISTS test in the save batch. lCurrencyID defaults to
    ''' 0, so a call that omits it matches only rows whose CurrencyID is 0.
    ''' </summary>
    Private Shared Function GetSQL_GetYearlyMovementID(lCreditorID As Long, lGLYearID As Long, typConnection As clsConnectionVars,
                                                       Optional lCurrencyID As Long = 0) As String
        Dim sSQLCommand As String = ""
        Try
            sSQLCommand += " SELECT [ID] FROM [FMS_CreditorYearlyMovement] "
            sSQLCommand += " WHERE [CreditorID] = " & lCreditorID
            sSQLCommand += " AND [GLYearID] = " & lGLYearID
            sSQLCommand += " AND [CurrencyID] = " & lCurrencyID
        Catch ex As Exception
            sSQLCommand = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLCommand
    End Function

    ''' <summary>
    ''' The statement order matters: check for the row, insert it with the opening balance if
    ''' absent, END, then run the update outside the IF. A new row therefore ends up holding the
    ''' opening balance plus the delta. Example: a prior closing balance of 200 is inserted, and an
    ''' invoice of 50 then raises it to 250.
    ''' </summary>
    Public Shared Function GetSQL_Save_YearlyMovement(ByVal typYearlyMovement As cls_CreditorYearlyMovement, typConnection As clsConnectionVars,
                                                      Optional bDeclareCurrentBalanceVar As Boolean = True) As String
        Dim sSQLCommand As String = ""
        Try
            'PROPERTIES
            With typYearlyMovement
                '** CHECK IF RECORD EXISTS **
                sSQLCommand += " IF NOT EXISTS( "
                sSQLCommand += GetSQL_GetYearlyMovementID(.CreditorID, .GLYearID, typConnection, .CurrencyID)
                sSQLCommand += " ) " & vbNewLine
                sSQLCommand += "   BEGIN " & vbNewLine
                '** RECORDS DOESN'T EXISTS, INSERT NEW RECORD **
                If bDeclareCurrentBalanceVar Then sSQLCommand += " DECLARE @CurrentBalance AS Decimal(18,6) "
                ' Assigns the single value that the opening-balance query returns.
                sSQLCommand += " SET @CurrentBalance = ( "
                sSQLCommand += GetSQL_OpeningBalance(typYearlyMovement.CreditorID, typYearlyMovement.GLYearID, typConnection,
                                             .CurrencyID)
                sSQLCommand += " ) "
                sSQLCommand += GetSQL_Insert_YearlyMovement(typYearlyMovement, typConnection) & vbNewLine
                sSQLCommand += "   END " & vbNewLine
                '** UPDATE EXISTING RECORD **
                sSQLCommand += GetSQL_UpdateYearlyMovement(typYearlyMovement, typConnection) & vbNewLine
            End With
        Catch ex As Exception
            sSQLCommand = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLCommand
    End Function


    ''' <summary>
    ''' Builds a delta-only movement with ID 0 that GetSQL_Save_YearlyMovement can apply. If the
    ''' period resolves to no year, the result is an empty object with default values rather than
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetUpdateYearlyMovementAmount(lCreditorID As Long, lGLPeriodID As Long, decAmount As Decimal,
                                                         eType As eCreditorUpdateMovementTypes, typConnection As clsConnectionVars,
                                                         Optional lCurrencyID As Long = 0) As cls_CreditorYearlyMovement
        Dim typReturnValue As New cls_CreditorYearlyMovement
        Try
            Dim lGLYearID As Long = 0

            ' Movements are kept per year, so the posting period is mapped to its GL year.
            lGLYearID = clsGL_Calendar.GetGLYearID(lGLPeriodID, typConnection)

            If lGLYearID > 0 Then
                typReturnValue = New cls_CreditorYearlyMovement
                With typReturnValue
                    .CreditorID = lCreditorID
                    .GLYearID = lGLYearID
                    .CurrencyID = lCurrencyID
                    .ID = 0
                    ' CurrentBalance moves by decAmount exactly as given for every type, so any
                    ' sign convention belongs to the caller.
                    .CurrentBalance = decAmount

                    Select Case eType
                        Case eCreditorUpdateMovementTypes.Credits
                            .YTDCredits = decAmount
                        Case eCreditorUpdateMovementTypes.Invoices
                            .YTDInvoices = decAmount
                        Case eCreditorUpdateMovementTypes.Journals
                            .YTDJournals = decAmount
                        Case eCreditorUpdateMovementTypes.Payments
                            ' Payments are stored in the YTDReceipts column.
                            .YTDReceipts = decAmount
                        Case eCreditorUpdateMovementTypes.WithholdingTax
                            .YTDWithholdingTax = decAmount
                        Case eCreditorUpdateMovementTypes.Adjustments
                            .YTDAdjustments = decAmount
                        Case Else
                            ' An unrecognised type returns Nothing, so callers must check the
                            ' result before saving it.
                            typReturnValue = Nothing
                    End Select
                End With
            End If
        Catch ex As Exception
            ' No LogCriticalError SQL is produced here; the caller gets whatever object had been
            ' built before the exception.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturnValue
    End Function

    ''' <summary>
    ''' Produces a query for the opening balance: the CurrentBalance of the most recent year that
    ''' ends before this year starts, for the same creditor and currency.
    ''' </summary>
    Public Shared Function GetSQL_OpeningBalance(lCreditorID As Long, lYearID As Long, typConnection As clsConnectionVars,
                                                 Optional lCurrencyID As Long = 0) As String
        Dim sSQLCommand As String = ""
        Try
            '20120823 - ISSUE 500
            Dim typYear As cls_FMS_GL_Year = clsGL_Year.GetFMS_GL_Year(lYearID, typConnection)
            sSQLCommand = "SELECT "
            ' The inner query yields at most one row. SUM over no rows gives NULL, which the CASE
            ' turns into 0, so a creditor with no earlier year starts at zero.
            sSQLCommand += vbTab & "CASE WHEN SUM(CurrentBalance) IS NULL THEN "
            sSQLCommand += vbTab & vbTab & "0 "
            sSQLCommand += vbTab & "ELSE "
            sSQLCommand += vbTab & vbTab & "SUM(CurrentBalance) "
            sSQLCommand += vbTab & "END AS CurrentBalance "
            sSQLCommand += " FROM  ( "
            sSQLCommand += " SELECT TOP 1 "
            sSQLCommand += vbTab & "FMS_CreditorYearlyMovement.CurrentBalance "
            sSQLCommand += " FROM FMS_CreditorYearlyMovement "
            sSQLCommand += " INNER JOIN FMS_GL_Year ON FMS_GL_Year.ID = FMS_CreditorYearlyMovement.GLYearID "
            ' The strict less-than excludes the year itself and any year that overlaps its start.
            sSQLCommand += " WHERE FMS_GL_Year.EndDate < " & typConnection.dbcConnector.Date2SQL(typYear.StartDate)
            sSQLCommand += " AND FMS_CreditorYearlyMovement.CreditorID = " & lCreditorID
            sSQLCommand += " AND FMS_CreditorYearlyMovement.CurrencyID = " & lCurrencyID
            ' With two earlier years, sorting by EndDate descending makes TOP 1 pick the one that
            ' ended last.
            sSQLCommand += " ORDER BY FMS_GL_Year.EndDate DESC "
            sSQLCommand += " )  AS Movements "
        Catch ex As Exception
            sSQLCommand = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLCommand
    End Function
End Class
