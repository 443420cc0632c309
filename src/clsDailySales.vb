' Builds and runs SQL for the DailySales table, which holds one running-total row per sales date,
' and maps result rows into cls_DailySales objects. Saving sends an IF EXISTS ... UPDATE ... ELSE
' INSERT batch keyed on the date part of SalesDate, so repeated saves for one day add their
' amounts to the existing row instead of replacing it. Retrieval reads the day's row, finds a GL
' period when needed, then runs summed queries for month-to-date and year-to-date figures, and
' each result goes through Populate_DailySales. When an exception occurs, each SQL builder reports
' it through the connection's handler and returns an "EXEC LogCriticalError" statement instead of
' its normal SQL.
Imports CentralHandlerLibrary
Imports DBConnector

Public Class clsDailySales

#Region "DBStructure Public Functions"

    ''' <summary>
    ''' Maps row lRow of the first table into a new cls_DailySales. When DatasetIsEmpty reports True
    ''' or Error, no fields are read, so the caller gets an object with default values rather than
    ''' Nothing. lRow is converted to Integer to index the row.
    ''' </summary>
    Friend Shared Function Populate_DailySales(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_DailySales
        Dim typDailySales As New cls_DailySales

        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.Error

                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False

                    With dtsDataset.Tables(0).Rows(CInt(lRow))

                        typDailySales.ID = CLng(.Item("ID"))
                        ' SalesDate is the only column checked for DBNull. The summarised query
                        ' returns NULL AS SalesDate, so this guard is what lets those rows map.
                        ' Every other column is converted directly, so a NULL there would throw
                        ' and be caught below.
                        If Not IsDBNull(.Item("SalesDate")) Then typDailySales.SalesDate = CDate(.Item("SalesDate"))
                        typDailySales.CashAmount = CDbl(.Item("CashAmount"))
                        typDailySales.CreditAmount = CDbl(.Item("CreditAmount"))
                        typDailySales.ChequeAmount = CDbl(.Item("ChequeAmount"))
                        typDailySales.EftposAmount = CDbl(.Item("EftposAmount"))
                        typDailySales.AccountInvoices = CDbl(.Item("AccountInvoices"))
                        typDailySales.AccountPayments = CDbl(.Item("AccountPayments"))
                        typDailySales.TotalInvoices = CDbl(.Item("TotalInvoices"))
                        typDailySales.TotalGST = CDbl(.Item("TotalGST"))
                        typDailySales.TotalExcise = CDbl(.Item("TotalExcise"))
                        typDailySales.GLPeriodID = CLng(.Item("GLPeriodID"))

                    End With

            End Select

        Catch ex As Exception
            ' After an exception the partly filled object is still returned.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typDailySales
    End Function

    ''' <summary>
    ''' Runs the upsert as one transaction and returns the result of ExecTransaction. It returns
    ''' False if building or running the batch throws.
    ''' </summary>
    Public Shared Function SaveDailySales(ByVal typDailySales As cls_DailySales, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""

            ' The existence test uses only the date part, as the UPDATE's WHERE clause and the
            ' INSERT's date value do. A time of day on SalesDate therefore never creates a second
            ' row for the same day.
            strSQL = "IF EXISTS(SELECT ID FROM DailySales WHERE SalesDate = " & typConnection.dbcConnector.Date2SQL(typDailySales.SalesDate.Date)
            strSQL &= ")" & vbCrLf

            strSQL &= GetSQL_Update_DailySales(typDailySales, typConnection) & vbCrLf
            ' The batch takes the T-SQL form IF EXISTS(...) UPDATE ... ELSE INSERT ..., so exactly
            ' one of the two statements runs.
            strSQL &= " ELSE "
            strSQL &= GetSQL_Insert_DailySales(typDailySales, typConnection) & vbCrLf

            Return typConnection.dbcConnector.ExecTransaction(strSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the same upsert as SaveDailySales but returns it without running it, so a caller can
    ''' put it inside a larger batch. On error the returned text is the LogCriticalError call, which
    ''' the caller would then run in its place.
    ''' </summary>
    Public Shared Function GetSQL_SaveDailySales(ByVal typDailySales As cls_DailySales, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try

            strSQL = "IF EXISTS(SELECT ID FROM DailySales WHERE SalesDate = " & typConnection.dbcConnector.Date2SQL(typDailySales.SalesDate.Date)
            strSQL &= ")" & vbCrLf

            strSQL &= GetSQL_Update_DailySales(typDailySales, typConnection) & vbCrLf
            strSQL &= " ELSE "
            strSQL &= GetSQL_Insert_DailySales(typDailySales, typConnection) & vbCrLf

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function


    ''' <summary>
    ''' Writes every amount and GLPeriodID but not ID, which is left to the database. Amounts are
    ''' joined using the default Double-to-String conversion.
    ''' </summary>
    Friend Shared Function GetSQL_Insert_DailySales(ByVal typDailySales As cls_DailySales, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typDailySales

                strSQL = " INSERT INTO [DailySales] "
                strSQL &= " ( "
                strSQL &= "  [SalesDate] "
                strSQL &= ", [CashAmount] "
                strSQL &= ", [CreditAmount] "
                strSQL &= ", [ChequeAmount] "
                strSQL &= ", [EftposAmount] "
                strSQL &= ", [AccountInvoices] "
                strSQL &= ", [AccountPayments] "
                strSQL &= ", [TotalInvoices] "
                strSQL &= ", [TotalGST] "
                strSQL &= ", [TotalExcise] "
                strSQL &= ", [GLPeriodID] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                strSQL &= "  " & typConnection.dbcConnector.Date2SQL(.SalesDate.Date)

                strSQL &= ", " & .CashAmount
                strSQL &= ", " & .CreditAmount
                strSQL &= ", " & .ChequeAmount
                strSQL &= ", " & .EftposAmount
                strSQL &= ", " & .AccountInvoices
                strSQL &= ", " & .AccountPayments
                strSQL &= ", " & .TotalInvoices
                strSQL &= ", " & .TotalGST
                strSQL &= ", " & .TotalExcise
                strSQL &= ", " & .GLPeriodID

                strSQL &= " ) "

            End With
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

#Region "Update"

    ''' <summary>
    ''' Adds each incoming amount to the stored value instead of overwriting it. For example, a
    ''' stored CashAmount of 100 and an incoming 25 give 125. Callers must therefore pass the
    ''' increment; passing the full day total again would count it twice. GLPeriodID and SalesDate
    ''' are left unchanged.
    ''' </summary>
    Friend Shared Function GetSQL_Update_DailySales(ByVal typDailySales As cls_DailySales, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typDailySales

                strSQL = " UPDATE [DailySales] "
                strSQL &= " SET "
                strSQL &= "  [CashAmount] = [CashAmount] + " & .CashAmount
                strSQL &= ", [CreditAmount] = [CreditAmount] + " & .CreditAmount
                strSQL &= ", [ChequeAmount] = [ChequeAmount] + " & .ChequeAmount
                strSQL &= ", [EftposAmount] = [EftposAmount] + " & .EftposAmount
                strSQL &= ", [AccountInvoices] = [AccountInvoices] + " & .AccountInvoices
                strSQL &= ", [AccountPayments] = [AccountPayments] + " & .AccountPayments
                strSQL &= ", [TotalInvoices] = [TotalInvoices] + " & .TotalInvoices
                strSQL &= ", [TotalGST] = [TotalGST] + " & .TotalGST
                strSQL &= ", [TotalExcise] = [TotalExcise] + " & .TotalExcise

                strSQL &= " WHERE "
                strSQL &= "   [SalesDate] = " & typConnection.dbcConnector.Date2SQL(typDailySales.SalesDate.Date)

            End With
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

#End Region

#Region "Delete"

    ''' <summary>
    ''' Deletes by ID alone, whereas saving matches rows by SalesDate.
    ''' </summary>
    Friend Shared Function GetSQL_Delete_DailySales(ByVal typDailySales As cls_DailySales, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            strSQL = " DELETE [DailySales] "

            strSQL &= " WHERE "
            strSQL &= " [ID] = " & typDailySales.ID

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

#End Region

#Region "Retrieve"

    ''' <summary>
    ''' Returns the columns that Populate_DailySales reads by name. sCondition is appended as given
    ''' right after FROM, so it must start with a space and WHERE, or be empty to select all rows.
    ''' </summary>
    Friend Shared Function GetSQL_DailySales(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""

        Try
            strSQL = " SELECT "
            strSQL &= "  [ID] "
            strSQL &= ", [SalesDate] "
            strSQL &= ", [CashAmount] "
            strSQL &= ", [CreditAmount] "
            strSQL &= ", [ChequeAmount] "
            strSQL &= ", [EftposAmount] "
            strSQL &= ", [AccountInvoices] "
            strSQL &= ", [AccountPayments] "
            strSQL &= ", [TotalInvoices] "
            strSQL &= ", [TotalGST] "
            strSQL &= ", [TotalExcise] "
            strSQL &= ", [GLPeriodID] "

            strSQL &= " FROM [DailySales] "

            strSQL &= sCondition
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ' Gets summarised sales from DailySales to display MTD & YTD amounts
    Friend Shared Function GetSQL_SummarisedDailySales(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        ' Always returns one row. The inner SUM query has no GROUP BY, so it yields a single row
        ' even when sCondition matches nothing, and its sums are then NULL. The outer CASE turns
        ' those NULLs into 0 so the CDbl conversions in Populate_DailySales succeed. ID and
        ' GLPeriodID are fixed at 0 and SalesDate at NULL, so the row carries only totals.
        Dim strSQL As String = ""

        Try
            strSQL = " SELECT "
            strSQL &= "  0 AS [ID] "
            strSQL &= ", NULL AS [SalesDate] "
            strSQL &= ", CASE WHEN Sales.CashAmount IS NULL THEN 0 ELSE Sales.CashAmount END AS CashAmount "
            strSQL &= ", CASE WHEN Sales.CreditAmount IS NULL THEN 0 ELSE Sales.CreditAmount END AS CreditAmount "
            strSQL &= ", CASE WHEN Sales.ChequeAmount IS NULL THEN 0 ELSE Sales.ChequeAmount END AS ChequeAmount "
            strSQL &= ", CASE WHEN Sales.EftposAmount IS NULL THEN 0 ELSE Sales.EftposAmount END AS EftposAmount "
            strSQL &= ", CASE WHEN Sales.AccountInvoices IS NULL THEN 0 ELSE Sales.AccountInvoices END AS AccountInvoices "
            strSQL &= ", CASE WHEN Sales.AccountPayments IS NULL THEN 0 ELSE Sales.AccountPayments END AS AccountPayments "
            strSQL &= ", CASE WHEN Sales.TotalInvoices IS NULL THEN 0 ELSE Sales.TotalInvoices END AS TotalInvoices "
            strSQL &= ", CASE WHEN Sales.TotalGST IS NULL THEN 0 ELSE Sales.TotalGST END AS TotalGST "
            strSQL &= ", CASE WHEN Sales.TotalExcise IS NULL THEN 0 ELSE Sales.TotalExcise END AS TotalExcise "
            strSQL &= ", 0 AS [GLPeriodID] "
            strSQL &= "FROM ( "
            strSQL &= " SELECT "
            strSQL &= "     SUM([CashAmount]) AS CashAmount "
            strSQL &= "   , SUM([CreditAmount]) AS CreditAmount"
            strSQL &= "   , SUM([ChequeAmount]) AS ChequeAmount"
            strSQL &= "   , SUM([EftposAmount]) AS EftposAmount"
            strSQL &= "   , SUM([AccountInvoices]) AS AccountInvoices"
            strSQL &= "   , SUM([AccountPayments]) AS AccountPayments"
            strSQL &= "   , SUM([TotalInvoices]) AS TotalInvoices"
            strSQL &= "   , SUM([TotalGST]) AS TotalGST"
            strSQL &= "   , SUM([TotalExcise]) AS TotalExcise"
            strSQL &= "   FROM [DailySales] "

            ' The condition goes inside the derived table, so it filters the rows being summed.
            strSQL &= sCondition

            strSQL &= " ) AS Sales "
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Returns the day's figures and, when asked, also fills _MonthToDate and _YearToDate with
    ''' running totals up to and including that date.
    ''' </summary>
    Public Shared Function GetDailySales(ByVal dteSalesDate As Date, ByVal bPopulateMTD As Boolean, ByVal bPopulateYTD As Boolean, ByVal typConnection As clsConnectionVars) As cls_DailySales
        Dim typDailySales As New cls_DailySales

        Try
            Dim strSQL As String = ""
            Dim dtsDataset As DataSet
            Dim strCondition As String = ""
            Dim typGLPeriod As New cls_FMS_GL_Calendar

            strSQL = GetSQL_DailySales(typConnection, " WHERE DailySales.SalesDate = " & typConnection.dbcConnector.Date2SQL(dteSalesDate.Date))

            dtsDataset = typConnection.dbcConnector.GetDataSet(strSQL)

            typDailySales = clsDailySales.Populate_DailySales(dtsDataset, typConnection)
            ' SalesDate is set from the argument because Populate_DailySales leaves it at its
            ' default when no row exists for the day. The MTD and YTD conditions below depend on
            ' it.
            typDailySales.SalesDate = dteSalesDate.Date

            ' A GLPeriodID of 0 means no period came from the day's row, so the period is looked
            ' up from the date. When the row has a period, that stored ID is used and typGLPeriod
            ' stays unfilled.
            If (bPopulateMTD Or bPopulateYTD) And typDailySales.GLPeriodID = 0 Then
                'Get GL period from date
                If clsGL_CalendarFunction.GetGLPeriodID(dteSalesDate, typGLPeriod, False, typConnection, eGLPeriodStatusField.PeriodStatus) = False Then
                    'Date outside last/next year's periods, return day figures only
                    typDailySales._MonthToDate = New cls_DailySales
                    typDailySales._YearToDate = New cls_DailySales
                    ' Exit Try jumps past the summary queries to the Return, so the caller gets
                    ' the day's figures with blank MTD and YTD objects.
                    Exit Try
                Else
                    ' The looked-up ID is kept on the result and is used by both summary
                    ' conditions.
                    typDailySales.GLPeriodID = typGLPeriod.ID
                End If
            End If

            If bPopulateMTD Then

                ' Month-to-date sums every row in the same GL period dated on or before the sales
                ' date. For example, in a period running from the 1st, a date of the 10th sums the
                ' rows for the 1st through the 10th.
                strCondition = " WHERE GLPeriodID = " & typDailySales.GLPeriodID
                strCondition &= " AND SalesDate <= " & typConnection.dbcConnector.Date2SQL(typDailySales.SalesDate)
                strSQL = GetSQL_SummarisedDailySales(typConnection, strCondition)
                dtsDataset = typConnection.dbcConnector.GetDataSet(strSQL)
                typDailySales._MonthToDate = clsDailySales.Populate_DailySales(dtsDataset, typConnection)

            End If

            If bPopulateYTD Then

                ' typGLPeriod only has an ID when it was looked up above. Otherwise it is loaded
                ' from the stored GLPeriodID to get its YearID.
                If typGLPeriod.ID = 0 Then typGLPeriod = clsGL_Calendar.GetFMS_GL_Calendar(typDailySales.GLPeriodID, typConnection)

                ' Year-to-date sums rows from every GL period that shares the period's YearID,
                ' again only up to the sales date.
                strCondition = " WHERE GLPeriodID IN (SELECT ID FROM FMS_GL_Calendar WHERE YearID = "
                strCondition &= typGLPeriod.YearID & ") AND SalesDate <= " & typConnection.dbcConnector.Date2SQL(typDailySales.SalesDate)
                strSQL = GetSQL_SummarisedDailySales(typConnection, strCondition)
                dtsDataset = typConnection.dbcConnector.GetDataSet(strSQL)
                typDailySales._YearToDate = clsDailySales.Populate_DailySales(dtsDataset, typConnection)

            End If

        Catch ex As Exception
            ' After an exception, whatever was filled so far is returned.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typDailySales
    End Function

#End Region

#End Region

End Class
