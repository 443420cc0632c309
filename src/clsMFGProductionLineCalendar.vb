' Turns rows of the MFG_ProductionLineCalendar table into cls_MFG_ProductionLineCalendar objects
' and builds the SQL text that reads, inserts, updates and deletes those rows. Reads combine
' GetSQL_MFG_ProductionLineCalendar with a caller's clause, run it through
' typConnection.dbcConnector.GetDataSet, and hand the DataSet to one of the Populate functions.
' Insert and update run one generated statement inside a transaction on the same connector: begin,
' execute, commit only on success, roll back otherwise. Exceptions are caught in every method and
' passed to typConnection.chlHandler.Err_Handler, and the method then returns a default such as an
' empty object, an empty list, False or 0. Values are joined into the SQL text; strings and dates
' go through Str2SQL and Date2SQL, while numbers are appended as they are.
Imports DBConnector


Public Class clsMFGProductionLineCalendar

#Region "Populate Functions"
    ''' <summary>
    ''' Adds one object per row of the first table. When DatasetIsEmpty reports True, the loop is
    ''' skipped and an empty list comes back. When it reports Error, the connector's stored
    ''' exception is reported and the list also stays empty. If a row throws partway through, the
    ''' rows already added are still returned.
    ''' </summary>
    Public Shared Function Populate_MFG_ProductionLineCalendarList(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional iRow As Integer = 0) As List(Of cls_MFG_ProductionLineCalendar)
        Dim typMFGProductionLineCalendarList As New List(Of cls_MFG_ProductionLineCalendar)
        Try
            Dim erErrorType As DBConnector.TrueFalseErrorType
            erErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case erErrorType
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    For Each rowMFG_ProductionLineCalendar As DataRow In dtsDataset.Tables(0).Rows
                        Dim typMFGProductionLineCalendar As New cls_MFG_ProductionLineCalendar
                        ' ID, the year ID, the status and both daily defaults are assigned with no
                        ' DBNull check, unlike the two dates below.
                        typMFGProductionLineCalendar.ID = rowMFG_ProductionLineCalendar.Item("ID")
                        typMFGProductionLineCalendar.ProductionLineYearID = rowMFG_ProductionLineCalendar.Item("ProductionLineYearID")
                        ' DBNull.ToString gives an empty string, so the text columns never need
                        ' their own null test.
                        typMFGProductionLineCalendar.PeriodCode = rowMFG_ProductionLineCalendar.Item("PeriodCode").ToString
                        ' A null date leaves the property at whatever value a new
                        ' cls_MFG_ProductionLineCalendar starts with.
                        If Not IsDBNull(rowMFG_ProductionLineCalendar.Item("PeriodStartDate")) Then typMFGProductionLineCalendar.PeriodStartDate = rowMFG_ProductionLineCalendar.Item("PeriodStartDate")
                        If Not IsDBNull(rowMFG_ProductionLineCalendar.Item("PeriodEndDate")) Then typMFGProductionLineCalendar.PeriodEndDate = rowMFG_ProductionLineCalendar.Item("PeriodEndDate")
                        typMFGProductionLineCalendar.PeriodName = rowMFG_ProductionLineCalendar.Item("PeriodName").ToString
                        typMFGProductionLineCalendar.PeriodShortName = rowMFG_ProductionLineCalendar.Item("PeriodShortName").ToString
                        typMFGProductionLineCalendar.PeriodStatusID = rowMFG_ProductionLineCalendar.Item("PeriodStatusID")
                        typMFGProductionLineCalendar.DefaultDailyQty = rowMFG_ProductionLineCalendar.Item("DefaultDailyQty")
                        typMFGProductionLineCalendar.DefaultDailyStages = rowMFG_ProductionLineCalendar.Item("DefaultDailyStages")

                        typMFGProductionLineCalendarList.Add(typMFGProductionLineCalendar)
                    Next
            End Select
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typMFGProductionLineCalendarList
    End Function

    ''' <summary>
    ''' Reads only the row at index iRow. An empty DataSet returns a fresh object with no fields
    ''' set. An iRow beyond the last row throws inside the Try, so that fresh object is returned
    ''' too.
    ''' </summary>
    Public Shared Function Populate_MFG_ProductionLineCalendar(dtsDataset As DataSet, typConnection As clsConnectionVars, iRow As Integer) As cls_MFG_ProductionLineCalendar
        Dim typMFGProductionLineCalendar As New cls_MFG_ProductionLineCalendar
        Try
            Dim erErrorType As DBConnector.TrueFalseErrorType
            erErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case erErrorType
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' The field mapping below must stay the same as the one in the list version
                    ' above, or the two read paths will disagree.
                    Dim rowMFG_ProductionLineCalendar As DataRow = dtsDataset.Tables(0).Rows(iRow)
                    typMFGProductionLineCalendar.ID = rowMFG_ProductionLineCalendar.Item("ID")
                    typMFGProductionLineCalendar.ProductionLineYearID = rowMFG_ProductionLineCalendar.Item("ProductionLineYearID")
                    typMFGProductionLineCalendar.PeriodCode = rowMFG_ProductionLineCalendar.Item("PeriodCode").ToString
                    If Not IsDBNull(rowMFG_ProductionLineCalendar.Item("PeriodStartDate")) Then typMFGProductionLineCalendar.PeriodStartDate = rowMFG_ProductionLineCalendar.Item("PeriodStartDate")
                    If Not IsDBNull(rowMFG_ProductionLineCalendar.Item("PeriodEndDate")) Then typMFGProductionLineCalendar.PeriodEndDate = rowMFG_ProductionLineCalendar.Item("PeriodEndDate")
                    typMFGProductionLineCalendar.PeriodName = rowMFG_ProductionLineCalendar.Item("PeriodName").ToString
                    typMFGProductionLineCalendar.PeriodShortName = rowMFG_ProductionLineCalendar.Item("PeriodShortName").ToString
                    typMFGProductionLineCalendar.PeriodStatusID = rowMFG_ProductionLineCalendar.Item("PeriodStatusID")
                    typMFGProductionLineCalendar.DefaultDailyQty = rowMFG_ProductionLineCalendar.Item("DefaultDailyQty")
                    typMFGProductionLineCalendar.DefaultDailyStages = rowMFG_ProductionLineCalendar.Item("DefaultDailyStages")
            End Select

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typMFGProductionLineCalendar
    End Function

#End Region

#Region "Update Functions"

    ''' <summary>
    ''' The return value is the combined result of executing and then committing. Both must succeed
    ''' for True, and either failure rolls the transaction back.
    ''' </summary>
    Public Shared Function UpdateMFG_ProductionLineCalendar(typMFG_ProductionLineCalendar As cls_MFG_ProductionLineCalendar, typConnection As clsConnectionVars) As Boolean
        ' Starting at False makes the exception path return False, because the Catch never assigns
        ' the result.
        UpdateMFG_ProductionLineCalendar = False
        Try

            Dim sSQL As String
            sSQL = ""

            typConnection.dbcConnector.BeginTransaction()

            ' If the builder failed, sSQL holds its EXEC LogCriticalError statement, and that
            ' statement runs in this transaction in place of the update.
            sSQL = GetSQL_Update_MFG_ProductionLineCalendar(typMFG_ProductionLineCalendar, typConnection)
            UpdateMFG_ProductionLineCalendar = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Commit is tried only after a successful execute, and its own result replaces the
            ' execute result.
            If UpdateMFG_ProductionLineCalendar Then
                UpdateMFG_ProductionLineCalendar = typConnection.dbcConnector.CommitTransaction()
            End If

            ' This branch covers both a failed execute and a failed commit.
            If Not UpdateMFG_ProductionLineCalendar Then
                typConnection.dbcConnector.RollbackTransaction()
                Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' This rollback also runs when BeginTransaction itself threw.
            typConnection.dbcConnector.RollbackTransaction()
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "Insert Functions"
    ''' <summary>
    ''' Follows the same begin, execute, commit or rollback order as the update. On failure it also
    ''' clears the connector's stored error once it has been reported.
    ''' </summary>
    Public Shared Function InsertMFG_ProductionLineCalendar(typMFG_ProductionLineCalendar As cls_MFG_ProductionLineCalendar, typConnection As clsConnectionVars) As Boolean
        InsertMFG_ProductionLineCalendar = False
        Try
            Dim sSQL As String
            sSQL = ""


            typConnection.dbcConnector.BeginTransaction()

            ' No sSQL_YearID is passed, so the insert uses the object's own ProductionLineYearID.
            sSQL = GetSQL_Insert_MFG_ProductionLineCalendar(typMFG_ProductionLineCalendar, typConnection)
            InsertMFG_ProductionLineCalendar = typConnection.dbcConnector.ExecTransaction(sSQL)

            If InsertMFG_ProductionLineCalendar Then
                InsertMFG_ProductionLineCalendar = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not InsertMFG_ProductionLineCalendar Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' After this, a later GetErrorException on the same connector will not return this
                ' failure again.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "Get SQL Functions"
    ''' <summary>
    ''' ID is left out of the column list, so its value comes from the table itself. A non-empty
    ''' sSQL_YearID is copied into the statement as raw SQL in place of the object's year ID. For
    ''' example, passing "42" makes the values start with "  42".
    ''' </summary>
    Public Shared Function GetSQL_Insert_MFG_ProductionLineCalendar(typMFG_ProductionLineCalendar As cls_MFG_ProductionLineCalendar, typConnection As clsConnectionVars, Optional sSQL_YearID As String = "") As String
        Dim sSQL As String = ""

        Try
            With typMFG_ProductionLineCalendar
                sSQL = " INSERT INTO [MFG_ProductionLineCalendar] "
                sSQL &= " ( "
                sSQL &= "  [ProductionLineYearID] "
                sSQL &= ", [PeriodCode] "
                sSQL &= ", [PeriodStartDate] "
                sSQL &= ", [PeriodEndDate] "
                sSQL &= ", [PeriodName] "
                sSQL &= ", [PeriodShortName] "
                sSQL &= ", [PeriodStatusID] "
                sSQL &= ", [DefaultDailyQty] "
                sSQL &= ", [DefaultDailyStages] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' The values must follow the same order as the column list above; adding a column
                ' means changing both lists in step.
                If sSQL_YearID = "" Then
                    sSQL &= "  " & .ProductionLineYearID
                Else
                    sSQL &= "  " & sSQL_YearID
                End If
                ' Only these text and date fields go through the connector's converters. The
                ' numeric fields below are joined with & and use their default string form.
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.PeriodCode)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.PeriodStartDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.PeriodEndDate)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.PeriodName)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.PeriodShortName)
                sSQL &= ", " & .PeriodStatusID
                sSQL &= ", " & .DefaultDailyQty
                sSQL &= ", " & .DefaultDailyStages
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' On failure the caller gets a call to the LogCriticalError procedure that names this
            ' method, not an empty string. Executing it runs that procedure and inserts nothing.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Overwrites all nine non-key columns of the row whose ID matches the object. The object must
    ''' therefore hold the full current state, not just the changed fields.
    ''' </summary>
    Public Shared Function GetSQL_Update_MFG_ProductionLineCalendar(typMFG_ProductionLineCalendar As cls_MFG_ProductionLineCalendar, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typMFG_ProductionLineCalendar
                sSQL = " UPDATE [MFG_ProductionLineCalendar] "
                sSQL &= " SET "
                sSQL &= "  [ProductionLineYearID] = " & .ProductionLineYearID
                sSQL &= ", [PeriodCode] = " & typConnection.dbcConnector.Str2SQL(.PeriodCode)
                sSQL &= ", [PeriodStartDate] = " & typConnection.dbcConnector.Date2SQL(.PeriodStartDate)
                sSQL &= ", [PeriodEndDate] = " & typConnection.dbcConnector.Date2SQL(.PeriodEndDate)
                sSQL &= ", [PeriodName] = " & typConnection.dbcConnector.Str2SQL(.PeriodName)
                sSQL &= ", [PeriodShortName] = " & typConnection.dbcConnector.Str2SQL(.PeriodShortName)
                sSQL &= ", [PeriodStatusID] = " & .PeriodStatusID
                sSQL &= ", [DefaultDailyQty] = " & .DefaultDailyQty
                sSQL &= ", [DefaultDailyStages] = " & .DefaultDailyStages
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' For an ID of 17 the tail reads "WHERE  [ID]  = 17". An object whose ID was never
                ' set matches only a row carrying that default ID.
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Uses only the object's ID; every other field is ignored.
    ''' </summary>
    Public Shared Function GetSQL_Delete_MFG_ProductionLineCalendar(typMFG_ProductionLineCalendar As cls_MFG_ProductionLineCalendar, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [MFG_ProductionLineCalendar] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typMFG_ProductionLineCalendar.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function


    ''' <summary>
    ''' sCondition is appended right after the FROM clause, so it must begin with a space and a
    ''' keyword, as in " WHERE ..." or " ORDER BY ...". An empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_MFG_ProductionLineCalendar(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [ProductionLineYearID] "
            sSQL &= ", [PeriodCode] "
            sSQL &= ", [PeriodStartDate] "
            sSQL &= ", [PeriodEndDate] "
            sSQL &= ", [PeriodName] "
            sSQL &= ", [PeriodShortName] "
            sSQL &= ", [PeriodStatusID] "
            sSQL &= ", [DefaultDailyQty] "
            sSQL &= ", [DefaultDailyStages] "
            sSQL &= " FROM [MFG_ProductionLineCalendar] "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Looks up the most recent positive DefaultDailyStages across all years of one production
    ''' line. Rows from active years sort first, then later period starts, then the higher ID breaks
    ''' ties. No match, or an error, gives 0, because Nothing converts to 0 for a Decimal.
    ''' </summary>
    Public Shared Function Get_DefaultDailyStages(lProductionLineID As Long, typConnection As clsConnectionVars) As Decimal
        Dim decDefaultDailyStages As Decimal = Nothing
        Try
            Dim sSQL_String As String = " select Top 1 DefaultDailyStages from MFG_ProductionLineCalendar CAL "
            sSQL_String &= " JOIN MFG_ProductionLineYear PYR on PYR.ID = CAL.ProductionLineYearID "
            ' Periods with a zero or negative value are skipped, so the search falls back to an
            ' earlier period that has a positive one.
            sSQL_String &= " WHERE CAL.DefaultDailyStages > 0 and PYR.ProductionLineID = " & lProductionLineID
            sSQL_String &= " Order By PYR.Active DESC, CAL.PeriodStartdate DESC,  CAL.ID DESC "

            Dim dstDataSet As DataSet = typConnection.dbcConnector.GetDataSet(sSQL_String)
            Dim erErrorType As DBConnector.TrueFalseErrorType
            erErrorType = typConnection.dbcConnector.DatasetIsEmpty(dstDataSet)
            Select Case erErrorType
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' Return Nothing here produces 0, so callers cannot tell an error apart from
                    ' having no data.
                    Return Nothing
                Case TrueFalseErrorType.True
                    Return Nothing
            End Select
            ' The value is converted to Decimal from whatever type the column returns.
            decDefaultDailyStages = dstDataSet.Tables(0).Rows(0).Item("DefaultDailyStages")

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return decDefaultDailyStages
    End Function

    ''' <summary>
    ''' Passes the ID as a WHERE clause to the String overload. An ID with no row yields a new empty
    ''' object from that overload.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineCalendar(lMFG_ProductionLineCalendarID As Long, typConnection As clsConnectionVars) As cls_MFG_ProductionLineCalendar
        Dim typMFG_ProductionLineCalendar As New cls_MFG_ProductionLineCalendar
        Try
            typMFG_ProductionLineCalendar = GetMFG_ProductionLineCalendar(" WHERE [ID] = " & lMFG_ProductionLineCalendarID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typMFG_ProductionLineCalendar
    End Function

    ''' <summary>
    ''' Returns the first object from the list path, or a new empty object when nothing matches.
    ''' Without an ORDER BY in sSearchClause, the database decides which match comes first. If
    ''' GetDataSet throws before the assignment, the variable is never set and Nothing is returned.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineCalendar(sSearchClause As String, typConnection As clsConnectionVars) As cls_MFG_ProductionLineCalendar
        Dim typMFG_ProductionLineCalendar As cls_MFG_ProductionLineCalendar
        Dim typMFG_ProductionLineCalendarList As New List(Of cls_MFG_ProductionLineCalendar)
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_MFG_ProductionLineCalendar(typConnection, sSearchClause)

            typMFG_ProductionLineCalendarList = Populate_MFG_ProductionLineCalendarList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If typMFG_ProductionLineCalendarList.Count > 0 Then
                typMFG_ProductionLineCalendar = typMFG_ProductionLineCalendarList.Item(0)
            Else
                typMFG_ProductionLineCalendar = New cls_MFG_ProductionLineCalendar
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typMFG_ProductionLineCalendar
    End Function

    ''' <summary>
    ''' Uses the same query and populate path as the single-record overload but keeps every matching
    ''' row.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineCalendarList(sSearchClause As String, typConnection As clsConnectionVars) As List(Of cls_MFG_ProductionLineCalendar)
        Dim typMFG_ProductionLineCalendarList As New List(Of cls_MFG_ProductionLineCalendar)
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_MFG_ProductionLineCalendar(typConnection, sSearchClause)

            typMFG_ProductionLineCalendarList = Populate_MFG_ProductionLineCalendarList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typMFG_ProductionLineCalendarList
    End Function

    ''' <summary>
    ''' Returns the periods of one year sorted by PeriodStartDate, filling each element through
    ''' Populate_MFG_ProductionLineCalendar with its row index. The array grows by one with ReDim
    ''' Preserve for each row.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineCalendar_ByYearID(lYearID As Long, typConnection As clsConnectionVars) As cls_MFG_ProductionLineCalendar()
        ' An upper bound of -1 makes a zero-length array rather than Nothing. Callers get an empty
        ' array when there are no rows or when the query throws.
        Dim typMFG_ProductionLineCalendarList(-1) As cls_MFG_ProductionLineCalendar

        Try
            Dim sSQL As String = ""
            ' vbCrLf only separates the WHERE and ORDER BY parts; SQL treats it as whitespace.
            sSQL = GetSQL_MFG_ProductionLineCalendar(typConnection, " WHERE [ProductionLineYearID] = " & lYearID & vbCrLf &
                                                     " Order By PeriodStartDate")

            Dim dstDataSet As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ReDim typMFG_ProductionLineCalendarList(-1)
            ' A DataSet with no tables makes Tables(0) throw, which lands in the Catch with
            ' whatever array was built so far.
            For iRow As Integer = 0 To dstDataSet.Tables(0).Rows.Count - 1
                ReDim Preserve typMFG_ProductionLineCalendarList(iRow)
                typMFG_ProductionLineCalendarList(iRow) = Populate_MFG_ProductionLineCalendar(dstDataSet, typConnection, iRow)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typMFG_ProductionLineCalendarList
    End Function

    ''' <summary>
    ''' Builds an UPDATE that moves the start of the following period so it stays one second after
    ''' this period's new end. If the end moves from T to T plus one day, the row starting at T+1s
    ''' is set to start at T plus one day plus 1s. _PeriodEndDate_PreviousValue must still hold the
    ''' end before the edit, or no row will match.
    ''' </summary>
    Public Shared Function GetSQL_UpdateNextPeriodStartDate(typMFGProductionLineCalendar As cls_MFG_ProductionLineCalendar, typConnection As clsConnectionVars) As String
        Dim sSQL_String As String = ""

        Try
            With typMFGProductionLineCalendar
                sSQL_String = " UPDATE [MFG_ProductionLineCalendar] "
                sSQL_String &= " SET "
                ' AddSeconds(1) is applied before conversion, so the new start keeps the
                ' one-second gap under Date2SQL's formatting.
                sSQL_String &= " [PeriodStartDate] = " & typConnection.dbcConnector.Date2SQL(.PeriodEndDate.AddSeconds(1)) & " "
                sSQL_String &= " WHERE "

                ' Only the row whose start was exactly one second after the old end date is moved,
                ' which is the period that followed this one. The match is limited to the years of
                ' this period's production line; the period after a year's last one lies in the
                ' line's next year.
                sSQL_String &= " [PeriodStartDate] = " & typConnection.dbcConnector.Date2SQL(._PeriodEndDate_PreviousValue.AddSeconds(1)) & " "
                ' The inner subquery finds this year's production line, and the outer one lists
                ' every year ID of that line.
                sSQL_String &= " AND [ProductionLineYearID] IN (SELECT [ID] FROM [MFG_ProductionLineYear] WHERE [ProductionLineID] = (SELECT [ProductionLineID] FROM [MFG_ProductionLineYear] WHERE [ID] = " & .ProductionLineYearID & ")) "
            End With
        Catch ex As Exception
            sSQL_String = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL_String
    End Function

    ''' <summary>
    ''' True when any row other than lExceptID has the same PeriodCode, in any year or line. Pass
    ''' the record's own ID when editing so it does not match itself. With the default 0, only a row
    ''' whose ID is 0 is excluded.
    ''' </summary>
    Public Shared Function IsExist_MFG_ProductionLineCalendar(sCode As String, typConnection As clsConnectionVars, Optional lExceptID As Long = 0) As Boolean
        IsExist_MFG_ProductionLineCalendar = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_MFG_ProductionLineCalendar(typConnection, " WHERE [PeriodCode] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            Dim dstDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Error and True both return False, so a failed lookup reads as "no duplicate".
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception, and then returns the False set at the start.
        Return IsExist_MFG_ProductionLineCalendar
    End Function

#End Region

End Class
