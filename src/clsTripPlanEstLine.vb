' Moves estimated trip-plan lines between database rows, cls_TMS_TripPlanEstLine objects and SQL
' text. GetTripPlanEstLines runs a stored grid query for one plan, and
' Populate_TMS_TripPlanEstLine turns one row of that view into an object. SaveTripPlanEstLines
' replaces a plan's lines: it deletes every row for the plan, then inserts each entry of PlanLines
' in turn. The insert and update builders convert LineTime and BreachTime from a given time zone
' to UTC before formatting them. InitialiseDataView builds an empty view with the same column
' layout. Every method reports exceptions through the connection's chlHandler.Err_Handler.
Imports ICS_Security
Imports CentralHandlerLibrary

Public Class clsTripPlanEstLine

    ''' <summary>
    ''' lRow is a zero-based row index. When the view has too few rows (for example Count 3 and lRow
    ''' 3), the method returns a new object that keeps its default values. A missing view or table
    ''' is reported using the connector's last error, and a blank object is still returned.
    ''' </summary>
    Public Shared Function Populate_TMS_TripPlanEstLine(ByVal dtvView As DataView, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_TripPlanEstLine
        Dim typTMS_TripPlanEstLine As New cls_TMS_TripPlanEstLine
        Dim drMyRow As DataRowView

        Try
            If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
            ElseIf dtvView.Count > lRow Then
                drMyRow = dtvView.Item(CInt(lRow))

                With typTMS_TripPlanEstLine
                    ' These columns are assigned without a null check, so they must be non-null. A
                    ' DBNull here throws into the Catch below and leaves the object partly filled.
                    .ID = drMyRow("ID")
                    ' Nullable date columns are guarded, so a null value leaves the field at the
                    ' Date default rather than failing.
                    If Not IsDBNull(drMyRow("LineTime")) Then .LineTime = drMyRow("LineTime")
                    .Location = drMyRow("Location").ToString
                    .BreakTypeID = drMyRow("BreakTypeID")
                    .BreakLength = drMyRow("BreakLength")
                    .CompliesFlag = drMyRow("CompliesFlag")
                    .CompCompliesFlag = drMyRow("CompCompliesFlag")
                    .ReasonID = drMyRow("ReasonID")
                    .Notes = drMyRow("Notes").ToString
                    .TripPlanID = drMyRow("TripPlanID")
                    .RuleID = drMyRow("RuleID")
                    If Not IsDBNull(drMyRow("BreachTime")) Then .BreachTime = drMyRow("BreachTime")
                    ' These display fields come only from the query; the insert and update
                    ' builders never write them back.
                    If Not IsDBNull(drMyRow("DispLineDate")) Then ._DispLineDate = drMyRow("DispLineDate")
                    If Not IsDBNull(drMyRow("DispLineTime")) Then ._DispLineTime = drMyRow("DispLineTime")
                    If Not IsDBNull(drMyRow("EndRestTime")) Then ._EndRestTime = drMyRow("EndRestTime")
                End With
                drMyRow = Nothing
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return typTMS_TripPlanEstLine
    End Function

    ''' <summary>
    ''' Each statement is executed by a separate ExecTransaction call. The loop stops at the first
    ''' failed insert and returns False, and this method issues no rollback of the delete or of
    ''' earlier inserts. With an empty PlanLines, only the delete runs and its result is returned.
    ''' </summary>
    Public Shared Function SaveTripPlanEstLines(ByVal typTripPlan As cls_TMS_TripPlan, _
                                                ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""
            Dim bOK As Boolean

            strSQL = GetSQL_Delete_TMS_TripPlanEstLine(typTripPlan.ID, typConnection)
            bOK = typConnection.dbcConnector.ExecTransaction(strSQL)
            If bOK Then
                For I As Integer = 0 To typTripPlan.PlanLines.Count - 1
                    ' Stamps the plan's ID onto the caller's own line objects, so lines of a newly
                    ' saved plan get the right parent ID.
                    typTripPlan.PlanLines.Item(I).TripPlanID = typTripPlan.ID
                    ' Line times are treated as being in the driver's time zone, taken from the
                    ' plan's _DriverTimeZoneID.
                    strSQL = GetSQL_Insert_TMS_TripPlanEstLine(typTripPlan.PlanLines.Item(I), typTripPlan._DriverTimeZoneID, typConnection)
                    bOK = typConnection.dbcConnector.ExecTransaction(strSQL)
                    If bOK = False Then
                        Exit For
                    End If
                Next
            End If

            Return bOK
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' ID is left out of the column list, so the new row's ID is not taken from the object. The
    ''' display fields are not stored either.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_TripPlanEstLine(ByVal typTMS_TripPlanEstLine As cls_TMS_TripPlanEstLine, _
                                                             ByVal lTimeZoneID As Long, _
                                                             ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typTMS_TripPlanEstLine
                strSQL = " INSERT INTO [TMS_TripPlanEstLine] "
                strSQL &= " ( "
                strSQL &= "  [LineTime] "
                strSQL &= ", [Location] "
                strSQL &= ", [BreakTypeID] "
                strSQL &= ", [BreakLength] "
                strSQL &= ", [CompliesFlag] "
                strSQL &= ", [CompCompliesFlag] "
                strSQL &= ", [ReasonID] "
                strSQL &= ", [Notes] "
                strSQL &= ", [TripPlanID] "
                strSQL &= ", [RuleID] "
                strSQL &= ", [BreachTime] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                ' LineTime is converted from the zone lTimeZoneID to UTC, then formatted as a SQL
                ' literal by Date2SQL.
                strSQL &= "  " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(.LineTime, lTimeZoneID, typConnection))
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Location)
                ' Numeric fields are concatenated as they are, while text fields go through
                ' Str2SQL.
                strSQL &= ", " & .BreakTypeID
                strSQL &= ", " & .BreakLength
                strSQL &= ", " & .CompliesFlag
                strSQL &= ", " & .CompCompliesFlag
                strSQL &= ", " & .ReasonID
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                strSQL &= ", " & .TripPlanID
                strSQL &= ", " & .RuleID
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(.BreachTime, lTimeZoneID, typConnection))
                strSQL &= " ) "
            End With
        Catch ex As Exception
            ' On failure the returned text is a LogCriticalError call that names this method. A
            ' caller that executes the result therefore logs the failure instead of writing the
            ' row.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Writes the same columns as the insert builder, with the same UTC conversion, to the single
    ''' row whose ID matches.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_TripPlanEstLine(ByVal typTMS_TripPlanEstLine As cls_TMS_TripPlanEstLine, _
                                                             ByVal lTimeZoneID As Long, _
                                                             ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typTMS_TripPlanEstLine
                strSQL = " UPDATE [TMS_TripPlanEstLine] "
                strSQL &= " SET "
                strSQL &= "  [LineTime] = " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(.LineTime, lTimeZoneID, typConnection))
                strSQL &= ", [Location] = " & typConnection.dbcConnector.Str2SQL(.Location)
                strSQL &= ", [BreakTypeID] = " & .BreakTypeID
                strSQL &= ", [BreakLength] = " & .BreakLength
                strSQL &= ", [CompliesFlag] = " & .CompliesFlag
                strSQL &= ", [CompCompliesFlag] = " & .CompCompliesFlag
                strSQL &= ", [ReasonID] = " & .ReasonID
                strSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                strSQL &= ", [TripPlanID] = " & .TripPlanID
                strSQL &= ", [RuleID] = " & .RuleID
                strSQL &= ", [BreachTime] = " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(.BreachTime, lTimeZoneID, typConnection))
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .ID
            End With
        Catch ex As Exception
            ' As in the insert builder, a failure yields a logging statement instead of the
            ' update.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Deletes by TripPlanID, so it removes every line of the plan, not a single line.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_TripPlanEstLine(ByVal lTripPlanID As Long, _
                                                             ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            strSQL = " DELETE [TMS_TripPlanEstLine] "
            strSQL &= " WHERE "
            strSQL &= " [TripPlanID] = " & lTripPlanID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' The SQL text is the stored statement of the grid definition named grdTripPlanEst. Its
    ''' %LangID%, %TripPlanID% and %TimeZoneID% placeholders are replaced as plain text; for
    ''' example, "TripPlanID = %TripPlanID%" with plan 42 becomes "TripPlanID = 42". Returns Nothing
    ''' on an exception, so callers must check the result.
    ''' </summary>
    Public Shared Function GetTripPlanEstLines(ByVal lTripPlanID As Long, _
                                               ByVal lDriverTimeZoneID As Long, _
                                               ByVal typConnection As clsConnectionVars) As DataView
        Try
            Dim objSQL As cls_SQLStatements = clsGridInfo.GetSQLStatement(" WHERE Name = " & typConnection.dbcConnector.Str2SQL("grdTripPlanEst"), typConnection)
            Dim strSQL As New System.Text.StringBuilder(objSQL.SQL_Statement)

            strSQL.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)
            strSQL.Replace("%TripPlanID%", lTripPlanID)
            strSQL.Replace("%TimeZoneID%", lDriverTimeZoneID)

            Dim dtvView As DataView = typConnection.dbcConnector.GetDataView(strSQL.ToString)
            ' SetDefault and MakeDefault are applied only when a table came back, because they
            ' work on the view's DataSet.
            If Not dtvView Is Nothing AndAlso Not dtvView.Table Is Nothing Then
                gcmlFunction.SetDefault(dtvView.Table.DataSet)
                gcmlFunction.MakeDefault(dtvView.Table.DataSet)
            End If
            Return dtvView
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Builds an empty, row-less view whose column names match those read by
    ''' Populate_TMS_TripPlanEstLine, plus the description and TimePeriod columns. Note that
    ''' BreakLength is Decimal here but Double on the line class.
    ''' </summary>
    Public Shared Function InitialiseDataView(ByVal typConnection As clsConnectionVars) As DataView
        Dim dvView As New DataView

        Try
            Dim ds As New DataSet
            Dim dt As New DataTable("Table")

            dt.Columns.Add(New DataColumn("ID", GetType(System.Int64)))
            dt.Columns.Add(New DataColumn("LineTime", GetType(System.DateTime)))
            dt.Columns.Add(New DataColumn("Location", GetType(String)))
            dt.Columns.Add(New DataColumn("BreakTypeID", GetType(Long)))
            dt.Columns.Add(New DataColumn("BreakLength", GetType(Decimal)))
            dt.Columns.Add(New DataColumn("CompliesFlag", GetType(Integer)))
            dt.Columns.Add(New DataColumn("ReasonID", GetType(Long)))
            dt.Columns.Add(New DataColumn("Notes", GetType(String)))
            dt.Columns.Add(New DataColumn("TripPlanID", GetType(Long)))
            dt.Columns.Add(New DataColumn("CompCompliesFlag", GetType(Integer)))
            dt.Columns.Add(New DataColumn("BreakTypeDesc", GetType(String)))
            dt.Columns.Add(New DataColumn("DispLineDate", GetType(System.DateTime)))
            dt.Columns.Add(New DataColumn("DispLineTime", GetType(System.DateTime)))
            dt.Columns.Add(New DataColumn("ComplyDesc", GetType(String)))
            dt.Columns.Add(New DataColumn("ReasonDesc", GetType(String)))
            dt.Columns.Add(New DataColumn("RuleID", GetType(Long)))
            dt.Columns.Add(New DataColumn("BreachTime", GetType(System.DateTime)))
            dt.Columns.Add(New DataColumn("TimePeriod", GetType(Decimal)))
            dt.Columns.Add(New DataColumn("EndRestTime", GetType(System.DateTime)))

            ' The table must belong to a DataSet because SetDefault is given the DataSet, not the
            ' table.
            ds.Tables.Add(dt)

            dvView = New DataView(dt)
            Call gcmlFunction.SetDefault(ds)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        ' If building the table fails, the returned view has no table, and
        ' Populate_TMS_TripPlanEstLine reports that case as an error.
        Return dvView
    End Function

End Class
