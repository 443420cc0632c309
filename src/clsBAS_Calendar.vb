' Reads and writes the periods of a financial year's BAS calendar, stored in FMS_BAS_Calendar with
' translated names in FMS_BAS_Calendar_ML. Callers load a year with GetFinancialYear, then save it
' with InsertCalendar or UpdateCalendar. Both open one transaction on the shared connector, write
' the year row, and pass the year to SavePeriods, which inserts or updates its periods in that
' same transaction before the caller commits or rolls back. The GetSQL_ functions only build
' statement text and leave execution to the caller. On an exception they return a LogCriticalError
' call in place of the statement. GetBASPeriod finds the period for a date, and GetDetails serves
' text-box lookups by ID, code or name.
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports DBConnector
Imports ManageParameters
Imports DBStructure.clsBAS_Year
Imports DBStructure.clsBAS_Year_ML

''' <summary>
''' Every member is Shared except GetDetails, which exists as an instance method only to satisfy
''' iGetDetails for AdvancedTextBox lookups.
''' </summary>
Public Class clsBAS_Calendar
    Implements iGetDetails

    ''' <summary>
    ''' Cached parameter ID used by GetBASPeriod's open-only filter. It is looked up on the first
    ''' open-only call that finds it zero, and every later call in the process reuses it.
    ''' </summary>
    Private Shared _lOpenStatusID As Long


    ''' <summary>
    ''' Returns the year row with its periods attached, ordered by start date. If either query
    ''' throws, the error is reported and the object is returned as far as it was filled.
    ''' </summary>
    Public Shared Function GetFinancialYear(lFinancialYearID As Long, typConnection As clsConnectionVars) As cls_FMS_BAS_Year
        Dim FinancialYear As New cls_FMS_BAS_Year

        Try
            ' The year row is read first so that BAS_Calendar is set on the object the year query
            ' returned; assigning periods before this line would be lost when FinancialYear is
            ' replaced.
            FinancialYear = clsBAS_Year.GetFMS_BAS_Year(" WHERE [ID] = " & lFinancialYearID, typConnection)
            FinancialYear.BAS_Calendar = GetFMS_BAS_CalendarByYearID(lFinancialYearID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return FinancialYear
    End Function

    ''' <summary>
    ''' Inserts a new year and all its periods as one unit. Every step runs only if the previous one
    ''' returned True, and the first False rolls back everything written so far and reports the
    ''' connector's last error.
    ''' </summary>
    Public Shared Function InsertCalendar(typBASYear As cls_FMS_BAS_Year, typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean
        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            ' The year insert runs alone so that Identity below holds the new year's ID before any
            ' period row is written.
            sSQL = clsBAS_Year.GetSQL_Insert_FMS_BAS_Year(typBASYear, typConnection) & vbNewLine
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bReturn Then
                ' The new ID must be stored on the object here, because SavePeriods copies
                ' typBASYear.ID into each period's YearID.
                typBASYear.ID = typConnection.dbcConnector.Identity
            End If

            If bReturn Then
                bReturn = SavePeriods(typBASYear, typConnection)
            End If

            If bReturn Then
                ' The commit result is kept, so a failed commit also goes down the
                ' rollback-and-report path below.
                bReturn = typConnection.dbcConnector.CommitTransaction
            End If

            If Not bReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            typConnection.dbcConnector.RollbackTransaction()
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Saves changes to an existing year and its periods in one transaction, using the same chain
    ''' of success checks as InsertCalendar.
    ''' </summary>
    Public Shared Function UpdateCalendar(typBASYear As cls_FMS_BAS_Year, typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False

        Try
            Dim sSQL As String = ""

            With typBASYear

                typConnection.dbcConnector.BeginTransaction()

                ' The Long ID is tested as a Boolean, so only a nonzero ID runs the updates. With
                ' ID 0, bReturn stays False and the transaction is rolled back and an error is
                ' reported.
                If typBASYear.ID Then
                    ' When the display is multilingual-only, or the user works in the default
                    ' language, the full update writes the names into the base row. Otherwise the
                    ' NonML statement leaves the base-language names untouched, and the translated
                    ' text is written separately below.
                    If sysInfo.MultiLingualDisplayOnly Or typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
                        sSQL = clsBAS_Year.GetSQL_Update_FMS_BAS_Year(typBASYear, typConnection) & vbNewLine
                    Else
                        sSQL = clsBAS_Year.GetSQL_Update_FMS_BAS_Year_NonML(typBASYear, typConnection)
                    End If

                    ' Appended to the same batch, so the year update and the next year's
                    ' start-date change succeed or fail together in one ExecTransaction call.
                    sSQL = sSQL & clsBAS_Year.GetSQL_UpdateNextFinancialYearsStartDate(typBASYear, typConnection) & vbNewLine & vbNewLine

                    bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

                    ' Not binds looser than =, so this is the exact negation of the test above.
                    ' The ML year update runs only in the case where the NonML statement was used.
                    If bReturn AndAlso Not sysInfo.MultiLingualDisplayOnly And Not typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
                        bReturn = Update_FMS_BAS_Year_ML(typBASYear, typConnection)
                    End If

                    If bReturn Then
                        bReturn = SavePeriods(typBASYear, typConnection)
                    End If

                End If

                If bReturn Then
                    bReturn = typConnection.dbcConnector.CommitTransaction
                End If

                If Not bReturn Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Writes each period of typBASYear inside the caller's open transaction; it neither begins,
    ''' commits nor rolls back. It stops at the first failed statement and returns False, so the
    ''' caller rolls everything back.
    ''' </summary>
    Private Shared Function SavePeriods(typBASYear As cls_FMS_BAS_Year, typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean

        Try
            Dim sSQL As String = ""

            With typBASYear
                For lIndex As Integer = 0 To .BAS_Calendar.Length - 1
                    ' Every period is re-linked to the year's ID before any statement is built.
                    ' This is what gives periods of a newly inserted year their YearID.
                    .BAS_Calendar(lIndex).YearID = typBASYear.ID

                    ' ID 0 marks a period not yet in the table. It gets a plain insert, and
                    ' Continue For skips the ML update and the next-period adjustment for it.
                    If typBASYear.BAS_Calendar(lIndex).ID = 0 Then
                        sSQL = GetSQL_Insert_FMS_BAS_Calendar(.BAS_Calendar(lIndex), typConnection) & vbNewLine
                        bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
                        If Not bReturn Then
                            Exit Function
                        End If
                        Continue For
                    End If

                    ' Same language split as UpdateCalendar: either the full update, or the update
                    ' that leaves base names alone followed by the ML update for the current
                    ' language.
                    If sysInfo.MultiLingualDisplayOnly Or typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
                        sSQL = GetSQL_Update_FMS_BAS_Calendar(.BAS_Calendar(lIndex), typConnection) & vbNewLine
                    Else
                        sSQL = GetSQL_Update_FMS_BAS_Calendar_NonML(.BAS_Calendar(lIndex), typConnection) & vbNewLine
                    End If
                    bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
                    If Not bReturn Then
                        Exit Function
                    End If

                    If Not sysInfo.MultiLingualDisplayOnly And Not typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
                        bReturn = clsBAS_Calendar_ML.Update_FMS_BAS_Calendar_ML(.BAS_Calendar(lIndex), typConnection)
                        If Not bReturn Then
                            Exit Function
                        End If
                    End If

                    ' Only the last element, which is the latest period because
                    ' GetFMS_BAS_CalendarByYearID orders by start date, moves the start of
                    ' whatever period follows it. Earlier periods' boundaries are taken as saved
                    ' from their own rows.
                    If lIndex = typBASYear.BAS_Calendar.Length - 1 Then
                        sSQL = GetSQL_UpdateNextPeriodStartDate(.BAS_Calendar(lIndex), typConnection) & vbNewLine
                        bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
                        If Not bReturn Then
                            Exit Function
                        End If
                    End If

                Next lIndex
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bReturn = False
        End Try
        Return bReturn
    End Function

#Region "CRUD Procedures"
    ''' <summary>
    ''' Periods come back ordered by start date, so the last element, which SavePeriods
    ''' treats as the final period, is the latest one. No rows give a zero-length array rather than
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetFMS_BAS_CalendarByYearID(lYearID As Long, typConnection As clsConnectionVars) As cls_FMS_BAS_Calendar()
        Dim typReturn() As cls_FMS_BAS_Calendar = Nothing

        Try
            Dim sSQL As String = ""

            sSQL = clsBAS_Calendar.GetSQL_FMS_BAS_Calendar(typConnection, " WHERE [YearID] = " & lYearID & " ORDER BY [PeriodStartDate] ASC")

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ReDim typReturn(-1)
            For lIndex As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
                ' The array grows by one element per row, so after the loop its length equals the
                ' row count.
                ReDim Preserve typReturn(lIndex)
                typReturn(lIndex) = clsBAS_Calendar.Populate_FMS_BAS_Calendar(dtsDataset, typConnection, lIndex)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturn
    End Function

    ''' <summary>
    ''' Fills one calendar object from row lRow of the first table. An empty dataset or a dataset
    ''' error returns a fresh object, so callers can only tell "not found" by its ID still being 0.
    ''' </summary>
    Public Shared Function Populate_FMS_BAS_Calendar(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional lRow As Long = 0) As cls_FMS_BAS_Calendar
        Dim typReturn As New cls_FMS_BAS_Calendar

        Try
            Dim RetVal As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If RetVal = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return typReturn
            ElseIf RetVal = TrueFalseErrorType.[True] Then
                Return typReturn
            End If

            With dtsDataset.Tables(0).Rows(lRow)
                typReturn.ID = .Item("ID")
                typReturn.YearID = .Item("YearID")
                typReturn.BASPeriod = .Item("BASPeriod").ToString
                ' Only the three date columns are checked for DBNull; a null date leaves that
                ' property at its default value. The other columns are assigned directly, so a
                ' DBNull in them raises, is reported, and returns the object as far as it was
                ' filled.
                If Not IsDBNull(.Item("PeriodStartDate")) Then
                    typReturn.PeriodStartDate = .Item("PeriodStartDate")
                End If
                If Not IsDBNull(.Item("PeriodEndDate")) Then
                    typReturn.PeriodEndDate = .Item("PeriodEndDate")
                End If
                typReturn.PeriodName = .Item("PeriodName").ToString
                typReturn.PeriodShortName = .Item("PeriodShortName").ToString
                typReturn.PeriodStatusID = .Item("PeriodStatusID")
                typReturn.LastUpdateUserID = .Item("LastUpdateUserID")
                If Not IsDBNull(.Item("LastUpdated")) Then
                    typReturn.LastUpdated = .Item("LastUpdated")
                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturn
    End Function

    ''' <summary>
    ''' Builds a single INSERT for one period. BASPeriod, PeriodName and PeriodShortName must be
    ''' non-empty; the first empty one is reported and an empty string is returned instead of SQL.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_BAS_Calendar(typFMS_BAS_Calendar As cls_FMS_BAS_Calendar, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFMS_BAS_Calendar
                If .BASPeriod = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[BASPeriod] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .PeriodName = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[PeriodName] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .PeriodShortName = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[PeriodShortName] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " INSERT INTO [FMS_BAS_Calendar] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [YearID] "
                sSQL = sSQL & ", [BASPeriod] "
                sSQL = sSQL & ", [PeriodStartDate] "
                sSQL = sSQL & ", [PeriodEndDate] "
                sSQL = sSQL & ", [PeriodName] "
                sSQL = sSQL & ", [PeriodShortName] "
                sSQL = sSQL & ", [PeriodStatusID] "
                sSQL = sSQL & ", [LastUpdateUserID] "
                sSQL = sSQL & ", [LastUpdated] "

                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "

                ' Numeric fields are concatenated as they are, while text and dates go through
                ' Str2SQL and Date2SQL for quoting and formatting.
                sSQL = sSQL & "  " & .YearID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.BASPeriod)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.PeriodStartDate)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.PeriodEndDate)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.PeriodName)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.PeriodShortName)
                sSQL = sSQL & ", " & .PeriodStatusID
                sSQL = sSQL & ", " & .LastUpdateUserID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)

                sSQL = sSQL & " ) "
            End With
        Catch ex As Exception
            ' On an exception the caller still receives executable text: a call to the
            ' LogCriticalError procedure naming this method.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE of every column of the row with the given ID, names included, after the
    ''' same three non-empty checks as the insert.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_BAS_Calendar(typFMS_BAS_Calendar As cls_FMS_BAS_Calendar, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFMS_BAS_Calendar
                If .BASPeriod = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[BASPeriod] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .PeriodName = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[PeriodName] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .PeriodShortName = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[PeriodShortName] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " UPDATE [FMS_BAS_Calendar] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & " [YearID] = " & .YearID & ", "
                sSQL = sSQL & " [BASPeriod] = " & typConnection.dbcConnector.Str2SQL(.BASPeriod) & ", "
                sSQL = sSQL & " [PeriodStartDate] = " & typConnection.dbcConnector.Date2SQL(.PeriodStartDate) & ", "
                sSQL = sSQL & " [PeriodEndDate] = " & typConnection.dbcConnector.Date2SQL(.PeriodEndDate) & ", "
                sSQL = sSQL & " [PeriodName] = " & typConnection.dbcConnector.Str2SQL(.PeriodName) & ", "
                sSQL = sSQL & " [PeriodShortName] = " & typConnection.dbcConnector.Str2SQL(.PeriodShortName) & ", "
                sSQL = sSQL & " [PeriodStatusID] = " & .PeriodStatusID & ", "
                sSQL = sSQL & " [LastUpdateUserID] = " & .LastUpdateUserID & ", "
                sSQL = sSQL & " [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated) & " "
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Same as GetSQL_Update_FMS_BAS_Calendar but without PeriodName and PeriodShortName. Used when
    ''' the user edits in a non-default language, so the base-language names survive and the
    ''' translations go to the ML table. It does not run the non-empty checks.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_BAS_Calendar_NonML(typFMS_BAS_Calendar As cls_FMS_BAS_Calendar, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFMS_BAS_Calendar
                sSQL = " UPDATE [FMS_BAS_Calendar] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & " [YearID] = " & .YearID & ", "
                sSQL = sSQL & " [BASPeriod] = " & typConnection.dbcConnector.Str2SQL(.BASPeriod) & ", "
                sSQL = sSQL & " [PeriodStartDate] = " & typConnection.dbcConnector.Date2SQL(.PeriodStartDate) & ", "
                sSQL = sSQL & " [PeriodEndDate] = " & typConnection.dbcConnector.Date2SQL(.PeriodEndDate) & ", "
                sSQL = sSQL & " [PeriodStatusID] = " & .PeriodStatusID & ", "
                sSQL = sSQL & " [LastUpdateUserID] = " & .LastUpdateUserID & ", "
                sSQL = sSQL & " [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated) & " "
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a delete of the single row whose ID matches; the caller must execute it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_BAS_Calendar(typFMS_BAS_Calendar As cls_FMS_BAS_Calendar, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [FMS_BAS_Calendar] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typFMS_BAS_Calendar.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the period SELECT, joined to the ML row for the current language. The inner query is
    ''' wrapped in a derived table aliased FMS_BAS_Calendar, so sCondition (WHERE and ORDER BY) and
    ''' TOP 1 act on its output columns, including the language-resolved PeriodName and
    ''' PeriodShortName.
    ''' </summary>
    Public Shared Function GetSQL_FMS_BAS_Calendar(typConnection As clsConnectionVars, Optional sCondition As String = "", Optional bTop1RowOnly As Boolean = False) As String
        Dim sSQL As String = ""
        Try
            If bTop1RowOnly Then
                sSQL = sSQL & " SELECT TOP 1 * FROM ( "
            Else
                sSQL = sSQL & " SELECT * FROM ( "
            End If

            sSQL = sSQL & " SELECT "
            sSQL = sSQL & "  [FMS_BAS_Calendar].[ID] "
            sSQL = sSQL & ", [YearID] "
            sSQL = sSQL & ", [BASPeriod] "
            sSQL = sSQL & ", [PeriodStartDate] "
            sSQL = sSQL & ", [PeriodEndDate] "
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "PeriodName", "FMS_BAS_Calendar", "FMS_BAS_Calendar_ML", "PeriodName")
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "PeriodShortName", "FMS_BAS_Calendar", "FMS_BAS_Calendar_ML", "PeriodShortName")
            sSQL = sSQL & ", [PeriodStatusID] "
            sSQL = sSQL & ", [LastUpdateUserID] "
            sSQL = sSQL & ", [LastUpdated] "

            sSQL = sSQL & " FROM [FMS_BAS_Calendar] "
            sSQL = sSQL & " LEFT JOIN [FMS_BAS_Calendar_ML] ON [FMS_BAS_Calendar_ML].[FMS_BAS_CalendarID] = "
            ' The language test sits in the join condition, not in a WHERE, so periods with no
            ' translation still come back from the LEFT JOIN.
            sSQL = sSQL & " [FMS_BAS_Calendar].[ID] AND [FMS_BAS_Calendar_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID

            sSQL = sSQL & " ) AS [FMS_BAS_Calendar] "
            sSQL = sSQL & sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Moves the start of the following period to follow the new end date. It finds that period by
    ''' the old end date plus one second. For example, if the old end was 30 Sep 23:59:59 and the
    ''' new end is 31 Oct 23:59:59, the row starting 1 Oct 00:00:00 is changed to start 1 Nov
    ''' 00:00:00.
    ''' </summary>
    Public Shared Function GetSQL_UpdateNextPeriodStartDate(typFMS_BAS_Calendar As cls_FMS_BAS_Calendar, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFMS_BAS_Calendar
                sSQL = " UPDATE [FMS_BAS_Calendar] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & " [PeriodStartDate] = " & typConnection.dbcConnector.Date2SQL(.PeriodEndDate.AddSeconds(1)) & " "
                sSQL = sSQL & " WHERE "
                ' The match uses the date alone, not YearID, so any row in the table starting at
                ' that moment is moved, including a period of another year. If no row matches,
                ' nothing changes.
                sSQL = sSQL & " [PeriodStartDate] = " & typConnection.dbcConnector.Date2SQL(._PeriodEndDate_PreviousValue.AddSeconds(1)) & " "

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a status change for one period by ID; no other column or row is touched.
    ''' </summary>
    Public Shared Function GetSQL_UpdateStatus(lPeriodID As Long, lStatusID As Long, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " UPDATE FMS_BAS_Calendar "
            sSQL = sSQL & " SET PeriodStatusID = " & lStatusID
            sSQL = sSQL & " WHERE ID = " & lPeriodID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Looks up a single period by ID through the search-clause overload.
    ''' </summary>
    Public Shared Function GetFMS_BAS_Calendar(lFMS_BAS_CalendarID As Long, typConnection As clsConnectionVars) As cls_FMS_BAS_Calendar
        Dim typReturn As New cls_FMS_BAS_Calendar

        Try
            typReturn = GetFMS_BAS_Calendar(" WHERE [ID] = " & lFMS_BAS_CalendarID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturn
    End Function

    ''' <summary>
    ''' Runs the period SELECT with the given clause and fills from row 0. When several rows match,
    ''' only the first returned is used.
    ''' </summary>
    Public Shared Function GetFMS_BAS_Calendar(sSearchClause As String, typConnection As clsConnectionVars) As cls_FMS_BAS_Calendar
        Dim typReturn As New cls_FMS_BAS_Calendar

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_FMS_BAS_Calendar(typConnection, sSearchClause)
            typReturn = Populate_FMS_BAS_Calendar(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturn
    End Function
#End Region

    ''' <summary>
    ''' Returns True and fills typPeriod with the period covering dteDate. When bOnlyOpen is set, it
    ''' returns the earliest open period that either covers the date or starts after it. typPeriod
    ''' is always replaced, so on False it holds an empty object.
    ''' </summary>
    Public Shared Function GetBASPeriod(dteDate As Date, ByRef typPeriod As cls_FMS_BAS_Calendar, bOnlyOpen As Boolean, typConnection As clsConnectionVars) As Boolean

        Dim bReturn As Boolean = False
        Try

            Dim sCondition As String = ""
            Dim sSQL As String = ""
            Dim dtsData As DataSet
            Dim RetVal As TrueFalseErrorType

            typPeriod = New cls_FMS_BAS_Calendar

            'Make sure the time is zero
            dteDate = New Date(dteDate.Year, dteDate.Month, dteDate.Day)

            ' Built condition with bOnlyOpen: ((start <= d AND end >= d) OR (start > d)) AND
            ' status = open, then TOP 1 ordered by start. For example, with July–September closed,
            ' October–December open and d = 15 Aug, the first period fails the status test and
            ' October–December is returned. Without bOnlyOpen, only a period containing 15 Aug can
            ' match.
            With typConnection.dbcConnector
                sCondition = " WHERE " & vbNewLine
                If bOnlyOpen Then
                    sCondition = sCondition & " ( (" & vbNewLine
                End If
                sCondition = sCondition & " [PeriodStartDate] <= " & .Date2SQL(dteDate) & vbNewLine

                sCondition = sCondition & " AND " & vbNewLine
                sCondition = sCondition & " [PeriodEndDate] >= " & .Date2SQL(dteDate) & vbNewLine

                If bOnlyOpen Then
                    'Get open status ID
                    If _lOpenStatusID = 0 Then
                        ' The open status is the BAS_PERIOD_STATUS parameter found by NumField1 =
                        ' 1 in sort order. It is fetched once and then kept in the shared field.
                        _lOpenStatusID = typConnection.prmParameters.GetParamID("BAS_PERIOD_STATUS", SearchParam_Types.NumField1, 1, SearchParam_SortByTypes.SortOrder)
                    End If

                    sCondition = sCondition & "  ) OR ( " & vbNewLine
                    sCondition = sCondition & " [PeriodStartDate] > " & .Date2SQL(dteDate) & vbNewLine
                    sCondition = sCondition & " ) ) " & vbNewLine

                    ' Status is ANDed outside the parentheses, so it applies to both the covering
                    ' and the later branch.
                    sCondition = sCondition & " AND [PeriodStatusID] = " & _lOpenStatusID & vbNewLine
                End If


                sSQL = sSQL & GetSQL_FMS_BAS_Calendar(typConnection, sCondition & " ORDER BY [PeriodStartDate] ASC", True)

                dtsData = .GetDataSet(sSQL)
                RetVal = .DatasetIsEmpty(dtsData)
                If RetVal = TrueFalseErrorType.Error Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                    Return False
                ElseIf RetVal = TrueFalseErrorType.[True] Then
                    Return False
                End If

                ' The query is TOP 1, so row 0 is the only row and the earliest match by start
                ' date.
                typPeriod = clsBAS_Calendar.Populate_FMS_BAS_Calendar(dtsData, typConnection)

                bReturn = True

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Resolves one period for the lookup box by ID, by code (BASPeriod) or by translated name. On
    ''' success it writes the ID, code and name back through the ByRef parameters; the two
    ''' search-string arguments are not read.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As eSearchField, chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

        Try
            Dim sSQL As String = ""

            If eSearch <> eSearchField.ID Then
                ' For code and name searches, at most two rows are fetched. That is enough to tell
                ' a unique match from an ambiguous one without reading every duplicate.
                sSQL = sSQL & " SELECT TOP 2 * FROM ("
            End If

            sSQL = sSQL & " SELECT "
            sSQL = sSQL & "  [C].[ID] "
            sSQL = sSQL & "  , " & clsCommonFunctions.GetSQL_MLField(chlHandler, "PeriodName", "C", "C_ML", "PeriodName")
            sSQL = sSQL & "  , [C].[BASPeriod] "
            sSQL = sSQL & " FROM "
            sSQL = sSQL & "       [FMS_BAS_Calendar] AS [C] "
            sSQL = sSQL & "       LEFT JOIN "
            sSQL = sSQL & "       [FMS_BAS_Calendar_ML] AS [C_ML] "
            sSQL = sSQL & "       ON "
            sSQL = sSQL & "       ( "
            sSQL = sSQL & "           [C].ID = [C_ML].FMS_BAS_CalendarID "
            sSQL = sSQL & "           AND [C_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID
            sSQL = sSQL & "       ) "

            ' ID searches skip the wrapper, since an ID matches at most one row. Name searches
            ' compare against the language-resolved PeriodName column of the derived table.
            If eSearch = eSearchField.ID Then
                sSQL = sSQL & " WHERE [C].[ID] = " & lID
            Else
                sSQL = sSQL & " ) As [BASCalendar] "
                sSQL = sSQL & " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        sSQL = sSQL & " [BASPeriod] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case eSearchField.Description
                        sSQL = sSQL & " [PeriodName] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
            End If

            Dim dtsData As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.[True]
                    Return False
                ' A non-empty result falls through to the checks below; Case Else covers any other
                ' value and fails the lookup.
                Case TrueFalseErrorType.[False]
                Case Else
                    Return False
            End Select

            ' Two rows mean the code or name is not unique, so no value is chosen and the lookup
            ' fails.
            If dtsData.Tables(0).Rows.Count > 1 Then Return False

            sCode = dtsData.Tables(0).Rows(0)("BASPeriod")
            sDescription = dtsData.Tables(0).Rows(0)("PeriodName")

            ' lID is written last, so for code and name searches the caller receives the matched
            ' row's ID along with its stored code and current-language name.
            lID = dtsData.Tables(0).Rows(0)("ID")

            Return True

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Exclamation)
        End Try
        Return False
    End Function

End Class
