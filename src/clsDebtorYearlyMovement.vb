' Builds T-SQL text that keeps one row of year-to-date debtor totals per debtor, GL year and
' currency in FMS_DebtorYearlyMovement. GetUpdateYearlyMovementAmount turns a single amount and
' movement type into a cls_YearlyMovement. GetSQL_Save_YearlyMovement then composes a batch from
' the other builders: if the row is missing, it seeds @CurrentBalance from the prior year's
' balance and inserts a zeroed row, and in every case it appends the incrementing updates. Each
' builder that fails returns an EXEC LogCriticalError statement naming the method instead of its
' SQL, and reports the exception through the connection's handler.
Imports CentralHandlerLibrary
Public Class clsDebtorYearlyMovement

    Public Shared Function GetSQL_Insert_YearlyMovement(ByVal typYearlyMovement As cls_YearlyMovement, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try

            With typYearlyMovement

                strSQL = " INSERT INTO [FMS_DebtorYearlyMovement] "
                strSQL &= " ( "

                strSQL &= "  [DebtorID] "
                strSQL &= ", [GLYearID] "
                strSQL &= ", [YTDInvoices] "
                strSQL &= ", [YTDCredits] "
                strSQL &= ", [YTDSettlementDiscounts] "
                strSQL &= ", [YTDReceipts] "
                strSQL &= ", [YTDJournals] "
                strSQL &= ", [YTDSales] "
                strSQL &= ", [YTDAdjustments] "
                strSQL &= ", [YTDWithholdingTax] "
                strSQL &= ", [CurrentBalance] "
                strSQL &= ", [CurrencyID] "

                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "

                strSQL &= "  " & .DebtorID
                strSQL &= ", " & .GLYearID
                strSQL &= ", 0 "
                strSQL &= ", 0 "
                strSQL &= ", 0 "
                strSQL &= ", 0 "
                strSQL &= ", 0 "
                strSQL &= ", 0 "
                strSQL &= ", 0 "
                strSQL &= ", 0 "
                strSQL &= ", @CurrentBalance "
                strSQL &= ", " & .CurrencyID

                strSQL &= " ) "

            End With

        Catch ex As Exception
            ' Returning a logging call instead of an empty string keeps the concatenated batch
            ' executable when building fails.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Produces two statements. The first adds every YTD field and the CurrentBalance delta to the
    ''' matching debtor, year and currency row; fields left at zero add nothing. The second adds the
    ''' same delta to CurrentBalance in that debtor's rows for every later year in the same
    ''' currency, so carried balances stay in step. Example: an invoice of 100 posted in year 2,
    ''' with rows for years 2, 3 and 4, raises year 2's YTDInvoices and balance by 100 and the
    ''' balances of years 3 and 4 by 100.
    ''' </summary>
    Public Shared Function GetSQL_UpdateYearlyMovement(ByVal typYearlyMovement As cls_YearlyMovement, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try

            Dim typGLYear As cls_FMS_GL_Year
            ' This year's StartDate is the cut-off the roll-forward statement compares against.
            typGLYear = clsGL_Year.GetFMS_GL_Year(typYearlyMovement.GLYearID, typConnection)


            With typYearlyMovement

                strSQL = " UPDATE [FMS_DebtorYearlyMovement] "
                strSQL &= " SET "
                ' InvariantCulture always writes a period as the decimal separator, so 1234.5
                ' cannot render as 1234,5 and split the value in the SQL.
                strSQL &= "    [YTDCredits] = [YTDCredits] + " & .YTDCredits.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= "   ,[YTDInvoices] = [YTDInvoices] + " & .YTDInvoices.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= "   ,[YTDJournals] = [YTDJournals] + " & .YTDJournals.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= "   ,[YTDReceipts] = [YTDReceipts] + " & .YTDReceipts.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= "   ,[YTDSettlementDiscounts] = [YTDSettlementDiscounts] + " & .YTDSettlementDiscounts.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= "   ,[YTDSales] = [YTDSales] + " & .YTDSales.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= "   ,[YTDAdjustments] = [YTDAdjustments] + " & .YTDAdjustments.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= "   ,[YTDWithholdingTax] = [YTDWithholdingTax] + " & .YTDWithholdingTax.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= "   ,[CurrentBalance] = [CurrentBalance] + " & .CurrentBalance.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= " WHERE "
                strSQL &= " [DebtorID] = " & .DebtorID
                strSQL &= " AND "
                strSQL &= " [GLYearID] = " & .GLYearID & vbNewLine
                strSQL &= " AND "
                strSQL &= " [CurrencyID] = " & .CurrencyID & vbNewLine

                strSQL &= " UPDATE [FMS_DebtorYearlyMovement] "
                strSQL &= " SET "
                strSQL &= "   [CurrentBalance] = [CurrentBalance] + " & .CurrentBalance.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= " FROM "
                strSQL &= " [FMS_DebtorYearlyMovement] "
                strSQL &= " INNER JOIN "
                strSQL &= " [FMS_GL_Year] ON [FMS_GL_Year].[ID] = [FMS_DebtorYearlyMovement].[GLYearID] "
                strSQL &= " WHERE "
                strSQL &= " [FMS_DebtorYearlyMovement].[DebtorID] = " & .DebtorID
                strSQL &= " AND "
                ' Strictly greater excludes the current year, which the first statement has
                ' already incremented, so it is not changed twice.
                strSQL &= " [StartDate]  > " & typConnection.dbcConnector.Date2SQL(typGLYear.StartDate) & vbNewLine
                strSQL &= " AND "
                strSQL &= " [CurrencyID] = " & .CurrencyID & vbNewLine

            End With

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' The key is DebtorID, GLYearID and CurrencyID together, so one debtor can hold a separate row
    ''' for each currency in a year.
    ''' </summary>
    Private Shared Function GetSQL_GetYearlyMovementID(ByVal lDebtorID As Long, ByVal lGLYearID As Long, ByVal typConnection As clsConnectionVars, ByVal lCurrencyID As Long) As String
        Dim strSQL As String = ""
        Try

            strSQL += " SELECT [ID] FROM [FMS_DebtorYearlyMovement] "
            strSQL += " WHERE "
            strSQL += " [DebtorID] = " & lDebtorID
            strSQL += " AND "
            strSQL += " [GLYearID] = " & lGLYearID
            strSQL += " AND "
            strSQL += " [CurrencyID] = " & lCurrencyID & vbNewLine


        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    Public Shared Function GetSQL_Save_YearlyMovement(ByVal typYearlyMovement As cls_YearlyMovement, ByVal bDeclareVar As Boolean, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try

            With typYearlyMovement

                strSQL &= " IF NOT EXISTS( " & GetSQL_GetYearlyMovementID(.DebtorID, .GLYearID, typConnection, typYearlyMovement.CurrencyID) & " ) " & vbNewLine

                strSQL &= "   BEGIN " & vbNewLine

                If bDeclareVar Then
                    strSQL &= " DECLARE @CurrentBalance AS Decimal(18,6) "
                End If

                ' The opening-balance query returns one scalar row, which is why it can sit
                ' directly inside this parenthesised assignment.
                strSQL &= " SET @CurrentBalance = ( "
                strSQL &= GetSQL_OpeningBalance(typYearlyMovement.DebtorID, typYearlyMovement.GLYearID, typConnection, typYearlyMovement.CurrencyID)
                strSQL &= " ) "


                strSQL &= GetSQL_Insert_YearlyMovement(typYearlyMovement, typConnection) & vbNewLine

                strSQL &= "   END " & vbNewLine


                ' Placed after END, the update runs whether the row already existed or was just
                ' inserted.
                strSQL &= GetSQL_UpdateYearlyMovement(typYearlyMovement, typConnection) & vbNewLine

            End With

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Resolves the period to its GL year and returns a movement holding the amount both in
    ''' CurrentBalance and in the one YTD field chosen by eType. The amount is used exactly as
    ''' passed, so its sign comes from the caller. Example: Receipts with -50 gives YTDReceipts =
    ''' -50 and CurrentBalance = -50, with every other YTD field left at its default. The result is
    ''' Nothing when the year id is not positive, when the type is unlisted, or when an exception
    ''' occurs, so callers must check it before building SQL.
    ''' </summary>
    Public Shared Function GetUpdateYearlyMovementAmount(ByVal lDebtorID As Long, ByVal lGLPeriodID As Long, ByVal decAmount As Decimal, ByVal eType As eDebtorUpdateMovementTypes, ByVal typConnection As clsConnectionVars, Optional ByVal lCurrencyID As Long = 0) As cls_YearlyMovement
        Dim typYearMovement As cls_YearlyMovement = Nothing
        Try

            Dim lGLYearID As Long = 0
            lGLYearID = clsGL_Calendar.GetGLYearID(lGLPeriodID, typConnection)

            If lGLYearID > 0 Then

                typYearMovement = New cls_YearlyMovement()
                With typYearMovement
                    .DebtorID = lDebtorID
                    .GLYearID = lGLYearID
                    .ID = 0
                    .CurrentBalance = decAmount
                    ' When no currency is passed, the default of 0 is stored as the currency id.
                    .CurrencyID = lCurrencyID

                    Select Case eType
                        Case eDebtorUpdateMovementTypes.Credits
                            .YTDCredits = decAmount
                        Case eDebtorUpdateMovementTypes.Invoices
                            .YTDInvoices = decAmount
                        Case eDebtorUpdateMovementTypes.Journals
                            .YTDJournals = decAmount
                        Case eDebtorUpdateMovementTypes.Receipts
                            .YTDReceipts = decAmount
                        Case eDebtorUpdateMovementTypes.SettlementDiscounts
                            .YTDSettlementDiscounts = decAmount
                        Case eDebtorUpdateMovementTypes.Adjustments
                            .YTDAdjustments = decAmount
                        Case eDebtorUpdateMovementTypes.WithholdingTax
                            .YTDWithholdingTax = decAmount
                        Case Else
                            ' An unrecognised type discards the half-filled object, so no movement
                            ' is saved with only a balance change.
                            typYearMovement = Nothing
                    End Select

                End With
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typYearMovement


    End Function

    ''' <summary>
    ''' The opening balance is the CurrentBalance of the debtor's row, in the same currency, for the
    ''' most recent year that ended before this year starts. TOP 1 with ORDER BY EndDate DESC
    ''' selects that row. The outer CASE over SUM turns the no-row case into 0 instead of NULL, so
    ''' the first year a debtor trades opens at 0. Example: earlier years closing at 80 and then 120
    ''' give 120.
    ''' </summary>
    Public Shared Function GetSQL_OpeningBalance(ByVal lDebtorID As Long, ByVal lYearID As Long, ByVal typConnection As clsConnectionVars, ByVal lCurrencyID As Long) As String
        Dim strSQL As String = ""
        Try
            Dim typYear As cls_FMS_GL_Year
            typYear = clsGL_Year.GetFMS_GL_Year(lYearID, typConnection)

            strSQL = "SELECT "
            strSQL &= vbTab & "CASE WHEN SUM(CurrentBalance) IS NULL THEN "
            strSQL &= vbTab & vbTab & "0 "
            strSQL &= vbTab & "ELSE "
            strSQL &= vbTab & vbTab & "SUM(CurrentBalance) "
            strSQL &= vbTab & "END AS CurrentBalance "
            strSQL &= " FROM  ( "
            strSQL &= " SELECT TOP 1 "
            strSQL &= vbTab & "FMS_DebtorYearlyMovement.CurrentBalance "
            strSQL &= " FROM FMS_DebtorYearlyMovement "
            strSQL &= " INNER JOIN FMS_GL_Year ON FMS_GL_Year.ID = FMS_DebtorYearlyMovement.GLYearID "
            strSQL &= " WHERE FMS_GL_Year.EndDate < " & typConnection.dbcConnector.Date2SQL(typYear.StartDate)
            strSQL &= " AND FMS_DebtorYearlyMovement.DebtorID = " & lDebtorID
            strSQL &= " AND FMS_DebtorYearlyMovement.CurrencyID = " & lCurrencyID
            strSQL &= " ORDER BY FMS_GL_Year.EndDate DESC "
            strSQL &= " )  AS Movements "

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function


End Class
