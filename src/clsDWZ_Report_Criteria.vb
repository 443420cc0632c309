''' <summary>
''' Maps rows of the DWZ_Report_Criteria table to cls_DWZ_Report_Criteria objects and builds the SQL
''' text that reads, inserts, updates and deletes them. Reads go from GetDWZ_Report_Criteria to
''' GetSQL_DWZ_Report_Criteria, then the connector's GetDataSet, then Populate_DWZ_Report_Criteria
''' once per row. Writes go from InsertDWZ_Report_Criteria or UpdateDWZ_Report_Criteria to the
''' matching GetSQL builder and then to ExecSQL or ExecTransaction. Each method takes one
''' clsConnectionVars: its dbcConnector runs SQL and formats values, and its chlHandler receives
''' errors, which come back as a False, empty or default result instead of an exception.
''' </summary>
Public Class clsDWZ_Report_Criteria

    ''' <summary>
    ''' Builds one criteria object from row lRow of the first table. It always returns an object: an
    ''' empty dataset, a connector error or an exception leaves some or all fields at their
    ''' defaults. Callers cannot tell these cases apart from a real row by the return value alone.
    ''' </summary>
    Public Shared Function Populate_DWZ_Report_Criteria(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_DWZ_Report_Criteria

        Dim typDWZ_Report_Criteria As New cls_DWZ_Report_Criteria(typConnection)

        Try

            Dim tfCheckDataSet As DBConnector.TrueFalseErrorType

            ' DatasetIsEmpty has three outcomes. Error goes to the handler. True (empty) returns
            ' the blank object without any message. Only False reads the row.
            tfCheckDataSet = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If tfCheckDataSet <> DBConnector.TrueFalseErrorType.Error Then
                If tfCheckDataSet = DBConnector.TrueFalseErrorType.False Then

                    ' An lRow past the last row throws here and is caught below, so the caller
                    ' gets a blank object and an error message.
                    With dtsDataset.Tables(0).Rows.Item(lRow)

                        ' ID, DWZReportID and the enum and type columns are assigned without a
                        ' null check, so a DBNull in any of them throws. The catch then returns an
                        ' object filled only up to that column.
                        typDWZ_Report_Criteria.ID = .Item("ID")
                        typDWZ_Report_Criteria.DWZReportID = .Item("DWZReportID")
                        ' Val turns the stored flag into a number and Math.Abs folds -1 and 1 into
                        ' 1, so both truth conventions read the same. A null or non-numeric value
                        ' gives 0.
                        typDWZ_Report_Criteria.IsMainCriteria = Math.Abs(Val(.Item("IsMainCriteria")))
                        ' ToString turns a DBNull text column into an empty string instead of
                        ' throwing.
                        typDWZ_Report_Criteria.FieldAlias = .Item("FieldAlias").ToString
                        typDWZ_Report_Criteria.SearchTypeEnum = .Item("SearchTypeEnum")
                        typDWZ_Report_Criteria.SearchString = .Item("SearchString").ToString
                        typDWZ_Report_Criteria.RangeFrom = .Item("RangeFrom").ToString
                        typDWZ_Report_Criteria.RangeTo = .Item("RangeTo").ToString
                        typDWZ_Report_Criteria.UseFromDate = Math.Abs(Val(.Item("UseFromDate")))
                        ' The date is copied only when present, so a null DateFrom keeps the
                        ' object's default value. UseFromDate is read separately and does not
                        ' depend on it.
                        If Not IsDBNull(.Item("DateFrom")) Then
                            typDWZ_Report_Criteria.DateFrom = .Item("DateFrom")
                        End If
                        typDWZ_Report_Criteria.UseToDate = Math.Abs(Val(.Item("UseToDate")))
                        If Not IsDBNull(.Item("DateTo")) Then
                            typDWZ_Report_Criteria.DateTo = .Item("DateTo")
                        End If
                        typDWZ_Report_Criteria.SqlDataType = .Item("SqlDataType")
                        typDWZ_Report_Criteria.AdvancedSearchType = .Item("AdvancedSearchType")
                    End With
                End If
            Else
                'Error
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typDWZ_Report_Criteria

    End Function

    ''' <summary>
    ''' Saves every column of an existing row, matched by its ID. Returns True only when
    ''' ExecTransaction reports success.
    ''' </summary>
    Public Shared Function UpdateDWZ_Report_Criteria(ByVal typDWZ_Report_Criteria As cls_DWZ_Report_Criteria, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bUpdateObject As Boolean = False

        Try

            Dim sSQL As String

            sSQL = GetSQL_Update_DWZ_Report_Criteria(typDWZ_Report_Criteria, typConnection)
            bUpdateObject = typConnection.dbcConnector.ExecTransaction(sSQL)

            If Not bUpdateObject Then
                'Error
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bUpdateObject

    End Function

    ''' <summary>
    ''' Inserts a new row and, on success, writes the new identity back into the object's ID, so the
    ''' caller's object can be used for later updates or deletes.
    ''' </summary>
    Public Shared Function InsertDWZ_Report_Criteria(ByVal typDWZ_Report_Criteria As cls_DWZ_Report_Criteria, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bInsertObject As Boolean = False

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_DWZ_Report_Criteria(typDWZ_Report_Criteria, typConnection)
            bInsertObject = typConnection.dbcConnector.ExecSQL(sSQL)

            If bInsertObject Then
                ' Identity is read straight after ExecSQL on the same connector, so it must
                ' reflect this insert. For example, a new row numbered 42 sets ID to 42.
                typDWZ_Report_Criteria.ID = typConnection.dbcConnector.Identity
            End If

            ' An insert that reports success but yields an ID of 0 is treated as failed. The flag
            ' is reset so the error handler below runs.
            If typDWZ_Report_Criteria.ID = 0 Then
                bInsertObject = False
            End If

            If Not bInsertObject Then
                'Error
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bInsertObject

    End Function

    ''' <summary>
    ''' Returns an INSERT for every column except ID, which the database assigns. Returns an empty
    ''' string when FieldAlias is blank, or a LogCriticalError call if building fails.
    ''' </summary>
    Public Shared Function GetSQL_Insert_DWZ_Report_Criteria(ByVal typDWZ_Report_Criteria As cls_DWZ_Report_Criteria, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typDWZ_Report_Criteria

                ' FieldAlias is the one required field. The error goes to the handler and the
                ' empty string tells the caller no statement was built.
                If .FieldAlias = "" Then
                    'Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[FieldAlias] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                ' The column list and the VALUES list are positional, so adding, removing or
                ' moving a column must be done in both at the same place.
                sSQL = " INSERT INTO [DWZ_Report_Criteria] "
                sSQL &= " ( "
                sSQL &= "  [DWZReportID] "
                sSQL &= ", [IsMainCriteria] "
                sSQL &= ", [FieldAlias] "
                sSQL &= ", [SearchTypeEnum] "
                sSQL &= ", [SearchString] "
                sSQL &= ", [RangeFrom] "
                sSQL &= ", [RangeTo] "
                sSQL &= ", [UseFromDate] "
                sSQL &= ", [DateFrom] "
                sSQL &= ", [UseToDate] "
                sSQL &= ", [DateTo] "
                sSQL &= ", [SqlDataType] "
                sSQL &= ", [AdvancedSearchType] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .DWZReportID
                ' Flags and enum fields are written as integer literals through CInt. Text goes
                ' through the connector's Str2SQL and dates through Date2SQL, so values are
                ' formatted the same way in insert and update.
                sSQL &= ", " & CInt(.IsMainCriteria)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.FieldAlias)
                sSQL &= ", " & CInt(.SearchTypeEnum)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.SearchString)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.RangeFrom)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.RangeTo)
                sSQL &= ", " & CInt(.UseFromDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DateFrom)
                sSQL &= ", " & CInt(.UseToDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DateTo)
                sSQL &= ", " & CInt(.SqlDataType)
                sSQL &= ", " & CInt(.AdvancedSearchType)
                sSQL &= " ) "

            End With

        Catch ex As Exception
            ' On an exception the returned text is a call to the LogCriticalError procedure, not
            ' an empty string. A caller that executes it logs the method name instead of writing
            ' the row.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every column except ID from the object. It has the same
    ''' FieldAlias rule and the same failure results as the insert builder.
    ''' </summary>
    Public Shared Function GetSQL_Update_DWZ_Report_Criteria(ByVal typDWZ_Report_Criteria As cls_DWZ_Report_Criteria, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typDWZ_Report_Criteria

                If .FieldAlias = "" Then
                    'Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[FieldAlias] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                ' Column formatting must match the insert builder so that a row written by either
                ' reads back identically through Populate_DWZ_Report_Criteria.
                sSQL = " UPDATE [DWZ_Report_Criteria] "
                sSQL &= " SET "
                sSQL &= "  [DWZReportID] = " & .DWZReportID
                sSQL &= ", [IsMainCriteria] = " & CInt(.IsMainCriteria)
                sSQL &= ", [FieldAlias] = " & typConnection.dbcConnector.Str2SQL(.FieldAlias)
                sSQL &= ", [SearchTypeEnum] = " & CInt(.SearchTypeEnum)
                sSQL &= ", [SearchString] = " & typConnection.dbcConnector.Str2SQL(.SearchString)
                sSQL &= ", [RangeFrom] = " & typConnection.dbcConnector.Str2SQL(.RangeFrom)
                sSQL &= ", [RangeTo] = " & typConnection.dbcConnector.Str2SQL(.RangeTo)
                sSQL &= ", [UseFromDate] = " & CInt(.UseFromDate)
                sSQL &= ", [DateFrom] = " & typConnection.dbcConnector.Date2SQL(.DateFrom)
                sSQL &= ", [UseToDate] = " & CInt(.UseToDate)
                sSQL &= ", [DateTo] = " & typConnection.dbcConnector.Date2SQL(.DateTo)
                sSQL &= ", [SqlDataType] = " & CInt(.SqlDataType)
                sSQL &= ", [AdvancedSearchType] = " & CInt(.AdvancedSearchType)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' The row is chosen only by ID, so the object must have been loaded or inserted
                ' first. With an ID of 0 the statement matches no row that
                ' InsertDWZ_Report_Criteria accepted.
                sSQL &= .ID

            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Builds a statement that removes the single row whose ID matches the object. The other fields
    ''' are ignored.
    ''' </summary>
    Public Shared Function GetSQL_Delete_DWZ_Report_Criteria(ByVal typDWZ_Report_Criteria As cls_DWZ_Report_Criteria, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = " DELETE [DWZ_Report_Criteria] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typDWZ_Report_Criteria.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Overload that removes every criteria row belonging to one report, keyed by DWZReportID
    ''' instead of a row ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_DWZ_Report_Criteria(ByVal lDWZReportID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = " DELETE [DWZ_Report_Criteria] "
            sSQL &= " WHERE "
            sSQL &= " [DWZReportID] = " & lDWZReportID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Builds the SELECT used for all reads. The column names here are the ones
    ''' Populate_DWZ_Report_Criteria reads by name, so both must change together.
    ''' </summary>
    Public Shared Function GetSQL_DWZ_Report_Criteria(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [DWZReportID] "
            sSQL &= ", [IsMainCriteria] "
            sSQL &= ", [FieldAlias] "
            sSQL &= ", [SearchTypeEnum] "
            sSQL &= ", [SearchString] "
            sSQL &= ", [RangeFrom] "
            sSQL &= ", [RangeTo] "
            sSQL &= ", [UseFromDate] "
            sSQL &= ", [DateFrom] "
            sSQL &= ", [UseToDate] "
            sSQL &= ", [DateTo] "
            sSQL &= ", [SqlDataType] "
            sSQL &= ", [AdvancedSearchType] "
            sSQL &= " FROM [DWZ_Report_Criteria] "
            ' sCondition is appended directly after the FROM clause. It must bring its own leading
            ' space and keyword, for example " WHERE [DWZReportID] = 7". An empty value returns
            ' all rows.
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Runs the select with sSearchClause and converts each returned row into an object. No rows
    ''' gives an empty list.
    ''' </summary>
    Public Shared Function GetDWZ_Report_Criteria(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_DWZ_Report_Criteria)

        Dim typDWZ_Report_Criterias As New List(Of cls_DWZ_Report_Criteria)

        Try

            Dim sSQL As String = ""
            Dim ds As DataSet

            sSQL = GetSQL_DWZ_Report_Criteria(typConnection, sSearchClause)
            ds = typConnection.dbcConnector.GetDataSet(sSQL)

            Dim lCount As Integer
            ' Each pass hands the whole dataset and the row index to Populate_DWZ_Report_Criteria,
            ' which checks the dataset again and reads only that row.
            For lCount = 0 To ds.Tables(0).Rows.Count - 1
                typDWZ_Report_Criterias.Add(Populate_DWZ_Report_Criteria(ds, typConnection, lCount))
            Next

        Catch ex As Exception

            ' An exception while loading or looping leaves the list with whatever rows were added
            ' before it, rather than an empty list.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typDWZ_Report_Criterias

    End Function

End Class
