''' <summary>
''' Reads, builds SQL for and saves production-line year records, together with their calendar
''' periods and days. Loading runs from GetSQL_MFG_ProductionLineYear through the connector's
''' GetDataSet into Populate_MFG_ProductionLineYearList. That method turns rows into objects that
''' the single-item and by-ID getters then narrow or extend with periods. SaveCalendar writes the
''' year, its periods and its days as one SQL batch through CompleteTransaction, so the statements
''' must stay in dependency order inside the batch. Each method shares the connector and error
''' handler carried by typConnection. The SQL builders return an EXEC LogCriticalError statement in
''' place of text they failed to build.
''' </summary>
Public Class clsMFGProductionLineYear

    ''' <summary>
    ''' Maps each row of the first table to a new object, in row order. Only StartDate, EndDate and
    ''' LastUpdated are checked for DBNull; those left null keep the object's default value. Any
    ''' other column is assigned directly, so a failing conversion ends the loop in the catch, and
    ''' the rows mapped up to that point are still returned. An empty or failed dataset gives an
    ''' empty list.
    ''' </summary>
    Public Shared Function Populate_MFG_ProductionLineYearList(ByVal dtsDataset As DataSet, _
         ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As List(Of cls_MFG_ProductionLineYear)
        Dim lst_MFG_ProductionLineYear As New List(Of cls_MFG_ProductionLineYear)
        Dim typDBCReturn As DBConnector.TrueFalseErrorType

        Try
            ' DatasetIsEmpty answers in three states: False means the table has rows, True means
            ' it is empty and nothing is added, and Error means the query failed and the connector
            ' holds the exception.
            typDBCReturn = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case typDBCReturn
                Case DBConnector.TrueFalseErrorType.False
                    ' TrueFalseErrorType.False - dataset is not empty
                    For Each dtrDataRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typ_MFG_ProductionLineYear As New cls_MFG_ProductionLineYear
                        ' ID
                        typ_MFG_ProductionLineYear.ID = dtrDataRow("ID")
                        ' Name
                        typ_MFG_ProductionLineYear.Name = dtrDataRow("Name").ToString
                        ' StartDate
                        If Not IsDBNull(dtrDataRow("StartDate")) Then typ_MFG_ProductionLineYear.StartDate = dtrDataRow("StartDate")
                        ' EndDate
                        If Not IsDBNull(dtrDataRow("EndDate")) Then typ_MFG_ProductionLineYear.EndDate = dtrDataRow("EndDate")
                        ' NoOfPeriods
                        typ_MFG_ProductionLineYear.NoOfPeriods = dtrDataRow("NoOfPeriods")
                        ' StatusID
                        typ_MFG_ProductionLineYear.StatusID = dtrDataRow("StatusID")
                        ' LastUpdated
                        If Not IsDBNull(dtrDataRow("LastUpdated")) Then typ_MFG_ProductionLineYear.LastUpdated = dtrDataRow("LastUpdated")
                        ' ParentYearID
                        typ_MFG_ProductionLineYear.ParentYearID = dtrDataRow("ParentYearID")
                        ' ProductionLineID
                        typ_MFG_ProductionLineYear.ProductionLineID = dtrDataRow("ProductionLineID")
                        ' RevisionNumber
                        typ_MFG_ProductionLineYear.RevisionNumber = dtrDataRow("RevisionNumber")
                        ' Active
                        typ_MFG_ProductionLineYear.Active = dtrDataRow("Active")

                        lst_MFG_ProductionLineYear.Add(typ_MFG_ProductionLineYear)
                        dtrDataRow = Nothing
                    Next
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lst_MFG_ProductionLineYear
    End Function

    ''' <summary>
    ''' Returns the Boolean from CompleteTransaction, or False if building the batch throws. Period
    ''' default values of zero are replaced on typYear's own _Calendar entries before their SQL is
    ''' built.
    ''' </summary>
    Public Shared Function SaveCalendar(ByVal typYear As cls_MFG_ProductionLineYear, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        ' nActiveCalendarID keeps the current row's ID only when saving as a new revision;
        ' otherwise it is zeroed so the deactivation step after the With block is skipped. For
        ' example, ID 42 saved as a new revision inserts a fresh year row and then sets Active = 0
        ' on row 42.
        Dim nActiveCalendarID As Long = typYear.ID
        If Not typYear._IsNewRevision Then nActiveCalendarID = 0
        Try
            Dim typParam As New ManageParameters.cls_Param
            ' The production line's parameter record supplies the defaults: NumField2 gives daily
            ' stages and NumField1 gives daily quantity, for any period whose own value is zero.
            typParam = ManageParameters.clsParam.GetParam(typYear.ProductionLineID, "MFG_PRODUCTION_LINE", typConnection.chlHandler)

            Dim decDefaultDailyStages As Decimal = 0
            Dim decDefaultDailyQty As Decimal = 0

            decDefaultDailyStages = typParam.NumField2
            decDefaultDailyQty = typParam.NumField1

            Dim sSQL As String = ""
            With typYear
                ' A new year (ID 0) or a new revision takes the insert path; an existing year
                ' takes the update path.
                If .ID = 0 Or ._IsNewRevision Then
                    ' The year insert comes first and @GLYearID captures @@IDENTITY straight after
                    ' it, before any other insert runs in the batch. Every period and day insert
                    ' below receives " @GLYearID " and so is tied to the newly inserted year row.
                    sSQL = "DECLARE @GLYearID AS BIGINT " & vbCrLf
                    sSQL = sSQL & GetSQL_Insert_MFG_ProductionLineYear(typYear, typConnection) & vbCrLf
                    sSQL = sSQL & " SET  @GLYearID  = @@IDENTITY " & vbCrLf & vbCrLf
                    '---------------------------------------------------------------------
                    For iIndex As Integer = 0 To ._Calendar.Length - 1
                        ' Zero is treated as unset, so only periods without their own stage or
                        ' quantity value take the production line defaults.
                        If ._Calendar(iIndex).DefaultDailyStages = 0 Then
                            ._Calendar(iIndex).DefaultDailyStages = decDefaultDailyStages
                        End If
                        If ._Calendar(iIndex).DefaultDailyQty = 0 Then
                            ._Calendar(iIndex).DefaultDailyQty = decDefaultDailyQty
                        End If
                        sSQL = sSQL & clsMFGProductionLineCalendar.GetSQL_Insert_MFG_ProductionLineCalendar(._Calendar(iIndex), typConnection, " @GLYearID ") & vbCrLf
                        ' On this path every day of every period is inserted, each one linked to
                        ' the same @GLYearID.
                        For iDayIndex As Integer = 0 To ._Calendar(iIndex)._Day.Length - 1
                            sSQL = sSQL & clsMFGProductionLineDay.GetSQL_Insert_MFG_ProductionLineDay(._Calendar(iIndex)._Day(iDayIndex), typConnection, " @GLYearID ") & vbCrLf
                        Next
                    Next
                Else
                    ' Updates the year row, then shifts the line's following year so that it still
                    ' starts the day after this year's new EndDate.
                    sSQL = GetSQL_Update_MFG_ProductionLineYear(typYear, typConnection) & vbCrLf & vbCrLf
                    sSQL = sSQL & GetSQL_UpdateNextYearsStartDate(typYear, typConnection) & vbCrLf & vbCrLf

                    'update all but save only the new periods
                    For iIndex As Integer = 0 To ._Calendar.Length - 1
                        If ._Calendar(iIndex).DefaultDailyStages = 0 Then
                            ._Calendar(iIndex).DefaultDailyStages = decDefaultDailyStages
                        End If
                        If ._Calendar(iIndex).DefaultDailyQty = 0 Then
                            ._Calendar(iIndex).DefaultDailyQty = decDefaultDailyQty
                        End If
                        If (._Calendar(iIndex).ID = 0 Or ._IsNewRevision) Then
                            sSQL = sSQL & clsMFGProductionLineCalendar.GetSQL_Insert_MFG_ProductionLineCalendar(._Calendar(iIndex), typConnection, "") & vbCrLf & vbCrLf
                        Else
                            sSQL = sSQL & clsMFGProductionLineCalendar.GetSQL_Update_MFG_ProductionLineCalendar(._Calendar(iIndex), typConnection) & vbCrLf & vbCrLf

                            ' Only when the last period is an existing one is the start date of
                            ' the period after it moved to follow its new end.
                            If iIndex = ._Calendar.Length - 1 Then
                                sSQL = sSQL & clsMFGProductionLineCalendar.GetSQL_UpdateNextPeriodStartDate(._Calendar(iIndex), typConnection) & vbCrLf & vbCrLf
                            End If
                        End If
                    Next
                End If
            End With
            ' nActiveCalendarID is nonzero only for a new revision, so this appends the
            ' deactivation of the old row after the new rows' inserts, within the same
            ' transaction.
            If nActiveCalendarID > 0 And typYear._IsNewRevision Then
                sSQL = sSQL & vbCrLf & "UPDATE [MFG_ProductionLineYear] SET Active = 0 WHERE ID = " & nActiveCalendarID
            End If
            ' The whole batch succeeds or fails as one unit inside CompleteTransaction.
            bReturn = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Returns the ID of an active year on the same production line, other than typYear itself,
    ''' that matches both bracketed date tests; returns 0 when none exists or on error. For example,
    ''' an existing year ending after the new StartDate satisfies the first bracket, and one
    ''' starting before the new EndDate satisfies the second. A new year with ID 0 is compared
    ''' against every row.
    ''' </summary>
    Public Shared Function CheckOverLapID(typYear As cls_MFG_ProductionLineYear, ByVal typConnection As clsConnectionVars) As Long
        Dim nReturn As Long = 0
        Dim dtsDataset As DataSet
        Dim sSQL As String = ""
        Dim typTFE As DBConnector.TrueFalseErrorType
        Try
            'Exact period match 
            sSQL = " SELECT ID FROM [MFG_ProductionLineYear] WHERE Active = 1 AND ProductionLineID = " & typYear.ProductionLineID
            sSQL = sSQL & " AND ID <> " & typYear.ID
            sSQL = sSQL & " And (StartDate >= " & typConnection.dbcConnector.Date2SQL(typYear.StartDate) & " or EndDate >= " & typConnection.dbcConnector.Date2SQL(typYear.StartDate) & ")"
            sSQL = sSQL & " And (StartDate <= " & typConnection.dbcConnector.Date2SQL(typYear.EndDate) & " or EndDate <= " & typConnection.dbcConnector.Date2SQL(typYear.EndDate) & ")"
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            typTFE = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case typTFE
                Case DBConnector.TrueFalseErrorType.Error
                    ' TrueFalseErrorType.Error - just alert user
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    ' Only the first returned row is used, and the query has no ORDER BY, so with
                    ' several matches any one of their IDs may come back.
                    nReturn = dtsDataset.Tables(0).Rows(0).Item("ID")
                Case DBConnector.TrueFalseErrorType.True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return nReturn

    End Function


    ''' <summary>
    ''' Finds the row on this production line whose StartDate is the day after
    ''' _EndDate_PreviousValue and moves it to the day after the new EndDate. For example, if
    ''' EndDate moves ten days later, that following year's start also moves ten days later. Neither
    ''' Active nor ID is in the WHERE clause, so every matching row on the line changes.
    ''' </summary>
    Public Shared Function GetSQL_UpdateNextYearsStartDate(ByVal typMFGProductionLineYear As cls_MFG_ProductionLineYear, _
        ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typMFGProductionLineYear
                sSQL = " UPDATE [MFG_ProductionLineYear] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & " [StartDate] = " & typConnection.dbcConnector.Date2SQL(.EndDate.AddDays(1)) & " "
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [StartDate] = " & typConnection.dbcConnector.Date2SQL(._EndDate_PreviousValue.AddDays(1)) & " "
                sSQL = sSQL & " AND [ProductionLineID] = " & .ProductionLineID
            End With
        Catch ex As Exception
            ' On failure the returned text is a logging call naming this method, so a batch that
            ' embeds it still runs and records the error.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Updates only the year row, in its own transaction; periods and days are untouched. A failed
    ''' execute or a failed commit both lead to a rollback and an error report drawn from the
    ''' connector.
    ''' </summary>
    Public Shared Function UpdateMFG_ProductionLineYear( _
         ByVal typMFG_ProductionLineYear As cls_MFG_ProductionLineYear, _
         ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_MFG_ProductionLineYear(typMFG_ProductionLineYear, typConnection)
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bReturn Then
                bReturn = typConnection.dbcConnector.CommitTransaction()
            End If

            If bReturn = False Then
                typConnection.dbcConnector.RollbackTransaction()
                ' the update did not work - explain to user and log
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' The rollback also runs here, so an exception from BeginTransaction, the builder or
            ' ExecTransaction leaves no open transaction behind.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Same flow as the update method, but inserts a single year row with no periods or days.
    ''' </summary>
    Public Shared Function InsertMFG_ProductionLineYear( _
         ByVal typMFG_ProductionLineYear As cls_MFG_ProductionLineYear, _
         ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_MFG_ProductionLineYear(typMFG_ProductionLineYear, typConnection)
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bReturn Then
                bReturn = typConnection.dbcConnector.CommitTransaction()
            End If

            If bReturn = False Then
                typConnection.dbcConnector.RollbackTransaction()
                ' the update did not work - explain to user and log
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' Unlike the update method, this clears the connector's stored error after
                ' reporting it.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    Public Shared Function GetSQL_Insert_MFG_ProductionLineYear( _
         ByVal typMFG_ProductionLineYear As cls_MFG_ProductionLineYear, _
         ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            With typMFG_ProductionLineYear
                sSQL = " INSERT INTO [MFG_ProductionLineYear] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [Name] "
                sSQL = sSQL & ", [StartDate] "
                sSQL = sSQL & ", [EndDate] "
                sSQL = sSQL & ", [NoOfPeriods] "
                sSQL = sSQL & ", [StatusID] "
                sSQL = sSQL & ", [LastUpdated] "
                sSQL = sSQL & ", [ParentYearID] "
                sSQL = sSQL & ", [ProductionLineID] "
                sSQL = sSQL & ", [RevisionNumber] "
                sSQL = sSQL & ", [Active] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                ' Name - Text
                sSQL = sSQL & "  " & typConnection.dbcConnector.Str2SQL(.Name)
                ' StartDate - Date
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.StartDate)
                ' EndDate - Date
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.EndDate)
                ' NoOfPeriods - Whole Number
                sSQL = sSQL & ", " & .NoOfPeriods
                ' StatusID - Whole Number
                sSQL = sSQL & ", " & .StatusID
                ' LastUpdated - Date
                sSQL = sSQL & ", getdate() "
                ' ParentYearID - Whole Number
                sSQL = sSQL & ", " & .ParentYearID
                ' ProductionLineID - Whole Number
                sSQL = sSQL & ", " & .ProductionLineID
                ' RevisionNumber - Whole Number
                sSQL = sSQL & ", " & .RevisionNumber
                ' Active - Whole Number
                sSQL = sSQL & ", " & .Active
                ' The statement ends here with no trailing separator, so a caller that appends
                ' more SQL must add its own line break, as SaveCalendar does with vbCrLf.
                sSQL = sSQL & " ) "
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function


    ''' <summary>
    ''' Overwrites every column except ID on the row with the object's ID. An ID of 0 gives a WHERE
    ''' clause for ID 0, and LastUpdated again comes from getdate().
    ''' </summary>
    Public Shared Function GetSQL_Update_MFG_ProductionLineYear( _
         ByVal typMFG_ProductionLineYear As cls_MFG_ProductionLineYear, _
         ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            With typMFG_ProductionLineYear
                sSQL = " UPDATE [MFG_ProductionLineYear] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL = sSQL & ", [StartDate] = " & typConnection.dbcConnector.Date2SQL(.StartDate)
                sSQL = sSQL & ", [EndDate] = " & typConnection.dbcConnector.Date2SQL(.EndDate)
                sSQL = sSQL & ", [NoOfPeriods] = " & .NoOfPeriods
                sSQL = sSQL & ", [StatusID] = " & .StatusID
                sSQL = sSQL & ", [LastUpdated] = getdate() "
                sSQL = sSQL & ", [ParentYearID] = " & .ParentYearID
                sSQL = sSQL & ", [ProductionLineID] = " & .ProductionLineID
                sSQL = sSQL & ", [RevisionNumber] = " & .RevisionNumber
                sSQL = sSQL & ", [Active] = " & .Active
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Deletes by ID alone; it builds no statement for the year's period or day rows.
    ''' </summary>
    Public Shared Function GetSQL_Delete_MFG_ProductionLineYear( _
         ByVal typMFG_ProductionLineYear As cls_MFG_ProductionLineYear, _
         ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            With typMFG_ProductionLineYear
                sSQL = " DELETE [MFG_ProductionLineYear] "
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] = " & .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' sCondition is appended directly after the FROM clause. It therefore needs its own leading
    ''' space and keyword, such as " WHERE ...", and an empty value selects every row. The selected
    ''' column names match those that Populate_MFG_ProductionLineYearList reads.
    ''' </summary>
    Public Shared Function GetSQL_MFG_ProductionLineYear( _
    ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSelect As String = ""

        Try
            sSelect = " SELECT "
            sSelect = sSelect & "  [ID] "
            sSelect = sSelect & ", [Name] "
            sSelect = sSelect & ", [StartDate] "
            sSelect = sSelect & ", [EndDate] "
            sSelect = sSelect & ", [NoOfPeriods] "
            sSelect = sSelect & ", [StatusID] "
            sSelect = sSelect & ", [LastUpdated] "
            sSelect = sSelect & ", [ParentYearID] "
            sSelect = sSelect & ", [ProductionLineID] "
            sSelect = sSelect & ", [RevisionNumber] "
            sSelect = sSelect & ", [Active] "
            sSelect = sSelect & " FROM [MFG_ProductionLineYear] "
            sSelect = sSelect & sCondition

        Catch ex As Exception
            sSelect = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSelect
    End Function
    ''' <summary>
    ''' Loads the year by ID and then attaches its periods from the calendar class. When no year row
    ''' exists, the result is a blank object whose _Calendar is still filled by the same ID.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineYear(ByVal lYearID As Long, ByVal typConnection As clsConnectionVars) As cls_MFG_ProductionLineYear
        Dim typReturn As New cls_MFG_ProductionLineYear
        Try
            typReturn = GetMFG_ProductionLineYear(" WHERE [ID] = " & lYearID, typConnection)
            typReturn._Calendar = clsMFGProductionLineCalendar.GetMFG_ProductionLineCalendar_ByYearID(lYearID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function
    ''' <summary>
    ''' Returns the first mapped row, or a new blank object when there are none. Because the
    ''' populate method handles its own query errors, a failed query also gives the blank object.
    ''' Nothing comes back only when an exception reaches this method's catch.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineYear( _
   ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_MFG_ProductionLineYear

        Dim sSelect As String

        Dim lst_MFG_ProductionLineYear As New List(Of cls_MFG_ProductionLineYear)

        Try
            sSelect = ""
            sSelect = GetSQL_MFG_ProductionLineYear(typConnection, sSearchClause)
            lst_MFG_ProductionLineYear = Populate_MFG_ProductionLineYearList(typConnection.dbcConnector.GetDataSet(sSelect), typConnection, 0)
            If lst_MFG_ProductionLineYear.Count > 0 Then
                Return lst_MFG_ProductionLineYear.Item(0)
            End If

            Return New cls_MFG_ProductionLineYear
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Same query flow as the single-item getter, but returns every mapped row; it is empty when
    ''' nothing matches or an error occurs.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineYearList( _
           ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_MFG_ProductionLineYear)

        Dim sSelect As String

        Dim lst_MFG_ProductionLineYear As New List(Of cls_MFG_ProductionLineYear)

        Try
            sSelect = ""
            sSelect = GetSQL_MFG_ProductionLineYear(typConnection, sSearchClause)
            lst_MFG_ProductionLineYear = Populate_MFG_ProductionLineYearList(typConnection.dbcConnector.GetDataSet(sSelect), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lst_MFG_ProductionLineYear

    End Function
    ''' <summary>
    ''' Reports whether any year row has this Name and an ID other than lExceptID. The check spans
    ''' every production line and both active and inactive rows. With the default lExceptID of 0,
    ''' only a row with ID 0 is excluded. A failed query is reported and then returns False, the
    ''' same result as a name that is not found.
    ''' </summary>
    Public Shared Function IsExist_MFG_ProductionLineYear(ByVal sCode As String, _
                                     ByVal typConnection As clsConnectionVars, _
                                     Optional ByVal lExceptID As Long = 0) As Boolean
        Dim bReturnTFC As Boolean = False
        Dim sSelect As String = ""
        Try
            ' check if name exists
            sSelect = GetSQL_MFG_ProductionLineYear(typConnection, " WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            Dim dts As DataSet = typConnection.dbcConnector.GetDataSet(sSelect)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)
                Case DBConnector.TrueFalseErrorType.Error
                    ' check failed - explain to user and exit function
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturnTFC
    End Function

    ''' <summary>
    ''' True when an active year on this production line has at least one active day on or after
    ''' dteStartDate with a DefaultDailyQty above zero. TOP 2 and ORDER BY only limit and sort the
    ''' rows; the answer depends solely on whether any row exists. Errors and the empty case both
    ''' return False.
    ''' </summary>
    Public Shared Function HasCalendarBeenSetUp(ByVal lProductionLineID As Long, ByVal dteStartDate As Date, _
        ByVal typConnection As clsConnectionVars) As Boolean
        Dim dtsDatasetTFE As DataSet
        Dim sSQL As String
        Dim typTFE As DBConnector.TrueFalseErrorType
        Try
            sSQL = " SELECT Top 2 MFG_ProductionLineDay.* From MFG_ProductionLineYear "
            sSQL = sSQL & " INNER JOIN MFG_ProductionLineDay ON MFG_ProductionLineDay.ProductionLineYearID = MFG_ProductionLineYear.ID "
            sSQL = sSQL & " WHERE MFG_ProductionLineYear.Active = " & 1 & " AND MFG_ProductionLineDay.Active = 1 "
            sSQL = sSQL & " AND MFG_ProductionLineYear.ProductionLineID = " & lProductionLineID
            sSQL = sSQL & " AND MFG_ProductionLineDay.DefaultDailyQty > 0 "
            sSQL = sSQL & " AND MFG_ProductionLineDay.DayDate >= " & typConnection.dbcConnector.Date2SQL(dteStartDate)
            sSQL = sSQL & " Order By StartDate "

            dtsDatasetTFE = typConnection.dbcConnector.GetDataSet(sSQL)
            typTFE = typConnection.dbcConnector.DatasetIsEmpty(dtsDatasetTFE)
            Select Case typTFE
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    Return True
                Case Else
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

End Class
