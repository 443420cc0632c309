''' <summary>
''' Maps rows of the [DWZ_Report] table to cls_DWZ_Report objects and back, building SELECT, INSERT,
''' UPDATE and DELETE text as strings and running it through typConnection.dbcConnector. Reads go
''' from GetSQL_DWZReport to GetDataSet to Populate_DWZReport; GetDWZReport then also loads the
''' builder, criteria, columns and task schedule, while GetReports_Lite returns parent objects only.
''' Writes open a transaction, run the generated INSERT or UPDATE, then SaveCriteria and the
''' schedule save, and commit only when every step reported success, otherwise rolling back. Each
''' method catches its own exceptions and reports them through chlHandler.Err_Handler, so callers
''' see failure as a False result, an unfilled object or a SQL string replaced by an EXEC
''' LogCriticalError call. GetDetails serves the AdvancedTextBox lookup interface by resolving one
''' report from its ID or Name.
''' </summary>
Public Class clsDWZ_Report
    Implements AdvancedTextBox.iGetDetails


#Region "DWZ_Report Population and Saving"

    ''' <summary>
    ''' Fills a new report from row lRow of the first table. On an empty dataset or a connector
    ''' error it returns the newly constructed object unfilled, so callers get an object in every
    ''' case. Only LastUpdated and CreatedDate are checked for DBNull; an exception on any later
    ''' column is caught below and leaves the fields assigned before it in place.
    ''' </summary>
    Public Shared Function Populate_DWZReport(ByVal dtsDataset As DataSet, typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_DWZ_Report
        Dim typDWZ_Report As New cls_DWZ_Report(typConnection)

        Try
            ' DatasetIsEmpty answers with three states, so an error is told apart from a dataset
            ' with no rows.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)


                ' On a connector error the stored exception is reported and the unfilled object
                ' falls through to be returned.
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case DBConnector.TrueFalseErrorType.True
                    'no records found

                Case DBConnector.TrueFalseErrorType.False
                    ' lRow must be a valid index into the first table's rows; an index past the
                    ' end throws and is caught below. GetReports_Lite passes each index from 0 to
                    ' Count - 1, other callers rely on the default 0.
                    With dtsDataset.Tables(0).Rows.Item(lRow)

                        'popoulate the properties with data values



                        typDWZ_Report.ID = .Item("ID")
                        ' _Orig_ID and _Orig_TypeID hold the values as loaded, so they stay
                        ' available after ID or TypeID are edited on the object.
                        typDWZ_Report._Orig_ID = .Item("ID")
                        typDWZ_Report.DWZBuilderID = .Item("DWZBuilderID")
                        ' ToString turns a DBNull Name or Description into an empty string,
                        ' whereas the direct assignments below need a value of a convertible type.
                        typDWZ_Report.Name = .Item("Name").ToString()
                        typDWZ_Report.Description = .Item("Description").ToString()
                        typDWZ_Report.OperatorType = .Item("OperatorType")
                        typDWZ_Report.TypeID = .Item("TypeID")
                        typDWZ_Report._Orig_TypeID = .Item("TypeID")
                        typDWZ_Report.IsModified = .Item("IsModified")
                        ' When the column is NULL, LastUpdated keeps the value the new object
                        ' already held; CreatedDate below works the same way.
                        If Not IsDBNull(.Item("LastUpdated")) Then typDWZ_Report.LastUpdated = .Item("LastUpdated")
                        typDWZ_Report.LastUserID = .Item("LastUserID")
                        If Not IsDBNull(.Item("CreatedDate")) Then typDWZ_Report.CreatedDate = .Item("CreatedDate")
                        typDWZ_Report.CreatedByID = .Item("CreatedByID")
                        typDWZ_Report.ExportHTML = .Item("ExportHTML")
                        typDWZ_Report.ExportPDF = .Item("ExportPDF")
                        typDWZ_Report.ExportTXT = .Item("ExportTXT")
                        typDWZ_Report.ExportXLSX = .Item("ExportXLSX")
                        typDWZ_Report.ExportFilePath = .Item("ExportFilePath")
                        typDWZ_Report.ExportFileName = .Item("ExportFileName")
                        typDWZ_Report.ExportTXTFieldSeperator = .Item("ExportTXTFieldSeperator")
                        typDWZ_Report.ExportFileExtension = .Item("ExportFileExtension")
                        typDWZ_Report.ExportTXTFileIncludesHeaders = .Item("ExportTXTFileIncludesHeaders")
                        typDWZ_Report.AutoRowHeight = .Item("AutoRowHeight")
                        typDWZ_Report.FitColumnsToWindow = .Item("FitColumnsToWindow")
                        typDWZ_Report.ShowGroupFooters = .Item("ShowGroupFooters")
                        typDWZ_Report.Active = .Item("Active")

                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        'return the filled retrieved structure
        Populate_DWZReport = typDWZ_Report
    End Function

    ''' <summary>
    ''' Saves an existing report, its criteria and, when changed, its schedule inside one
    ''' transaction. Each step runs only while blnSuccess is still True, so the first failure skips
    ''' every later step and leads to the rollback below; True comes back only after a successful
    ''' commit.
    ''' </summary>
    Public Shared Function UpdateDWZReport(ByVal typDWZReport As cls_DWZ_Report, typConnection As clsConnectionVars) As Boolean
        Dim blnSuccess As Boolean = False
        Try
            Dim strSQL As String = ""
            ' The UPDATE text is built before the transaction opens; when Name is empty the
            ' builder reports it and hands back an empty string.
            strSQL = GetSQL_Update_DWZReport(typDWZReport, typConnection)
            blnSuccess = typConnection.dbcConnector.BeginTransaction
            If blnSuccess Then blnSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)

            ' Criteria are written inside the same transaction, so a failed criteria save also
            ' undoes the report row update.
            If blnSuccess Then blnSuccess = SaveCriteria(typDWZReport, typConnection)

            'and save the schedule info
            typDWZReport._TaskSchedule.ReferenceID = typDWZReport.ID
            ' The schedule is touched only when IsDirty_Schedule says it changed; after saving it,
            ' DateLastRun is set to NULL on the stored schedule row.
            If typDWZReport.IsDirty_Schedule Then
                If blnSuccess Then blnSuccess = clsTaskSchedule.SaveTaskSchedule(typDWZReport._TaskSchedule, typConnection, True)
                ' The ID is read from _TaskSchedule after SaveTaskSchedule has run, so this
                ' statement uses the schedule's ID as it stands after the save.
                If blnSuccess Then blnSuccess = typConnection.dbcConnector.ExecTransaction("UPDATE TaskSchedule SET DateLastRun=NULL WHERE ID=" & typDWZReport._TaskSchedule.ID)
            End If
            ' Commit happens only when the update, criteria and schedule steps all succeeded.
            If blnSuccess Then blnSuccess = typConnection.dbcConnector.CommitTransaction
            ' On any failed step the transaction is rolled back, the connector's stored exception
            ' is reported, and then cleared so it is not reported again by a later call.
            If Not blnSuccess Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnSuccess
    End Function

    ''' <summary>
    ''' Inserts a new report after checking that no other row has the same Name, stores the new
    ''' identity in typDWZReport.ID, then saves criteria and schedule in the same transaction. True
    ''' is returned only from the success path inside the If; a duplicate Name or an exception ends
    ''' at the False assignment at the bottom.
    ''' </summary>
    Public Shared Function InsertDWZReport(ByVal typDWZReport As cls_DWZ_Report, typConnection As clsConnectionVars) As Boolean
        Dim blnRetVal As Boolean = False

        ' The uniqueness check passes the report's own ID as lExceptID, so only other rows with
        ' the same Name count as a clash.
        Try
            'if the dwz report has a unique [Name]
            If Not IsExist_DWZReport(typDWZReport.Name, typConnection, typDWZReport.ID) Then

                'define the sql 
                Dim strSQL As String = ""
                ' With an empty Name the builder reports it and returns an empty string.
                strSQL = GetSQL_Insert_DWZReport(typDWZReport, typConnection)
                blnRetVal = typConnection.dbcConnector.BeginTransaction
                If blnRetVal Then blnRetVal = typConnection.dbcConnector.ExecTransaction(strSQL)
                'if the [DWZReport] is identified as new read the identity (if the update was necessary)
                If blnRetVal Then
                    ' Identity is read right after the INSERT and inside the same transaction;
                    ' writing it to typDWZReport.ID lets SaveCriteria and the schedule link to the
                    ' new row.
                    typDWZReport.ID = typConnection.dbcConnector.Identity()
                End If
                ' An ID of 0 counts as failure whether the insert or the identity read went wrong,
                ' since criteria stamped with DWZReportID 0 are the ones DeleteCriteria treats as
                ' unlinked.
                If typDWZReport.ID = 0 Then
                    blnRetVal = False
                ElseIf blnRetVal Then
                    blnRetVal = SaveCriteria(typDWZReport, typConnection)
                End If


                'and save the schedule info
                typDWZReport._TaskSchedule.ReferenceID = typDWZReport.ID
                ' The schedule is saved when it has been changed or already has a nonzero ID.
                If blnRetVal And (typDWZReport.IsDirty_Schedule OrElse typDWZReport._TaskSchedule.ID <> 0) Then
                    ' Unlike UpdateDWZReport, no DateLastRun reset follows the schedule save on
                    ' insert.
                    blnRetVal = clsTaskSchedule.SaveTaskSchedule(typDWZReport._TaskSchedule, typConnection, True)
                End If


                ' Commit only when insert, identity, criteria and schedule steps all succeeded.
                If blnRetVal Then blnRetVal = typConnection.dbcConnector.CommitTransaction

                ' Same failure handling as UpdateDWZReport: roll back, report the stored
                ' exception, then clear it.
                If Not blnRetVal Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()
                End If

                ' The only path that can return True.
                Return blnRetVal
            Else
                'the [Name] was not unique
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "[Name] must be unique.", MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' An exception on the insert path rolls back the open transaction before reporting.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached after a duplicate Name or a caught exception; both give False.
        InsertDWZReport = False
    End Function

    ''' <summary>
    ''' First unlinks stored criteria the object no longer holds, then writes every kept criterion,
    ''' inserting when its ID is 0 and updating otherwise, after stamping it with the report's ID.
    ''' Auto criteria whose SearchTypeEnum is Unknown are skipped, neither stamped nor written, and
    ''' so are criteria whose AdvancedSearchType is neither Auto nor List. If DeleteCriteria fails,
    ''' blnRetVal starts False, no criterion is written and the loop exits at the first writable
    ''' one.
    ''' </summary>
    Private Shared Function SaveCriteria(typDWZReport As cls_DWZ_Report, typConnection As clsConnectionVars) As Boolean
        'this is the private sub that copies the current criteria stored in the report object to the database table.
        'deletes any criteria existing in the table that belong to the current report

        Dim blnRetVal As Boolean = False
        Try
            'first delete the current contents of the criteria table for this report
            blnRetVal = DeleteCriteria(typDWZReport, typConnection)

            ' Example: Auto/Unknown with ID 3 is skipped, and its stored row stays as it was
            ' because it is still in ReportCriteria; Auto with a known type and ID 0 is inserted;
            ' List with ID 12 is updated.
            For Each typCriteria As cls_DWZ_Report_Criteria In typDWZReport.ReportCriteria
                Select Case typCriteria.AdvancedSearchType
                    Case cls_DWZ_Builder_Field.enumAdvancedSearchType.Auto
                        If typCriteria.SearchTypeEnum = DBStructure.cls_DWZ_Report_Criteria.enumSearchType.Unknown Then
                            'do nothing
                        Else
                            typCriteria.DWZReportID = typDWZReport.ID
                            ' Writes happen only while every earlier write and the unlinking step
                            ' succeeded.
                            If blnRetVal Then
                                If typCriteria.ID = 0 Then
                                    blnRetVal = clsDWZ_Report_Criteria.InsertDWZ_Report_Criteria(typCriteria, typConnection)
                                Else
                                    blnRetVal = clsDWZ_Report_Criteria.UpdateDWZ_Report_Criteria(typCriteria, typConnection)
                                End If
                            End If
                            ' Stops at the first failed write, leaving later criteria unsaved; the
                            ' caller then rolls back the whole transaction.
                            If Not blnRetVal Then Exit For
                        End If
                    Case cls_DWZ_Builder_Field.enumAdvancedSearchType.List
                        ' List criteria are saved whatever their SearchTypeEnum is, unlike Auto
                        ' ones.
                        typCriteria.DWZReportID = typDWZReport.ID
                        If blnRetVal Then
                            If typCriteria.ID = 0 Then
                                blnRetVal = clsDWZ_Report_Criteria.InsertDWZ_Report_Criteria(typCriteria, typConnection)
                            Else
                                blnRetVal = clsDWZ_Report_Criteria.UpdateDWZ_Report_Criteria(typCriteria, typConnection)
                            End If
                        End If
                        If Not blnRetVal Then Exit For
                End Select
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        SaveCriteria = blnRetVal

    End Function

    ''' <summary>
    ''' Stored criteria rows are not deleted here; each one the report object no longer holds gets
    ''' DWZReportID set to 0 and is updated. blnRetVal starts True, so a report with nothing to
    ''' unlink succeeds, and the first failed update returns False at once.
    ''' </summary>
    Private Shared Function DeleteCriteria(typDWZReport As cls_DWZ_Report, typConnection As clsConnectionVars) As Boolean
        'this sub unlinks the criteria in the database table that are no longer held by the report object.

        Dim blnRetVal As Boolean = True
        Try
            Dim lCriteriaList As List(Of cls_DWZ_Report_Criteria)
            ' Keeps stored rows whose ID equals no ID in ReportCriteria. Example: stored IDs 4, 5
            ' and 7, object holding 5 and a new criterion with ID 0, so rows 4 and 7 are unlinked.
            lCriteriaList = clsDWZ_Report_Criteria.GetDWZ_Report_Criteria("WHERE DWZReportID = " & typDWZReport.ID, typConnection).Where(Function(x) typDWZReport.ReportCriteria.All(Function(y) x.ID <> y.ID)).ToList
            For Each typDWZReportCriteria As cls_DWZ_Report_Criteria In lCriteriaList
                typDWZReportCriteria.DWZReportID = 0
                blnRetVal = clsDWZ_Report_Criteria.UpdateDWZ_Report_Criteria(typDWZReportCriteria, typConnection)
                If Not blnRetVal Then Return blnRetVal
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' An exception while loading or updating makes the result False.
            blnRetVal = False
        End Try
        DeleteCriteria = blnRetVal

    End Function

    ''' <summary>
    ''' Builds the INSERT for a new report. Text values go through Str2SQL; the other values are
    ''' concatenated as their string form. LastUpdated and CreatedDate come from the server's
    ''' getdate() and both user columns from chlHandler.UserID, so the object's own values for those
    ''' four fields are not written.
    ''' </summary>
    Public Shared Function GetSQL_Insert_DWZReport(ByVal typDWZReport As cls_DWZ_Report, typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typDWZReport
                ' In Visual Basic, Nothing = "" is True, so a Name of Nothing is rejected here as
                ' well and an empty string is returned.
                If .Name = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "[Name] cannot be empty.", MsgBoxStyle.Critical)
                    Return strSQL
                End If


                'returns the SQL command to insert a new DWZ_Report into the database 
                strSQL = " INSERT INTO [DWZ_Report] "
                strSQL += " ( "


                ' The column order here must match the VALUES order below; adding a column means
                ' adding it to both lists at the same position.
                strSQL += "  [DWZBuilderID] "
                strSQL += ", [Name] "
                strSQL += ", [Description] "
                strSQL += ", [OperatorType] "
                strSQL += ", [TypeID] "
                strSQL += ", [IsModified] "
                strSQL += ", [LastUpdated] "
                strSQL += ", [LastUserID] "
                strSQL += ", [CreatedDate] "
                strSQL += ", [CreatedByID] "
                strSQL += ", [ExportHTML] "
                strSQL += ", [ExportPDF] "
                strSQL += ", [ExportTXT] "
                strSQL += ", [ExportXLSX] "
                strSQL += ", [ExportFilePath] "
                strSQL += ", [ExportFileName] "
                strSQL += ", [ExportTXTFieldSeperator] "
                strSQL += ", [ExportFileExtension] "
                strSQL += ", [ExportTXTFileIncludesHeaders] "
                strSQL += ", [AutoRowHeight] "
                strSQL += ", [FitColumnsToWindow] "
                strSQL += ", [ShowGroupFooters] "
                strSQL += ", [Active] "
                strSQL += " ) "
                strSQL += " VALUES "
                strSQL += " ( "

                ' The first value carries no leading comma, matching the first column name above.
                strSQL += "  " & .DWZBuilderID
                strSQL += ", " & typConnection.dbcConnector.Str2SQL(.Name)
                strSQL += ", " & typConnection.dbcConnector.Str2SQL(.Description)
                strSQL += ", " & .OperatorType
                strSQL += ", " & .TypeID
                strSQL += ", " & .IsModified
                ' getdate() fills LastUpdated here and CreatedDate two lines down, so both start
                ' with the same server time.
                strSQL += ", getdate() "
                strSQL += ", " & typConnection.chlHandler.UserID
                strSQL += ", getdate() "
                strSQL += ", " & typConnection.chlHandler.UserID
                strSQL += ", " & .ExportHTML
                strSQL += ", " & .ExportPDF
                strSQL += ", " & .ExportTXT
                strSQL += ", " & .ExportXLSX
                strSQL += ", " & typConnection.dbcConnector.Str2SQL(.ExportFilePath)
                strSQL += ", " & typConnection.dbcConnector.Str2SQL(.ExportFileName)
                strSQL += ", " & typConnection.dbcConnector.Str2SQL(.ExportTXTFieldSeperator)
                strSQL += ", " & typConnection.dbcConnector.Str2SQL(.ExportFileExtension)

                strSQL += ", " & .ExportTXTFileIncludesHeaders
                strSQL += ", " & .AutoRowHeight
                strSQL += ", " & .FitColumnsToWindow
                strSQL += ", " & .ShowGroupFooters
                strSQL += ", " & .Active
                strSQL += " ) "
            End With


        Catch ex As Exception
            ' On an exception the insert text is replaced by a call to LogCriticalError naming
            ' this method, so a caller that runs the string executes that procedure instead of an
            ' insert.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Insert_DWZReport = strSQL
    End Function

    ''' <summary>
    ''' Builds the UPDATE for the row whose ID matches the object. CreatedDate and CreatedByID are
    ''' left out of SET, so they keep the values written at insert, while LastUpdated and LastUserID
    ''' are set to the server time and current user.
    ''' </summary>
    Public Shared Function GetSQL_Update_DWZReport(ByVal typDWZReport As cls_DWZ_Report, typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typDWZReport
                ' Same empty Name rule as the insert builder: report it and return an empty
                ' string.
                If .Name = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "[Name] cannot be empty.", MsgBoxStyle.Critical)
                    Return strSQL
                End If


                'returns the SQL command to update the current DWZ_Report in the database 
                strSQL = " UPDATE [DWZ_Report] "
                strSQL += " SET "
                strSQL += "  [DWZBuilderID] = " & .DWZBuilderID
                strSQL += ", [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                strSQL += ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                strSQL += ", [OperatorType] = " & .OperatorType
                strSQL += ", [TypeID] = " & .TypeID
                strSQL += ", [IsModified] = " & .IsModified
                strSQL += ", [LastUpdated] = getdate() "
                strSQL += ", [LastUserID] = " & typConnection.chlHandler.UserID
                strSQL += ", [ExportHTML] = " & .ExportHTML
                strSQL += ", [ExportPDF] = " & .ExportPDF
                strSQL += ", [ExportTXT] = " & .ExportTXT
                strSQL += ", [ExportXLSX] = " & .ExportXLSX
                strSQL += ", [ExportFilePath] = " & typConnection.dbcConnector.Str2SQL(.ExportFilePath)
                strSQL += ", [ExportFileName] = " & typConnection.dbcConnector.Str2SQL(.ExportFileName)
                strSQL += ", [ExportTXTFieldSeperator] = " & typConnection.dbcConnector.Str2SQL(.ExportTXTFieldSeperator)
                strSQL += ", [ExportFileExtension] = " & typConnection.dbcConnector.Str2SQL(.ExportFileExtension)
                strSQL += ", [ExportTXTFileIncludesHeaders] = " & .ExportTXTFileIncludesHeaders
                strSQL += ", [AutoRowHeight] = " & .AutoRowHeight
                strSQL += ", [FitColumnsToWindow] = " & .FitColumnsToWindow
                strSQL += ", [ShowGroupFooters] = " & .ShowGroupFooters
                strSQL += ", [Active] = " & .Active
                ' The WHERE on the object's ID limits the update to the row the report was loaded
                ' from or inserted as.
                strSQL += " WHERE "
                strSQL += " [ID] "
                strSQL += " = "
                strSQL += .ID.ToString
            End With

        Catch ex As Exception
            ' On an exception the caller receives a LogCriticalError call instead of the update.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        'return the completed sql string
        GetSQL_Update_DWZReport = strSQL
    End Function

    ''' <summary>
    ''' Deletes only the report row identified by the object's ID; criteria rows are untouched by
    ''' this statement.
    ''' </summary>
    Public Shared Function GetSQL_Delete_DWZReport(ByVal typDWZReport As cls_DWZ_Report, typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " DELETE [DWZ_Report] "
            strSQL += " WHERE "
            strSQL += " [ID] = " & typDWZReport.ID

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        'return the completed sql string
        GetSQL_Delete_DWZReport = strSQL
    End Function
    ''' <summary>
    ''' Overload keyed by a bare report ID, used by DeleteReport together with the criteria delete.
    ''' </summary>
    Public Shared Function GetSQL_Delete_DWZReport(lReportID As Long, typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " DELETE [DWZ_Report] "
            strSQL += " WHERE "
            strSQL += " [ID] = " & lReportID

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        'return the completed sql string
        GetSQL_Delete_DWZReport = strSQL
    End Function

    ''' <summary>
    ''' The column list must contain every column Populate_DWZReport reads by name, or populating
    ''' throws. sCondition is appended verbatim after FROM, so it may carry WHERE, ORDER BY or any
    ''' other trailing clause, and an empty value selects every row.
    ''' </summary>
    Public Shared Function GetSQL_DWZReport(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "", Optional ByVal lTopRows As Long = 0) As String
        Dim strSQL As String = ""
        Try
            'returns the sql command to retrieve DWZ_Reports from the database 

            'the [sCondition] argument can accept pretty much any valid SQL string. It will usually 
            'start with a WHERE clause to filter out and deliver only a matching subset of values.

            strSQL = " SELECT "

            'Add a TOP clause to the sql if the [lTopRows] is used
            'e.g. [lTopRows] = 5 would result in " SELECT TOP 5 " as the beginning of the sql.
            If lTopRows > 0 Then
                ' With lTopRows = 5 the text reads " SELECT  TOP 5  [ID] ..."; the leading spaces
                ' before [ID] keep the count apart from the first column.
                strSQL = strSQL & "  TOP " & lTopRows.ToString
            End If

            strSQL += "  [ID] "
            strSQL += ", [DWZBuilderID] "
            strSQL += ", [Name] "
            strSQL += ", [Description] "
            strSQL += ", [OperatorType] "
            strSQL += ", [TypeID] "
            strSQL += ", [IsModified] "
            strSQL += ", [LastUpdated] "
            strSQL += ", [LastUserID] "
            strSQL += ", [CreatedDate] "
            strSQL += ", [CreatedByID] "
            strSQL += ", [ExportHTML] "
            strSQL += ", [ExportPDF] "
            strSQL += ", [ExportTXT] "
            strSQL += ", [ExportXLSX] "
            strSQL += ", [ExportFilePath] "
            strSQL += ", [ExportFileName] "
            strSQL += ", [ExportTXTFieldSeperator] "
            strSQL += ", [ExportFileExtension] "
            strSQL += ", [ExportTXTFileIncludesHeaders] "
            strSQL += ", [AutoRowHeight] "
            strSQL += ", [FitColumnsToWindow] "
            strSQL += ", [ShowGroupFooters] "
            strSQL += ", [Active] "
            strSQL += " FROM [DWZ_Report] "
            strSQL += sCondition

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        'return the completed sql string
        GetSQL_DWZReport = strSQL

    End Function

    ''' <summary>
    ''' Delegates to the string overload with " WHERE [ID] = n". The object created just above is
    ''' returned only if that call throws.
    ''' </summary>
    Public Shared Function GetDWZReport(ByVal lDWZReportID As Long, typConnection As clsConnectionVars) As cls_DWZ_Report
        Dim typDWZ_Report As New cls_DWZ_Report(typConnection)
        Try
            typDWZ_Report = GetDWZReport(" WHERE [ID] = " & lDWZReportID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        GetDWZReport = typDWZ_Report
    End Function

    ''' <summary>
    ''' Loads the first matching row, as Populate_DWZReport is called with the default lRow of 0,
    ''' then loads each child with its own query keyed by the report's ID. When nothing matches, the
    ''' children are still queried using the ID the unfilled object holds.
    ''' </summary>
    Public Shared Function GetDWZReport(ByVal sSearchClause As String, typConnection As clsConnectionVars) As cls_DWZ_Report
        Dim typDWZReport As New cls_DWZ_Report(typConnection)

        Try
            'this function delivers a filled object for the first record that 
            'matches the supplied search condition.

            Dim strSQL As String = ""

            strSQL = GetSQL_DWZReport(typConnection, sSearchClause)
            typDWZReport = Populate_DWZReport(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

            With typDWZReport
                'now make this class get the children classes WITH the parent
                ._DWZBuilder = clsDWZ_Builder.GetDWZBuilder(.DWZBuilderID, typConnection)
                .ReportCriteria = clsDWZ_Report_Criteria.GetDWZ_Report_Criteria(" WHERE DWZReportID=" & .ID, typConnection)
                .DWZReportColumns = clsDWZ_Report_Column.GetDWZ_Report_Column_List(" WHERE DWZReportID=" & .ID, typConnection)
                ' The schedule is found by task type DataWizardReport together with the report ID,
                ' then cloned into _Orig_TaskSchedule so the loaded schedule stays available as a
                ' separate object while _TaskSchedule is edited.
                ._TaskSchedule = clsTaskSchedule.GetTaskSchedule(eTaskType.DataWizardReport, .ID, typConnection, True)
                ._Orig_TaskSchedule = DirectCast(._TaskSchedule.Clone(), cls_TaskSchedule)
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        'return the function value
        GetDWZReport = typDWZReport
    End Function

    ''' <summary>
    ''' Same query as GetDWZReport but with every matching row and without loading builder,
    ''' criteria, columns or schedule, so the returned objects have only their table fields set. No
    ''' rows or an error give an empty list.
    ''' </summary>
    Public Shared Function GetReports_Lite(ByVal sSearchClause As String, typConnection As clsConnectionVars) As List(Of cls_DWZ_Report)
        Dim typDWZ_ReportList As New List(Of cls_DWZ_Report)

        Try
            'this function delivers a list of objects (without their children) for the records that 
            'match the supplied search condition.

            Dim strSQL As String = ""

            strSQL = GetSQL_DWZReport(typConnection, sSearchClause)

            Dim dsDataSet As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            Dim typDWZ_Report As cls_DWZ_Report
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDataSet)


                Case DBConnector.TrueFalseErrorType.True
                    'no records found

                Case DBConnector.TrueFalseErrorType.Error
                    ' The connector error is reported and cleared, and the empty list is returned.
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()

                Case DBConnector.TrueFalseErrorType.False
                    For i As Integer = 0 To dsDataSet.Tables(0).Rows.Count - 1
                        ' Row i is passed as lRow so each object is filled from its own row.
                        typDWZ_Report = Populate_DWZReport(dsDataSet, typConnection, i)

                        'add the retrieved structure to the list
                        typDWZ_ReportList.Add(typDWZ_Report)
                    Next
            End Select


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        'return the function value
        GetReports_Lite = typDWZ_ReportList

    End Function

    ''' <summary>
    ''' Resolves one report for the AdvancedTextBox lookup, using chlHandler.DatabaseObject instead
    ''' of a clsConnectionVars. A search by ID matches the ID exactly; a search by Code matches Name
    ''' exactly. On success the stored ID, Name and Description are written back through the ByRef
    ''' arguments and True is returned; no match, more than one match or an error gives False.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As AdvancedTextBox.eSearchField, chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim strSQL As String = ""
            strSQL = strSQL & " SELECT "
            ' For non-ID searches only two rows are fetched, which is enough to tell a unique
            ' match from an ambiguous one without reading every match.
            If eSearch <> AdvancedTextBox.eSearchField.ID Then
                strSQL = strSQL & " TOP 2 "
            End If
            strSQL = strSQL & "  [DWZ_Report].[ID] "
            strSQL = strSQL & ", [DWZ_Report].[Name] "
            strSQL = strSQL & ", [DWZ_Report].[Description] "
            strSQL = strSQL & " FROM [DWZ_Report] "


            ' For any eSearch other than ID or Code no WHERE is added, so the lookup succeeds only
            ' when the table holds exactly one row.
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                strSQL = strSQL & " WHERE [DWZ_Report].[ID] = " & lID
            ElseIf eSearch = AdvancedTextBox.eSearchField.Code Then
                strSQL = strSQL & " WHERE [DWZ_Report].[Name] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
            End If


            Dim DS As DataSet
            DS = chlHandler.DatabaseObject.GetDataSet(strSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(DS)
                Case Is = DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case Is = DBConnector.TrueFalseErrorType.True
                    Return False

                Case Is = DBConnector.TrueFalseErrorType.False
                    ' Two rows mean the Name is ambiguous; False is returned and the ByRef
                    ' arguments keep their incoming values.
                    If DS.Tables(0).Rows.Count > 1 Then
                        Return False
                    Else

                        ' On success, sCode, sDescription and lID are overwritten with the stored
                        ' Name, Description and ID through ByRef.
                        sCode = DS.Tables(0).Rows(0).Item("Name")
                        ' Description uses ToString so a DBNull becomes an empty string; Name and
                        ' ID are assigned directly.
                        sDescription = DS.Tables(0).Rows(0).Item("Description").ToString
                        lID = DS.Tables(0).Rows(0).Item("ID")
                        Return True
                    End If

            End Select

        Catch ex As System.Exception
            chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        ' Reached only after a caught exception.
        Return False
    End Function

    ''' <summary>
    ''' Returns True when another row has the Name sCode. lExceptID leaves one row out; example:
    ''' checking Name X for report 8 ignores row 8 and returns True only if some other row is named
    ''' X. With the default 0 the condition is [ID] &lt;&gt; 0. A query error or exception is
    ''' reported and gives False, the same result as no match.
    ''' </summary>
    Public Shared Function IsExist_DWZReport(ByVal sCode As String, typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        'this function returns true if a DWZ_Report with the same Name exists in the db.
        IsExist_DWZReport = False
        Try
            Dim strSQL As String = ""
            ' The full column select is reused here, although only whether any row exists is
            ' checked.
            strSQL = GetSQL_DWZReport(typConnection, " WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)

            Dim dsDataSet As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)


            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDataSet)

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case DBConnector.TrueFalseErrorType.False
                    'records found
                    Return True

                Case DBConnector.TrueFalseErrorType.True
                    'no records found
                    Return False

            End Select


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        'Return the function value
        IsExist_DWZReport = False
    End Function

    ''' <summary>
    ''' Deletes a report and its criteria rows in one transaction, joining both DELETE statements
    ''' with a newline and running them in a single ExecSQL call. Unlike DeleteCriteria, which only
    ''' unlinks, the criteria rows are removed here.
    ''' </summary>
    Public Shared Function DeleteReport(lReportID As Long, typConnection As clsConnectionVars) As Boolean
        Dim blnSucceeded As Boolean = False
        Try
            Dim strSQL As String = GetSQL_Delete_DWZReport(lReportID, typConnection) & vbNewLine
            strSQL = strSQL & clsDWZ_Report_Criteria.GetSQL_Delete_DWZ_Report_Criteria(lReportID, typConnection)
            blnSucceeded = typConnection.dbcConnector.BeginTransaction
            ' If the transaction cannot be opened, Exit Function returns the function's unassigned
            ' value, which is False, and nothing has been executed.
            If Not blnSucceeded Then Exit Function
            If strSQL <> "" Then blnSucceeded = typConnection.dbcConnector.ExecSQL(strSQL)
            If blnSucceeded Then blnSucceeded = typConnection.dbcConnector.CommitTransaction
            ' A failed execution or commit rolls the transaction back, so the report and its
            ' criteria are either both deleted or both kept.
            If Not blnSucceeded Then typConnection.dbcConnector.RollbackTransaction()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        'return the result
        Return blnSucceeded
    End Function
#End Region

    ''' <summary>
    ''' The summary a report column shows. The numbers are the grid's summary types, which the
    ''' columns store and hand to the grid as they are; 6 (None) is the columns' default.
    ''' </summary>
    Public Enum enumReportSummaryType
        None = 6
    End Enum

End Class
