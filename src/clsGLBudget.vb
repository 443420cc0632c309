' Loads, saves and builds SQL for general-ledger budget records keyed by year, location and
' account, together with their monthly movement rows. A read builds a SELECT with
' GetSQL_FMS_GL_Budget, maps the first row with Populate_FMS_GL_Budget, then attaches movements
' from GetMovements, one per calendar period row of the budget's year. A save wraps the update and
' insert builders in a single IF EXISTS batch, then saves each movement inside the same
' transaction, committing only when every step returns True. Failures go to the connection's
' handler instead of being rethrown, so callers receive a default object, a partly filled array,
' False, or a logging statement.
Imports CentralHandlerLibrary.Handler
Imports DBConnector.TrueFalseErrorType

Public Class clsGLBudget

    ''' <summary>
    ''' Maps row lRow (the first row by default) of the first table onto a new budget object. Only
    ''' LastUpdated is checked for DBNull, so a null in any other column raises an exception, which
    ''' is caught, and the object is returned as filled so far.
    ''' </summary>
    Public Shared Function Populate_FMS_GL_Budget(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_GL_Budget
        Dim typFMS_GL_Budget As New cls_FMS_GL_Budget
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(lRow)
                        typFMS_GL_Budget.ID = .Item("ID")
                        typFMS_GL_Budget.GLYearID = .Item("GLYearID")
                        typFMS_GL_Budget.GLLocationID = .Item("GLLocationID")
                        typFMS_GL_Budget.GLAccountID = .Item("GLAccountID")
                        typFMS_GL_Budget.UserID = .Item("UserID")
                        If Not IsDBNull(.Item("LastUpdated")) Then
                            typFMS_GL_Budget.LastUpdated = .Item("LastUpdated")
                        End If
                    End With
                ' An empty result is not treated as an error: the object keeps its defaults, and
                ' GetFMS_GL_Budget reads an ID of 0 as "no budget found".
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_GL_Budget
    End Function
    ''' <summary>
    ''' Returns a twelve-slot array in period start order. If the year has fewer than twelve
    ''' calendar rows the trailing slots stay Nothing; a thirteenth row raises an index error that
    ''' is caught, leaving the first twelve slots filled.
    ''' </summary>
    Public Shared Function GetMovements(ByVal typBudget As cls_FMS_GL_Budget, ByVal typConnection As clsConnectionVars) As cls_FMS_GL_MonthlyMovement()
        Dim typReturn() As cls_FMS_GL_MonthlyMovement = {}
        Try
            Dim sSQL_String As String = ""
            ' ReDim with an upper bound of 11 gives indices 0 to 11, twelve elements in all.
            ReDim typReturn(11)
            sSQL_String = " SELECT "
            sSQL_String += "  [FMS_GL_MonthlyMovement].[ID] "
            sSQL_String += ", [GLLocationID] "
            sSQL_String += ", [GLAccountID] "
            sSQL_String += ", [GLPeriodID] "
            sSQL_String += ", [MTDMovementAmount] "
            sSQL_String += ", [EOYMovementAmount] "
            sSQL_String += ", [BudgetAmount] "
            sSQL_String += ", [Revised] "
            sSQL_String += ", [RevisedAmount] "
            sSQL_String += ", [CurrencyID] "
            ' The calendar drives the query, and the LEFT JOIN keeps every period of the year even
            ' when this location and account have no movement, in which case the movement columns
            ' of that row are null.
            sSQL_String += " FROM [FMS_GL_Calendar] "
            sSQL_String += " LEFT JOIN [FMS_GL_MonthlyMovement]"
            ' The closing bracket of the table name ends the token, so the missing space before
            ' "on" still parses.
            sSQL_String += "on ("
            sSQL_String += " [FMS_GL_MonthlyMovement].[GLPeriodID] = [FMS_GL_Calendar].[ID]"
            ' Location and account are filtered in the ON clause rather than WHERE, so they limit
            ' which movements join without dropping calendar periods.
            sSQL_String += " AND [FMS_GL_MonthlyMovement].[GLLocationID]= " & typBudget.GLLocationID
            sSQL_String += " AND [FMS_GL_MonthlyMovement].[GLAccountID]= " & typBudget.GLAccountID
            sSQL_String += ") "
            ' The year filters the calendar itself; ordering by PeriodStartDate puts the earliest
            ' period at index 0.
            sSQL_String += " WHERE [FMS_GL_Calendar].[YearID] = " & typBudget.GLYearID
            sSQL_String += " ORDER BY [FMS_GL_Calendar].[PeriodStartDate]"

            With typConnection
                Dim dtsDataset As DataSet = .dbcConnector.GetDataSet(sSQL_String)
                Select Case .dbcConnector.DatasetIsEmpty(dtsDataset)
                    Case DBConnector.TrueFalseErrorType.False
                        ' The dataset goes through SetDefault and then MakeDefault before any row
                        ' is mapped into a movement object.
                        Mod_GlobalVariables.gcmlFunction.SetDefault(dtsDataset, "")
                        Mod_GlobalVariables.gcmlFunction.MakeDefault(dtsDataset, "")
                        For I As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
                            typReturn(I) = clsGLMonthlyMovement.Populate_FMS_GL_MonthlyMovement(dtsDataset, typConnection, I)
                        Next
                    Case DBConnector.TrueFalseErrorType.True
                        ' An empty result means the year has no calendar periods; this is reported
                        ' as critical and the twelve slots are returned as Nothing.
                        .chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, New Exception("No Months found for Year"), MsgBoxStyle.Critical)
                    Case DBConnector.TrueFalseErrorType.Error
                        .chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function
    ''' <summary>
    ''' Values are concatenated as plain numeric literals, and only LastUpdated goes through
    ''' Date2SQL. On an exception the result is an EXEC LogCriticalError statement naming this
    ''' method, which SaveFMS_GL_Budget then embeds in place of the insert.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_GL_Budget(ByVal typFMS_GL_Budget As cls_FMS_GL_Budget, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL_String As String = ""
        Try
            With typFMS_GL_Budget
                sSQL_String = " INSERT INTO [FMS_GL_Budget] "
                sSQL_String += " ( "
                sSQL_String += "  [GLYearID] "
                sSQL_String += ", [GLLocationID] "
                sSQL_String += ", [GLAccountID] "
                sSQL_String += ", [UserID] "
                sSQL_String += ", [LastUpdated] "
                sSQL_String += " ) "
                sSQL_String += " VALUES "
                sSQL_String += " ( "
                'ID, field(s) not set.
                sSQL_String += "  " & .GLYearID
                sSQL_String += ", " & .GLLocationID
                sSQL_String += ", " & .GLAccountID
                sSQL_String += ", " & .UserID
                sSQL_String += ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                sSQL_String += " ) "
            End With
        Catch ex As Exception
            sSQL_String = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL_String
    End Function
    ''' <summary>
    ''' The WHERE matches on location, account and year rather than ID, so it works for an object
    ''' whose ID is 0 and uses the same key as the IF EXISTS test in SaveFMS_GL_Budget. Because
    ''' those three columns are also in the SET list, they are written back with their current
    ''' values.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_GL_Budget(ByVal typFMS_GL_Budget As cls_FMS_GL_Budget, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL_String As String = ""
        Try
            With typFMS_GL_Budget
                sSQL_String = " UPDATE [FMS_GL_Budget] "
                sSQL_String += " SET "
                'ID, field(s) not set.
                sSQL_String += " [GLYearID] = " & .GLYearID & ", "
                sSQL_String += " [GLLocationID] = " & .GLLocationID & ", "
                sSQL_String += " [GLAccountID] = " & .GLAccountID & ", "
                sSQL_String += " [UserID] = " & .UserID & ", "
                sSQL_String += " [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated) & " "
                sSQL_String += " WHERE "
                sSQL_String += " GLLocationID = " & typFMS_GL_Budget.GLLocationID
                sSQL_String += " AND GLAccountID = " & typFMS_GL_Budget.GLAccountID
                sSQL_String += " AND GLYearID = " & typFMS_GL_Budget.GLYearID & " "
            End With
        Catch ex As Exception
            sSQL_String = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL_String
    End Function
    ''' <summary>
    ''' Only the ID identifies the row, so a budget object created by an empty lookup, with ID 0,
    ''' produces a statement targeting ID 0.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_GL_Budget(ByVal typFMS_GL_Budget As cls_FMS_GL_Budget, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL_String As String = ""
        Try
            sSQL_String = " DELETE [FMS_GL_Budget] "
            sSQL_String += " WHERE "
            sSQL_String += " [ID] = " & typFMS_GL_Budget.ID
        Catch ex As Exception
            sSQL_String = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL_String
    End Function
    ''' <summary>
    ''' sCondition is appended directly after the FROM clause, so it must begin with a space, as the
    ''' WHERE clauses built in this class do; an empty condition selects every budget row.
    ''' </summary>
    Public Shared Function GetSQL_FMS_GL_Budget(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL_String As String = ""
        Try
            sSQL_String = " SELECT "
            sSQL_String += "  [ID] "
            sSQL_String += ", [GLYearID] "
            sSQL_String += ", [GLLocationID] "
            sSQL_String += ", [GLAccountID] "
            sSQL_String += ", [UserID] "
            sSQL_String += ", [LastUpdated] "
            sSQL_String += " FROM [FMS_GL_Budget] "
            sSQL_String += sCondition
        Catch ex As Exception
            sSQL_String = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL_String
    End Function
    ''' <summary>
    ''' Example: year 5, location 2, account 7 gives "IF EXISTS(SELECT ID FROM FMS_GL_Budget WHERE
    ''' GLLocationID = 2 AND GLAccountID = 7 AND GLYearID = 5) BEGIN UPDATE ... END ELSE BEGIN
    ''' INSERT ... END", an upsert sent as one batch.
    ''' </summary>
    Public Shared Function SaveFMS_GL_Budget(ByVal typGLBudget As cls_FMS_GL_Budget, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blReturn As Boolean
        Try
            Dim sSQL_String As String = ""
            'Build the String
            sSQL_String = " IF EXISTS( "
            sSQL_String += " SELECT ID FROM FMS_GL_Budget WHERE "
            sSQL_String += " GLLocationID = " & typGLBudget.GLLocationID
            sSQL_String += " AND GLAccountID = " & typGLBudget.GLAccountID
            sSQL_String += " AND GLYearID = " & typGLBudget.GLYearID
            sSQL_String += " ) " & vbNewLine
            sSQL_String += "    BEGIN " & vbNewLine
            sSQL_String += "        " & clsGLBudget.GetSQL_Update_FMS_GL_Budget(typGLBudget, typConnection) & vbNewLine
            sSQL_String += "    END" & vbNewLine
            sSQL_String += " ELSE " & vbNewLine
            sSQL_String += "    BEGIN " & vbNewLine
            sSQL_String += "        " & clsGLBudget.GetSQL_Insert_FMS_GL_Budget(typGLBudget, typConnection) & vbNewLine
            sSQL_String += "    END " & vbNewLine
            ' The transaction is opened before the first statement, so the budget row and all its
            ' movements are committed or rolled back together.
            typConnection.dbcConnector.BeginTransaction()
            blReturn = typConnection.dbcConnector.ExecTransaction(sSQL_String)
            If blReturn Then
                ' _GLMovements must be an array: if it is Nothing, Length throws, and the Catch
                ' block rolls back.
                For I As Integer = 0 To typGLBudget._GLMovements.Length - 1
                    sSQL_String = clsGLMonthlyMovement.GetSQL_Save_MonthlyMovement(typGLBudget._GLMovements(I), typConnection, True)
                    blReturn = typConnection.dbcConnector.ExecTransaction(sSQL_String)
                    ' The loop stops at the first movement that fails, and the remaining movements
                    ' are not attempted.
                    If Not blReturn Then Exit For
                Next
            End If
            If blReturn Then
                blReturn = typConnection.dbcConnector.CommitTransaction()
            End If
            ' This rollback covers a failure of the budget statement, of any movement, or of the
            ' commit itself, and then reports the connector's stored error.
            If blReturn = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' On an exception the transaction is also rolled back before the handler is called.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blReturn
    End Function
    ''' <summary>
    ''' Delegates to the search-clause overload with an ID filter, so the matching row is loaded and
    ''' its movements are attached.
    ''' </summary>
    Public Shared Function GetFMS_GL_Budget(ByVal lFMS_GL_BudgetID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_GL_Budget
        Dim typReturn As New cls_FMS_GL_Budget
        Try
            typReturn = clsGLBudget.GetFMS_GL_Budget(" WHERE [ID] = " & lFMS_GL_BudgetID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function
    ''' <summary>
    ''' When no row matches, the ID stays 0 and the three requested keys are copied in. GetMovements
    ''' can then still query the year's calendar, and SaveFMS_GL_Budget would take its insert
    ''' branch. For example, year 5 with no budget yields an object with ID 0, GLYearID 5 and twelve
    ''' calendar-based movement slots.
    ''' </summary>
    Public Shared Function GetFMS_GL_Budget(ByVal lFMS_GLLocationID As Long, ByVal lFMS_GLAccountID As Long, ByVal lFMS_GLYearID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_GL_Budget
        Dim typReturn As New cls_FMS_GL_Budget
        Try
            Dim sSQL_String As String = ""
            ' The leading spaces matter because GetSQL_FMS_GL_Budget appends this text straight
            ' after the table name.
            sSQL_String = "  WHERE [GLYearID] = " & lFMS_GLYearID
            sSQL_String += " AND [GLLocationID] = " & lFMS_GLLocationID
            sSQL_String += " AND [GLAccountID] = " & lFMS_GLAccountID
            sSQL_String = clsGLBudget.GetSQL_FMS_GL_Budget(typConnection, sSQL_String)
            typReturn = clsGLBudget.Populate_FMS_GL_Budget(typConnection.dbcConnector.GetDataSet(sSQL_String), typConnection)
            If typReturn.ID = 0 Then
                typReturn.GLYearID = lFMS_GLYearID
                typReturn.GLAccountID = lFMS_GLAccountID
                typReturn.GLLocationID = lFMS_GLLocationID
            End If
            typReturn._GLMovements = GetMovements(typReturn, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Only the first matching row is mapped. When nothing matches, no keys are filled in, so
    ''' GetMovements queries with whatever default key values the new object holds.
    ''' </summary>
    Public Shared Function GetFMS_GL_Budget(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_GL_Budget
        Dim typReturn As New cls_FMS_GL_Budget
        Try
            Dim sSQL_String As String = ""
            sSQL_String = GetSQL_FMS_GL_Budget(typConnection, sSearchClause)
            typReturn = Populate_FMS_GL_Budget(typConnection.dbcConnector.GetDataSet(sSQL_String), typConnection)
            typReturn._GLMovements = GetMovements(typReturn, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function
End Class
