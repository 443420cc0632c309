' Builds and runs SQL for FMS_BAS_Year rows, and maps a result row onto a cls_FMS_BAS_Year object.
' Reads go through GetSQL_FMS_BAS_Year, whose select joins each year to its translation for the
' current language. GetFMS_BAS_Year passes that select to Populate_FMS_BAS_Year. Writes are built
' by the GetSQL_Insert/Update/Delete functions and run by InsertFMS_BAS_Year and
' UpdateFMS_BAS_Year through typConnection.dbcConnector. Update picks the full or NonML statement
' by comparing the current and default languages. Each method reports failures through
' typConnection.chlHandler.Err_Handler rather than throwing, so callers see only a False result,
' an empty string or a default object.
Imports DBConnector

Public Class clsBAS_Year
#Region "Public Methods"

#Region "Get Methods"

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Name:             Populate_FMS_BAS_Year
    ' Inputs:           Dataset, row number, typConnection
    ' Returns:          Year class instance
    ' Description:      Populates an instance of FMS_BAS_Year class 
    '                   from values in a dataset
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Friend Shared Function Populate_FMS_BAS_Year(ByVal dtsDataset As DataSet, _
                                        ByVal typConnection As clsConnectionVars, _
                                        Optional ByVal lRow As Long = 0) As cls_FMS_BAS_Year

        ' Created before the Try so that a new object is always returned. An empty dataset falls
        ' through the Select Case with no matching branch, so the caller gets this object unfilled
        ' and no error is reported.
        Dim typFMS_BAS_Year As cls_FMS_BAS_Year = New cls_FMS_BAS_Year

        Try
            ' DatasetIsEmpty returns a three-way value. False means at least one row is present,
            ' True means no rows, and Error means the query itself failed.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    Dim drwDataRow As DataRow
                    ' An lRow past the last row of the first table throws here; the Catch below
                    ' reports it and the unfilled object is returned.
                    drwDataRow = dtsDataset.Tables(0).Rows(lRow)
                    With typFMS_BAS_Year

                        .ID = drwDataRow("ID")
                        ' Calling ToString on a DBNull value gives an empty string, so a null Name
                        ' arrives as "" instead of raising a cast error.
                        .Name = drwDataRow("Name").ToString
                        ' Each nullable date is assigned only when present. A null leaves the
                        ' value the new object was constructed with.
                        If Not IsDBNull(drwDataRow("StartDate")) Then
                            .StartDate = CDate(drwDataRow("StartDate"))
                        End If
                        If Not IsDBNull(drwDataRow("EndDate")) Then
                            .EndDate = CDate(drwDataRow("EndDate"))
                        End If
                        ' These three columns are converted without a null check. A DBNull here
                        ' raises a cast error, which the Catch reports. The object is still
                        ' returned with the fields already set above.
                        .NoOfPeriods = CInt(drwDataRow("NoOfPeriods"))
                        .Active = CInt(drwDataRow("Active"))
                        .LastUpdateUserID = CLng(drwDataRow("LastUpdateUserID"))
                        If Not IsDBNull(drwDataRow("LastUpdated")) Then
                            .LastUpdated = CDate(drwDataRow("LastUpdated"))
                        End If


                    End With

                ' The query failed, so the connector's stored exception is shown and the unfilled
                ' object is returned.
                Case TrueFalseErrorType.Error
                    ' Display the error and get out
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                        typConnection.dbcConnector.GetErrorException, _
                                                        MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_BAS_Year
    End Function

#End Region


