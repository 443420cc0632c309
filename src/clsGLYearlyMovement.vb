' Generates T-SQL batches that keep per-year GL balances in FMS_GL_YearlyMovement, keyed by
' location, account, currency and year. GetSQL_Save_YearlyMovement is the entry point that
' combines the other builders. It adds movement amounts to an existing row, or inserts a new row
' whose opening balance is carried from the nearest earlier year. For balance accounts it also
' adds the same movement to the opening balances of all later years. The generated SQL is only
' returned, and its parts must run as one batch because the insert branch relies on @@IDENTITY. On
' an exception each builder returns a LogCriticalError call and reports through Err_Handler.
Option Strict On

Imports DBConnector.DBCConstants
''' <summary>
''' GL Yearly Movement class
''' </summary>
''' <remarks></remarks>
Public Class clsGLYearlyMovement

    ''' <summary>
    ''' Adds this movement to the opening balance of the same location, account and currency in
    ''' every year that starts after the given year.
    ''' </summary>
    Public Shared Function GetSQL_UpdateFutureYearOpeningBalance(typYearlyMovement As cls_FMS_GL_YearlyMovement, typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            With typYearlyMovement
                sSQL &= " UPDATE  "
                sSQL &= "		[FMS_GL_YearlyMovement] "
                sSQL &= " SET "
                ' + binds tighter than &, so the two amounts are summed before concatenation; YTD
                ' 100 and EOY 25 give "[OpeningBalance] = [OpeningBalance] + 125".
                sSQL &= "		[OpeningBalance] = [OpeningBalance] + " & .YTDMovementAmount + .EOYMovementAmount

                sSQL &= " WHERE "
                sSQL &= "   GLLocationID = " & .GLLocationID
                sSQL &= " AND "
                sSQL &= "   GLAccountID = " & .GLAccountID
                sSQL &= " AND "
                sSQL &= "   CurrencyID = " & .CurrencyID
                sSQL &= " AND "
                sSQL &= " GLYearID "
                sSQL &= " IN  "
                sSQL &= " ( "
                sSQL &= " 	SELECT  "
                sSQL &= " 		[ID] "
                sSQL &= " 	FROM  "
                sSQL &= " 		[FMS_GL_Year] "
                sSQL &= " 	WHERE "
                sSQL &= " 		[StartDate] "
                sSQL &= " 		> "
                ' Later years are found by StartDate, not by ID order; an unknown GLYearID makes
                ' the subquery NULL, and the comparison then matches no rows.
                sSQL &= " 		(SELECT [StartDate] FROM [FMS_GL_Year] WHERE ID = " & .GLYearID & ")  "
                sSQL &= " ) "


            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Insert Year Balances into table
    ''' </summary>
    ''' <param name="typFMS_GL_YearlyMovement"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Shared Function GetSQL_Insert_FMS_GL_YearlyMovement(typFMS_GL_YearlyMovement As cls_FMS_GL_YearlyMovement, typConnection As clsConnectionVars) As String

        ' Writes the caller's OpeningBalance, but GetSQL_Save_YearlyMovement overwrites it
        ' immediately after the insert.
        Dim sSQL As String = ""
        Try
            With typFMS_GL_YearlyMovement
                sSQL = " INSERT INTO [FMS_GL_YearlyMovement] "
                sSQL &= " ( "
                sSQL &= "  [GLLocationID] "
                sSQL &= ", [GLAccountID] "
                sSQL &= ", [CurrencyID] "
                sSQL &= ", [YTDMovementAmount] "
                sSQL &= ", [EOYMovementAmount] "
                sSQL &= ", [OpeningBalance] "
                sSQL &= ", [GLYearID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .GLLocationID
                sSQL &= ", " & .GLAccountID
                sSQL &= ", " & .CurrencyID
                sSQL &= ", " & .YTDMovementAmount
                sSQL &= ", " & .EOYMovementAmount
                sSQL &= ", " & .OpeningBalance
                sSQL &= ", " & .GLYearID
                sSQL &= " ) "
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function
    ''' <summary>
    ''' Year balance update
    ''' </summary>
    ''' <param name="typFMS_GL_YearlyMovement"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Shared Function GetSQL_Update_FMS_GL_YearlyMovement(typFMS_GL_YearlyMovement As cls_FMS_GL_YearlyMovement, typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            With typFMS_GL_YearlyMovement
                sSQL = " UPDATE [FMS_GL_YearlyMovement] "
                sSQL &= " SET "
                ' Increments rather than replaces: a stored YTD of 200 and a movement of 50 give
                ' 250, so running the same statement twice counts the movement twice.
                sSQL &= "   [YTDMovementAmount] = [YTDMovementAmount] + " & .YTDMovementAmount
                sSQL &= " , [EOYMovementAmount] = [EOYMovementAmount] + " & .EOYMovementAmount
                sSQL &= " WHERE "
                sSQL &= " [GLLocationID] = " & .GLLocationID & " "
                sSQL &= " AND " & vbNewLine
                sSQL &= " [GLAccountID] = " & .GLAccountID & " " & vbNewLine
                sSQL &= " AND " & vbNewLine
                ' All four key columns are matched, the same key used by
                ' GetSQL_GetYearlyMovementID, so the update hits exactly the row the IF EXISTS
                ' probe found.
                sSQL &= " [GLYearID] = " & .GLYearID & " "
                sSQL &= " AND " & vbNewLine
                sSQL &= "[CurrencyID] = " & .CurrencyID & " "
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)


        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Used only as the IF EXISTS probe in GetSQL_Save_YearlyMovement; it returns the IDs matching
    ''' the four-column key.
    ''' </summary>
    Private Shared Function GetSQL_GetYearlyMovementID(lGLLocationID As Long, lGLAccountID As Long, lGLYearID As Long, lCurrencyID As Long, typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try

            sSQL &= " SELECT [ID] FROM [FMS_GL_YearlyMovement] "
            sSQL &= " WHERE "
            sSQL &= " [GLLocationID] = " & lGLLocationID & vbNewLine
            sSQL &= " AND " & vbNewLine
            sSQL &= " [GLAccountID] = " & lGLAccountID & " " & vbNewLine
            sSQL &= " AND " & vbNewLine
            sSQL &= " [GLYearID] = " & lGLYearID
            sSQL &= " AND " & vbNewLine
            sSQL &= " [CurrencyID] = " & lCurrencyID


        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)


        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Yields the closing balance (YTD + opening + EOY) of the latest year before the given one, or
    ''' 0 when no earlier row exists.
    ''' </summary>
    Public Shared Function GetSQL_MostRecentOpeningBalance(typYearlyMovement As cls_FMS_GL_YearlyMovement, typConnection As clsConnectionVars) As String

        Dim sSQL = ""
        Try

            With typYearlyMovement
                sSQL &= " SELECT " & vbNewLine
                ' SUM over the single inner row just returns its value, while over no rows it is
                ' NULL, which the CASE turns into 0, so the subquery always yields one number.
                sSQL &= "   CASE WHEN SUM([NewOpeningBalance]) IS NULL THEN 0 ELSE SUM([NewOpeningBalance]) END AS [NewOpeningBalance] " & vbNewLine
                sSQL &= " FROM " & vbNewLine
                sSQL &= " ( " & vbNewLine
                sSQL &= " SELECT " & vbNewLine
                ' With ORDER BY StartDate DESC, TOP 1 picks the nearest earlier year; if that row
                ' holds YTD 100, opening 350 and EOY 50, the result is 500.
                sSQL &= " 	TOP 1 " & vbNewLine
                sSQL &= " 	(GLYM.YTDMovementAmount + GLYM.OpeningBalance + GLYM.EOYMovementAmount) " &
                        "  AS [NewOpeningBalance] " & vbNewLine
                sSQL &= " FROM " & vbNewLine
                sSQL &= " 	[FMS_GL_YearlyMovement] AS [GLYM] " & vbNewLine
                sSQL &= " 	INNER JOIN " & vbNewLine
                sSQL &= " 	[FMS_GL_Year] AS [GLY] " & vbNewLine
                sSQL &= " 	ON GLYM.GLYearID = GLY.ID " & vbNewLine
                sSQL &= " WHERE " & vbNewLine
                sSQL &= " 	GLLocationID = " & .GLLocationID & " " & vbNewLine
                sSQL &= " AND " & vbNewLine
                sSQL &= " 	GLAccountID = " & .GLAccountID & " " & vbNewLine
                sSQL &= " AND " & vbNewLine
                sSQL &= "   CurrencyID = " & .CurrencyID & " " & vbNewLine
                sSQL &= " AND " & vbNewLine
                sSQL &= "   GLY.StartDate " & vbNewLine
                sSQL &= "   < " & vbNewLine
                sSQL &= "   (SELECT [StartDate] FROM [FMS_GL_Year] WHERE [ID] = " & .GLYearID & ") " & vbNewLine
                sSQL &= " GROUP BY GLYM.YTDMovementAmount , GLYM.OpeningBalance, GLYM.EOYMovementAmount, StartDate " & vbNewLine
                sSQL &= " ORDER BY [StartDate] DESC " & vbNewLine
                sSQL &= " ) AS [TempTable] " & vbNewLine
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    Public Shared Function GetSQL_Save_YearlyMovement(typYearlyMovement As cls_FMS_GL_YearlyMovement, typConnection As clsConnectionVars) As String

        Dim sSQL = ""
        Try
            With typYearlyMovement
                ' The probe runs inside the batch, so the update-or-insert choice is made by the
                ' database at execution time, not while the string is built.
                sSQL &= " IF EXISTS( " & GetSQL_GetYearlyMovementID(.GLLocationID, .GLAccountID, .GLYearID, .CurrencyID, typConnection) & " ) " & vbNewLine
                sSQL &= "   BEGIN " & vbNewLine
                ' An existing row only gets the amounts added; its opening balance is left as it
                ' is.
                sSQL &= GetSQL_Update_FMS_GL_YearlyMovement(typYearlyMovement, typConnection) & vbNewLine
                sSQL &= "   END " & vbNewLine
                sSQL &= " ELSE " & vbNewLine
                sSQL &= "   BEGIN " & vbNewLine
                sSQL &= GetSQL_Insert_FMS_GL_YearlyMovement(typYearlyMovement, typConnection) & vbNewLine
                sSQL &= " UPDATE " & vbNewLine
                sSQL &= "   [FMS_GL_YearlyMovement] " & vbNewLine
                sSQL &= " SET " & vbNewLine
                sSQL &= "   [OpeningBalance] = " & vbNewLine
                sSQL &= "   ( " & vbNewLine
                ' The whole SELECT is wrapped in parentheses as a scalar subquery, which works
                ' because it always returns exactly one row.
                sSQL &= "       " & GetSQL_MostRecentOpeningBalance(typYearlyMovement, typConnection) & vbNewLine
                sSQL &= "   ) " & vbNewLine
                sSQL &= " WHERE " & vbNewLine
                ' @@IDENTITY holds the last identity value generated in the session, so this
                ' UPDATE must follow the INSERT with no other identity-generating insert in
                ' between.
                sSQL &= "   [ID] = @@IDENTITY " & vbNewLine
                sSQL &= "   END " & vbNewLine

            End With


            ' When the account is a balance account, also update the opening balance of the future years accordingly
            If clsAccount.IsBalanceAccount(typYearlyMovement.GLAccountID, typConnection) Then
                ' IsBalanceAccount is evaluated in .NET while the string is built, and the update
                ' is appended after the IF/ELSE, so it runs in both branches and carries the
                ' movement into later years either way.
                sSQL &= GetSQL_UpdateFutureYearOpeningBalance(typYearlyMovement, typConnection)
            End If
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

End Class
