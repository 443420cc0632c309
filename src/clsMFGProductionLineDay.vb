' Maps rows of the MFG_ProductionLineDay table to cls_MFG_ProductionLineDay objects and back,
' building SELECT, INSERT, UPDATE and DELETE text by string concatenation. Reads go through
' GetSQL_MFG_ProductionLineDay, the connector's GetDataSet and then
' Populate_MFG_ProductionLineDay; saves build their SQL and run it between BeginTransaction and
' either CommitTransaction or RollbackTransaction. For a calendar period,
' GetMFG_ProductionLineDay_DataView adds a made-up row for every date with no stored row, and
' GetMFG_ProductionLineDayList turns that view into objects, optionally counting scheduled items
' per day. Failures go to typConnection.chlHandler instead of being thrown, so callers get blank
' objects, False or a LogCriticalError statement.
Option Strict Off
Option Explicit On
Imports DBConnector
Imports CentralHandlerLibrary
Public Class clsMFGProductionLineDay
	''' <summary>
	''' Copies row iRow of the dataset's first table into a new object. An empty dataset, a
	''' connector error or an iRow outside the table's range all return the blank instance created
	''' first, so callers cannot tell these cases apart from the result alone.
	''' </summary>
	Public Shared Function Populate_MFG_ProductionLineDay(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, ByVal iRow As Integer) As cls_MFG_ProductionLineDay
		Populate_MFG_ProductionLineDay = New cls_MFG_ProductionLineDay
		Try 
 			
			' DatasetIsEmpty gives a three-way answer: Error reports the connector's stored
			' exception, True leaves the blank object, and only False reads the row.
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case TrueFalseErrorType.Error
                    Call typConnection.chlHandler.Err_Handler( _
                        System.Reflection.MethodBase.GetCurrentMethod.Name, _
                        typConnection.dbcConnector.GetErrorException(), _
                        vbCritical)
				Case TrueFalseErrorType.True
					'no records found, exits here
				Case TrueFalseErrorType.False
					Dim typDataRow As DataRow
                    typDataRow = dtsDataset.Tables(0).Rows(iRow)
		
					Populate_MFG_ProductionLineDay = New cls_MFG_ProductionLineDay
					' Only DayDate and _ScheduledQty are checked for DBNull. A null in any other
					' column makes the assignment fail and jumps to the Catch, and the object is
					' returned with only the fields set before that point.
					Populate_MFG_ProductionLineDay.ID = typDataRow("ID")
                    Populate_MFG_ProductionLineDay.ProductionLineYearID = typDataRow("ProductionLineYearID")
                    If Not IsDBNull(typDataRow("DayDate")) Then _
                    Populate_MFG_ProductionLineDay.DayDate = typDataRow("DayDate")
                    Populate_MFG_ProductionLineDay.UnAvailableStatusID = typDataRow("UnAvailableStatusID")
                    Populate_MFG_ProductionLineDay.DefaultDailyQty = typDataRow("DefaultDailyQty")
                    Populate_MFG_ProductionLineDay.DefaultDailyStages = typDataRow("DefaultDailyStages")
                    Populate_MFG_ProductionLineDay.Active = typDataRow("Active")
                    ' _ScheduledQty is not a table column. GetSQL_MFG_ProductionLineDay adds it as
                    ' a constant 0, but datasets from other queries may not have it, so the column
                    ' is looked up before it is read.
                    If dtsDataset.Tables(0).Columns.Contains("_ScheduledQty") Then
                        If Not IsDBNull(typDataRow("_ScheduledQty")) Then _
                        Populate_MFG_ProductionLineDay._ScheduledQty = typDataRow("_ScheduledQty")
                    End If
 					
			End Select
			
		Catch excError As Exception
            Call typConnection.chlHandler.Err_Handler( _
                System.Reflection.MethodBase.GetCurrentMethod.Name, _
                excError, _
                vbCritical)
		End Try

	End Function

    ''' <summary>
    ''' Saves one day. An ID above 0 produces an UPDATE of that row; otherwise, as for a day made up
    ''' by GetMFG_ProductionLineDay_DataView with ID 0, an INSERT. Returns True only when both the
    ''' statement and the commit succeed.
    ''' </summary>
    Public Shared Function UpdateMFG_ProductionLineDay(ByVal typMFG_ProductionLineDay As cls_MFG_ProductionLineDay, _
                          ByVal typConnection As clsConnectionVars) As Boolean
        Dim bytSaved As Boolean
        bytSaved = False
        Try
            ' The transaction is opened before the SQL is built. If building fails, the Get_SQL
            ' functions return an "EXEC LogCriticalError" statement, and that statement is what
            ' gets executed here.
            Call typConnection.dbcConnector.BeginTransaction()
            Dim strQuery As String
            If typMFG_ProductionLineDay.ID > 0 Then
                strQuery = GetSQL_Update_MFG_ProductionLineDay(typMFG_ProductionLineDay, typConnection)
            Else
                strQuery = GetSQL_Insert_MFG_ProductionLineDay(typMFG_ProductionLineDay, typConnection)
            End If

            bytSaved = typConnection.dbcConnector.ExecTransaction(strQuery)

            ' Commit is tried only after a successful execute. Its result replaces bytSaved, so a
            ' failed commit also leads to the rollback below.
            If bytSaved = True Then
                bytSaved = typConnection.dbcConnector.CommitTransaction()
            End If
            ' Covers both a failed execute and a failed commit. The connector's stored exception
            ' is reported after the rollback.
            If bytSaved = False Then
                typConnection.dbcConnector.RollbackTransaction()
                Call typConnection.chlHandler.Err_Handler( _
                     System.Reflection.MethodBase.GetCurrentMethod.Name, _
                     typConnection.dbcConnector.GetErrorException(), _
                     vbCritical)
            End If

        Catch excError As Exception
            ' An exception anywhere after BeginTransaction still rolls back, so the transaction is
            ' not left open.
            typConnection.dbcConnector.RollbackTransaction()
            Call typConnection.chlHandler.Err_Handler( _
                System.Reflection.MethodBase.GetCurrentMethod.Name, _
                excError, _
                vbCritical)
        End Try
        UpdateMFG_ProductionLineDay = bytSaved
    End Function

    ''' <summary>
    ''' Same transaction sequence as UpdateMFG_ProductionLineDay, but it always inserts, whatever
    ''' the object's ID. The failure path also clears the connector's stored error after reporting
    ''' it.
    ''' </summary>
    Public Shared Function InsertMFG_ProductionLineDay(ByVal typMFG_ProductionLineDay As cls_MFG_ProductionLineDay, _
                         ByVal typConnection As clsConnectionVars) As Boolean
        Dim bytSaved As Boolean
        bytSaved = False
        Try
            Call typConnection.dbcConnector.BeginTransaction()

            Dim strQuery As String
                strQuery = GetSQL_Insert_MFG_ProductionLineDay(typMFG_ProductionLineDay, typConnection)

            bytSaved = typConnection.dbcConnector.ExecTransaction(strQuery)

            If bytSaved = True Then
                bytSaved = typConnection.dbcConnector.CommitTransaction()
            End If
            If bytSaved = False Then
                typConnection.dbcConnector.RollbackTransaction()
                Call typConnection.chlHandler.Err_Handler( _
                      System.Reflection.MethodBase.GetCurrentMethod.Name, _
                      typConnection.dbcConnector.GetErrorException(), _
                      vbCritical)
                ' Clearing the stored exception here means a later GetErrorException call on the
                ' same connector no longer returns this failure.
                Call typConnection.dbcConnector.ClearErrorException()
            End If

        Catch excError As Exception
            typConnection.dbcConnector.RollbackTransaction()
            Call typConnection.chlHandler.Err_Handler( _
                System.Reflection.MethodBase.GetCurrentMethod.Name, _
                excError, _
                vbCritical)
        End Try
        InsertMFG_ProductionLineDay = bytSaved
    End Function

    Public Shared Function GetSQL_Insert_MFG_ProductionLineDay(ByVal typMFG_ProductionLineDay As cls_MFG_ProductionLineDay, _
                             ByVal typConnection As clsConnectionVars, _
                            Optional ByVal sSQL_YearID As String = "" _
                            ) As String
        GetSQL_Insert_MFG_ProductionLineDay = ""
        Try
            With typMFG_ProductionLineDay
                GetSQL_Insert_MFG_ProductionLineDay = " INSERT INTO [MFG_ProductionLineDay] "
                GetSQL_Insert_MFG_ProductionLineDay = GetSQL_Insert_MFG_ProductionLineDay & " ( "
                GetSQL_Insert_MFG_ProductionLineDay = GetSQL_Insert_MFG_ProductionLineDay & "  [ProductionLineYearID] "
                GetSQL_Insert_MFG_ProductionLineDay = GetSQL_Insert_MFG_ProductionLineDay & ", [DayDate] "
                GetSQL_Insert_MFG_ProductionLineDay = GetSQL_Insert_MFG_ProductionLineDay & ", [UnAvailableStatusID] "
                GetSQL_Insert_MFG_ProductionLineDay = GetSQL_Insert_MFG_ProductionLineDay & ", [DefaultDailyQty] "
                GetSQL_Insert_MFG_ProductionLineDay = GetSQL_Insert_MFG_ProductionLineDay & ", [DefaultDailyStages] "
                GetSQL_Insert_MFG_ProductionLineDay = GetSQL_Insert_MFG_ProductionLineDay & ", [Active] "
                GetSQL_Insert_MFG_ProductionLineDay = GetSQL_Insert_MFG_ProductionLineDay & " ) "
                GetSQL_Insert_MFG_ProductionLineDay = GetSQL_Insert_MFG_ProductionLineDay & " VALUES "
                GetSQL_Insert_MFG_ProductionLineDay = GetSQL_Insert_MFG_ProductionLineDay & " ( "
                ' An empty sSQL_YearID, the default, means the object's own ProductionLineYearID
                ' is used.
                If sSQL_YearID = "" Then
                GetSQL_Insert_MFG_ProductionLineDay = GetSQL_Insert_MFG_ProductionLineDay & "  " & .ProductionLineYearID
                Else
                GetSQL_Insert_MFG_ProductionLineDay = GetSQL_Insert_MFG_ProductionLineDay & "  " & sSQL_YearID
                End If
                GetSQL_Insert_MFG_ProductionLineDay = GetSQL_Insert_MFG_ProductionLineDay & ", " & typConnection.dbcConnector.Date2SQL(.DayDate)
                GetSQL_Insert_MFG_ProductionLineDay = GetSQL_Insert_MFG_ProductionLineDay & ", " & .UnAvailableStatusID
                GetSQL_Insert_MFG_ProductionLineDay = GetSQL_Insert_MFG_ProductionLineDay & ", " & .DefaultDailyQty
                GetSQL_Insert_MFG_ProductionLineDay = GetSQL_Insert_MFG_ProductionLineDay & ", " & .DefaultDailyStages
                GetSQL_Insert_MFG_ProductionLineDay = GetSQL_Insert_MFG_ProductionLineDay & ", " & CInt(.Active)
                GetSQL_Insert_MFG_ProductionLineDay = GetSQL_Insert_MFG_ProductionLineDay & " ) "

            End With
        Catch excError As Exception
            ' On failure the result is a statement that calls LogCriticalError with this method's
            ' name rather than an empty string, so a caller that executes whatever comes back logs
            ' the failure.
            GetSQL_Insert_MFG_ProductionLineDay = "EXEC LogCriticalError '" & _
                   System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler( _
                System.Reflection.MethodBase.GetCurrentMethod.Name, _
                excError, _
                vbCritical)
        End Try
    End Function

	''' <summary>
	''' Builds an UPDATE that overwrites every stored field except ID and picks the row by ID; for
	''' ID 42 the text ends with "WHERE  [ID]  = 42". An ID of 0 matches no row.
	''' </summary>
	Public Shared Function GetSQL_Update_MFG_ProductionLineDay(ByVal typMFG_ProductionLineDay As cls_MFG_ProductionLineDay, _
                             ByVal typConnection As clsConnectionVars) As String
		GetSQL_Update_MFG_ProductionLineDay = ""
		Try
            With typMFG_ProductionLineDay
                GetSQL_Update_MFG_ProductionLineDay = " UPDATE [MFG_ProductionLineDay] "
                GetSQL_Update_MFG_ProductionLineDay = GetSQL_Update_MFG_ProductionLineDay & " SET "
                GetSQL_Update_MFG_ProductionLineDay = GetSQL_Update_MFG_ProductionLineDay & "  [ProductionLineYearID] = " & .ProductionLineYearID
			GetSQL_Update_MFG_ProductionLineDay = GetSQL_Update_MFG_ProductionLineDay & ", [DayDate] = " & typConnection.dbcConnector.Date2SQL(.DayDate)
			GetSQL_Update_MFG_ProductionLineDay = GetSQL_Update_MFG_ProductionLineDay & ", [UnAvailableStatusID] = " & .UnAvailableStatusID
			GetSQL_Update_MFG_ProductionLineDay = GetSQL_Update_MFG_ProductionLineDay & ", [DefaultDailyQty] = " & .DefaultDailyQty
			GetSQL_Update_MFG_ProductionLineDay = GetSQL_Update_MFG_ProductionLineDay & ", [DefaultDailyStages] = " & .DefaultDailyStages
            GetSQL_Update_MFG_ProductionLineDay = GetSQL_Update_MFG_ProductionLineDay & ", [Active] = " & CInt(.Active)
            GetSQL_Update_MFG_ProductionLineDay = GetSQL_Update_MFG_ProductionLineDay & " WHERE "
            GetSQL_Update_MFG_ProductionLineDay = GetSQL_Update_MFG_ProductionLineDay & " [ID] "
            GetSQL_Update_MFG_ProductionLineDay = GetSQL_Update_MFG_ProductionLineDay & " = "
            GetSQL_Update_MFG_ProductionLineDay = GetSQL_Update_MFG_ProductionLineDay & .ID
            End With
		Catch excError As Exception
			GetSQL_Update_MFG_ProductionLineDay = "EXEC LogCriticalError '" & _
				   System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler( _
                System.Reflection.MethodBase.GetCurrentMethod.Name, _
                excError, _
                vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Only returns the DELETE text for the object's ID; nothing in this class executes it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_MFG_ProductionLineDay(ByVal typMFG_ProductionLineDay As cls_MFG_ProductionLineDay, _
                             ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_MFG_ProductionLineDay = ""
        Try
            GetSQL_Delete_MFG_ProductionLineDay = " DELETE [MFG_ProductionLineDay] "
            GetSQL_Delete_MFG_ProductionLineDay = GetSQL_Delete_MFG_ProductionLineDay & " WHERE "
            GetSQL_Delete_MFG_ProductionLineDay = GetSQL_Delete_MFG_ProductionLineDay & " [ID] = " & typMFG_ProductionLineDay.ID

        Catch excError As Exception
            GetSQL_Delete_MFG_ProductionLineDay = "EXEC LogCriticalError '" & _
                   System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler( _
                System.Reflection.MethodBase.GetCurrentMethod.Name, _
                excError, _
                vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the SELECT for all columns plus a constant 0 as _ScheduledQty, so
    ''' Populate_MFG_ProductionLineDay finds that column. sCondition is appended verbatim after the
    ''' FROM clause, so it must supply its own WHERE and ORDER BY keywords.
    ''' </summary>
    Public Shared Function GetSQL_MFG_ProductionLineDay( _
           ByVal typConnection As clsConnectionVars, _
           Optional ByVal sCondition As String = "") As String
        GetSQL_MFG_ProductionLineDay = ""
        Try
            GetSQL_MFG_ProductionLineDay = " SELECT "
            GetSQL_MFG_ProductionLineDay = GetSQL_MFG_ProductionLineDay & "  [ID] "
            GetSQL_MFG_ProductionLineDay = GetSQL_MFG_ProductionLineDay & ", [ProductionLineYearID] "
            GetSQL_MFG_ProductionLineDay = GetSQL_MFG_ProductionLineDay & ", [DayDate] "
            GetSQL_MFG_ProductionLineDay = GetSQL_MFG_ProductionLineDay & ", [UnAvailableStatusID] "
            GetSQL_MFG_ProductionLineDay = GetSQL_MFG_ProductionLineDay & ", [DefaultDailyQty] "
            GetSQL_MFG_ProductionLineDay = GetSQL_MFG_ProductionLineDay & ", [DefaultDailyStages] "
            GetSQL_MFG_ProductionLineDay = GetSQL_MFG_ProductionLineDay & ", [Active] "
            GetSQL_MFG_ProductionLineDay = GetSQL_MFG_ProductionLineDay & ", 0 as _ScheduledQty "
            GetSQL_MFG_ProductionLineDay = GetSQL_MFG_ProductionLineDay & " FROM [MFG_ProductionLineDay] "
            GetSQL_MFG_ProductionLineDay = GetSQL_MFG_ProductionLineDay & sCondition

        Catch excError As Exception
            GetSQL_MFG_ProductionLineDay = "EXEC LogCriticalError '" & _
                   System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler( _
                System.Reflection.MethodBase.GetCurrentMethod.Name, _
                excError, _
                vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Looks a day up by ID through the string overload. When no row matches, the blank object from
    ''' Populate_MFG_ProductionLineDay comes back.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineDay(ByVal lMFG_ProductionLineDayID As Long, _
                 ByVal typConnection As clsConnectionVars) As cls_MFG_ProductionLineDay
        GetMFG_ProductionLineDay = New cls_MFG_ProductionLineDay
        Try
            GetMFG_ProductionLineDay = GetMFG_ProductionLineDay(" WHERE [ID] = " & lMFG_ProductionLineDayID, typConnection)
        Catch excError As Exception
            Call typConnection.chlHandler.Err_Handler( _
                 System.Reflection.MethodBase.GetCurrentMethod.Name, _
                 excError, _
                 vbCritical)
        End Try
    End Function
    ''' <summary>
    ''' Turns the gap-filled view into an array of objects in the view's date order. Every entry is
    ''' re-stamped with the calendar's year and ID, marked active and given a scheduled count of 0,
    ''' and the count is then taken from MFG_ProductionSchedule when bWithScheduled is True.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineDayList(ByVal typCalendar As cls_MFG_ProductionLineCalendar, ByVal typYear As cls_MFG_ProductionLineYear, _
                 ByVal typConnection As clsConnectionVars, ByVal lFromYearID As Long, Optional lToYearID As Long = 0, Optional ByVal bWithScheduled As Boolean = False) As cls_MFG_ProductionLineDay()
        Dim typProductionLineDayList() As cls_MFG_ProductionLineDay = New cls_MFG_ProductionLineDay() {}
        Dim typProductionLineDay As cls_MFG_ProductionLineDay = New cls_MFG_ProductionLineDay
        Try
            Dim i As Integer
            Dim typDataView As New DataView
            typDataView = GetMFG_ProductionLineDay_DataView(typCalendar, typYear, typConnection, lFromYearID, lToYearID)
            ' A Nothing view means the unavailable-date lookup returned Nothing. Exit Function
            ' skips the assignment at the end, so the result is Nothing rather than an empty
            ' array.
            If typDataView Is Nothing Then Exit Function
            Dim typDataset As New DataSet
            ' ToTable copies the rows in the view's sort order into a new table, because
            ' Populate_MFG_ProductionLineDay reads from a DataSet.
            typDataset.Tables.Add(typDataView.ToTable)

            ' ReDim to -1 gives a zero-length array, and each loop pass grows it by one. If an
            ' exception occurs, the entries filled so far are still returned.
            ReDim typProductionLineDayList(-1)
            For i = 0 To typDataset.Tables(0).Rows.Count - 1
                ReDim Preserve typProductionLineDayList(i)
                typProductionLineDay = Populate_MFG_ProductionLineDay(typDataset, typConnection, i)
                typProductionLineDay.ProductionLineYearID = typCalendar.ProductionLineYearID
                typProductionLineDay._ProductionLineCalendarID = typCalendar.ID
                typProductionLineDay.Active = YesNoType.Yes
                typProductionLineDay._ScheduledQty = 0
                If bWithScheduled Then
                    Get_ScheduledQty(typProductionLineDay, typYear.ProductionLineID, typConnection)
                End If
                typProductionLineDayList(i) = typProductionLineDay
            Next
        Catch excError As Exception
            Call typConnection.chlHandler.Err_Handler(
                 System.Reflection.MethodBase.GetCurrentMethod.Name,
                 excError,
                 vbCritical)
        End Try
        GetMFG_ProductionLineDayList = typProductionLineDayList
    End Function

    ''' <summary>
    ''' Counts the non-cancelled schedule entries for the given line whose OnLineDate equals the
    ''' day's date, and writes the count into the object passed ByRef. Returns True in every case,
    ''' including after an error.
    ''' </summary>
    Public Shared Function Get_ScheduledQty(ByRef typProductionLineDay As cls_MFG_ProductionLineDay, ByVal lProductionLineID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Get_ScheduledQty = True
        Try
            Dim strQuery As String
            Dim dstDataSet As New DataSet

            strQuery = " Select COUNT(SCD.ID) as _ScheduledQty From MFG_ProductionSchedule SCD where SCD.ProductionLineID = " & lProductionLineID
            strQuery = strQuery & " and SCD.OnLineDate = " & typConnection.dbcConnector.Date2SQL(typProductionLineDay.DayDate)
            strQuery = strQuery & " AND SCD.IsCancelled = 0 "

            dstDataSet = typConnection.dbcConnector.GetDataSet(strQuery)
            ' COUNT returns a single row even when nothing matches, giving 0; the row check only
            ' protects the index.
            If dstDataSet.Tables(0).Rows.Count > 0 Then
                typProductionLineDay._ScheduledQty = dstDataSet.Tables(0).Rows(0)("_ScheduledQty")
            End If

        Catch excError As Exception
            Call typConnection.chlHandler.Err_Handler(
             System.Reflection.MethodBase.GetCurrentMethod.Name,
             excError,
             vbCritical)
        End Try
    End Function
    ''' <summary>
    ''' Returns the stored days for the calendar period, sorted by DayDate, and for a single year
    ''' adds a made-up row for each missing date. A made-up row takes its status and quantity from
    ''' the newest stored revision of that date for the same production line, or from the
    ''' unavailable-dates table. Returns Nothing if that table lookup returns Nothing.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineDay_DataView(ByVal typCalendar As cls_MFG_ProductionLineCalendar,
                                                    ByVal typYear As cls_MFG_ProductionLineYear, ByVal typConnection As clsConnectionVars, ByVal lFromYearID As Long,
                                                    Optional lToYearID As Long = 0) As DataView
        GetMFG_ProductionLineDay_DataView = New DataView
        Dim typProductionLineDay As New cls_MFG_ProductionLineDay
        Try
            Dim strQuery As String
            Dim typDataset As DataSet
            Dim typDataView As DataView
            Dim typDataRow As DataRow
            Dim dteDate As DateTime
            Dim strCondition As String
            Dim typUnavailableStatus As New cls_UnavailableDates
            Dim intQty As Integer = typCalendar.DefaultDailyQty
            Dim intStages As Integer = typCalendar.DefaultDailyStages

            ' The calendar's own year is the default filter, and it is replaced when lFromYearID
            ' is given. For example, from 5 to 7 gives "WHERE (ProductionLineYearID = 5 OR
            ' ProductionLineYearID = 7)", while a to-year equal to the from-year adds nothing.
            strCondition = " WHERE [ProductionLineYearID] = " & typCalendar.ProductionLineYearID
            If lFromYearID > 0 Then
                strCondition = " WHERE (ProductionLineYearID = " & lFromYearID
                If lToYearID > 0 And lToYearID <> lFromYearID Then
                    strCondition = strCondition & " OR ProductionLineYearID = " & lToYearID
                End If
                strCondition = strCondition & ")"
            End If
            ' Both period bounds are inclusive.
            strCondition = strCondition & " AND [DayDate] >= " & typConnection.dbcConnector.Date2SQL(typCalendar.PeriodStartDate)
            strCondition = strCondition & " AND [DayDate] <= " & typConnection.dbcConnector.Date2SQL(typCalendar.PeriodEndDate)
            strCondition = strCondition & vbNewLine & " Order By DayDate"
            strQuery = GetSQL_MFG_ProductionLineDay(typConnection, strCondition)
            typDataset = typConnection.dbcConnector.GetDataSet(strQuery)
            typDataView = typDataset.Tables(0).DefaultView
            ' DataView.Find searches the Sort key, so this sort is what lets each date be looked
            ' up below.
            typDataView.Sort = "DayDate"
            ' When a to-year is given, only stored rows come back and no missing dates are filled
            ' in.
            If lToYearID > 0 Then
                Return typDataView
            End If
            ' Starting one day early lets the first AddDays land on PeriodStartDate. The loop
            ' compares only the date part and stops after PeriodEndDate's date, so a three-day
            ' period visits each of its days once.
            dteDate = typCalendar.PeriodStartDate.AddDays(-1)
            While dteDate.Date < typCalendar.PeriodEndDate.Date
                dteDate = dteDate.AddDays(1)
                Dim intRowIndex As Integer = typDataView.Find(dteDate)
                If intRowIndex >= 0 Then
                    ' intQty and intStages start at the calendar's defaults. Only when a calendar
                    ' default is 0 does the last stored day seen with a positive value become the
                    ' default for the missing days after it. For example, with a calendar quantity
                    ' of 0 and a stored day of 40, the next missing day gets 40, while missing
                    ' days before any stored day get 0.
                    If typCalendar.DefaultDailyQty = 0 AndAlso typDataView(intRowIndex).Item("DefaultDailyQty") > 0 Then
                        intQty = typDataView(intRowIndex).Item("DefaultDailyQty")
                    End If
                    If typCalendar.DefaultDailyStages = 0 AndAlso typDataView(intRowIndex).Item("DefaultDailyStages") > 0 Then
                        intStages = typDataView(intRowIndex).Item("DefaultDailyStages")
                    End If
                Else
                    ' A missing date gets a new row in the view's underlying table. ID 0 marks it
                    ' as not yet saved, which makes UpdateMFG_ProductionLineDay insert it.
                    typDataRow = typDataView.Table.NewRow
                    typDataRow.Item("ID") = 0
                    typDataRow.Item("DayDate") = dteDate
                    typDataRow.Item("ProductionLineYearID") = typCalendar.ProductionLineYearID
                    typDataRow.Item("UnAvailableStatusID") = 0
                    typDataRow.Item("DefaultDailyQty") = intQty
                    typDataRow.Item("DefaultDailyStages") = intStages
                    typDataRow.Item("Active") = 1

                    'let' see if we have a previous year entry for this day
                    strQuery = " Select TOP 1 PDay.* From MFG_ProductionLineDay PDay "
                    ' The lookup takes the date's entry from any year of the same production line,
                    ' newest RevisionNumber first. Only the status and the quantity are copied;
                    ' stages keep the running default.
                    strQuery = strQuery & " Join MFG_ProductionLineYear PYear ON PYear.ID = PDay.ProductionLineYearID "
                    strQuery = strQuery & " WHERE PDay.DayDate = " & typConnection.dbcConnector.Date2SQL(dteDate)
                    strQuery = strQuery & " AND PYear.ProductionLineID = " & typYear.ProductionLineID
                    strQuery = strQuery & " Order By RevisionNumber DESC "
                    Dim dstDataSet As DataSet = typConnection.dbcConnector.GetDataSet(strQuery)
                    If dstDataSet.Tables(0).Rows.Count > 0 Then
                        With dstDataSet.Tables(0).Rows(0)
                            typDataRow.Item("UnAvailableStatusID") = .Item("UnAvailableStatusID")
                            typDataRow.Item("DefaultDailyQty") = .Item("DefaultDailyQty")
                        End With
                    End If

                    ' The unavailable-dates table is checked only when no earlier entry exists,
                    ' with WarehouseID 0. A Nothing result ends the whole method with Nothing, and
                    ' GetMFG_ProductionLineDayList then also returns Nothing.
                    If dstDataSet.Tables(0).Rows.Count = 0 Then
                        'maybe it was set as UnAvailable Date in the UnavailableDates table
                        typUnavailableStatus = New cls_UnavailableDates
                        typUnavailableStatus.DateDayUnavail = dteDate
                        typUnavailableStatus.WarehouseID = 0 ' no need for Warehouse here
                        typUnavailableStatus = clsUnavailableDates.GetUnavailableStatus_ByDate(typUnavailableStatus, typConnection, True)

                        If typUnavailableStatus Is Nothing Then
                            Return Nothing
                        Else
                            typDataRow.Item("UnAvailableStatusID") = typUnavailableStatus.UnavailReasonID
                        End If
                    End If

                    ' Any unavailable status forces the quantity to 0, even a quantity just copied
                    ' from an earlier revision.
                    If typDataRow.Item("UnAvailableStatusID") > 0 Then
                        typDataRow.Item("DefaultDailyQty") = 0
                    End If
                    typDataView.Table.Rows.Add(typDataRow)
                End If
            End While
            ' AcceptChanges turns the added rows into unchanged rows. Setting Sort again makes the
            ' view list the stored and made-up days together in date order.
            typDataView.Table.AcceptChanges()
            typDataView.Sort = "DayDate"
            typDataView.Table.AcceptChanges()
            GetMFG_ProductionLineDay_DataView = typDataView
        Catch excError As Exception
            Call typConnection.chlHandler.Err_Handler(
                 System.Reflection.MethodBase.GetCurrentMethod.Name,
                 excError,
                 vbCritical)
        End Try
    End Function
    ''' <summary>
    ''' Runs the SELECT with the given clause and maps only the first row. If several rows match,
    ''' which one comes first depends on any ORDER BY in sSearchClause.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineDay(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_MFG_ProductionLineDay
        GetMFG_ProductionLineDay = New cls_MFG_ProductionLineDay
        Try
            Dim strQuery As String

            strQuery = GetSQL_MFG_ProductionLineDay(typConnection, sSearchClause)
            GetMFG_ProductionLineDay = Populate_MFG_ProductionLineDay(typConnection.dbcConnector.GetDataSet(strQuery), typConnection, 0)

        Catch excError As Exception
            Call typConnection.chlHandler.Err_Handler( _
                 System.Reflection.MethodBase.GetCurrentMethod.Name, _
                 excError, _
                 vbCritical)
        End Try
    End Function


    ''' <summary>
    ''' Return True if an active day with a quantity is found (also on error)
    ''' </summary>
    ''' <param name="dteDate"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function DoesDayHaveQuantity(ByVal dteDate As DateTime, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim strQuery As String
            ' The query has no production-line filter, so an active day with a quantity on any
            ' line makes the result True.
            strQuery = "SELECT TOP 1 MFG_ProductionLineDay.ID FROM MFG_ProductionLineDay "
            strQuery = strQuery & " INNER JOIN MFG_ProductionLineYear ON MFG_ProductionLineYear.ID = MFG_ProductionLineDay.ProductionLineYearID "
            ' The filters sit in the inner join's ON clause instead of a WHERE clause; for an
            ' inner join this returns the same rows.
            strQuery = strQuery & " AND MFG_ProductionLineDay.Active = 1 AND MFG_ProductionLineYear.Active = 1 AND MFG_ProductionLineDay.DefaultDailyQty > 0 "
            strQuery = strQuery & " AND MFG_ProductionLineDay.DayDate = " & typConnection.dbcConnector.Date2SQL(dteDate)
            Dim dstDataSet As DataSet = typConnection.dbcConnector.GetDataSet(strQuery)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataSet)
                Case TrueFalseErrorType.Error
                    Call typConnection.chlHandler.Err_Handler( _
                        System.Reflection.MethodBase.GetCurrentMethod.Name, _
                        typConnection.dbcConnector.GetErrorException(), _
                        vbCritical)
                    ' A connector error gives the same answer as finding a matching day, as the
                    ' catch block below also does.
                    DoesDayHaveQuantity = True
                Case TrueFalseErrorType.False
                    DoesDayHaveQuantity = True
                Case TrueFalseErrorType.True
                    DoesDayHaveQuantity = False
            End Select
        Catch excError As Exception
            Call typConnection.chlHandler.Err_Handler(
             System.Reflection.MethodBase.GetCurrentMethod.Name,
             excError,
             vbCritical)
            DoesDayHaveQuantity = True
        End Try
    End Function
    

End Class