#Region "Update Methods"

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Name:             UpdateFMS_BAS_Year
    ' Inputs:           cls_FMS_BAS_Year object, clsConnectionVars 
    ' Returns:          Boolean.  True if updated and false if not
    ' Description:      Updates an FMS_BAS_Year 
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Friend Shared Function UpdateFMS_BAS_Year(ByVal typFMS_BAS_Year As cls_FMS_BAS_Year, _
                            ByVal typConnection As clsConnectionVars) As Boolean

        UpdateFMS_BAS_Year = False
        Try
            ' run the update query
            Dim sSQL As String = ""
            ' Under a non-default language Name holds the translation, so the non-ML update
            ' leaves the base table's Name untouched, as UpdateCalendar does.
            If sysInfo.MultiLingualDisplayOnly Or typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
                ' The full update, which also writes Name, runs in display-only mode or when the
                ' current language is the default. VB's Or evaluates both sides before the test.
                sSQL = GetSQL_Update_FMS_BAS_Year(typFMS_BAS_Year, typConnection)
            Else
                ' Under any other language the NonML statement is used, which leaves the base
                ' table's Name untouched.
                sSQL = GetSQL_Update_FMS_BAS_Year_NonML(typFMS_BAS_Year, typConnection)
            End If

            ' ExecSQL reports success as a Boolean. On False the connector's last exception is
            ' passed to the error handler and the function keeps its False result.
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                UpdateFMS_BAS_Year = True
            Else
                ' throw an error
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "Insert Methods"
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Name:             InsertFMS_BAS_Year
    ' Inputs:           cls_FMS_BAS_Year object, clsConnectionVars 
    ' Returns:          Boolean.  True if inserted and false if not
    ' Description:      Inserts an FMS_BAS_Year
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Friend Shared Function InsertFMS_BAS_Year(ByVal typFMS_BAS_Year As cls_FMS_BAS_Year, _
                            ByVal typConnection As clsConnectionVars) As Boolean

        ' Stays False unless ExecSQL succeeds, including when an exception is caught.
        InsertFMS_BAS_Year = False
        Try
            ' make the SQL
            Dim sSQL As String = ""
            ' Writes only the base FMS_BAS_Year row; no FMS_BAS_Year_ML row is added here.
            sSQL = GetSQL_Insert_FMS_BAS_Year(typFMS_BAS_Year, typConnection)

            ' run the insert query
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                InsertFMS_BAS_Year = True
            Else
                ' throw an error
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function



    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Name:             GetSQL_Insert_FMS_BAS_Year
    ' Inputs:           cls_FMS_BAS_Year object, clsConnectionVars 
    ' Returns:          A String - SQL statement.
    ' Description:      Gets the SQL statement that will Insert FMS_BAS_Year
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Friend Shared Function GetSQL_Insert_FMS_BAS_Year(ByVal typFMS_BAS_Year As cls_FMS_BAS_Year, _
                            ByVal typConnection As clsConnectionVars) As String

        GetSQL_Insert_FMS_BAS_Year = ""
        Try

            With typFMS_BAS_Year

                ' VB treats Nothing as equal to "" in string comparison, so a Nothing Name also
                ' takes this branch. The error is reported and an empty string is returned.
                If .Name = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Name] cannot be empty.", MsgBoxStyle.Critical)
                    Return GetSQL_Insert_FMS_BAS_Year
                End If

                ' make a SQL statement to add the FMS_BAS_Year record
                GetSQL_Insert_FMS_BAS_Year = " INSERT INTO [FMS_BAS_Year] "
                GetSQL_Insert_FMS_BAS_Year += " ( "
                ' No [ID] column is listed, so the ID on the object is not written by this insert.
                GetSQL_Insert_FMS_BAS_Year += "  [Name] "
                GetSQL_Insert_FMS_BAS_Year += ", [StartDate] "
                GetSQL_Insert_FMS_BAS_Year += ", [EndDate] "
                GetSQL_Insert_FMS_BAS_Year += ", [NoOfPeriods] "
                GetSQL_Insert_FMS_BAS_Year += ", [Active] "
                GetSQL_Insert_FMS_BAS_Year += ", [LastUpdateUserID] "
                GetSQL_Insert_FMS_BAS_Year += ", [LastUpdated] "
                GetSQL_Insert_FMS_BAS_Year += " ) "
                GetSQL_Insert_FMS_BAS_Year += " VALUES "
                GetSQL_Insert_FMS_BAS_Year += " ( "
                ' The values must follow the same order as the column list above: Name, StartDate,
                ' EndDate, NoOfPeriods, Active, LastUpdateUserID, LastUpdated.
                GetSQL_Insert_FMS_BAS_Year += "  " & typConnection.dbcConnector.Str2SQL(.Name)
                ' Dates go through Date2SQL and text through Str2SQL. Numbers are appended with
                ' CStr and no quoting.
                GetSQL_Insert_FMS_BAS_Year += ", " & typConnection.dbcConnector.Date2SQL(.StartDate)
                GetSQL_Insert_FMS_BAS_Year += ", " & typConnection.dbcConnector.Date2SQL(.EndDate)
                GetSQL_Insert_FMS_BAS_Year += ", " & CStr(.NoOfPeriods)
                GetSQL_Insert_FMS_BAS_Year += ", " & CStr(.Active)
                GetSQL_Insert_FMS_BAS_Year += ", " & CStr(.LastUpdateUserID)
                GetSQL_Insert_FMS_BAS_Year += ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                GetSQL_Insert_FMS_BAS_Year += " ) "

            End With

        Catch ex As Exception
            ' On failure the result is a call to LogCriticalError named after this method. A
            ' caller that runs the result executes that call rather than a partly built statement.
            GetSQL_Insert_FMS_BAS_Year = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "Update Methods"

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Name:             GetSQL_Update_FMS_BAS_Year
    ' Inputs:           cls_FMS_BAS_Year object, clsConnectionVars 
    ' Returns:          a String - SQL statement.
    ' Description:      Gets the SQL statement that will update an FMS_BAS_Year
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Friend Shared Function GetSQL_Update_FMS_BAS_Year(ByVal typFMS_BAS_Year As cls_FMS_BAS_Year, _
                            ByVal typConnection As clsConnectionVars) As String

        GetSQL_Update_FMS_BAS_Year = ""
        Try

            With typFMS_BAS_Year

                ' Same Name guard as the insert: an empty or Nothing Name yields an empty string
                ' after the error is reported.
                If .Name = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Name] cannot be empty.", MsgBoxStyle.Critical)
                    Return GetSQL_Update_FMS_BAS_Year
                End If

                ' make a SQL statement to update the  record
                GetSQL_Update_FMS_BAS_Year = " UPDATE [FMS_BAS_Year] "
                GetSQL_Update_FMS_BAS_Year += " SET "
                ' This form overwrites the base table's Name, which UpdateFMS_BAS_Year selects
                ' only for the default language or display-only mode.
                GetSQL_Update_FMS_BAS_Year += " [Name] = " & typConnection.dbcConnector.Str2SQL(.Name) & ", "
                GetSQL_Update_FMS_BAS_Year += " [StartDate] = " & typConnection.dbcConnector.Date2SQL(.StartDate) & ", "
                GetSQL_Update_FMS_BAS_Year += " [EndDate] = " & typConnection.dbcConnector.Date2SQL(.EndDate) & ", "
                GetSQL_Update_FMS_BAS_Year += " [NoOfPeriods] = " & CStr(.NoOfPeriods) & ", "
                GetSQL_Update_FMS_BAS_Year += " [Active] = " & CStr(.Active) & ", "
                GetSQL_Update_FMS_BAS_Year += " [LastUpdateUserID] = " & CStr(.LastUpdateUserID) & ", "
                GetSQL_Update_FMS_BAS_Year += " [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated) & " "
                GetSQL_Update_FMS_BAS_Year += " WHERE "
                GetSQL_Update_FMS_BAS_Year += " [ID] "
                GetSQL_Update_FMS_BAS_Year += " = "
                ' The row is matched on ID alone, so the statement affects at most the one row
                ' with that key.
                GetSQL_Update_FMS_BAS_Year += CStr(.ID)
            End With

        Catch ex As Exception
            GetSQL_Update_FMS_BAS_Year = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Name:             GetSQL_Update_FMS_BAS_Year_NonML
    ' Inputs:           cls_FMS_BAS_Year object, clsConnectionVars 
    ' Returns:          a String - SQL statement.
    ' Description:      Gets the SQL statement that will update an FMS_BAS_Year
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Friend Shared Function GetSQL_Update_FMS_BAS_Year_NonML(ByVal typFMS_BAS_Year As cls_FMS_BAS_Year, _
                            ByVal typConnection As clsConnectionVars) As String

        GetSQL_Update_FMS_BAS_Year_NonML = ""
        Try

            With typFMS_BAS_Year

                ' The guard still checks Name even though this statement never writes it.
                If .Name = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Name] cannot be empty.", MsgBoxStyle.Critical)
                    Return GetSQL_Update_FMS_BAS_Year_NonML
                End If

                ' make a SQL statement to update the  record
                GetSQL_Update_FMS_BAS_Year_NonML = " UPDATE [FMS_BAS_Year] "
                ' Matches GetSQL_Update_FMS_BAS_Year column for column, except that [Name] is left
                ' out of the SET list.
                GetSQL_Update_FMS_BAS_Year_NonML += " SET "
                ' Do NOT overwrite the non-ML Year with the ML name!
                GetSQL_Update_FMS_BAS_Year_NonML += " [StartDate] = " & typConnection.dbcConnector.Date2SQL(.StartDate) & ", "
                GetSQL_Update_FMS_BAS_Year_NonML += " [EndDate] = " & typConnection.dbcConnector.Date2SQL(.EndDate) & ", "
                GetSQL_Update_FMS_BAS_Year_NonML += " [NoOfPeriods] = " & CStr(.NoOfPeriods) & ", "
                GetSQL_Update_FMS_BAS_Year_NonML += " [Active] = " & CStr(.Active) & ", "
                GetSQL_Update_FMS_BAS_Year_NonML += " [LastUpdateUserID] = " & CStr(.LastUpdateUserID) & ", "
                GetSQL_Update_FMS_BAS_Year_NonML += " [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated) & " "
                GetSQL_Update_FMS_BAS_Year_NonML += " WHERE "
                GetSQL_Update_FMS_BAS_Year_NonML += " [ID] "
                GetSQL_Update_FMS_BAS_Year_NonML += " = "
                ' Keyed on [ID] exactly as in the full update.
                GetSQL_Update_FMS_BAS_Year_NonML += CStr(.ID)
            End With

        Catch ex As Exception
            GetSQL_Update_FMS_BAS_Year_NonML = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "Delete Methods"

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Name:             GetSQL_Delete_FMS_BAS_Year
    ' Inputs:           cls_FMS_BAS_Year object, clsConnectionVars 
    ' Returns:          a String - SQL statement.
    ' Description:      Gets the SQL statement that will delete an FMS_BAS_Year
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Friend Shared Function GetSQL_Delete_FMS_BAS_Year(ByVal typFMS_BAS_Year As cls_FMS_BAS_Year, _
                        ByVal typConnection As clsConnectionVars) As String

        GetSQL_Delete_FMS_BAS_Year = ""
        Try

            ' make a SQL statement to delete the  record
            GetSQL_Delete_FMS_BAS_Year = " DELETE [FMS_BAS_Year] "
            GetSQL_Delete_FMS_BAS_Year += " WHERE "
            GetSQL_Delete_FMS_BAS_Year += " [ID] = " & CStr(typFMS_BAS_Year.ID)

        Catch ex As Exception
            GetSQL_Delete_FMS_BAS_Year = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region


