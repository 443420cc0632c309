' Reads and writes the FMS_GL_Calendar table, where each row is a GL period with its year, start
' and end dates, names and seven status IDs. The shared GetSQL_* methods only build statement
' text. UpdateFMS_GL_Calendar and InsertFMS_GL_Calendar pass that text to the connector's ExecSQL.
' The Get* readers build a SELECT, usually through clsGL_CalendarFunction, and turn rows into
' cls_FMS_GL_Calendar objects with its Populate method. Each shared method takes a
' clsConnectionVars that carries both the database connector and the error handler; errors go to
' that handler, and the method returns its starting value instead of throwing. The instance method
' GetDetails serves AdvancedTextBox lookups by ID, period code or short name.
Imports DBConnector

''' <summary>
''' Every member except GetDetails is Shared, so an instance is needed only when the class is handed
''' to an AdvancedTextBox through the iGetDetails interface.
''' </summary>
Public Class clsGL_Calendar
    Implements AdvancedTextBox.iGetDetails

#Region "Update FMS_GL_Calendar"

    ''' <summary>
    ''' Returns True only when ExecSQL reports success. A False from ExecSQL is not an exception, so
    ''' the connector's stored error is fetched with GetErrorException and reported. If the builder
    ''' hit an exception, the text run here is the LogCriticalError call it substitutes, and the
    ''' result reflects whether that call ran.
    ''' </summary>
    Public Shared Function UpdateFMS_GL_Calendar(ByVal typFMS_GL_Calendar As cls_FMS_GL_Calendar, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean = False

        Try

            Dim sSQL As String = ""
            ' The WHERE clause of the generated UPDATE uses the object's ID, so the object must
            ' already hold the key of an existing row; an ID matching no row updates nothing.
            sSQL = GetSQL_Update_FMS_GL_Calendar(typFMS_GL_Calendar, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                bResult = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        Return bResult

    End Function

#End Region

#Region "Insert FMS_GL_Calendar"

    ''' <summary>
    ''' Passes an empty sSQL_YearID so the builder writes the object's own numeric YearID. Error
    ''' handling follows the same pattern as the update: False plus a report, whether ExecSQL
    ''' returns False or throws.
    ''' </summary>
    Public Shared Function InsertFMS_GL_Calendar(ByVal typFMS_GL_Calendar As cls_FMS_GL_Calendar, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean = False

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_FMS_GL_Calendar(typFMS_GL_Calendar, typConnection, "")
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                bResult = True
            Else

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function

#End Region

#Region "Get GLYearID based on GLPeriodID"

    ''' <summary>
    ''' Looks up the year that a period row belongs to. Returns 0 when the ID matches no row or when
    ''' the query fails, so 0 cannot be told apart from a missing period. For example, period ID 37
    ''' stored with YearID 5 yields 5, and an unknown ID yields 0.
    ''' </summary>
    Public Shared Function GetGLYearID(ByVal lGLPeriodID As Long, ByVal typConnection As clsConnectionVars) As Long

        Dim lGLYearID As Long = 0

        Try

            Dim sSQL As String = ""
            Dim dstGLYearID As DataSet
            With typConnection.dbcConnector

                sSQL = "SELECT [YearID] FROM [FMS_GL_Calendar] "
                sSQL &= " WHERE "
                sSQL &= " [ID] = " & lGLPeriodID
                dstGLYearID = .GetDataSet(sSQL)

                ' DatasetIsEmpty gives three outcomes: Error when the query failed, True when
                ' there are no rows, and False when rows exist. Row 0 is read only in the False
                ' branch, which avoids indexing an empty table.
                Select Case .DatasetIsEmpty(dstGLYearID)
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, .GetErrorException, MsgBoxStyle.Critical)

                    Case TrueFalseErrorType.True
                        'Do Nothing

                    Case TrueFalseErrorType.False
                        'GL_YearID
                        lGLYearID = dstGLYearID.Tables(0).Rows(0)("YearID")

                End Select
            End With

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        Return lGLYearID

    End Function

#End Region

#Region "Specific GL_Calendar"

    ''' <summary>
    ''' Gets the Sql to insert the cls_FMS_GL_Calendar
    ''' </summary>
    ''' <returns>Returns the insert sql</returns>
    Public Shared Function GetSQL_Insert_FMS_GL_Calendar( _
                                                        ByVal typFMS_GL_Calendar As cls_FMS_GL_Calendar, _
                                                        ByVal typConnection As clsConnectionVars, _
                                                        Optional ByVal sSQL_YearID As String = ""
                                                        ) As String

        ' The column list and the VALUES list below must stay in the same order, with thirteen
        ' entries each. ID is not listed, so its value is left to the database.
        Dim sSQL As String = ""

        Try
            With typFMS_GL_Calendar

                sSQL = " INSERT INTO [FMS_GL_Calendar] "
                sSQL &= " ( "
                sSQL &= "  [YearID] "
                sSQL &= ", [GLPeriod] "
                sSQL &= ", [PeriodStartDate] "
                sSQL &= ", [PeriodEndDate] "
                sSQL &= ", [PeriodName] "
                sSQL &= ", [PeriodShortName] "
                sSQL &= ", [PeriodStatusID] "
                sSQL &= ", [DebtorsReceiptsStatusID] "
                sSQL &= ", [DebtorsInvoicingStatusID] "
                sSQL &= ", [CreditorsInvoicesStatusID] "
                sSQL &= ", [CreditorsPaymentsStatusID] "
                sSQL &= ", [CreditorStatusID] "
                sSQL &= ", [DebtorStatusID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "

                'Year ID
                If sSQL_YearID = "" Then
                    ' With no override, the numeric YearID property is written.
                    sSQL &= "  " & .YearID
                Else
                    ' A non-empty sSQL_YearID is appended verbatim and unquoted, so the caller can
                    ' supply any SQL expression that yields the year ID in place of a literal.
                    sSQL &= "  " & sSQL_YearID
                End If

                ' Text and date values pass through the connector's Str2SQL and Date2SQL to become
                ' SQL literals. The numeric status IDs below are concatenated as plain numbers.
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.GLPeriod)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.PeriodStartDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.PeriodEndDate)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.PeriodName)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.PeriodShortName)
                sSQL &= ", " & .PeriodStatusID
                sSQL &= ", " & .DebtorsReceiptsStatusID
                sSQL &= ", " & .DebtorsInvoicingStatusID
                sSQL &= ", " & .CreditorsInvoicesStatusID
                sSQL &= ", " & .CreditorsPaymentsStatusID
                sSQL &= ", " & .CreditorStatusID
                sSQL &= ", " & .DebtorStatusID

                sSQL &= " ) "

            End With
        Catch excError As Exception
            ' A half-built statement is discarded and replaced by a call to LogCriticalError
            ' naming this method. A caller that executes the result therefore runs that logging
            ' call instead of a truncated INSERT.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Get the sql to update the cls_FMS_GL_Calendar
    ''' </summary>
    ''' <returns>Returns the update sql</returns>
    Public Shared Function GetSQL_Update_FMS_GL_Calendar( _
                                                        ByVal typFMS_GL_Calendar As cls_FMS_GL_Calendar, _
                                                        ByVal typConnection As clsConnectionVars
                                                        ) As String

        ' Overwrites all thirteen non-key columns of the row whose ID equals the object's ID.
        ' Every value comes from the object, so fields left at their defaults are written as such.
        Dim sSQL As String = ""

        Try
            With typFMS_GL_Calendar

                sSQL = " UPDATE [FMS_GL_Calendar] "
                sSQL &= " SET "
                sSQL &= " [YearID] = " & .YearID & ", "
                sSQL &= " [GLPeriod] = " & typConnection.dbcConnector.Str2SQL(.GLPeriod) & ", "
                sSQL &= " [PeriodStartDate] = " & typConnection.dbcConnector.Date2SQL(.PeriodStartDate) & ", "
                sSQL &= " [PeriodEndDate] = " & typConnection.dbcConnector.Date2SQL(.PeriodEndDate) & ", "
                sSQL &= " [PeriodName] = " & typConnection.dbcConnector.Str2SQL(.PeriodName) & ", "
                sSQL &= " [PeriodShortName] = " & typConnection.dbcConnector.Str2SQL(.PeriodShortName) & ", "
                sSQL &= " [PeriodStatusID] = " & .PeriodStatusID & ", "
                sSQL &= " [DebtorsReceiptsStatusID] = " & .DebtorsReceiptsStatusID & ", "
                sSQL &= " [DebtorsInvoicingStatusID] = " & .DebtorsInvoicingStatusID & ", "
                sSQL &= " [CreditorsInvoicesStatusID] = " & .CreditorsInvoicesStatusID & ", "
                sSQL &= " [CreditorsPaymentsStatusID] = " & .CreditorsPaymentsStatusID & ", "
                sSQL &= " [CreditorStatusID] = " & .CreditorStatusID & ", "
                ' The final assignment has no trailing comma, as the WHERE clause that follows
                ' requires.
                sSQL &= " [DebtorStatusID] = " & .DebtorStatusID & " "
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID

            End With
        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Gets the sql to update the cls_FMS_GL_Calendar
    ''' </summary>
    ''' <returns>Returns the update sql</returns>
    Public Shared Function GetSQL_Update_FMS_GL_Calendar_NonML(ByVal typFMS_GL_Calendar As cls_FMS_GL_Calendar, ByVal typConnection As clsConnectionVars) As String

        ' Unlike GetSQL_Update_FMS_GL_Calendar, this builder first checks that GLPeriod,
        ' PeriodName and PeriodShortName are non-empty. Only the first empty field is reported.
        Dim sSQL As String = ""

        Try
            With typFMS_GL_Calendar

                'Mandatory NonML checks
                If .GLPeriod = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[GLPeriod] cannot be empty.", MsgBoxStyle.Critical)
                    ' Nothing has been built yet, so an empty string comes back. An empty result
                    ' therefore marks a validation failure, while the LogCriticalError text marks
                    ' an exception.
                    Return sSQL
                End If

                If .PeriodName = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[PeriodName] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                If .PeriodShortName = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[PeriodShortName] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                'SQL
                sSQL = " UPDATE [FMS_GL_Calendar] "
                ' This SET list leaves out GLPeriod, PeriodName and PeriodShortName. Those columns
                ' keep their stored values even though the checks above require the object to have
                ' them.
                sSQL &= " SET "
                sSQL &= " [YearID] = " & .YearID & ", "
                sSQL &= " [PeriodStartDate] = " & typConnection.dbcConnector.Date2SQL(.PeriodStartDate) & ", "
                sSQL &= " [PeriodEndDate] = " & typConnection.dbcConnector.Date2SQL(.PeriodEndDate) & ", "
                sSQL &= " [PeriodStatusID] = " & .PeriodStatusID & ", "
                sSQL &= " [DebtorsReceiptsStatusID] = " & .DebtorsReceiptsStatusID & ", "
                sSQL &= " [DebtorsInvoicingStatusID] = " & .DebtorsInvoicingStatusID & ", "
                sSQL &= " [CreditorsInvoicesStatusID] = " & .CreditorsInvoicesStatusID & ", "
                sSQL &= " [CreditorsPaymentsStatusID] = " & .CreditorsPaymentsStatusID & ", "
                sSQL &= " [CreditorStatusID] = " & .CreditorStatusID & ", "
                sSQL &= " [DebtorStatusID] = " & .DebtorStatusID & " "
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID

            End With
        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Get the sql delete to delete the cls_FMS_GL_Calendar
    ''' </summary>
    ''' <returns>Returns the delete sql</returns>
    Public Shared Function GetSQL_Delete_FMS_GL_Calendar( _
                                                        ByVal typFMS_GL_Calendar As cls_FMS_GL_Calendar, _
                                                        ByVal typConnection As clsConnectionVars
                                                        ) As String

        ' Removes the single row whose ID matches the object's ID. DELETE without FROM is accepted
        ' by SQL Server, which the bracketed names and TOP syntax elsewhere target.
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [FMS_GL_Calendar] "
            sSQL &= " WHERE "

            With typFMS_GL_Calendar
                sSQL &= " [ID] = " & .ID
            End With
        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Gets the sql to update the next period's start-date
    ''' </summary>
    ''' <returns>Returns the update sql</returns>
    Public Shared Function GetSQL_UpdateNextPeriodStartDate(ByVal typFMS_GL_Calendar As cls_FMS_GL_Calendar, ByVal typConnection As clsConnectionVars) As String

        ' Keeps the following period contiguous after this period's end date changes. The WHERE
        ' clause finds the row whose start is one second after the old end date, held in
        ' _PeriodEndDate_PreviousValue, and moves that start to one second after the new end date.
        ' For example, if the end moves from 23:59:59 on day D to 23:59:59 on day E, the row that
        ' started at 00:00:00 on day D+1 now starts at 00:00:00 on day E+1.
        Dim sSQL As String = ""

        Try
            With typFMS_GL_Calendar

                sSQL = " UPDATE [FMS_GL_Calendar] "
                sSQL &= " SET "
                sSQL &= " [PeriodStartDate] = " & typConnection.dbcConnector.Date2SQL(.PeriodEndDate.AddSeconds(1)) & " "
                sSQL &= " WHERE "
                ' The match uses the start date, not an ID, so every row with that exact start is
                ' updated. If the previous end value was never recorded, the computed date will
                ' match different rows or none.
                sSQL &= " [PeriodStartDate] = " & typConnection.dbcConnector.Date2SQL(._PeriodEndDate_PreviousValue.AddSeconds(1)) & " "

            End With
        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Sets just one of the seven status columns, chosen by eStatusField, for one period. For
    ''' example, period 12 with PeriodStatus and status 3 gives a statement that sets PeriodStatusID
    ''' = 3 where ID = 12. A field value outside the seven cases appends nothing after SET.
    ''' </summary>
    Public Shared Function GetSQL_UpdateStatus(ByVal lPeriodID As Long, ByVal eStatusField As eGLPeriodStatusField, ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = "UPDATE [FMS_GL_Calendar] "
            sSQL &= " SET "
            Select Case eStatusField
                Case eGLPeriodStatusField.CreditorsInvoicesStatus
                    sSQL &= " CreditorsInvoicesStatusID = " & lStatusID
                Case eGLPeriodStatusField.CreditorsPaymentsStatus
                    sSQL &= " CreditorsPaymentsStatusID =" & lStatusID
                Case eGLPeriodStatusField.DebtorsInvoicingStatus
                    sSQL &= " DebtorsInvoicingStatusID = " & lStatusID
                Case eGLPeriodStatusField.DebtorsReceiptsStatus
                    sSQL &= " DebtorsReceiptsStatusID = " & lStatusID
                Case eGLPeriodStatusField.PeriodStatus
                    sSQL &= " PeriodStatusID = " & lStatusID
                Case eGLPeriodStatusField.CreditorStatus
                    sSQL &= " CreditorStatusID = " & lStatusID
                Case eGLPeriodStatusField.DebtorStatus
                    sSQL &= " DebtorStatusID = " & lStatusID
            End Select
            sSQL &= " WHERE ID = " & lPeriodID

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Writes one status ID to all seven status columns of a period in a single statement. The
    ''' result equals seven GetSQL_UpdateStatus calls with the same arguments.
    ''' </summary>
    Public Shared Function GetSQL_UpdateAllStatus(ByVal lPeriodID As Long, ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = "UPDATE [FMS_GL_Calendar] "
            sSQL &= " SET "
            sSQL &= " CreditorsInvoicesStatusID = " & lStatusID
            sSQL &= ", CreditorsPaymentsStatusID =" & lStatusID
            sSQL &= ", DebtorsInvoicingStatusID = " & lStatusID
            sSQL &= ", DebtorsReceiptsStatusID = " & lStatusID
            sSQL &= ", PeriodStatusID = " & lStatusID
            sSQL &= ", CreditorStatusID = " & lStatusID
            sSQL &= ", DebtorStatusID = " & lStatusID
            sSQL &= " WHERE ID = " & lPeriodID

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

#End Region

#Region "GET CALENDAR FUNCTIONS"

    ''' <summary>
    ''' Gets an array of strongly-typed objects for the given year
    ''' </summary>
    Public Shared Function GetFMS_GL_CalendarByYearID(ByVal lYearID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_GL_Calendar()

        ' Bounds of -1 make a zero-length array, not Nothing, so a year with no periods returns an
        ' empty array.
        Dim typCalendar(-1) As cls_FMS_GL_Calendar

        Try

            Dim sSQL As String = ""
            ' The search clause must include the WHERE keyword itself. -1 is passed in the
            ' row-limit position, matching the default of GetFMS_GL_Calendars.
            sSQL = clsGL_CalendarFunction.GetSQL_FMS_GL_Calendar(typConnection, " WHERE [YearID] = " & lYearID, -1)

            Dim dstCalendar As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ReDim typCalendar(-1)

            For il As Integer = 0 To dstCalendar.Tables(0).Rows.Count - 1
                ' The array grows by one slot per row, and the index matches the row number passed
                ' to Populate. If an exception occurs mid-loop, the rows filled so far are still
                ' returned.
                ReDim Preserve typCalendar(il)
                typCalendar(il) = clsGL_CalendarFunction.Populate_FMS_GL_Calendar(dstCalendar, typConnection, il, False)
            Next

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typCalendar

    End Function

    ''' <summary>
    ''' Gets a single strongly-typed object by its ID
    ''' </summary>
    Public Shared Function GetFMS_GL_Calendar(ByVal lFMS_GL_CalendarID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_GL_Calendar

        Dim typFMS_GL_Calendar As New cls_FMS_GL_Calendar

        Try

            ' Delegates to the search-clause overload. The fresh object created above is returned
            ' only if that call throws.
            typFMS_GL_Calendar = GetFMS_GL_Calendar(" WHERE [ID] = " & lFMS_GL_CalendarID, typConnection)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typFMS_GL_Calendar

    End Function

    ''' <summary>
    ''' Gets a single strongly-typed object based on the search clause. This must be pre-defined
    ''' </summary>
    Public Shared Function GetFMS_GL_Calendar(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_GL_Calendar

        Dim typFMS_GL_Calendar As New cls_FMS_GL_Calendar

        Try

            Dim sSQL As String = ""
            ' The caller's clause is placed as-is into the SELECT built by clsGL_CalendarFunction,
            ' so it must start with WHERE, as the ID overload's clause does.
            sSQL = clsGL_CalendarFunction.GetSQL_FMS_GL_Calendar(typConnection, sSearchClause, -1)
            ' Only row index 0 is populated, so when the clause matches several rows, the rest are
            ' ignored.
            typFMS_GL_Calendar = clsGL_CalendarFunction.Populate_FMS_GL_Calendar(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0, False)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typFMS_GL_Calendar

    End Function

    ''' <summary>
    ''' Get a collection of cls_FMS_GL_Calendar
    ''' </summary>
    Public Shared Function GetFMS_GL_Calendars(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars, Optional ByVal iTopRows As Integer = -1) As Generic.List(Of cls_FMS_GL_Calendar)

        ' The list starts empty, so no match or a failed query returns an empty list, not Nothing.
        ' An exception mid-loop returns the objects added before it.
        Dim colCalendars As New Generic.List(Of cls_FMS_GL_Calendar)

        Try
            Dim typCalendar As cls_FMS_GL_Calendar
            Dim sSQL As String = ""
            ' iTopRows is passed straight to the SQL builder; the default -1 is the same value the
            ' other readers pass.
            sSQL = clsGL_CalendarFunction.GetSQL_FMS_GL_Calendar(typConnection, sSearchClause, iTopRows)
            Dim dstCalendar As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            For iCounter As Integer = 0 To dstCalendar.Tables(0).Rows.Count - 1
                typCalendar = clsGL_CalendarFunction.Populate_FMS_GL_Calendar(dstCalendar, typConnection, iCounter, False)
                colCalendars.Add(typCalendar)
            Next

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        Return colCalendars

    End Function

    ''' <summary>
    ''' Get basic cls_FMS_GL_Calendar with minimal details (for report purposes)
    ''' </summary>
    Public Shared Function GetBasicDetails(ByVal lPeriodID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_GL_Calendar

        ' Builds its own SELECT with ID and the thirteen stored columns and no join to the
        ' language table. It then populates from row 0 with True as the last Populate argument,
        ' where the other readers pass False.
        Dim typCalendar As New cls_FMS_GL_Calendar

        Try
            Dim sSQL As String = ""

            sSQL = "SELECT "
            sSQL &= "  ID "
            sSQL &= ", [YearID] "
            sSQL &= ", [GLPeriod] "
            sSQL &= ", [PeriodStartDate] "
            sSQL &= ", [PeriodEndDate] "
            sSQL &= ", [PeriodName] "
            sSQL &= ", [PeriodShortName] "
            sSQL &= ", [PeriodStatusID] "
            sSQL &= ", [DebtorsReceiptsStatusID] "
            sSQL &= ", [DebtorsInvoicingStatusID] "
            sSQL &= ", [CreditorsInvoicesStatusID] "
            sSQL &= ", [CreditorsPaymentsStatusID] "
            sSQL &= ", [CreditorStatusID] "
            sSQL &= ", [DebtorStatusID] "
            sSQL &= "FROM "
            sSQL &= " FMS_GL_Calendar "
            sSQL &= " WHERE ID = " & lPeriodID

            typCalendar = clsGL_CalendarFunction.Populate_FMS_GL_Calendar(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0, True)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typCalendar

    End Function

#End Region

#Region "GetDetails"

    ''' <summary>
    ''' lID, sCode and sDescription are inputs for the chosen search field and outputs on success.
    ''' Returns True only when exactly one period matches, and then writes back its GLPeriod, short
    ''' name and ID. It returns False when there is no match, when there are several, or on error.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, _
                       ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try

            Dim sSQL As String = ""

            'Initialize search
            If eSearch <> AdvancedTextBox.eSearchField.ID Then
                ' For code and description searches, the join query is wrapped as a derived table.
                ' The outer WHERE can then filter on the computed PeriodShortName column, which a
                ' WHERE clause in the same SELECT could not reference. TOP 2 is enough to tell a
                ' unique match from an ambiguous one without reading every match.
                sSQL &= " SELECT TOP 2 * FROM ("
            End If

            'The Select and default fields
            sSQL &= " SELECT "
            sSQL &= "  [CAL].[ID] "

            'The code and description fields
            sSQL &= ", [CAL].[GLPERIOD] "
            ' The short name comes from clsCommonFunctions.GetSQL_MLField over the base and
            ' language tables. The outer filter and the row read below both expect its result
            ' column to be named PeriodShortName.
            sSQL &= "  , " & clsCommonFunctions.GetSQL_MLField(chlHandler, "PeriodShortName", "CAL", "CAL_ML", "PeriodShortName")

            sSQL &= " FROM "
            sSQL &= "   [FMS_GL_CALENDAR] AS [CAL] "
            sSQL &= "   LEFT JOIN "
            sSQL &= "   [FMS_GL_CALENDAR_ML] AS [CAL_ML] "
            sSQL &= "   ON "
            sSQL &= "   ( "
            sSQL &= "      [CAL].ID = [CAL_ML].[FMS_GL_CalendarID] "
            ' The LEFT JOIN keeps periods that have no language row for the current language. Only
            ' language rows for the handler's current language are joined.
            sSQL &= "      AND [CAL_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID
            sSQL &= "   ) "

            'Identification of the appropriate code-description
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                ' An ID search needs no derived table; the inner query is filtered directly by the
                ' period ID.
                sSQL &= " WHERE [CAL].[ID] = " & lID

            Else
                sSQL &= " ) As [GL_CALENDAR] "
                sSQL &= " WHERE "

                ' Only the Code and Description fields add a condition, so any other field leaves
                ' the outer WHERE with nothing after it.
                Select Case eSearch

                    Case AdvancedTextBox.eSearchField.Code
                        sSQL &= " [GLPeriod] = " & chlHandler.DatabaseObject.Str2SQL(sCode)

                    Case AdvancedTextBox.eSearchField.Description
                        sSQL &= " [PeriodShortName] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)

                End Select

            End If

            Dim dstTemp As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dstTemp)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case TrueFalseErrorType.True
                    Return False

                Case TrueFalseErrorType.False
                    'Retrieve details

                    'More than 1 record
                    If dstTemp.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If

                    ' The output values are assigned only after uniqueness is confirmed, so a
                    ' False result never leaves partial output.
                    sCode = dstTemp.Tables(0).Rows(0)("GLPERIOD")
                    sDescription = dstTemp.Tables(0).Rows(0)("PeriodShortName")
                    lID = dstTemp.Tables(0).Rows(0)("ID")

                    Return True

            End Select

        Catch excError As Exception
            ' Exceptions here are reported with an exclamation style instead of the critical style
            ' used elsewhere, and execution falls through to return False.
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Exclamation)
        End Try

        ' Reached only after a caught exception, because every branch of the Select above returns.
        GetDetails = False

    End Function

#End Region

End Class
