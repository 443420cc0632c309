''' <summary>
''' Reads and writes rows of the FMS_GL_MonthlyMovement table by building SQL text and passing it to
''' the connection's dbcConnector. Reads go through GetSQL_FMS_GL_MonthlyMovement.
''' Populate_FMS_GL_MonthlyMovement copies that query's column list into a
''' cls_FMS_GL_MonthlyMovement, and GetFMS_GL_MonthlyMovementConsol wraps the same query in a SUM.
''' Writes are only composed here and never run: GetSQL_Save_MonthlyMovement joins the ID lookup,
''' one of two UPDATE builders and the INSERT builder into one IF EXISTS batch keyed on location,
''' account, period and currency. The two balance builders return a one-row query for an account's
''' balance up to a period, and each method sends caught exceptions to
''' typConnection.chlHandler.Err_Handler before returning a default or substitute value.
''' </summary>
Public Class clsGLMonthlyMovement
    ''' <summary>
    ''' Copies one row of the first table into a new cls_FMS_GL_MonthlyMovement, and lRow picks the
    ''' row, with 0 meaning the first. The column names read below must match the list in
    ''' GetSQL_FMS_GL_MonthlyMovement.
    ''' </summary>
    Public Shared Function Populate_FMS_GL_MonthlyMovement(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_GL_MonthlyMovement
        Dim objFMS_GL_MonthlyMovement As New cls_FMS_GL_MonthlyMovement
        Dim TrueFalseErrorType As DBConnector.TrueFalseErrorType
        Dim dtrRow As DataRow

        Try
            ' DatasetIsEmpty has three outcomes. Error is reported using the connector's stored
            ' exception, True (empty) leaves the object at its default values, and False lets the
            ' row be read. So a caller cannot tell an empty result from a record whose fields all
            ' hold defaults.
            TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If TrueFalseErrorType <> DBConnector.TrueFalseErrorType.Error Then
                If TrueFalseErrorType = DBConnector.TrueFalseErrorType.False Then
                    ' A row index past the last row throws here and goes to the Catch, which still
                    ' returns the object with nothing assigned.
                    dtrRow = dtsDataset.Tables(0).Rows(lRow)
                    objFMS_GL_MonthlyMovement.ID = dtrRow("ID")
                    objFMS_GL_MonthlyMovement.GLLocationID = dtrRow("GLLocationID")
                    objFMS_GL_MonthlyMovement.GLAccountID = dtrRow("GLAccountID")
                    objFMS_GL_MonthlyMovement.GLPeriodID = dtrRow("GLPeriodID")
                    objFMS_GL_MonthlyMovement.CurrencyID = dtrRow("CurrencyID")
                    objFMS_GL_MonthlyMovement.MTDMovementAmount = dtrRow("MTDMovementAmount")
                    objFMS_GL_MonthlyMovement.EOYMovementAmount = dtrRow("EOYMovementAmount")
                    objFMS_GL_MonthlyMovement.BudgetAmount = dtrRow("BudgetAmount")
                    objFMS_GL_MonthlyMovement.Revised = dtrRow("Revised")
                    objFMS_GL_MonthlyMovement.RevisedAmount = dtrRow("RevisedAmount")

                    dtrRow = Nothing
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        Return objFMS_GL_MonthlyMovement
    End Function

    ''' <summary>
    ''' Builds a WHERE on the primary key and hands off to the string overload, so lookup by ID and
    ''' lookup by any clause share one population path.
    ''' </summary>
    Public Shared Function GetFMS_GL_MonthlyMovement(lFMS_GL_MonthlyMovementID As Long, typConnection As clsConnectionVars) As cls_FMS_GL_MonthlyMovement
        Dim sSearchClause As String
        Dim typFMS_GL_MonthlyMovement = New cls_FMS_GL_MonthlyMovement

        Try
            sSearchClause = " WHERE [ID] = " & lFMS_GL_MonthlyMovementID

            typFMS_GL_MonthlyMovement = GetFMS_GL_MonthlyMovement(sSearchClause, typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typFMS_GL_MonthlyMovement
    End Function

    ''' <summary>
    ''' sSearchClause is appended as is after the FROM, so it must begin with WHERE (or another
    ''' clause keyword) and carry its own leading space. Only the first returned row is used, and
    ''' any further matches are ignored.
    ''' </summary>
    Public Shared Function GetFMS_GL_MonthlyMovement(sSearchClause As String, typConnection As clsConnectionVars) As cls_FMS_GL_MonthlyMovement
        Dim typFMS_GL_MonthlyMovement As New cls_FMS_GL_MonthlyMovement
        Dim sSQL As String = ""

        Try
            sSQL = GetSQL_FMS_GL_MonthlyMovement(typConnection, sSearchClause)
            typFMS_GL_MonthlyMovement = Populate_FMS_GL_MonthlyMovement(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typFMS_GL_MonthlyMovement
    End Function

    Public Shared Function GetFMS_GL_MonthlyMovementConsol(ByVal sSearchClause As String, typConnection As clsConnectionVars) As Double
        Dim sSQL As String = ""

        Try
            ' The ordinary select is wrapped as a derived table, so the same sSearchClause filters
            ' the total. The CASE turns the NULL that SUM gives over zero rows into 0. For
            ' example, rows with MTDMovementAmount 40 and -15 give 25, and no matching rows give
            ' 0.
            sSQL = " SELECT "
            sSQL &= " CASE WHEN SUM([MTDMovementAmount]) is NULL THEN " & vbNewLine
            sSQL &= " 0 " & vbNewLine
            sSQL &= " ELSE " & vbNewLine
            sSQL &= " SUM([MTDMovementAmount]) " & vbNewLine
            sSQL &= " END as  [MTDMovementAmount] " & vbNewLine
            sSQL &= " FROM ( "
            sSQL &= GetSQL_FMS_GL_MonthlyMovement(typConnection, sSearchClause)
            sSQL &= " ) as DataTable"
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Dim TrueFalseErrorType As DBConnector.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If TrueFalseErrorType <> DBConnector.TrueFalseErrorType.Error Then
                If TrueFalseErrorType = DBConnector.TrueFalseErrorType.False Then
                    ' When the dataset is empty or an error was reported, the function name is
                    ' never assigned, so the Double result stays at its default of 0.
                    GetFMS_GL_MonthlyMovementConsol = dtsDataset.Tables(0).Rows(0)("MTDMovementAmount")
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Each fragment begins with a space so that tokens stay apart when joined. With sCondition
    ''' left empty, the query returns every row of the table.
    ''' </summary>
    Public Shared Function GetSQL_FMS_GL_MonthlyMovement(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [GLLocationID] "
            sSQL &= ", [GLAccountID] "
            sSQL &= ", [GLPeriodID] "
            sSQL &= ", [CurrencyID] "
            sSQL &= ", [MTDMovementAmount] "
            sSQL &= ", [EOYMovementAmount] "
            sSQL &= ", [BudgetAmount] "
            sSQL &= ", [Revised] "
            sSQL &= ", [RevisedAmount] "
            sSQL &= " FROM [FMS_GL_MonthlyMovement] "
            sSQL &= sCondition

        Catch excError As Exception
            ' On failure the caller receives a call to the LogCriticalError procedure, tagged with
            ' this method's name, in place of the query. Whatever runs the returned text then
            ' records the failure instead of running a partial statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        GetSQL_FMS_GL_MonthlyMovement = sSQL
    End Function

    ''' <summary>
    ''' Selects the IDs that match the four-part key. GetSQL_Save_MonthlyMovement puts this inside
    ''' IF EXISTS to choose between update and insert.
    ''' </summary>
    Private Shared Function GetSQL_GetMonthlyMovementID(lGLLocationID As Long, lGLAccountID As Long, lGLPeriodID As Long, lCurrencyID As Long, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL &= " SELECT [ID] FROM [FMS_GL_MonthlyMovement] " & vbNewLine
            sSQL &= " WHERE " & vbNewLine
            sSQL &= " [GLLocationID] = " & lGLLocationID & vbNewLine
            sSQL &= " AND " & vbNewLine
            sSQL &= " [GLAccountID] = " & lGLAccountID & " " & vbNewLine
            sSQL &= " AND " & vbNewLine
            sSQL &= " [GLPeriodID] = " & lGLPeriodID & vbNewLine
            sSQL &= " AND " & vbNewLine
            sSQL &= " [CurrencyID] = " & lCurrencyID & vbNewLine

        Catch excError As Exception
            ' Same substitution as in GetSQL_FMS_GL_MonthlyMovement: on failure the text becomes a
            ' LogCriticalError call.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        GetSQL_GetMonthlyMovementID = sSQL
    End Function

    ''' <summary>
    ''' ID is not in the column list, so the inserted row gets whatever the table supplies for it.
    ''' </summary>
    Public Shared Function GetSQL_Insert_GL_MonthlyMovement(typFMS_GL_MonthlyMovement As cls_FMS_GL_MonthlyMovement, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typFMS_GL_MonthlyMovement
                sSQL = " INSERT INTO [FMS_GL_MonthlyMovement] "
                sSQL &= " ( "
                sSQL &= "  [GLLocationID] "
                sSQL &= ", [GLAccountID] "
                sSQL &= ", [GLPeriodID] "
                sSQL &= ", [CurrencyID] "
                sSQL &= ", [MTDMovementAmount] "
                sSQL &= ", [EOYMovementAmount] "
                sSQL &= ", [BudgetAmount]"
                sSQL &= ", [Revised]"
                sSQL &= ", [RevisedAmount]"
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' Each value is appended, unquoted, as the text of its property, in the same order
                ' as the column list above. A new column must be added to both lists at the same
                ' position.
                sSQL &= "  " & .GLLocationID
                sSQL &= ", " & .GLAccountID
                sSQL &= ", " & .GLPeriodID
                sSQL &= ", " & .CurrencyID
                sSQL &= ", " & .MTDMovementAmount
                sSQL &= ", " & .EOYMovementAmount
                sSQL &= ", " & .BudgetAmount
                sSQL &= ", " & .Revised
                sSQL &= ", " & .RevisedAmount
                sSQL &= " ) "
            End With

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        GetSQL_Insert_GL_MonthlyMovement = sSQL
    End Function

    Public Shared Function GetSQL_Update_GL_MonthlyMovement(typFMS_GL_MonthlyMovement As cls_FMS_GL_MonthlyMovement, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typFMS_GL_MonthlyMovement

                sSQL = " UPDATE [FMS_GL_MonthlyMovement] "
                sSQL &= " SET "
                ' Adds the incoming amounts to the stored ones instead of replacing them, so each
                ' call posts a change. A stored MTD of 100 plus an incoming 25 becomes 125, and
                ' saving the same movement twice counts it twice. The four key columns in the
                ' WHERE match GetSQL_GetMonthlyMovementID.
                sSQL &= " [MTDMovementAmount] = [MTDMovementAmount] + " & .MTDMovementAmount & ", "
                sSQL &= " [EOYMovementAmount] = [EOYMovementAmount] + " & .EOYMovementAmount & " "
                sSQL &= " WHERE " & vbNewLine
                sSQL &= " [GLLocationID] = " & .GLLocationID & " "
                sSQL &= " AND " & vbNewLine
                sSQL &= " [GLAccountID] = " & .GLAccountID & " "
                sSQL &= " AND " & vbNewLine
                sSQL &= " [GLPeriodID] = " & .GLPeriodID & " "
                sSQL &= " AND " & vbNewLine
                sSQL &= " [CurrencyID] = " & .CurrencyID & " "
            End With

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        GetSQL_Update_GL_MonthlyMovement = sSQL
    End Function

    Public Shared Function GetSQL_Update_GL_Budget(typFMS_GL_MonthlyMovement As cls_FMS_GL_MonthlyMovement, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typFMS_GL_MonthlyMovement

                sSQL = " UPDATE [FMS_GL_MonthlyMovement] "
                sSQL &= " SET "
                ' Unlike the movement update, the budget fields are overwritten: a stored
                ' BudgetAmount of 500 with an incoming 450 becomes 450. The movement amounts are
                ' left unchanged.
                sSQL &= " [BudgetAmount] = " & .BudgetAmount & ", "
                sSQL &= " [Revised] = " & .Revised & ", "
                sSQL &= " [RevisedAmount] = " & .RevisedAmount & " "
                sSQL &= " WHERE " & vbNewLine
                sSQL &= " [GLLocationID] = " & .GLLocationID & " "
                sSQL &= " AND " & vbNewLine
                sSQL &= " [GLAccountID] = " & .GLAccountID & " "
                sSQL &= " AND " & vbNewLine
                sSQL &= " [GLPeriodID] = " & .GLPeriodID & " "
                sSQL &= " AND " & vbNewLine
                sSQL &= " [CurrencyID] = " & .CurrencyID & " "
            End With

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        GetSQL_Update_GL_Budget = sSQL
    End Function

    Public Shared Function GetSQL_Save_MonthlyMovement(typMonthlyMovement As cls_FMS_GL_MonthlyMovement, typConnection As clsConnectionVars, Optional bBudget As Boolean = False) As String
        Dim sSQL As String = ""

        Try
            With typMonthlyMovement
                ' The existence test and the UPDATE that follows take the same four key values
                ' from the same object, so the IF branch updates exactly the rows it tested for.
                sSQL &= " IF EXISTS( " & GetSQL_GetMonthlyMovementID(.GLLocationID, .GLAccountID, .GLPeriodID, .CurrencyID, typConnection) & " ) " & vbNewLine
                sSQL &= "   BEGIN " & vbNewLine

                ' bBudget only chooses which UPDATE runs when the row exists. The INSERT branch is
                ' the same either way and writes every column, so a first save with bBudget also
                ' seeds the movement amounts from the object.
                If bBudget = True Then
                    sSQL &= GetSQL_Update_GL_Budget(typMonthlyMovement, typConnection) & vbNewLine
                Else
                    sSQL &= GetSQL_Update_GL_MonthlyMovement(typMonthlyMovement, typConnection) & vbNewLine
                End If


                sSQL &= "   END " & vbNewLine
                sSQL &= " ELSE " & vbNewLine
                sSQL &= "   BEGIN " & vbNewLine
                ' For example, with no row for the key and MTDMovementAmount 25, the ELSE branch
                ' inserts a row holding 25. A later movement save of 10 for the same key runs the
                ' UPDATE and leaves 35.
                sSQL &= GetSQL_Insert_GL_MonthlyMovement(typMonthlyMovement, typConnection) & vbNewLine
                sSQL &= "   END " & vbNewLine
            End With

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        GetSQL_Save_MonthlyMovement = sSQL
    End Function

    ''' <summary>
    ''' When the AccountingFMS module is reported as installed, the local-currency variant is
    ''' returned instead and none of the text below is built.
    ''' </summary>
    Public Shared Function GetSQL_CurrentBalance(lGLAccountID As Long, typGLPeriod As cls_FMS_GL_Calendar, lGLLocationID As Long, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.AccountingFMS, typConnection, False) Then
                Return GetSQL_LocalCurrentBalance(lGLAccountID, typGLPeriod, lGLLocationID, typConnection)
            End If

            ' The balance is an opening amount plus the year's movement to date. The opening part
            ' comes from dbo.GetOpeningBalance only when the account type's NumField1 is 1, and is
            ' 0 otherwise.
            sSQL += "SELECT CASE WHEN P_Acctype.NumField1 = 1 THEN " & vbNewLine
            sSQL += "       (SELECT dbo.GetOpeningBalance(" & typGLPeriod.YearID & ", FMS_GL_Account.ID, 0))" & vbNewLine
            sSQL += "ELSE 0 END " & vbNewLine
            sSQL += " + " & vbNewLine
            ' Sums MTDMovementAmount for this account and location over periods of the same YearID
            ' whose calendar ID is at most the given period's ID, and ISNULL turns an empty sum
            ' into 0. This relies on calendar IDs rising in period order within a year. For
            ' example, periods 13, 14 and 15 with movements 100, -30 and 50 and a typGLPeriod.ID
            ' of 14 give 70 plus any opening amount.
            sSQL += "ISNULL((SELECT " & vbNewLine
            sSQL += vbTab & vbTab & vbTab & "SUM([MTDMovementAmount]) as  [MTDMovementAmount] " & vbNewLine
            sSQL += "            FROM [FMS_GL_MonthlyMovement] " & vbNewLine
            sSQL += "            INNER JOIN [FMS_GL_Calendar] ON [FMS_GL_Calendar].[ID] = [FMS_GL_MonthlyMovement].[GLPeriodID]" & vbNewLine
            sSQL += "            WHERE [GLAccountID] = FMS_GL_Account.ID" & vbNewLine
            sSQL += "            AND [GLLocationID] = " & lGLLocationID & vbNewLine
            sSQL += vbTab & vbTab & vbTab & " AND FMS_GL_Calendar.YearID = " & typGLPeriod.YearID & vbNewLine
            sSQL += "            AND [FMS_GL_Calendar].ID <= " & typGLPeriod.ID & ")" & vbNewLine
            sSQL += vbTab & ", 0) AS AccountBalance "
            ' The outer query returns one AccountBalance row for the given account ID, and the
            ' correlated subqueries refer back to its FMS_GL_Account.ID. The LEFT JOIN on Param
            ' keeps the account when it has no matching type row, and then the CASE gives 0.
            sSQL += " FROM FMS_GL_Account "
            sSQL += " INNER JOIN FMS_Account ON FMS_Account.ID = FMS_GL_Account.AccountID "
            sSQL += " LEFT JOIN Param AS P_AccType ON P_AccType.ID = FMS_Account.AccountTypeID "
            sSQL += " WHERE FMS_GL_Account.ID = " & lGLAccountID
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Same shape as GetSQL_CurrentBalance, except that each movement is converted with an exchange
    ''' rate as of a cut-off date before summing. The opening amount comes from
    ''' dbo.GetLocalOpeningBalance, which receives that same date.
    ''' </summary>
    Public Shared Function GetSQL_LocalCurrentBalance(lGLAccountID As Long, typGLPeriod As cls_FMS_GL_Calendar, lGLLocationID As Long, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try

            Dim dtTemp As Date
            ' The cut-off date is the period's end date, capped at today, so a current or future
            ' period uses the rates in effect now.
            If typGLPeriod.PeriodEndDate > Today Then
                dtTemp = Today
            Else
                dtTemp = typGLPeriod.PeriodEndDate
            End If

            sSQL += " SELECT CASE WHEN P_Acctype.NumField1 = 1 THEN " & vbNewLine
            sSQL += "       (SELECT dbo.GetLocalOpeningBalance(" & typGLPeriod.YearID & ", FMS_GL_Account.ID, 0, " & typConnection.dbcConnector.Date2SQL(dtTemp) & "))" & vbNewLine
            sSQL += "ELSE 0 END " & vbNewLine
            sSQL += " + " & vbNewLine
            sSQL += "ISNULL((SELECT " & vbNewLine
            ' Each movement is divided by its currency's rate and rounded to 2 places before
            ' summing, and a currency with no rate divides by 1. For example, 150 at a rate of 1.5
            ' becomes 100.00, so rounding happens row by row, not on the total.
            sSQL += vbTab & vbTab & vbTab & "SUM(ROUND([MTDMovementAmount] / ISNULL(ExchangeRates.ExchangeRate, 1),2)) as  [MTDMovementAmount] " & vbNewLine
            sSQL += "            FROM [FMS_GL_MonthlyMovement] " & vbNewLine
            ' Although the calendar join is a LEFT JOIN, the YearID test in the WHERE still drops
            ' movements that have no calendar row.
            sSQL += "            LEFT JOIN [FMS_GL_Calendar] ON [FMS_GL_Calendar].[ID] = [FMS_GL_MonthlyMovement].[GLPeriodID]" & vbNewLine
            ' For each currency, the rate subquery keeps the active row whose ID equals the newest
            ' row by EffectiveDateTime on or before the cut-off. If that newest row is not active,
            ' the currency gets no rate and falls back to 1.
            sSQL += "            LEFT JOIN (SELECT FMS_ExchangeRate.ExchangeRate, FMS_ExchangeRate.CurrencyID FROM FMS_ExchangeRate WHERE Active = 1 " & vbNewLine
            sSQL += "                 AND ID = (SELECT TOP 1 ID FROM FMS_ExchangeRate AS NestedRate WHERE NestedRate.CurrencyID = FMS_ExchangeRate.CurrencyID " & vbNewLine
            sSQL += "                 AND NestedRate.EffectiveDateTime <= " & typConnection.dbcConnector.Date2SQL(dtTemp) & " ORDER BY EffectiveDateTime DESC) " & vbNewLine
            sSQL += "            ) AS ExchangeRates ON ExchangeRates.CurrencyID = FMS_GL_MonthlyMovement.CurrencyID " & vbNewLine
            sSQL += "            WHERE [GLAccountID] = FMS_GL_Account.ID" & vbNewLine
            sSQL += "            AND [GLLocationID] = " & lGLLocationID & vbNewLine
            sSQL += "            AND FMS_GL_Calendar.YearID = " & typGLPeriod.YearID & vbNewLine
            sSQL += "            AND [FMS_GL_Calendar].ID <= " & typGLPeriod.ID & ")" & vbNewLine
            sSQL += vbTab & ", 0) AS AccountBalance" & vbNewLine
            sSQL += " FROM FMS_GL_Account "
            sSQL += " INNER JOIN FMS_Account ON FMS_Account.ID = FMS_GL_Account.AccountID "
            sSQL += " LEFT JOIN Param AS P_AccType ON P_AccType.ID = FMS_Account.AccountTypeID "
            sSQL += " WHERE FMS_GL_Account.ID = " & lGLAccountID

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

End Class