#Region "Get Methods"
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Name:             GetSQL_FMS_BAS_Year
    ' Inputs:           Connection vars, optional condition
    ' Returns:          SQL String
    ' Description:      Returns an SQL select string
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Friend Shared Function GetSQL_FMS_BAS_Year(ByVal typConnection As clsConnectionVars, _
                                                Optional ByVal sCondition As String = "") As String

        GetSQL_FMS_BAS_Year = ""
        Try

            'get the SQL for this view
            GetSQL_FMS_BAS_Year += " SELECT * FROM ( "

            ' The inner select joins the base and ML tables. Wrapping it lets the caller's
            ' condition use the output column names, such as [ID] or [Name], against a single
            ' derived table.
            GetSQL_FMS_BAS_Year += " SELECT "
            GetSQL_FMS_BAS_Year += "  [FMS_BAS_Year].[ID] "

            ' Populate_FMS_BAS_Year reads a column called Name, so this expression has to produce
            ' a column under that name.
            GetSQL_FMS_BAS_Year += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Name", "FMS_BAS_Year", "FMS_BAS_Year_ML", "Name")
            GetSQL_FMS_BAS_Year += ", [StartDate] "
            GetSQL_FMS_BAS_Year += ", [EndDate] "
            GetSQL_FMS_BAS_Year += ", [NoOfPeriods] "
            GetSQL_FMS_BAS_Year += ", [Active] "
            GetSQL_FMS_BAS_Year += ", [LastUpdateUserID] "
            GetSQL_FMS_BAS_Year += ", [LastUpdated] "
            GetSQL_FMS_BAS_Year += " FROM [FMS_BAS_Year] "
            ' A LEFT JOIN keeps years that have no translation row; their ML columns come back
            ' null.
            GetSQL_FMS_BAS_Year += " LEFT JOIN [FMS_BAS_Year_ML] ON [FMS_BAS_Year_ML].[FMS_BAS_YearID] = [FMS_BAS_Year].[ID] "
            ' The language filter is in the ON clause, not a WHERE, so a missing translation for
            ' the current language does not drop the year from the results.
            GetSQL_FMS_BAS_Year += " AND [FMS_BAS_Year_ML].[LanguageID] = " & CStr(typConnection.chlHandler.Language.CurrentLanguageID)


            ' The alias reuses the base table name, so a condition written as [FMS_BAS_Year].[ID]
            ' also resolves against the derived table.
            GetSQL_FMS_BAS_Year += " ) AS [FMS_BAS_Year] "
            ' add condition on the end
            GetSQL_FMS_BAS_Year += sCondition

        Catch ex As Exception
            GetSQL_FMS_BAS_Year = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Name:             GetSQL_UpdateNextFinancialYearsStartDate
    ' Inputs:           cls_FMS_BAS_Year object, clsConnectionVars 
    ' Returns:          a String - SQL statement.
    ' Description:      Gets the SQL statement that will update the following 
    '                       financial year's start date
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Friend Shared Function GetSQL_UpdateNextFinancialYearsStartDate(ByVal typFMS_BAS_Year As cls_FMS_BAS_Year, _
                                    ByVal typConnection As clsConnectionVars) As String

        GetSQL_UpdateNextFinancialYearsStartDate = ""
        Try

            With typFMS_BAS_Year

                ' make a SQL statement to update the  record
                GetSQL_UpdateNextFinancialYearsStartDate = " UPDATE [FMS_BAS_Year] "
                GetSQL_UpdateNextFinancialYearsStartDate += " SET "
                ' Moves the start of the following year to the day after this year's new end date.
                GetSQL_UpdateNextFinancialYearsStartDate += " [StartDate] = " & typConnection.dbcConnector.Date2SQL(.EndDate.AddDays(1)) & " "

                GetSQL_UpdateNextFinancialYearsStartDate += " WHERE "
                ' The following year is found by its start date, not by ID: any row that starts
                ' the day after the old end date is matched. For example, if the old end was day D
                ' and the new end is D+3, a year starting on D+1 is moved to D+4. If none matches,
                ' nothing changes. The statement relies on _EndDate_PreviousValue still holding
                ' the end date as stored before the edit.
                GetSQL_UpdateNextFinancialYearsStartDate += " [StartDate] = " & typConnection.dbcConnector.Date2SQL(._EndDate_PreviousValue.AddDays(1)) & " "

            End With

        Catch ex As Exception
            GetSQL_UpdateNextFinancialYearsStartDate = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Name:             GetFMS_BAS_Year
    ' Inputs:           FMS_BAS_Year ID, connection vars
    ' Returns:          FMS_BAS_Year object
    ' Description:      Gets a single FMS_BAS_Year in an object by its ID
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Friend Shared Function GetFMS_BAS_Year(ByVal lFMS_BAS_YearID As Long, _
                                    ByVal typConnection As clsConnectionVars) As cls_FMS_BAS_Year

        ' Builds a WHERE clause on [ID] and hands it to the string overload. The derived-table
        ' select lets the bare column name resolve.
        GetFMS_BAS_Year = New cls_FMS_BAS_Year
        Try
            ' write the query and get the dataset
            GetFMS_BAS_Year = GetFMS_BAS_Year(" WHERE [ID] = " & CStr(lFMS_BAS_YearID), typConnection)

        Catch ex As Exception

            ' If the lookup throws, the new object created above is what the caller receives.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Name:             GetFMS_BAS_Year
    ' Inputs:           where clause, connection vars
    ' Returns:          FMS_BAS_Year object
    ' Description:      Gets a single FMS_BAS_Year in an object by a where clause
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Friend Shared Function GetFMS_BAS_Year(ByVal sSearchClause As String, _
                                    ByVal typConnection As clsConnectionVars) As cls_FMS_BAS_Year

        ' The search clause is appended unchanged to the select. Only row 0 is mapped, so when
        ' several rows match, the one returned depends on the row order the database gives, since
        ' no ORDER BY is added. When nothing matches, the caller receives an unfilled object
        ' without an error report.
        GetFMS_BAS_Year = New cls_FMS_BAS_Year
        Try
            ' write the query and get the dataset
            Dim sSQL As String = ""

            ' Get the SQL to get the values
            sSQL = GetSQL_FMS_BAS_Year(typConnection, sSearchClause)

            ' Fill the dataset and populate the object
            GetFMS_BAS_Year = Populate_FMS_BAS_Year(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region


#End Region

#Region "Private Methods"

#End Region
End Class
